Imports System.Collections.ObjectModel
Imports System.Xml.Serialization

''' <summary>
''' A saved view. The two lists are the XML-serialized form of the view's filters and environment
''' settings, and the dictionary properties are read-only views built from them.
''' </summary>
<Serializable>
Public Class SmartView

    Private _hash As String

    Public Property Hash() As String
        Get
            Return _hash
        End Get
        Set
            _hash = Value
        End Set
    End Property

    Private _name As String

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set
            _name = Value
        End Set
    End Property

    Private _description As String

    Public Property Description() As String
        Get
            Return _description
        End Get
        Set
            _description = Value
        End Set
    End Property

    Private _marker As String

    Public Property Marker() As String
        Get
            Return _marker
        End Get
        Set
            _marker = Value
        End Set
    End Property


    Private _smartFilters As List(Of SmartFilterEntry)

    Public Property SmartFilterList() As List(Of SmartFilterEntry)
        Get
            Return _smartFilters
        End Get
        Set
            _smartFilters = Value
        End Set
    End Property

    ''' <summary>
    ''' XmlSerializer cannot write a Dictionary, so this view is left out and SmartFilterList
    ''' carries the data.
    ''' </summary>
    <XmlIgnore>
    Public ReadOnly Property SmartFilters() As Dictionary(Of String, String)
        Get
            ' A new dictionary is built on every read, so edits to it never reach the list. A null
            ' list gives an empty dictionary. A key repeated in the list makes ToDictionary throw
            ' an ArgumentException.
            If _smartFilters Is Nothing Then
                Return New Dictionary(Of String, String)
            Else
                Return _smartFilters.ToDictionary(Function(e) e.Key, Function(e) e.Value)
            End If
        End Get
    End Property


    Private _environmnentSettings As List(Of SmartFilterEntry)

    Public Property EnvironmentSettingsList() As List(Of SmartFilterEntry)
        Get
            Return _environmnentSettings
        End Get
        Set
            _environmnentSettings = Value
        End Set
    End Property

    <XmlIgnore>
    Public ReadOnly Property EnvironmentSettings() As Dictionary(Of String, String)
        Get
            ' Same rules as SmartFilters: the dictionary is rebuilt on each read, null gives
            ' empty, and a duplicate key throws.
            If _environmnentSettings Is Nothing Then
                Return New Dictionary(Of String, String)
            Else
                Return _environmnentSettings.ToDictionary(Function(e) e.Key, Function(e) e.Value)
            End If
        End Get
    End Property


    Private _workingArea As WorkingAreaState

    Public Property WorkingArea() As WorkingAreaState
        Get
            Return _workingArea
        End Get
        Set
            _workingArea = Value
        End Set
    End Property

    ''' <summary>
    ''' Copies colour and visibility from the template onto each layer of the working area. The
    ''' first template match wins.
    ''' </summary>
    Public Shared Sub LoadLayerState(workingArea As WorkingAreaState, TemplateList As List(Of LayerStruct))

        Dim presentLayersHash As String = Utility.ComputeSha256Hash("{" + String.Join(", ", (From x As LayerStruct In workingArea.LayerList Select s = x.ToString())) + "}")
        Dim templateLayersHash As String = Utility.ComputeSha256Hash("{" + String.Join(", ", (From x As LayerStruct In TemplateList Select s = x.ToString())) + "}")

        'Update the current layers visibility and colors based on the template list

        For indexLayers As Integer = 0 To workingArea.LayerList.Count - 1
            Dim currentLayer As LayerStruct = workingArea.LayerList(indexLayers)
            Dim updatedLayer As List(Of LayerStruct)

            'Retrieve the layer from the template list
            If currentLayer.TypeName = "NFL" Then
                updatedLayer = (From l As LayerStruct In TemplateList Where l.Name = currentLayer.Name).ToList()
            Else
                updatedLayer = (From l As LayerStruct In TemplateList Where l.TypeName = currentLayer.TypeName).ToList()
            End If

            If updatedLayer.Count > 0 Then
                currentLayer.Color = updatedLayer(0).Color
                currentLayer.Visibility = updatedLayer(0).Visibility
            Else
                ' A layer with no template match is hidden, and its colour stays as it was.
                currentLayer.Visibility = False
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds the visible list from ListComponents and then replaces VisibleComponents with a new
    ''' collection. Anyone holding the old collection keeps the old contents.
    ''' </summary>
    Public Shared Sub ApplySmartViewFilters(smartFilters As Dictionary(Of String, String), workingArea As WorkingAreaState, smartComponents As Dictionary(Of String, SmartComponent))

        '*************************************************'
        'Prepare the final collection to save memory allocation operations
        '*************************************************'
        Dim visibleCollection As ObservableCollection(Of PCBDataItem) = New ObservableCollection(Of PCBDataItem)
        ' True while the current entry splits into more than one RefDes.
        Dim is3DCollapsed As Boolean = False

        '*************************************************'
        'For each component get a DataGrid object to compare
        '*************************************************'
        For indexListComponents As Integer = 0 To workingArea.ListComponents.Count - 1

            ' An entry may hold several RefDes (a 3D block). Each one is filtered on its own, and
            ' the ones that pass are merged into this element.
            Dim smartListElement As PCBDataItem = New PCBDataItem
            Dim compRefDesArr() As String = Utility.GetIndividualRefDes(workingArea.ListComponents(indexListComponents).ReferenceDesignator)

            is3DCollapsed = compRefDesArr.Count > 1

            '*************************************************'
            'For each single component of the 3D block try to compare with the filter. 
            'If the component matches the filter (or there aren't filter), add it to the 3D block element.
            '*************************************************'
            For indexCompRefDes As Integer = 0 To compRefDesArr.Count - 1

                'Try to find smart component. If not found, the component has been removed by the user to avoid been used.
                If smartComponents.ContainsKey(compRefDesArr(indexCompRefDes)) Then

                    ' A RefDes missing from smartComponents is skipped. If none of an entry's
                    ' RefDes is found, its ReferenceDesignator stays empty and the entry is not
                    ' added.
                    Dim componentFound As SmartComponent = smartComponents(compRefDesArr(indexCompRefDes))

                    Dim currentDataGridElement As PCBDataItem = PCBDataItem.BuildFromSmartComponent(componentFound)

                    ' With no filters at all, every found component passes unchanged.
                    If smartFilters.Count <> 0 Then     'Skip filtering if the filter list is empty

                        'SEARCH TEXT
                        If smartFilters.ContainsKey("searchText") Then
                            Dim searchText As String = smartFilters("searchText")
                            ' The whole text, spaces included, must occur as one case-insensitive
                            ' substring of SearchKeyword. Text that is only whitespace is ignored.
                            If Not searchText.Trim() = "" AndAlso componentFound.SearchKeyword.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) = -1 Then
                                'The component doesn't containt all the words provided as filter, so exclude the component
                                Continue For
                            End If
                        End If

                        'SIDE
                        If smartFilters.ContainsKey("side") Then
                            Dim side As String = smartFilters("side")

                            ' Values other than "0" and "3" must equal the component's
                            ' ISide.ToString() text for the component to be kept.
                            If Not side = "" And Not side = "2" Then 'If ALL it's selected, don't apply filter

                                If side = "0" And Not (componentFound.PnpElement.ISide = PCBLayer.Side.Bottom Or componentFound.PnpElement.ISide = PCBLayer.Side.Top) Then
                                    'If the filter is set to TOP or BOTTOM and the component is BOTH, the component isn't visible from that side, so exclude the component
                                    Continue For

                                ElseIf Not side = "0" And Not side = "3" And Not componentFound.PnpElement.ISide.ToString() = side Then
                                    'If the filter is not set to BOTH and the component is not visible on that side, then exclude the component
                                    Continue For

                                End If
                            End If
                        End If


                        'PRODUCTION PART
                        If smartFilters.ContainsKey("op_partno") Then
                            Dim production_part As String = smartFilters("op_partno")
                            If Not production_part = "" And Not production_part = "All" Then 'If ALL it's selected, don't apply filter

                                ' "Known" keeps only components with a part number that is neither
                                ' empty nor "NO PART NUMBER". "Unknown" keeps the rest. A missing
                                ' BomElement counts as no part number.
                                If (String.IsNullOrEmpty(componentFound.BomElement?.ManufacturerPartNo) Or componentFound.BomElement?.ManufacturerPartNo = PCBDataItem.NoMPNLabel) And ("Known" = production_part) Then
                                    'If the component has not a part number and the filter is set to "Known", the component is NOT a "Known" components so exclude the component
                                    Continue For

                                ElseIf (Not String.IsNullOrEmpty(componentFound.BomElement?.ManufacturerPartNo) And Not componentFound.BomElement?.ManufacturerPartNo = PCBDataItem.NoMPNLabel) And ("Unknown" = production_part) Then
                                    'If the component has a part number and the filter is set to "Unknown", the component is NOT an "Unknown" components so exclude the component
                                    Continue For

                                End If
                            End If
                        End If

                        'DNP
                        If smartFilters.ContainsKey("dnp") Then
                            Dim dnp As String = smartFilters("dnp")
                            If Not dnp = "" And Not dnp = "All" Then 'If ALL it's selected, don't apply filter

                                ' An unset PlaceComponent counts as not placed for "DP". It does
                                ' not exclude the component under "DNP".
                                If (componentFound.PlaceComponent = False Or componentFound.PlaceComponent Is Nothing) AndAlso dnp = "DP" Then
                                    'If the filter is set to Place and the component is set to DNP, exclude the component
                                    Continue For

                                ElseIf componentFound.PlaceComponent AndAlso dnp = "DNP" Then
                                    'If the filter is set to DNP and the component is set to Place, exclude the component
                                    Continue For

                                End If
                            End If
                        End If

                        'IDENTIFIED
                        If smartFilters.ContainsKey("identified") Then
                            Dim identified As String = smartFilters("identified")
                            If Not identified = "" And Not identified = "All" Then 'If ALL it's selected, don't apply filter

                                If identified = "Yes" And componentFound.IsCAMComponent = False Then
                                    'If the filter is set to Identified and the component is set as NOT Identified, exclude the component
                                    Continue For

                                ElseIf identified = "No" And componentFound.IsCAMComponent = True Then
                                    'If the filter is set to NOT Identified and the component is set as IDENTIFIED, exclude the component
                                    Continue For

                                End If
                            End If
                        End If


                        'SOLDERING
                        If smartFilters.ContainsKey("soldering") Then

                            'REMOVE THE COMMA FROM THE ENTRY SELECTION

                            Dim soldering As String = smartFilters("soldering")
                            If Not soldering = "" And Not soldering = "All" Then        'If ALL it's selected, don't apply filter

                                Dim solderFilterArr As String() = soldering.Split(",")
                                ' Filter "SMD, Unknown" gives {"smd", "unknown"}. An empty
                                ' SolderingTech then passes, while "THT" is excluded.
                                Dim solderFilterArrCleaned = (From x As String In solderFilterArr Select x.Replace(",", "").Trim().ToLower()).ToList()
                                Dim currentSolder As String = If(componentFound.BomElement?.SolderingTech, "").Trim().ToLower()

                                If currentSolder = "" AndAlso Not (solderFilterArrCleaned.Contains("unknown")) OrElse
                                    (Not currentSolder = "" AndAlso Not solderFilterArrCleaned.Contains(currentSolder)) Then

                                    'If the component soldering technology doesn't match with the already existing filter, the component has to be excluded
                                    '1) The class component has null soldering technology and the filter doesn't contain the technology "Unknown"
                                    '2) The class component has not null soldering technology and the filter doesn't contain the technology
                                    ' e.g. Class component has SMD, while the filter is set only to THSM

                                    Continue For

                                End If
                            End If
                        End If


                        ' Every key other than the six fixed ones is a spec name, compared with
                        ' BomElement.Specs names regardless of case. Its value is a
                        ' comma-separated list of accepted values.
                        Dim filterSubset As Dictionary(Of String, String) = smartFilters.Where(Function(s) Not {"searchText", "side", "dnp", "identified", "op_partno", "soldering"}.Contains(s.Key)).ToList().ToDictionary(Function(par) par.Key, Function(par) par.Value)

                        Dim specMissing As Boolean = False
                        For Each specsFilter In filterSubset.Keys()

                            If Not filterSubset(specsFilter) = "" Then
                                Dim partsSpecs = From s In If(componentFound.BomElement?.Specs, {}) Where s.name.ToLower() = specsFilter.ToLower()
                                Dim requiredValue() As String = filterSubset(specsFilter).Split(",")
                                Dim requiredvalueCleaned = (From x As String In requiredValue Select x.Replace(",", "").Trim().ToLower()).ToList()
                                ' The accepted values and the spec value are compared lower-cased and trimmed.
                                If partsSpecs.Where(Function(s) requiredvalueCleaned.Contains(s.value?.Trim().ToLower())).Count() = 0 Then
                                    'No specs found with that value for the current filter specification, stop checking the other specifications and exclude the component
                                    specMissing = True
                                    Exit For
                                End If

                            End If
                        Next
                        If specMissing Then Continue For

                    End If     'End checking SmartFilters

                    '***************************************************
                    'Add the component to the 3D block element
                    '***************************************************
                    If smartListElement.ReferenceDesignator = Nothing Or smartListElement.ReferenceDesignator = "" Then
                        ' The first RefDes that passes becomes the element. Each later one appends
                        ' its RefDes, adds to ComponentCount and merges its status fields.
                        smartListElement = currentDataGridElement
                    Else
                        smartListElement.ReferenceDesignator += ", " + componentFound.ReferenceDesignator
                        smartListElement.ComponentCount += 1

                        ' Differing values are joined. Two parts become "All": "Place" then "DNP"
                        ' gives "Place, DNP" and then "All". Once the value is "All", nothing more
                        ' is appended.
                        If smartListElement.DoPopulate <> currentDataGridElement.DoPopulate And smartListElement.DoPopulate <> "All" Then
                            'Components with multiple RefDes (3D blocks) have different values for one or more reference designator
                            Dim placeNPDNP As String() = New String() {"Place", "DNP"}
                            smartListElement.DoPopulate += ", " + currentDataGridElement.DoPopulate
                            'If some component is mark as DNP and some is a PLACE, the 3D block is displayed as ALL ("Place, DNP")
                            If smartListElement.DoPopulate.Split(",").Count = placeNPDNP.Count Then
                                smartListElement.DoPopulate = "All"
                            End If
                        End If

                        If smartListElement.Identified <> currentDataGridElement.Identified And smartListElement.Identified <> "All" Then
                            'Components with multiple RefDes (3D blocks) have different values for one or more reference designator
                            Dim identified As String() = New String() {"Identified", "Not Identified"}

                            smartListElement.Identified += ", " + currentDataGridElement.Identified
                            'If some component is mark as NOT identified and some is IDENTIFIED, the 3D block is displayed as ALL ("Identified, Not Identified")
                            If smartListElement.Identified.Split(",").Count = identified.Count Then
                                smartListElement.Identified = "All"
                            End If
                        End If

                        If smartListElement.PCBSide <> currentDataGridElement.PCBSide Then
                            'Components with multiple RefDes (3D blocks) have different side position for one refDes


                            If smartListElement.PCBSide = "Not Available" Or
                                currentDataGridElement.PCBSide = "Not Available" Or
                                smartListElement.PCBSide = "Warning" Then
                                smartListElement.PCBSide = "Warning"
                            Else
                                Dim topBottom As String() = New String() {"Top", "Bottom"}
                                ' "Top" then "Bottom" gives "Top, Bottom", which becomes "Both".
                                ' "Both" then "Top" also has two parts and stays "Both".
                                smartListElement.PCBSide += ", " + currentDataGridElement.PCBSide
                                'If some component is on TOP and some is on BOTTOM, the 3D block is displayed as BOTH ("Top, Bottom")
                                If smartListElement.PCBSide.Split(",").Count = topBottom.Count Then
                                    smartListElement.PCBSide = "Both"
                                End If
                            End If
                        End If
                    End If
                End If

                ' Next Iteration on the multi RefDes 3D block
            Next

            'Validate current 3D block for border case
            If smartListElement.ReferenceDesignator <> "" Then

                'If there are smart filters for the side and the component side was not compliant we continue
                If smartFilters.ContainsKey("side") Then
                    Dim side As String = smartFilters("side")
                    ' For a collapsed block, side "3" drops a merged "Both", and side "0" drops a
                    ' plain Top or Bottom. With side "0", a single-RefDes entry never reaches the
                    ' visible list.
                    If is3DCollapsed Then
                        'The 3D block has not uniform side, so can't be entirely visible
                        If side = "3" And smartListElement.PCBSide = "Both" Then
                            Continue For
                        ElseIf side = "0" And (smartListElement.PCBSide = PCBLayer.Side.Top.ToString() Or smartListElement.PCBSide = PCBLayer.Side.Bottom.ToString()) Then
                            Continue For
                        End If
                    Else
                        'Current 3D block is  not visible as the user selected only TOP/BOTTOM for the smart view
                        'and the component is visible only from the other side
                        If side = "0" Then
                            Continue For
                        End If
                    End If
                End If
                visibleCollection.Add(smartListElement)
            End If

            ' Next Iteration on the list of components
        Next

        '*************************************************'
        'Substitute the collection of visible components in the current working area
        '*************************************************'
        workingArea.VisibleComponents = visibleCollection

    End Sub

    Public Overrides Function ToString() As String
        Return "{Name: """ + Name + """, Description:""" + Description + """}"
    End Function

End Class
