Imports System.Collections.ObjectModel

''' <summary>
''' Represents a static definition of a PCB layer type
''' </summary>
Public Class LayerDefinition
    ''' <summary>Gets the standardized layer name (e.g., "BoardOutline", "TopCopper")</summary>
    Public ReadOnly Property KeyName As String

    ''' <summary>Gets the human-readable layer name (e.g., "Board Outline", "Top Copper")</summary>
    Public ReadOnly Property FriendlyName As String

    ''' <summary>Gets the layer type classification (e.g., "BOL", "CPU")</summary>
    Public ReadOnly Property LayerType As String

    ''' <summary>Gets the default file extension for this layer type (e.g., "GM1")</summary>
    Public ReadOnly Property LayerExtension As String

    ''' <summary>Gets the collection of alternate names or keywords for this layer</summary>
    Public ReadOnly Property OtherKeywords As ReadOnlyCollection(Of String)

    ''' <summary>Gets which side (Top, Bottom, Both) the layer applies to</summary>
    Public ReadOnly Property Side As Layer.Side

    ''' <summary>
    ''' Initializes a new instance of the LayerDefinition class
    ''' </summary>
    Public Sub New(keyName As String, friendlyName As String, layerType As String, layerExtension As String, side As Layer.Side, ParamArray keywords As String())
        Me._KeyName = keyName
        Me._FriendlyName = friendlyName
        Me._LayerType = layerType
        Me._LayerExtension = layerExtension
        Me._Side = side
        ' The ParamArray always yields an array, empty when no keywords are given. Passing Nothing
        ' explicitly makes the ReadOnlyCollection constructor throw.
        Me._OtherKeywords = New ReadOnlyCollection(Of String)(keywords)
    End Sub


End Class

''' <summary>
''' Provides static access to layer definitions and catalog operations for identifying PCB layers
''' </summary>
Public Class LayerCatalog
    ' Master list of layer definitions
    Private Shared ReadOnly _definitions As New List(Of LayerDefinition)()

    ''' <summary>
    ''' Gets all defined layer types
    ''' </summary>
    Public Shared ReadOnly Property Definitions As ReadOnlyCollection(Of LayerDefinition)
        Get
            ' The list is filled on first access, not at type load. Every lookup must go through
            ' this property, because reading _definitions directly before then sees an empty list.
            If _definitions.Count = 0 Then
                InitializeDefinitions()
            End If
            ' Each call wraps the same shared list in a new read-only view, so callers cannot add
            ' or remove definitions.
            Return New ReadOnlyCollection(Of LayerDefinition)(_definitions)
        End Get
    End Property

    ''' <summary>
    ''' Initializes the definitions collection with predefined layer types
    ''' </summary>
    Private Shared Sub InitializeDefinitions()
        ' Board module definitions
        _definitions.Add(
        New LayerDefinition(
            "BoardOutline",
            "Board Outline",
            "BOL",
            "GM1",
            Layer.Side.Both,
            {"Border", "PCB Outline", "Mechanical"}))
        _definitions.Add(
        New LayerDefinition(
            "TopCopper",
            "Top Copper",
            "CPU",
            "GTL",
            Layer.Side.Top,
            {"Top Signal", "Top Layer"}))
        _definitions.Add(
        New LayerDefinition(
            "TopSilkScreen",
            "Top Silk Screen",
            "SKU",
            "GTO",
            Layer.Side.Top,
            {"Top Legend", "Top Overlay"}))
        _definitions.Add(
        New LayerDefinition(
            "TopSolderMask",
            "Top Solder Mask",
            "MSU",
            "GTS",
            Layer.Side.Top,
            {"Top Mask", "Top Stop"}))
        _definitions.Add(
        New LayerDefinition(
            "TopSolderPaste",
            "Top Solder Paste",
            "SPU",
            "GTP",
            Layer.Side.Top,
            {"Top Paste", "Top Cream"}))
        ' Stencils, routs and components have an empty extension. Fuzzy scoring skips it, and an
        ' exact match never hits it because queries are trimmed and non-blank.
        _definitions.Add(
        New LayerDefinition(
            "TopStencil",
            "Top Stencil",
            "STU",
            "",
            Layer.Side.Top,
            {"Top Template"}))
        _definitions.Add(
        New LayerDefinition(
            "BottomCopper",
            "Bottom Copper",
            "CPL",
            "GBL",
            Layer.Side.Bottom,
            {"Bottom Signal", "Bottom Layer"}))
        _definitions.Add(
        New LayerDefinition(
            "BottomSilkScreen",
            "Bottom Silk Screen",
            "SKL",
            "GBO",
            Layer.Side.Bottom,
            {"Bottom Legend", "Bottom Overlay"}))
        _definitions.Add(
        New LayerDefinition(
            "BottomSolderMask",
            "Bottom Solder Mask",
            "MSL",
            "GBS",
            Layer.Side.Bottom,
            {"Bottom Mask", "Bottom Stop"}))
        _definitions.Add(
        New LayerDefinition(
            "BottomSolderPaste",
            "Bottom Solder Paste",
            "SPL",
            "GBP",
            Layer.Side.Bottom,
            {"Bottom Paste", "Bottom Cream"}))
        _definitions.Add(
        New LayerDefinition(
            "BottomStencil",
            "Bottom Stencil",
            "STL",
            "",
            Layer.Side.Bottom,
            {"Bottom Template"}))
        ' Catalog order decides ties. Plated and non-plated drills share TXT, so
        ' FindByExtension("txt") always returns PlatedDrills. Equal fuzzy scores also favour the
        ' earlier entry.
        _definitions.Add(
        New LayerDefinition(
            "PlatedDrills",
            "Plated Drills",
            "PTH",
            "TXT",
            Layer.Side.Both,
            {"Plated Holes", "Through Holes"}))
        _definitions.Add(
        New LayerDefinition(
            "NonPlatedDrills",
            "Non-Plated Drills",
            "NTH",
            "TXT",
            Layer.Side.Both,
            {"Non-Plated Holes", "NPTH"}))
        _definitions.Add(
        New LayerDefinition(
            "PlatedInternalRouts",
            "Plated Internal Routes",
            "RPI",
            "",
            Layer.Side.Both,
            {"Plated Routs", "Plated Slots"}))
        _definitions.Add(
        New LayerDefinition(
            "NonPlatedInternalRouts",
            "Non-Plated Internal Routes",
            "RNI",
            "",
            Layer.Side.Both,
            {"Non-Plated Routs", "Non-Plated Slots"}))
        _definitions.Add(
        New LayerDefinition(
            "TopComponents",
            "Top Components",
            "CMU",
            "",
            Layer.Side.Top,
            {"Top Parts"}))
        _definitions.Add(
        New LayerDefinition(
            "BottomComponents",
            "Bottom Components",
            "CML",
            "",
            Layer.Side.Bottom,
            {"Bottom Parts"}))

    End Sub

    ''' <summary>
    ''' Finds a layer definition by its standardized name
    ''' </summary>
    Public Shared Function FindByKeyName(keyName As String) As LayerDefinition
        ' This uses the language's string equality, so case sensitivity follows the Option Compare
        ' setting. It returns Nothing when no key matches.
        Return Definitions.FirstOrDefault(Function(d) d.KeyName = keyName)
    End Function

    ''' <summary>
    ''' Finds a layer definition by its layer type code
    ''' </summary>
    Public Shared Function FindByType(layerType As String) As LayerDefinition
        Return Definitions.FirstOrDefault(Function(d) d.LayerType = layerType)
    End Function

    ''' <summary>
    ''' Finds a layer definition by its file extension
    ''' </summary>
    Public Shared Function FindByExtension([extension] As String) As LayerDefinition
        ' This comparison is ordinal and case-insensitive. An unknown extension, or Nothing, gives
        ' Nothing.
        Return Definitions.FirstOrDefault(Function(d) d.LayerExtension.Equals([extension], StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Gets all layer definitions that apply to a specific side
    ''' </summary>
    Public Shared Function FindBySide(side As Layer.Side) As IEnumerable(Of LayerDefinition)
        ' Besides an exact side match, definitions whose side is the zero value or All are
        ' included for any requested side.
        Return Definitions.Where(Function(d) d.Side = side OrElse d.Side = 0 OrElse d.Side = Layer.Side.All)
    End Function

    ''' <summary>
    ''' Searches for layer definitions similar to the given query
    ''' </summary>
    ''' <param name="query">Search term</param>
    ''' <param name="minSimilarity">Minimum similarity score (0-1) for inclusion in results</param>
    ''' <returns>Best match definition or Nothing if no match above threshold</returns>
    Public Shared Function FindBestMatch(query As String, Optional minSimilarity As Double = 0.6) As LayerDefinition
        ' A null or blank query returns Nothing before any scoring.
        If String.IsNullOrWhiteSpace(query) Then Return Nothing

        ' Normalize query
        query = query.Trim()

        ' Fuzzy match against all definitions
        Dim bestMatch As LayerDefinition = Nothing
        ' Starting at 0 with a strict greater-than test means a score of 0 never wins, even when
        ' minSimilarity is 0. On equal scores, the first definition in catalog order is kept.
        Dim bestScore As Double = 0

        For Each definition As LayerDefinition In Definitions
            Dim score As Double = CalculateMatchScore(query, definition)

            If score > bestScore AndAlso score >= minSimilarity Then
                bestScore = score
                bestMatch = definition
            End If
        Next

        Return bestMatch
    End Function

    ''' <summary>
    ''' Finds multiple matches for a query, ranked by similarity
    ''' </summary>
    Public Shared Function FindBestMatches(query As String, topN As Integer, Optional minSimilarity As Double = 0.5) As List(Of LayerDefinition)
        ' This always returns a list, never Nothing, so callers can iterate it without a null
        ' check.
        If String.IsNullOrWhiteSpace(query) Then Return New List(Of LayerDefinition)

        ' Normalize query
        query = query.Trim()

        Dim matches As New List(Of Tuple(Of LayerDefinition, Double))

        ' Score all definitions
        For Each definition As LayerDefinition In Definitions
            Dim score As Double = CalculateMatchScore(query, definition)

            ' This threshold is inclusive and defaults to 0.5, lower than FindBestMatch's 0.6. A
            ' definition can therefore appear here while FindBestMatch returns Nothing.
            If score >= minSimilarity Then
                matches.Add(Tuple.Create(definition, score))
            End If
        Next

        ' Sort by score (descending) and take top N
        Return (From m In matches
                Order By m.Item2 Descending
               Take topN
               Select m.Item1).ToList()
    End Function

    ''' <summary>
    ''' Calculates how well a query matches a definition
    ''' </summary>
    Private Shared Function CalculateMatchScore(query As String, definition As LayerDefinition) As Double
        ' First check for exact matches with any field (return 1.0 for exact match)
        If definition.KeyName.Equals(query, StringComparison.OrdinalIgnoreCase) OrElse
       definition.FriendlyName.Equals(query, StringComparison.OrdinalIgnoreCase) OrElse
       definition.LayerType.Equals(query, StringComparison.OrdinalIgnoreCase) OrElse
       definition.LayerExtension.Equals(query, StringComparison.OrdinalIgnoreCase) Then
            ' Any exact case-insensitive hit on key, friendly name, type code or extension scores
            ' 1.0 and skips fuzzy scoring.
            Return 1.0
        Else
            For Each keyword As String In definition.OtherKeywords
                If keyword.Equals(query, StringComparison.OrdinalIgnoreCase) Then
                    Return 1.0
                End If
            Next
        End If

        ' If no exact match, calculate similarity for each field
        Dim scores As New List(Of Double)

        ' Check KeyName
        scores.Add(CalculateStringSimilarity(query, definition.KeyName))

        ' Check FriendlyName
        scores.Add(CalculateStringSimilarity(query, definition.FriendlyName))

        ' Check LayerType
        scores.Add(CalculateStringSimilarity(query, definition.LayerType))

        ' Check LayerExtension (if not empty)
        If Not String.IsNullOrEmpty(definition.LayerExtension) Then
            ' Skipping an empty extension does not change the result, since an empty string would
            ' score 0. Three scores are always present, so Max never sees an empty list.
            scores.Add(CalculateStringSimilarity(query, definition.LayerExtension))
        End If

        ' Check OtherKeywords
        For Each keyword As String In definition.OtherKeywords
            scores.Add(CalculateStringSimilarity(query, keyword))
        Next

        ' Return highest score
        Return scores.Max()
    End Function
    ''' <summary>
    ''' Calculates a similarity score between two strings using Levenshtein distance
    ''' </summary>
    Private Shared Function CalculateStringSimilarity(s1 As String, s2 As String) As Double
        ' An empty side scores 0. This also keeps the division below from ever hitting a zero
        ' length.
        If String.IsNullOrEmpty(s1) OrElse String.IsNullOrEmpty(s2) Then
            Return 0
        End If

        ' Convert both to lowercase for case-insensitive comparison
        s1 = s1.ToLowerInvariant()
        s2 = s2.ToLowerInvariant()

        ' Simple containment check for improved matching
        If s1.Contains(s2) OrElse s2.Contains(s1) Then
            ' Containment bypasses edit distance and scores by length ratio alone. For example,
            ' "paste" inside "top paste" gives 5/9 ≈ 0.56, which passes FindBestMatches' default
            ' but not FindBestMatch's.
            Dim longerLength As Integer = Math.Max(s1.Length, s2.Length)
            Dim shorterLength As Integer = Math.Min(s1.Length, s2.Length)
            ' Return a high score weighted by the length ratio
            Return shorterLength / longerLength
        End If

        ' Levenshtein distance for character-by-character similarity
        Dim distance As Integer = LevenshteinDistance(s1, s2)
        ' Both strings are non-empty and the distance never exceeds the longer length, so the
        ' score stays within 0 to 1.
        Dim maxLength As Integer = Math.Max(s1.Length, s2.Length)

        ' Convert distance to similarity score (0-1)
        Return 1.0 - (distance / maxLength)
    End Function

    ''' <summary>
    ''' Calculates the Levenshtein distance between two strings
    ''' </summary>
    Private Shared Function LevenshteinDistance(s1 As String, s2 As String) As Integer
        Dim n As Integer = s1.Length
        Dim m As Integer = s2.Length
        ' VB array bounds are inclusive, so this is an (n+1) by (m+1) table. Row 0 and column 0
        ' hold the cost of building from an empty string. Memory grows with n × m.
        Dim d(n, m) As Integer

        ' Initialize base cases
        For i As Integer = 0 To n
            d(i, 0) = i
        Next

        For j As Integer = 0 To m
            d(0, j) = j
        Next

        ' Calculate distances
        For i As Integer = 1 To n
            For j As Integer = 1 To m
                ' Characters are compared ordinally after lowercasing.
                Dim cost As Integer = If(s1(i - 1) = s2(j - 1), 0, 1)
                d(i, j) = Math.Min(Math.Min(
                d(i - 1, j) + 1,    ' deletion
                d(i, j - 1) + 1),   ' insertion
                d(i - 1, j - 1) + cost)  ' substitution
            Next
        Next

        Return d(n, m)
    End Function

End Class
