/*
 * Raised by CAMAttach when a CAM product was matched but attaching to it failed.
 */
using System;

namespace CAMServer
{
    [Serializable()]
    public class CamProductNotFoundException : Exception
    {
        private string _Product;

        /// <summary>
        /// A string product name
        /// </summary>
        public string Product
        {
            get { return _Product; }
        }

        /// <summary>
        /// The message embeds the label, e.g. "Could not link to CAMMaster 64".
        /// </summary>
        public CamProductNotFoundException(string product) : base(String.Format("Could not link to {0}", product))
        {
            _Product = product;
        }
    }
}
