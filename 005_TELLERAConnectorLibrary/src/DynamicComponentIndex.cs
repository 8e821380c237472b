/*
 * Groups components into lists keyed by their BOM element's part number, so callers can fetch
 * every component sharing one. Keys compare case-insensitively unless another comparer is passed
 * in. Add and Remove keep every stored list non-empty, and BuildIndex clears before refilling.
 */
using TELLERAFileSystem;
using System;
using System.Collections.Generic;
using System.Linq;

namespace TELLERAConnectorLibrary
{
    public class DynamicComponentIndex
    {
        private readonly Dictionary<string, List<SmartComponent>> _index;
        private readonly StringComparer _comparer;

        // Constructor with optional key comparer
        public DynamicComponentIndex(StringComparer comparer = null)
        {
            // With the default, "PN-01" and "pn-01" share one list.
            _comparer = comparer ?? StringComparer.OrdinalIgnoreCase;
            _index = new Dictionary<string, List<SmartComponent>>(_comparer);
        }

        // Initial population
        public void BuildIndex(IEnumerable<SmartComponent> components)
        {
            _index.Clear();
            foreach (var comp in components)
            {
                Add(comp);
            }
        }

        // Add or update a component
        public void Add(SmartComponent comp)
        {
            // A null component, BOM element or part number gives a null key, and the call does
            // nothing.
            var key = comp?.BomElement?.Internal_PN;
            if (key == null) return;

            if (!_index.TryGetValue(key, out var list))
            {
                list = new List<SmartComponent>();
                _index[key] = list;
            }
            // Adding the same component twice stores it twice, and one Remove drops only the first
            // copy.
            list.Add(comp);
        }

        // Remove a specific component
        public void Remove(SmartComponent comp)
        {
            var key = comp?.BomElement?.Internal_PN;
            if (key == null) return;

            if (_index.TryGetValue(key, out var list))
            {
                list.Remove(comp);
                if (list.Count == 0)
                {
                    _index.Remove(key);
                }
            }
        }

        // Update after mutation (Remove + Add)
        public void Update(SmartComponent oldComp, SmartComponent newComp)
        {
            // oldComp is found by its current part number, so it must still hold the key it was
            // added under.
            Remove(oldComp);
            Add(newComp);
        }

        // Lookup by Part Number
        public IReadOnlyList<SmartComponent> GetByPartNo(string internal_PN)
        {
            if (internal_PN == null) throw new ArgumentNullException(nameof(internal_PN));

            if (_index.TryGetValue(internal_PN, out var list))
            {
                // This is the live internal list, so later changes show through it.
                return list;
            }
            return new List<SmartComponent>(); // return empty list if none found
        }
    }
}
