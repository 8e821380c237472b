' Wraps the selection features of the CAM engine reached through o.CAM into shared helpers that
' take the CAMObject to act on. Most calls pass straight through. Several first try a units-aware
' engine call and, on any exception, retry the matching call without the units argument. The
' parsing helpers read the engine's text reports of selected elements and convert every coordinate
' from the units returned by Display.Units into the caller's units through
' MeasurementUnit_ConvertValue. SelectByIntersectionRegion chains Layer, Display and Tool calls to
' build temporary layers, intersect against them and remove them again.
Imports CAMServer
Imports System.Globalization

Public Class Selection
    ''' <summary>
    ''' Read once when the class is first used, so a later change to the current culture is not
    ''' reflected. ExtractPropertiesFromSelected uses it to turn invariant-formatted numbers into
    ''' strings that VB's culture-dependent implicit conversion can parse.
    ''' </summary>
    Public Shared DECIMAL_SEPARATOR As String = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator

    ''' <summary>
    ''' Holds parsed selection data as strings; coordinates are invariant "F8" text in the caller's
    ''' units, and fields the report does not mention stay empty.
    ''' </summary>
    Public Class SelectionProperties
        Public [Type] As String = ""
        Public RefDes As String = ""
        Public CenterX As String = ""
        Public CenterY As String = ""
        Public DCode As String = ""
        Public Layer As String = ""
        Public X1 As String = ""
        Public Y1 As String = ""
        Public X2 As String = ""
        Public Y2 As String = ""
    End Class

    Public Shared Function GetSelectionCriteria(o As CAMObject) As String
        Return o.CAM.SelectionCriterion
    End Function

    Public Shared Sub SetSelectionCriteria(o As CAMObject, Criteria As String)
        o.CAM.SelectionCriterion = Criteria
    End Sub

    ''' <summary>
    ''' The enum's ordinal is what the engine receives, so Normal is 0 and UselectedInGray is 3; the
    ''' order of the members must not change.
    ''' </summary>
    Public Enum SelectionMethod
        Normal
        Contrasting
        Dimming
        UselectedInGray
    End Enum

    Public Shared Sub SetSelectionMethod(o As CAMObject, Mode As SelectionMethod)
        o.CAM.SelectionDisplayMode = CInt(Mode)
    End Sub

    ''' <summary>
    ''' The engine's integer is implicitly converted back to the enum, so a value outside 0 to 3
    ''' comes back as an unnamed enum value.
    ''' </summary>
    Public Shared Function GetSelectionMethod(o As CAMObject) As SelectionMethod
        Return o.CAM.SelectionDisplayMode
    End Function

    ''' <summary>
    ''' Text values for the operation argument of SelectLayer.
    ''' </summary>
    Public Class SelectionOperation
        Public Const NewAdd As String = "New"
        Public Const Add As String = "Add"
        Public Const Remove As String = "Remove"
    End Class

    ''' <summary>
    ''' The engine takes the operation first, so this overload and the one taking Mode first send
    ''' the same call.
    ''' </summary>
    Public Shared Sub SelectLayer(o As CAMObject, layerNumber As Integer, operation As String)
        o.CAM.SelectLayer(operation, layerNumber)
    End Sub

    Public Shared Sub SelectLayers(o As CAMObject, layerNumbers As String)
        o.CAM.SelectLayers(layerNumbers)
    End Sub

    ''' <summary>
    ''' Text values for the Mode argument of the SelectClosest, SelectEX and SelectGlobal helpers.
    ''' </summary>
    Public Class SelectionCriteria
        Public Const Any As String = "Any"
        Public Const Pads As String = "Pads"
        Public Const Traces As String = "Traces"
        Public Const Arcs As String = "Arcs"
        Public Const Text As String = "Text"
        Public Const Components As String = "Components"
    End Class

    Public Shared Sub Clear(o As CAMObject)
        o.CAM.ClearSelection()
    End Sub

    Public Shared Sub DeleteSelected(o As CAMObject)
        o.CAM.DeleteSelected()
    End Sub

    ''' <summary>
    ''' If the units-aware call throws for any reason, the retry passes X and Y without Units, so
    ''' they reach the engine unconverted.
    ''' </summary>
    Public Shared Sub SelectClosest(o As CAMObject, Mode As String, X As Double, Y As Double, AtEndpointOnly As Boolean, Units As String)
        Try
            o.CAM.SelectClosestExWithUnits(Mode, X, Y, AtEndpointOnly, Units)
        Catch ex As Exception
            o.CAM.SelectClosestEx(Mode, X, Y, AtEndpointOnly)
        End Try
    End Sub

    ''' <summary>
    ''' When MoveCursor is False the preserve-cursor call is tried with units, then without. If both
    ''' throw, the outer handler falls back to the cursor-moving overload, so the cursor can still
    ''' move.
    ''' </summary>
    Public Shared Sub SelectClosest(o As CAMObject, Mode As String, X As Double, Y As Double, MoveCursor As Boolean, AtEndpointOnly As Boolean, Units As String)
        Try
            If MoveCursor Then
                Selection.SelectClosest(o, Mode, X, Y, AtEndpointOnly, Units)
            Else
                Try
                    o.CAM.SelectClosestExPreserveCursor(Mode, X, Y, AtEndpointOnly, Units)
                Catch ex As Exception
                    o.CAM.SelectClosestExPreserveCursor(Mode, X, Y, AtEndpointOnly)
                End Try
            End If
        Catch ex As Exception
            Selection.SelectClosest(o, Mode, X, Y, AtEndpointOnly, Units)
        End Try
    End Sub

    ''' <summary>
    ''' Points is passed through unparsed; its format is defined by the engine, not by this code.
    ''' </summary>
    Public Shared Sub SelectClosestFromMultiplePoints(o As CAMObject, Mode As String, Points As String, AtEndpointOnly As Boolean, Units As String)
        Try
            o.CAM.SelectClosestExFromMultiplePointsAndPreserveCursor(Mode, Points, AtEndpointOnly, Units)
        Catch ex As Exception
            o.CAM.SelectClosestExFromMultiplePointsAndPreserveCursor(Mode, Points, AtEndpointOnly)
        End Try
    End Sub

    Public Shared Sub SelectMultipleComponents(o As CAMObject, MultipleRefDes As String)
        o.CAM.SelectMultipleComponentByRefDes(MultipleRefDes)
    End Sub

    ''' <summary>
    ''' Always uses the "Frame" selection shape with the two corners given, retrying without units
    ''' on any exception.
    ''' </summary>
    Public Shared Sub SelectEX(o As CAMObject, Mode As String, X1 As Double, Y1 As Double, X2 As Double, Y2 As Double, Units As String)
        Try
            o.CAM.SelectExWithUnits(Mode, "Frame", X1, Y1, X2, Y2, Units)
        Catch ex As Exception
            o.CAM.SelectEx(Mode, "Frame", X1, Y1, X2, Y2)
        End Try
    End Sub

    Public Shared Sub SelectLayer(o As CAMObject, Mode As String, LayerNumber As Integer)
        o.CAM.SelectLayer(Mode, LayerNumber)
    End Sub

    Public Shared Sub SelectAll(o As CAMObject)
        o.CAM.SelectAll()
    End Sub

    Public Shared Sub SelectGlobal(o As CAMObject, Mode As String)
        o.CAM.SelectGlobalEx(Mode)
    End Sub

    ''' <summary>
    ''' Each line of the engine's centers report is read as "DCode X Y" separated by single spaces.
    ''' For "10 1.5 2.0" in inch units with Units "mm", the result is ("38.10000000", "50.80000000",
    ''' 10).
    ''' </summary>
    Public Shared Function GetXYDataOfSelectedElements(o As CAMObject, Units As String) As List(Of Tuple(Of String, String, Integer))
        Dim lst As New List(Of Tuple(Of String, String, Integer))
        Dim str As String = o.CAM.GetSelectedElementsCenters()
        If Not String.IsNullOrEmpty(str) Then
            ' Blank lines are dropped; a line with fewer than three fields, or a D code that is
            ' not an integer, throws and ends the whole call.
            For Each s As String In str.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                Dim ar As String() = s.Split(New Char() {" "c})
                Dim X As String = MeasurementUnit_ConvertValue(ar(1).Trim(), Display.Units(o), Units)
                Dim Y As String = MeasurementUnit_ConvertValue(ar(2).Trim(), Display.Units(o), Units)
                Dim DCode As Integer = Integer.Parse(ar(0).Trim())
                lst.Add(Tuple.Create(X, Y, DCode))
            Next
        End If
        Return lst
    End Function

    ''' <summary>
    ''' Only the two exact engine messages mean an empty selection; any other text, including an
    ''' empty string, counts as something selected.
    ''' </summary>
    Public Shared Function HasSomethingSelected(o As CAMObject) As Boolean
        Dim sp = o.CAM.SelectionProperties
        If (sp = "Selection contains no elements") Or (sp = "Visible part of selection contains no elements") Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Walks the engine's properties report line by line and fills only the fields whose line
    ''' prefixes it recognises, leaving the rest empty.
    ''' </summary>
    Public Shared Function ExtractPropertiesFromSelected(o As CAMObject, Units As String) As SelectionProperties
        Dim Prop As New SelectionProperties
        Dim sp = o.CAM.SelectionProperties
        If HasSomethingSelected(o) Then
            ' Splitting on a line feed alone leaves any carriage return at the end of each row;
            ' Trim removes it from the values taken.
            Dim rows As Object = sp.Split(vbLf)
            For Each row As String In rows
                ' A header such as "**Component**" splits on '*' into "", "", "Component", ..., so
                ' element two holds the type name.
                If row.StartsWith("**") Then
                    Dim p() As String = row.Split(New Char() {"*"c})
                    Prop.Type = p(2).Trim()
                Else
                    ' Right after a Component header, the first row that follows is taken as the
                    ' reference designator (text before the first comma) and is not checked for
                    ' any other prefix.
                    If (Prop.Type = "Component") And (Prop.RefDes = "") Then
                        Dim p() As String = row.Split(New Char() {","c})
                        Prop.RefDes = p(0).Trim()
                    Else
                        ' Keeps only the first word after the colon, so "D Code: 12 round" gives
                        ' "12".
                        If row.StartsWith("D Code: ") Then
                            Dim p() As String = row.Split(New Char() {":"c})
                            Prop.DCode = p(1).Trim().Split(New Char() {" "c})(0).Trim()
                        Else
                            If row.StartsWith("Center: ") Then
                                Dim p() As String = row.Split(New Char() {":"c})
                                p = p(1).Trim().Split(New Char() {" "c})
                                Prop.CenterX = MeasurementUnit_ConvertValue(p(0).Trim(), Display.Units(o), Units)
                                Prop.CenterY = MeasurementUnit_ConvertValue(p(1).Trim(), Display.Units(o), Units)
                            Else
                                If row.StartsWith("Layer: ") Then
                                    Dim p() As String = row.Split(New Char() {":"c})
                                    p = p(1).Trim().Split(New Char() {" "c})
                                    Prop.Layer = p(0).Trim()
                                End If
                                ' For "Limits: (a b) (c d)" the split on ')' gives "(a b" and " (c
                                ' d"; the second pair becomes X1/Y1 and the first becomes X2/Y2.
                                If row.StartsWith("Limits: ") Then
                                    Dim p() As String = row.Split(New Char() {":"c})
                                    p = p(1).Trim().Split(New Char() {")"c})
                                    Dim a1() As String = p(0).Trim().Replace("(", "").Trim().Replace(")", "").Split(New Char() {" "c})
                                    Dim a2() As String = p(1).Trim().Replace("(", "").Trim().Replace(")", "").Split(New Char() {" "c})
                                    Prop.X1 = MeasurementUnit_ConvertValue(a2(0).Trim(), Display.Units(o), Units)
                                    Prop.Y1 = MeasurementUnit_ConvertValue(a2(1).Trim(), Display.Units(o), Units)
                                    Prop.X2 = MeasurementUnit_ConvertValue(a1(0).Trim(), Display.Units(o), Units)
                                    Prop.Y2 = MeasurementUnit_ConvertValue(a1(1).Trim(), Display.Units(o), Units)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            ' With no Center row, the center is X2 + (X1 - X2) / 2. For X1 "10.00000000" and X2
            ' "4.00000000" that gives 7. Because of the numeric operands, '+' adds rather than
            ' concatenates.
            If (Prop.CenterX = "") And (Prop.X1 <> "") And (Prop.X2 <> "") Then
                ' Both '.' and ',' become the current separator so the implicit conversion parses
                ' the strings. The result uses current-culture default formatting, not the
                ' invariant "F8" of the other fields.
                Prop.CenterX = (Replace(Replace(Prop.X2, ".", DECIMAL_SEPARATOR), ",", DECIMAL_SEPARATOR) + (Replace(Replace(Prop.X1, ".", DECIMAL_SEPARATOR), ",", DECIMAL_SEPARATOR) - Replace(Replace(Prop.X2, ".", DECIMAL_SEPARATOR), ",", DECIMAL_SEPARATOR)) / 2).ToString()
            End If
            If (Prop.CenterY = "") And (Prop.Y1 <> "") And (Prop.Y2 <> "") Then
                Prop.CenterY = (Replace(Replace(Prop.Y2, ".", DECIMAL_SEPARATOR), ",", DECIMAL_SEPARATOR) + (Replace(Replace(Prop.Y1, ".", DECIMAL_SEPARATOR), ",", DECIMAL_SEPARATOR) - Replace(Replace(Prop.Y2, ".", DECIMAL_SEPARATOR), ",", DECIMAL_SEPARATOR)) / 2).ToString()
            End If
        End If
        Return Prop
    End Function

    ''' <summary>
    ''' Enabling and disabling differ only in the flag passed to the same engine call.
    ''' </summary>
    Public Shared Sub EnableSelectionTool(o As CAMObject)
        o.CAM.SetSelectionToolState(True)
    End Sub

    Public Shared Sub DisableSelectionTool(o As CAMObject)
        o.CAM.SetSelectionToolState(False)
    End Sub

    Public Shared Function SelectByIntersection(o As CAMObject, sourceLayer As Integer, referenceLayer As Integer, offset As Double, Units As String) As Integer
        Try
            ' The layers reach the engine with the reference layer first, and the result is the
            ' engine's integer return value unchanged.
            Return o.CAM.SelectByIntersectionWithUnits(referenceLayer, sourceLayer, 7, offset, Units)
        Catch ex As Exception
            Return o.CAM.SelectByIntersection(referenceLayer, sourceLayer, 7, offset)
        End Try
    End Function

    ''' <summary>
    ''' Builds a polygon on temporary layers above the highest loaded layer, intersects the
    ''' reference layer with it, then deletes the temporary layers and makes the reference layer
    ''' current again.
    ''' </summary>
    Public Shared Function SelectByIntersectionRegion(o As CAMObject, referenceLayer As Integer, lowerX As Double, lowerY As Double, upperX As Double, upperY As Double, Units As String) As Integer
        ' newLayer and newLayer + 1 are both new; newLayer + 1 is made current before the frame is
        ' drawn and the polygon inserted.
        Dim newLayer As Integer = Layer.GetHighestLoadedLayer(o) + 1
        Layer.SetCurrent(o, newLayer + 1)
        ' Only the two temporary layers and the reference layer stay visible during the
        ' intersection.
        Layer.MakeOnlyVisible(o, (newLayer + 1).ToString() + ", " + newLayer.ToString() + ", " + referenceLayer.ToString())
        Display.DrawFrame(o, lowerX, lowerY, upperX, upperY, Units)
        Tool.InsertPoligonOnFrame(o)
        If Display.IsFrameVisible(o) Then
            Display.SetFrameVisibility(o, False)
        End If
        Layer.OnlyCurrentLayer(o, False)

        ' Selects the reference layer and the polygon layer together before intersecting them.
        SelectLayers(o, referenceLayer.ToString() + ", " + (newLayer + 1).ToString())
        Layer.SetCurrent(o, newLayer)
        ' Passes the polygon layer as the reference layer with offset 0. The temporary layers are
        ' deleted after this call, highest number first.
        Dim IntersectionResults As Integer = SelectByIntersection(o, referenceLayer, newLayer + 1, 0, Units)
        Layer.OnlyCurrentLayer(o, True)
        Layer.Delete(o, newLayer + 1, False)
        Layer.Delete(o, newLayer, False)
        Layer.SetCurrent(o, referenceLayer)
        Return IntersectionResults
    End Function

    ''' <summary>
    ''' Returns the engine's raw centers text, in the requested units when the units-aware call
    ''' succeeds and unconverted otherwise.
    ''' </summary>
    Public Shared Function GetElementSelectedCenter(o As CAMObject, Units As String) As String
        Dim res As String = ""

        Try
            res = o.CAM.GetSelectedElementsCentersWithUnits(Units).ToString()
        Catch ex As Exception
            res = o.CAM.GetSelectedElementsCenters.ToString()
        End Try

        Return res
    End Function

    Public Shared Sub SelectOnlyCurrentDCode(o As CAMObject, flag As Boolean)
        o.CAM.OnlyCurrentDCode = flag
    End Sub

    Public Shared Sub InvertSelection(o As CAMObject)
        o.CAM.InvertSelection()
    End Sub

    ''' <summary>
    ''' Unknown unit names on either side fall through the Select Case and leave the value
    ''' unchanged. For example, "2" from "mm" to "mil" gives 2 / 0.0254 = 78.74015748.
    ''' </summary>
    Private Shared Function MeasurementUnit_ConvertValue(valueToConvert As String, strOldUnits As String, strNewUnits As String) As String
        ' Parsing happens outside the Try, so text that is not an invariant-culture number throws
        ' to the caller.
        Dim dblValue As Double = Double.Parse(valueToConvert, CultureInfo.InvariantCulture)
        Try
            Select Case strOldUnits
                Case "inch"
                    Select Case strNewUnits
                        Case "inch"
                        Case "mil"
                            dblValue *= 1000
                        Case "mm"
                            dblValue *= 25.4
                        Case "cm"
                            dblValue *= 2.54
                    End Select
                Case "mil"
                    Select Case strNewUnits
                        Case "inch"
                            dblValue /= 1000
                        Case "mil"
                        Case "mm"
                            dblValue *= 0.0254
                        Case "cm"
                            dblValue *= 0.00254
                    End Select
                Case "mm"
                    Select Case strNewUnits
                        Case "inch"
                            dblValue /= 25.4
                        Case "mil"
                            dblValue /= 0.0254
                        Case "mm"
                        Case "cm"
                            dblValue /= 10
                    End Select
                Case "cm"
                    Select Case strNewUnits
                        Case "inch"
                            dblValue /= 2.54
                        Case "mil"
                            dblValue /= 0.00254
                        Case "mm"
                            dblValue *= 10
                        Case "cm"
                    End Select
            End Select
        Catch ex As Exception

        End Try
        ' Always returns eight decimals with a '.' separator, whatever the current culture.
        Return dblValue.ToString("F8", CultureInfo.InvariantCulture)
    End Function

    Public Shared Sub SelectComponentByRef(o As CAMObject, refDes As String)
        o.CAM.SelectComponentByRef(refDes)
    End Sub

    ''' <summary>
    ''' Returns the engine's count unchanged.
    ''' </summary>
    Public Shared Function GetSelectedElementCounts(o As CAMObject) As Integer
        Return o.CAM.GetSelectionElementCounts()
    End Function
End Class
