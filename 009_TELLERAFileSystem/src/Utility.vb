Imports System.Collections.ObjectModel
Imports System.Security.Cryptography
Imports System.Text

Public Class Utility

    ''' <summary>
    ''' This is read once, when the class is first used. Later culture changes are not picked up.
    ''' </summary>
    Public Shared DECIMAL_SEPARATOR As String = System.Globalization.NumberFormatInfo.CurrentInfo.NumberDecimalSeparator

    ''' <summary>
    ''' Unit names are case-sensitive. Unknown names, or the same unit on both sides, return the
    ''' value unchanged. Example: 2 inch to mm gives 50.8.
    ''' </summary>
    Public Shared Function MeasurementUnit_ConvertValue(ByVal dblValueToConvert As Double, ByVal strOldUnits As String, ByVal strNewUnits As String) As Double
        Dim dblReturn As Double

        dblReturn = dblValueToConvert
        Try

            Select Case strOldUnits
                Case "inch"
                    Select Case strNewUnits
                        Case "mil"
                            dblReturn = dblReturn * 1000
                        Case "mm"
                            dblReturn = dblReturn * 25.4
                        Case "cm"
                            dblReturn = dblReturn * 2.54
                    End Select
                Case "mil"
                    Select Case strNewUnits
                        Case "inch"
                            dblReturn = dblReturn / 1000
                        Case "mm"
                            dblReturn = dblReturn * 0.0254
                        Case "cm"
                            dblReturn = dblReturn * 0.00254
                    End Select
                Case "mm"
                    Select Case strNewUnits
                        Case "inch"
                            dblReturn = dblReturn / 25.4
                        Case "mil"
                            dblReturn = dblReturn / 0.0254
                        Case "cm"
                            dblReturn = dblReturn / 10
                    End Select
                Case "cm"
                    Select Case strNewUnits
                        Case "inch"
                            dblReturn = dblReturn / 2.54
                        Case "mil"
                            dblReturn = dblReturn / 0.00254
                        Case "mm"
                            dblReturn = dblReturn * 10
                    End Select
            End Select
        Catch ex As Exception

        End Try
        Return dblReturn
    End Function

    ''' <summary>
    ''' Example: "R1-R3, C5" gives R1, R2, R3, C5. A part like "R5-" is kept as written. A range
    ''' that expands to nothing, or that throws, is also kept as its original text. Nothing gives an
    ''' empty array.
    ''' </summary>
    Public Shared Function GetIndividualRefDes(ByVal refDes As String) As String()
        Dim ReturnArray As New Collection(Of String)
        Dim SubString() As String
        Dim RangeStartEnd() As String

        Try
            If refDes IsNot Nothing Then
                Dim SepRange As Char = "-"c
                Dim SepList As Char = ","c

                SubString = refDes.Split(SepList)
                For Each Part As String In SubString
                    If Part.Trim.Length <> 0 Then
                        RangeStartEnd = Part.Split(SepRange)
                        If RangeStartEnd.Length = 1 Then
                            ReturnArray.Add(Part.Trim)
                        Else
                            If RangeStartEnd(1).Trim.Length = 0 Then
                                ReturnArray.Add(Part.Trim)
                            Else
                                Try
                                    Dim tmpRange() As String = GetResDesBetweenRange(RangeStartEnd(0), RangeStartEnd(1))
                                    If tmpRange.Count = 0 Then
                                        ReturnArray.Add(Part.Trim)
                                    Else
                                        For Each Piece As String In tmpRange
                                            ReturnArray.Add(Piece.Trim)
                                        Next
                                    End If
                                Catch ex As Exception
                                    ReturnArray.Add(Part.Trim)
                                End Try
                            End If
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Return ReturnArray.ToArray
    End Function

    ''' <summary>
    ''' Only the start's letter prefix is used, so "R1-C3" gives R1, R2, R3. Numbers are rebuilt
    ''' without leading zeros, so "R01-R03" gives R1, R2, R3. When min is greater than max, the
    ''' result is empty.
    ''' </summary>
    Private Shared Function GetResDesBetweenRange(ByVal minRange As String, ByVal maxRange As String) As String()
        Dim ReturnArray As New Collection(Of String)
        Dim minNum As Integer
        Dim maxNum As Integer
        Dim TextPart As String
        Try
            minNum = GetNumericPartOfRefDes(minRange)
            maxNum = GetNumericPartOfRefDes(maxRange)
            TextPart = GetTextPartOfRefDes(minRange)
            For CurNum As Integer = minNum To maxNum
                ReturnArray.Add(TextPart + CurNum.ToString)
            Next
        Catch ex As Exception

        End Try

        Return ReturnArray.ToArray
    End Function

    ''' <summary>
    ''' This converts everything from the first digit onward. "R12" gives 12, while "R1A", text with
    ''' no digit, or Nothing gives 0.
    ''' </summary>
    Private Shared Function GetNumericPartOfRefDes(ByVal range As String) As Integer
        Dim ReturnValue As Integer = 0
        Dim PossibleNum() As Char

        Try
            PossibleNum = range.ToCharArray
            For CurIndex As Integer = 0 To PossibleNum.GetUpperBound(0)
                If Char.IsNumber(PossibleNum(CurIndex)) Then
                    Try
                        ReturnValue = CType(range.Substring(CurIndex), Integer)
                        Exit For
                    Catch ex As Exception
                        Exit For
                    End Try
                End If
            Next
        Catch ex As Exception

        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns "" when the text has no digit, or when the first character is a digit.
    ''' </summary>
    Private Shared Function GetTextPartOfRefDes(ByVal range As String) As String
        Dim ReturnString As String = ""
        Dim PossibleLetter() As Char
        Try
            PossibleLetter = range.ToCharArray
            For CurIndex As Integer = 0 To PossibleLetter.GetUpperBound(0)
                If Char.IsNumber(PossibleLetter(CurIndex)) Then
                    ReturnString = range.Substring(0, CurIndex)
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
        Return ReturnString
    End Function

    ''' <summary>
    ''' Keeps the leading run of digits, '.' and ','. Example: "12.5mm" gives "12.5". Text made only
    ''' of such characters is returned whole.
    ''' </summary>
    Friend Shared Function GetDecimalPartOfText(ByVal text As String) As String
        Dim ReturnString As String = text
        Dim CharArray() As Char
        Try
            CharArray = text.ToCharArray
            For Curindex As Integer = 0 To CharArray.GetUpperBound(0)
                If Not (Char.IsNumber(CharArray(Curindex)) Or CharArray(Curindex) = "." Or CharArray(Curindex) = ",") Then
                    Try
                        ReturnString = text.Substring(0, Curindex)
                        Exit For
                    Catch ex As Exception
                        Exit For
                    End Try
                End If
            Next
        Catch ex As Exception

        End Try
        Return ReturnString
    End Function

    Public Shared Function ConvertString2Double(ByVal value As String) As Double
        ' Both '.' and ',' become the current separator, so the text may contain at most one of
        ' them. "1,234.5" ends up with two separators and CDbl throws.
        Return CDbl(Replace(Replace(value, ".", DECIMAL_SEPARATOR, , , CompareMethod.Binary), ",", DECIMAL_SEPARATOR, , , CompareMethod.Binary))
    End Function

    Public Shared Function ConvertString2Decimal(ByVal value As String, ByVal decimals As Integer) As Decimal
        ' Math.Round on a Double uses midpoint-to-even rounding. Decimals outside 0..15 throw.
        Return CType(Math.Round(ConvertString2Double(value), decimals), Decimal)
    End Function

    Public Shared Function ConvertDouble2String(ByVal value As Double, ByVal decimals As Integer) As String
        ' The invariant culture always writes '.', which ConvertString2Double accepts back.
        ' Example: 2.345 with 2 decimals gives "2.35" or "2.34", depending on the double's exact
        ' binary value.
        Return value.ToString("F" + decimals.ToString, System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Shared Function List2Collection(Of T)(ByVal l As List(Of T)) As Collection(Of T)
        Dim ReturnCollection As New Collection(Of T)

        For Each Element As T In l
            ReturnCollection.Add(Element)
        Next

        Return ReturnCollection
    End Function

    Public Shared Function ComputeSha256Hash(ByVal rawData As String) As String

        Using sha256Hash As SHA256 = SHA256.Create()
            ' The result is 64 uppercase hex characters of the UTF-8 bytes, so equal text always
            ' gives an equal hash.
            Dim bytes As Byte() = sha256Hash.ComputeHash(System.Text.Encoding.UTF8.GetBytes(rawData))
            Dim builder As New StringBuilder()

            For Each b In bytes
                builder.Append(b.ToString("X2"))
            Next b

            Return builder.ToString()
        End Using
    End Function
    ' Funcion que se encarga de formatear las referencias a los pads que llegan como raw text desde el campo Locaciones del centro, 
    Public Shared Function ParseCenterElementLocation(ByVal text As String) As List(Of PCBElementLocation)
        ' Lista de locaciones que se va a retornar
        Dim rawLocationList As New List(Of PCBElementLocation)
        ' Lineas de Raw text que se espera como entrada.
        Dim lines() As String = text.Split(New String() {vbCr, vbLf}, System.StringSplitOptions.RemoveEmptyEntries)
        ' Se recorre cada linea para formatear valores
        For Each line As String In lines
            ' Columns must be separated by exactly one space. Repeated spaces create empty entries
            ' that shift the layer, X and Y columns. Columns after the third are ignored.
            Dim spacelines() As String = line.Trim.Split(" "c)
            ' Se espera una lista de 3 columnas, la capa, la coordenada X y la coordenada Y
            If spacelines.Length >= 3 Then
                ' Parse errors are not caught, so one bad line aborts the whole call. X and Y are
                ' rounded to four decimals and stored as invariant strings. The layer uses
                ' Integer.Parse with the current culture.
                Dim padLocation As New PCBElementLocation()
                padLocation.X = Math.Round(Decimal.Parse(spacelines(1), Globalization.CultureInfo.InvariantCulture), 4).ToString(Globalization.CultureInfo.InvariantCulture)
                padLocation.Y = Math.Round(Decimal.Parse(spacelines(2), Globalization.CultureInfo.InvariantCulture), 4).ToString(Globalization.CultureInfo.InvariantCulture)
                ' Capa
                padLocation.LayerNumber = Integer.Parse(spacelines(0))
                rawLocationList.Add(padLocation)
            End If
        Next
        Return rawLocationList
    End Function
    ''' <summary>
    ''' Da un a tupla con informacion de X e Y para ser usada como referencia de la posicion de cada pad para luego detectar repetidos,
    ''' Se verifica que implese cualquier conflicto entre pads.
    ''' </summary>
    ''' <param name="selected"></param>
    ''' <param name="smartComponents"></param>
    ''' <returns></returns>
    Public Shared Function FindPadConflicts(selected As List(Of PCBElementLocation), smartComponents As Dictionary(Of String, SmartComponent)) As List(Of PadMatchResult)
        ' Diccionario que pasara la clave de la ubicacion del pad que se va a revisar.
        Dim globalPadMap As New Dictionary(Of String, List(Of Tuple(Of PCBElement, SmartComponent)))()

        ' 1) Cargamos los pads de todos los componentes y los agrupamos por clave "X|Y"
        For Each sc In smartComponents.Values
            For Each padGroup In sc.Pads
                For Each pad In padGroup
                    ' Se obtiene la clave de cada pad mirando sus coordenadas
                    Dim key As String = pad.d_centerX.ToString("F8", Globalization.CultureInfo.InvariantCulture) & "|" & pad.d_centerY.ToString("F8", Globalization.CultureInfo.InvariantCulture)
                    ' Keys use eight fixed decimals in the invariant culture, so selection and
                    ' component pads produce identical text for equal values. Example: 1.5, 2
                    ' gives "1.50000000|2.00000000". Values that agree to eight decimals share a
                    ' key.
                    If Not globalPadMap.ContainsKey(key) Then
                        globalPadMap(key) = New List(Of Tuple(Of PCBElement, SmartComponent))()
                    End If
                    ' Agrupamos cada pad con su componente
                    globalPadMap(key).Add(Tuple.Create(pad, sc))
                Next
            Next
        Next

        ' 2) Para cada selección (ApprovedFemaleConnectorPad),
        '    hacemos la misma construcción de 'key' y buscamos en el diccionario
        Dim result As New List(Of PadMatchResult)()

        For Each selPad In selected
            ' This key must be built exactly like the component pad key, or equal positions will
            ' never match.
            Dim key As String = selPad.D_LocationX.ToString("F8", Globalization.CultureInfo.InvariantCulture) & _
                                "|" & _
                                selPad.D_LocationY.ToString("F8", Globalization.CultureInfo.InvariantCulture)

            If globalPadMap.ContainsKey(key) Then
                ' Si existe uno o varios pads con esa misma posición, armamos tuplas
                For Each tupleItem In globalPadMap(key)
                    ' One result is added for every component pad at this position. A selected pad
                    ' shared by three pads yields three results, and a selected pad with no match
                    ' yields none.
                    result.Add(New PadMatchResult(selPad, tupleItem.Item1, tupleItem.Item2))
                Next
            End If
        Next

        Return result
    End Function

    Public Shared Function FindBestMatch(sc As SmartComponent, c As SmartComponent, pad As PCBElementLocation, padWidth As Double, padLenght As Double) As SmartComponent
        Dim sc_box = GetComponentBoundingBox(sc)
        Dim c_box = GetComponentBoundingBox(c)
        ' Absolute values let negative pad sizes produce the same box as positive ones.
        Dim pad_box = GetPadBoundingBox(pad, Math.Abs(padWidth), Math.Abs(padLenght))

        ' Área total del pad (por si prefieres usar ratios en lugar de un área absoluta).
        Dim padArea = BoundingBoxArea(pad_box)

        ' Intersección con cada componente
        Dim intersectionSC = IntersectionArea(sc_box, pad_box)
        Dim intersectionC = IntersectionArea(c_box, pad_box)

        ' (Opcional) Definir umbral si queremos ver qué fracción del pad debe estar dentro
        Dim overlapThreshold As Double = 0.001

        ' (Opcional) Revisar si la intersección cubre el 100% del pad (o casi).
        '   - Si intersección = areaPad, todo el pad está dentro (o empatado en borde).
        Dim scContainsAllPad As Boolean = Math.Abs(intersectionSC - padArea) < overlapThreshold
        ' The threshold is an absolute area in the boxes' units, not a fraction of the pad.
        ' Example: a 1 x 0.5 pad has area 0.5, and it counts as contained when the overlap is
        ' within 0.001 of that.
        Dim cContainsAllPad As Boolean = Math.Abs(intersectionC - padArea) < overlapThreshold

        ' Si luego se encuentra un empate se desempatará por la distancia al centro del pad y el componente.
        Dim distSC As Double = CenterDistance(sc, pad)
        Dim distC As Double = CenterDistance(c, pad)

        ' Distance to the component centre decides first. Containment and overlap are only
        ' consulted when the two distances are exactly equal as doubles.
        If distSC < distC Then
            Return sc
        ElseIf distC < distSC Then
            Return c
        Else
            ' Empate en distancia a centro -> desempata por overlap absoluto o bounding box completo
            If scContainsAllPad AndAlso Not cContainsAllPad Then
                Return sc
            ElseIf cContainsAllPad AndAlso Not scContainsAllPad Then
                Return c
            Else
                ' Si también ambos contienen todo el pad o ninguno lo contiene
                If intersectionSC > intersectionC Then
                    Return sc
                ElseIf intersectionC > intersectionSC Then
                    Return c
                Else
                    ' A full tie returns Nothing, so callers must handle having no winner.
                    Return Nothing
                End If
            End If
        End If

    End Function
    ' ========================================================================================
    ' |                             FUNCIONES AUXILIARES DE GEOMETRIA                         |
    ' ========================================================================================

    ''' <summary>
    ''' Calculamos el bounding box del componente en formato
    ''' (minX, minY, maxX, maxY) asumiendo que
    ''' el centro en sc.FirstLocation es (Cx, Cy),
    ''' Ancho = B.Width (mm), Largo = B.Lenght (mm).
    ''' </summary>
    Public Shared Function GetComponentBoundingBox(comp As SmartComponent) As Tuple(Of Double, Double, Double, Double)
        ' Centro del componente:
        Dim cx = Convert.ToDouble(comp.FirstLocation.Decimal_X)
        Dim cy = Convert.ToDouble(comp.FirstLocation.Decimal_Y)

        Dim compW As Double = 0.0
        Dim compL As Double = 0.0
        ' If Width or Lenght does not parse, the size stays 0. The box then shrinks to the centre
        ' point and its intersection area is always 0.
        Double.TryParse(comp.BomElement.Width, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, compW)
        Double.TryParse(comp.BomElement.Lenght, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, compL)

        ' Semi-dimensiones:
        Dim halfW = compW / 2.0
        Dim halfL = compL / 2.0

        ' BoundingBox #1 (en mm):
        Return Tuple.Create(cx - halfW, cy - halfL, cx + halfW, cy + halfL)
    End Function

    ''' <summary>
    ''' Calculamos el bounding box del PAD en formato (minX, minY, maxX, maxY)
    ''' en mm, asumiendo que su (X, Y) = Decimal_X, Decimal_Y
    ''' y su largo/ancho = padW, padL (en mm).
    ''' </summary>
    Public Shared Function GetPadBoundingBox(padLoc As PCBElementLocation, padW As Double, padL As Double) As Tuple(Of Double, Double, Double, Double)
        Dim px = Convert.ToDouble(padLoc.Decimal_X)
        Dim py = Convert.ToDouble(padLoc.Decimal_Y)

        Dim halfW = padW / 2.0
        Dim halfL = padL / 2.0

        Return Tuple.Create(px - halfW, py - halfL, px + halfW, py + halfL)
    End Function

    ''' <summary>
    ''' Retorna el área de intersección entre dos bounding boxes "BB" = (minX, minY, maxX, maxY).
    ''' Si no intersectan, retorna 0.
    ''' </summary>
    Public Shared Function IntersectionArea(bb1 As Tuple(Of Double, Double, Double, Double), bb2 As Tuple(Of Double, Double, Double, Double)) As Double
        Dim xA = Math.Max(bb1.Item1, bb2.Item1)
        Dim yA = Math.Max(bb1.Item2, bb2.Item2)
        Dim xB = Math.Min(bb1.Item3, bb2.Item3)
        Dim yB = Math.Min(bb1.Item4, bb2.Item4)

        ' Strict comparisons mean boxes that only touch at an edge or corner give 0.
        If xB > xA AndAlso yB > yA Then
            Return (xB - xA) * (yB - yA)
        Else
            Return 0.0
        End If
    End Function

    ''' <summary>
    ''' Calcula el área de un bounding box (minX, minY, maxX, maxY).
    ''' </summary>
    Public Shared Function BoundingBoxArea(bb As Tuple(Of Double, Double, Double, Double)) As Double
        ' Abs keeps the area positive even if min and max are swapped.
        Return Math.Abs((bb.Item3 - bb.Item1) * (bb.Item4 - bb.Item2))
    End Function

    ''' <summary>
    ''' Distancia euclídea entre el centro de un componente y el centro de la pad.
    ''' </summary>
    Public Shared Function CenterDistance(comp As SmartComponent, padLoc As PCBElementLocation) As Double
        Dim cx = Convert.ToDouble(comp.FirstLocation.Decimal_X)
        Dim cy = Convert.ToDouble(comp.FirstLocation.Decimal_Y)
        Dim px = Convert.ToDouble(padLoc.Decimal_X)
        Dim py = Convert.ToDouble(padLoc.Decimal_Y)

        ' This is the straight-line distance between FirstLocation and the pad position. It
        ' ignores both sizes.
        Return Math.Sqrt((cx - px) ^ 2 + (cy - py) ^ 2)
    End Function

#Region "Remover los falsos positivos despues de seleccionar el conector correcto"

    ''' <summary>
    ''' IMPORTANTE SE ESPERA UCC y Side ya hayan sido correctamente sanados en le punto X|Y si no se hace se podria remover Pads de forma no deseada.
    ''' </summary>
    ''' <param name="smartComponents"></param>
    ''' <param name="pad"></param>
    ''' <returns></returns>
    Public Shared Function RemovePadConflictsByIndex(smartComponents As Dictionary(Of String, SmartComponent), pad As PCBElement) As List(Of SmartComponent)
        Dim changedComponents As New List(Of SmartComponent)
        ' Compararemos por ubicacion del pad y por PadIndex
        If smartComponents Is Nothing OrElse smartComponents.Count = 0 OrElse pad Is Nothing Then Return changedComponents

        For Each kvp In smartComponents
            Dim sc = kvp.Value
            If sc Is Nothing OrElse sc.Pads Is Nothing OrElse sc.Pads.Count = 0 Then Continue For

            ' 1) Buscamos, dentro de sc, en cual de los grupos de Pads (cada grupo = todas las capas de un pin)
            Dim indiceBueno = -1
            ' Only the first matching index is used. The search stops at the first group that has
            ' the pad, so a second match at another index in the same component stays in place.
            For Each padGroup In sc.Pads
                If padGroup Is Nothing OrElse padGroup.Count = 0 Then
                    Continue For
                End If

                For i = 0 To padGroup.Count - 1
                    If AreSamePadLocation(padGroup(i), pad) Then
                        indiceBueno = i
                        Exit For
                    End If
                Next
                ' After a match, other groups are not searched, because the index applies to every
                ' group.
                If indiceBueno <> -1 Then Exit For
            Next

            ' Si no encontramos nada en este SC, continuar con el siguiente
            If indiceBueno = -1 Then
                Continue For
            End If

            ' 2) Eliminar TODOS los que estén en la misma posición (mismo índice) en cada sublista
            Dim changed = False
            For Each padGroup In sc.Pads
                ' Pad groups are treated as index-aligned: the element at one index in every group
                ' is the same pin. Removing that index from each group keeps them aligned. A group
                ' too short to hold the index is skipped rather than failing.
                If padGroup Is Nothing OrElse padGroup.Count = 0 OrElse indiceBueno >= padGroup.Count Then Continue For

                ' Borrar el elemento en la posición indiceBueno
                padGroup.RemoveAt(indiceBueno)
                ' The component is reported as changed only if at least one group actually lost an
                ' element.
                changed = True

            Next

            If changed Then
                changedComponents.Add(sc)
            End If
        Next

        Return changedComponents
    End Function

    ''' <summary>
    ''' Coordinates are compared as exact ordinal strings, not as numbers. "1.0" and "1.00" count as
    ''' different locations, so both sides must be formatted the same way. Nothing on either side
    ''' gives False.
    ''' </summary>
    Public Shared Function AreSamePadLocation(a As PCBElement, b As PCBElement) As Boolean
        ' Si alguno de ellos es nothing, no pueden obeder al mismo package
        If a Is Nothing OrElse b Is Nothing Then
            Return False
        End If

        ' Comparación estricta de las coordeadas
        Return String.Equals(a.centerX, b.centerX, StringComparison.Ordinal) AndAlso
                String.Equals(a.centerY, b.centerY, StringComparison.Ordinal) AndAlso
                a.layer = b.layer
    End Function

#End Region
End Class
