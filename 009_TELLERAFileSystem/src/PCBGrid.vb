' Finds a repeated board layout in a set of element coordinates, and estimates the shift between
' placement data and measured points. AnalyzeGridAuto gets the cell spacing and grid limits from
' GridOffsetDetector and GridLimitFinder. It fingerprints each grid cell by the relative positions
' of its points and keeps the largest rectangle of cells that share the most frequent fingerprint.
' When that rectangle covers too few points, it falls back to one whole-board cell.
' CalibratePnPLocations builds distance-and-angle pairs from the points and from the placement
' list, matches them, and returns the offset with the most votes. Both functions are shared and
' keep no state between calls.
Imports System.Globalization

Public Class PCBGrid
    ''' <summary>
    ''' Αναλυτής πλέγματος με προσαρμοστική ανίχνευση offset.
    ''' Αναλύει τις συντεταγμένες σε ορθογώνιο πλέγμα χωρίς σταθερό grid size.
    ''' </summary>
    Public Shared Function AnalyzeGridAuto(ByVal points As List(Of PCBElementLocation), Optional ByVal tolerance As Decimal = 0) _
                           As PCBGridAnalysisResult
        ' Null or empty input yields Nothing rather than an empty result, so callers must check
        ' for Nothing; every later exit that cannot form a grid does the same.
        If points Is Nothing OrElse points.Count = 0 Then Return Nothing

        ' The helpers receive the points ordered by Y then X; each cell re-sorts its own points by
        ' X then Y, so cell fingerprints do not depend on this order.
        Dim sorted = points.OrderBy(Function(p) p.Decimal_Y).ThenBy(Function(p) p.Decimal_X).ToList()

        Dim offsetInfo = GridOffsetDetector.DetectOffsets(sorted, tolerance)
        Dim offsetX = offsetInfo.OffsetX
        Dim offsetY = offsetInfo.OffsetY

        ' A zero spacing would divide by zero in the column and row counts, so it ends the
        ' analysis.
        If offsetX = 0 OrElse offsetY = 0 Then Return Nothing
        Dim yLimits = GridLimitFinder.GetYLimits(sorted, offsetX, tolerance)
        Dim xLimits = GridLimitFinder.GetXLimits(sorted, offsetY, tolerance)

        ' Each limit pair is read as (0) = minimum and (1) = maximum, both inclusive; points
        ' outside either range take no part in the cell scan.
        If yLimits Is Nothing OrElse xLimits Is Nothing Then Return Nothing
        Dim filtered = sorted.Where(Function(p) p.Decimal_X >= xLimits(0) AndAlso p.Decimal_X <= xLimits(1) AndAlso p.Decimal_Y >= yLimits(0) AndAlso p.Decimal_Y <= yLimits(1)).ToList()

        ' Cells are counted from the lower limit in whole spacing steps, and both ends are
        ' included: limits 0 to 20 with spacing 5 give Floor(4) + 1 = 5 columns, and 0 to 22 also
        ' gives 5 because the remainder is dropped.
        Dim cols = Convert.ToInt32(Math.Floor((xLimits(1) - xLimits(0)) / offsetX) + 1)
        Dim rows = Convert.ToInt32(Math.Floor((yLimits(1) - yLimits(0)) / offsetY) + 1)

        ' Δημιουργία λεξικού για ομαδοποίηση πανομοιότυπων κελιών
        Dim patternGroups As New Dictionary(Of String, List(Of CellPatternInfo))
        ' Holds each cell's fingerprint, or an empty string for a cell without points, so the
        ' rectangle search can compare cells by plain string equality.
        Dim cellMatrix(rows - 1, cols - 1) As String

        ' Συλλογή, αποθήκευση και ομαδοποίηση κελιών
        For r As Integer = 0 To rows - 1
            For c As Integer = 0 To cols - 1
                ' This value is the cell's low corner, not its middle: the cell window extends one
                ' full spacing upward from it.
                Dim centerX = xLimits(0) + (c * offsetX)
                Dim centerY = yLimits(0) + (r * offsetY)

                ' The window is half-open and shifted down by the tolerance, so a point on a
                ' shared edge falls in exactly one cell; with tolerance 0 and spacing 5, the cell
                ' at 10 takes X in [10, 15).
                Dim cellPoints = filtered.Where(Function(p) p.Decimal_X >= (centerX - tolerance) AndAlso
                                                                p.Decimal_X < (centerX + offsetX - tolerance) AndAlso
                                                                p.Decimal_Y >= (centerY - tolerance) AndAlso
                                                                p.Decimal_Y < (centerY + offsetY - tolerance)) _
                                          .OrderBy(Function(p) p.Decimal_X) _
                                          .ThenBy(Function(p) p.Decimal_Y) _
                                          .ToList()

                Dim patternKey = ""
                If cellPoints.Count > 0 Then
                    ' The key lists each point's offset from the cell corner at four decimals, in
                    ' X then Y order, so two cells share a key only when their layouts match point
                    ' for point after rounding.
                    patternKey = String.Join(";", cellPoints.Select(Function(q) $"{q.Decimal_X - centerX:F4}|{q.Decimal_Y - centerY:F4}"))
                    If Not patternGroups.ContainsKey(patternKey) Then
                        patternGroups(patternKey) = New List(Of CellPatternInfo)()
                    End If

                    Dim cell As New CellPatternInfo With {.Row = r, .Col = c, .Points = cellPoints}
                    patternGroups(patternKey).Add(cell)
                End If

                ' Empty cells store the empty string, which never equals a non-empty dominant key,
                ' so any rectangle that contains one is rejected.
                cellMatrix(r, c) = patternKey
            Next
        Next

        ' Εύρεση του μεγαλύτερου ορθογωνίου που αποτελείται από τα πολυπληθέστερα κελιά
        If patternGroups.Count = 0 Then
            Return Nothing
        End If

        ' The dominant layout is the one found in the most cells; patternGroups is non-empty at
        ' this point, so First cannot fail.
        Dim dominantKey = patternGroups.OrderByDescending(Function(kv) kv.Value.Count).First().Key
        Dim bestMinRow As Integer = -1, bestMinCol As Integer = -1, bestMaxRow As Integer = -1, bestMaxCol As Integer = -1
        Dim maxArea As Integer = 0

        ' Brute-force search over every pair of top-left and bottom-right corners, with each
        ' candidate checked cell by cell, so the cost grows with rows squared times columns
        ' squared times the rectangle area.
        For r1 As Integer = 0 To rows - 1
            For c1 As Integer = 0 To cols - 1
                For r2 As Integer = r1 To rows - 1
                    For c2 As Integer = c1 To cols - 1
                        Dim isRect As Boolean = True
                        For r_chk As Integer = r1 To r2
                            For c_chk As Integer = c1 To c2
                                If cellMatrix(r_chk, c_chk) <> dominantKey Then
                                    isRect = False
                                    Exit For
                                End If
                            Next
                            If Not isRect Then Exit For
                        Next

                        If isRect Then
                            Dim currentArea = (r2 - r1 + 1) * (c2 - c1 + 1)
                            ' Strictly greater keeps the first rectangle found at a given area,
                            ' which is the one with the smallest top row and then the smallest
                            ' left column.
                            If currentArea > maxArea Then
                                maxArea = currentArea
                                bestMinRow = r1 : bestMinCol = c1 : bestMaxRow = r2 : bestMaxCol = c2
                            End If
                        End If
                    Next
                Next
            Next
        Next

        If maxArea = 0 Then
            Return Nothing
        End If

        ' --- ΔΗΜΙΟΥΡΓΙΑ ΟΜΑΔΑΣ ΚΑΙ ΕΛΕΓΧΟΣ "ΜΟΝΑΔΙΚΟΥ ΜΕΛΟΥΣ" ---
        Dim masterCellList As New List(Of CellPatternInfo)
        ' Every position in the chosen rectangle holds the dominant key, so this collects one
        ' CellPatternInfo per rectangle cell, in row-major order.
        For r As Integer = bestMinRow To bestMaxRow
            For c As Integer = bestMinCol To bestMaxCol
                Dim currentPatternKey = cellMatrix(r, c)
                If currentPatternKey = dominantKey Then
                    ' Βρες το κελί αυτής της θέσης με αυτό το pattern
                    Dim sampleCell = patternGroups(currentPatternKey).FirstOrDefault(Function(x) x.Row = r AndAlso x.Col = c)
                    If sampleCell IsNot Nothing Then
                        masterCellList.Add(sampleCell)
                    End If
                End If
            Next
        Next

        ' --- ΕΛΕΓΧΟΣ ΔΙΑΣΤΑΣΕΩΝ ---
        Dim finalRows = bestMaxRow - bestMinRow + 1
        Dim finalCols = bestMaxCol - bestMinCol + 1

        If masterCellList.Count = 0 OrElse finalRows = 0 OrElse finalCols = 0 Then
            Return Nothing
        End If

        ' --- ΚΡΙΤΗΡΙΟ ΑΠΟΦΑΣΗΣ ΑΝ ΑΥΤΟ ΕΙΝΑΙ ΒΑΘΜΙΩΤΟ PCB ---
        Dim distinctPointCount = masterCellList.SelectMany(Function(cell) cell.Points).Distinct().Count()
        Dim originalPointCount = points.Count
        Dim coverageRatio As Double = 0.4 'Καθορισμός ελαχίστου ποσοστού ανίχνευσης
        Dim minimumRepetitionForArray As Integer = 3 'Καθορισμός ελαχίστου αριθμό επαναλήψεων για να οριστεί ως βαθμιωτή / PCB panel

        ' In VB, / on integers yields a Double, so the ratio stays fractional: 30 grid points out
        ' of 100 give 0.3, which is below 0.4, and the input is returned as a single board.
        If distinctPointCount < minimumRepetitionForArray OrElse (distinctPointCount / originalPointCount) < coverageRatio Then
            ' The fallback cell spans the bounding box of all input points and keeps every point;
            ' zero offsets mark that no repetition was accepted.
            Dim singleCellArea = New SinglePCBArea() With {
                .BoundingBox = New FloatRectangle With {
                    .X = points.Min(Function(p) p.Decimal_X),
                    .Y = points.Min(Function(p) p.Decimal_Y),
                    .Width = points.Max(Function(p) p.Decimal_X) - points.Min(Function(p) p.Decimal_X),
                    .Height = points.Max(Function(p) p.Decimal_Y) - points.Min(Function(p) p.Decimal_Y)
                },
                .Centers = points,
                .Row = 0,
                .Col = 0
            }
            Dim singleCells(0, 0) As SinglePCBArea
            singleCells(0, 0) = singleCellArea

            Return New PCBGridAnalysisResult() With {
                .BoundingBox = singleCellArea.BoundingBox,
                .Rows = 1,
                .Cols = 1,
                .Cells = singleCells,
                .MasterCell = singleCellArea,
                .OffsetX = 0,
                .OffsetY = 0
            }
        End If
        ' Cells are indexed relative to the rectangle's top-left cell, while their boxes are
        ' placed using absolute grid indices measured from the lower limits.
        Dim finalCells(finalRows - 1, finalCols - 1) As SinglePCBArea
        For Each cell In masterCellList
            Dim relativeRow = cell.Row - bestMinRow
            Dim relativeCol = cell.Col - bestMinCol
            Dim cellPoints = cell.Points
            Dim boundingBox = New FloatRectangle With {
                .X = xLimits(0) + (cell.Col * offsetX),
                .Y = yLimits(0) + (cell.Row * offsetY),
                .Width = offsetX,
                .Height = offsetY
            }
            ' Every slot gets filled, because masterCellList holds a cell for every rectangle
            ' position.
            finalCells(relativeRow, relativeCol) = New SinglePCBArea() With {
                .BoundingBox = boundingBox,
                .Centers = cellPoints,
                .Row = relativeRow,
                .Col = relativeCol
            }
        Next

        ' Example: with limits starting at 0, spacings 5 by 4, and a rectangle starting at row 1,
        ' column 2 that is 3 rows by 2 columns, the box is X 10, Y 4, width 10, height 12.
        Dim totalBoundingBox = New FloatRectangle With {
            .X = xLimits(0) + (bestMinCol * offsetX),
            .Y = yLimits(0) + (bestMinRow * offsetY),
            .Width = finalCols * offsetX,
            .Height = finalRows * offsetY
        }

        ' MasterCell is the rectangle's first row and column, which is the repeat with the lowest
        ' Y and then the lowest X.
        Return New PCBGridAnalysisResult() With {
            .BoundingBox = totalBoundingBox,
            .Rows = finalRows,
            .Cols = finalCols,
            .Cells = finalCells,
            .MasterCell = finalCells(0, 0),
            .OffsetX = Convert.ToDouble(offsetX),
            .OffsetY = Convert.ToDouble(offsetY)
        }
    End Function

    ''' <summary>
    ''' distMin and distMax bound which pairs are formed at all; matchDistTol and matchAngleTol (in
    ''' degrees) decide when a placement pair and a point-derived pair count as the same shape.
    ''' </summary>
    Public Shared Function CalibratePnPLocations(ByVal points As List(Of PCBElementLocation), ByVal pnpList As List(Of PnPData),
                                                  Optional ByVal distMin As Decimal = 0.5D, Optional ByVal distMax As Decimal = 10D,
                                                  Optional ByVal matchDistTol As Decimal = 0.08D, Optional ByVal matchAngleTol As Decimal = 6D) As MatchResult
        ' Έλεγχοι και προετοιμασία
        If points Is Nothing OrElse pnpList Is Nothing OrElse points.Count < 2 OrElse pnpList.Count < 2 Then Return Nothing

        ' ====================================================================
        ' --- ΛΟΓΙΚΗ ΕΛΕΓΧΟΥ ΠΕΡΙΣΤΡΟΦΗΣ ---
        ' ====================================================================
        Dim orientationCounts As New Dictionary(Of Integer, Integer)
        Dim allowedOrientations = New Integer() {0, 90, 180, 270}
        For Each pnp In pnpList
            ' CInt rounds to the nearest whole degree and Mod keeps the sign, so 450 counts as 90
            ' and 89.6 as 90, while -90 stays -90 and is not counted.
            Dim orientation = CInt(pnp.D_Orientation) Mod 360
            If allowedOrientations.Contains(orientation) Then
                If Not orientationCounts.ContainsKey(orientation) Then orientationCounts(orientation) = 0
                orientationCounts(orientation) += 1
            End If
        Next

        Dim totalPnpCount = pnpList.Count
        Dim countOfMainOrientations = orientationCounts.Values.Sum() ' Απλό sum, χωρίς .Where

        ' The ratio uses the rounded orientations: 8 right-angle parts out of 10 give 0.8, which
        ' passes the 0.75 threshold.
        Dim isPrimaryMethodViable = (countOfMainOrientations / totalPnpCount) >= 0.75

        Dim preferredAnglesDeg = New List(Of Integer) From {0, 90, 180, 270}

        ' --- ΦΙΛΤΡΑΡΙΣΜΑ PnP ΛΙΣΤΑΣ (ΜΕ ΟΛΙΚΗ ΠΡΟΣΤΑΣΙΑ) ---
        Dim filteredPnpForComponents As New List(Of PnPData)
        If isPrimaryMethodViable Then
            ' This filter compares the raw orientation for exact equality, so parts counted above
            ' only through rounding or wrapping, such as 89.6 or 450, are left out here.
            filteredPnpForComponents.AddRange(pnpList.Where(Function(x) x.D_Orientation = 0.0# Or
                                                                    x.D_Orientation = 90.0# Or
                                                                    x.D_Orientation = 180.0# Or
                                                                    x.D_Orientation = 270.0#).ToList())
        Else
            ' Αν δεν είμαστε βέβαιοι για τις περιστροφές, σκανάρουμε ΟΛΑ τα εξαρτήματα
            filteredPnpForComponents.AddRange(pnpList)
        End If


        ' ====================================================================
        ' --- ΥΠΟΛΟΓΙΣΜΟΣ ΖΕΥΓΩΝ (ΚΑΛΟΥΠΙΑ & ΕΞΑΡΤΗΜΑΤΑ) ---
        ' ====================================================================

        ' *** ΑΝΑΚΑΛΥΨΗ ΚΑΛΟΥΠΙΩΝ (Πάντα εκτελείται για να βρεθεί το αρχικό offset) ***
        Dim padPairs As New List(Of PadPair)
        ' Each unordered point pair is examined once, so this loop is quadratic in the number of
        ' points.
        For i = 0 To points.Count - 2
            For j = i + 1 To points.Count - 1
                Dim dx_p = points(j).Decimal_X - points(i).Decimal_X
                Dim dy_p = points(j).Decimal_Y - points(i).Decimal_Y
                Dim dist_p = CDec(Math.Sqrt(CDbl(dx_p * dx_p + dy_p * dy_p)))

                If dist_p >= distMin AndAlso dist_p <= distMax Then
                    Dim check = True
                    ' The angle loop tests the same condition for every listed angle, so a pair is
                    ' kept when its two points share exactly the same Y or exactly the same X,
                    ' with no tolerance.
                    If isPrimaryMethodViable Then
                        check = False
                        For Each angle In preferredAnglesDeg
                            If (angle = 0 Or angle = 180 Or angle = 90 Or angle = 270) Then
                                If points(i).Decimal_Y = points(j).Decimal_Y Then
                                    check = True
                                    Exit For
                                End If
                                If points(i).Decimal_X = points(j).Decimal_X Then
                                    check = True
                                    Exit For
                                End If
                            End If
                        Next
                        ' Continue For moves on to the next j, dropping a pair that is not
                        ' axis-aligned.
                        If check = False Then Continue For
                    End If

                    Dim midX_p = (points(i).Decimal_X + points(j).Decimal_X) / 2D
                    Dim midY_p = (points(i).Decimal_Y + points(j).Decimal_Y) / 2D
                    ' Atan2 gives the direction from point i to point j in (-180, 180] degrees;
                    ' rounding to eight places keeps later comparisons stable.
                    Dim angleRad_p = Math.Atan2(CDbl(dy_p), CDbl(dx_p))
                    Dim angleDeg_p = CDec(Math.Round(angleRad_p * 180.0 / Math.PI, 8))
                    padPairs.Add(New PadPair(midX_p, midY_p, dist_p, angleDeg_p, points(i).Decimal_X, points(i).Decimal_Y, i, j))
                End If
            Next
        Next

        ' *** ΥΠΟΛΟΓΙΣΜΟΣ ΖΕΥΓΩΝ ΕΞΑΡΤΗΜΑΤΩΝ (από τη φιλτραρισμένη λίστα) ***
        Dim componentPairs As New List(Of ComponentPair)
        For i = 0 To filteredPnpForComponents.Count - 2
            For j = i + 1 To filteredPnpForComponents.Count - 1
                Dim dx_c As Decimal = CDec(filteredPnpForComponents(j).D_LocationX - filteredPnpForComponents(i).D_LocationX)
                Dim dy_c As Decimal = CDec(filteredPnpForComponents(j).D_LocationY - filteredPnpForComponents(i).D_LocationY)
                Dim dist_c As Decimal = CDec(Math.Sqrt(CDbl(dx_c * dx_c + dy_c * dy_c)))
                If dist_c >= distMin AndAlso dist_c <= distMax Then
                    Dim midX_c As Decimal = (CDec(filteredPnpForComponents(i).D_LocationX) + CDec(filteredPnpForComponents(j).D_LocationX)) / 2D
                    Dim midY_c As Decimal = (CDec(filteredPnpForComponents(i).D_LocationY) + CDec(filteredPnpForComponents(j).D_LocationY)) / 2D
                    Dim angleRad_c = Math.Atan2(CDbl(dy_c), CDbl(dx_c))
                    Dim angleDeg_c As Decimal = CDec(Math.Round(angleRad_c * 180.0 / Math.PI, 8))
                    ' The stored indices refer to filteredPnpForComponents, not pnpList, and are
                    ' read back that way in the matching loop.
                    componentPairs.Add(New ComponentPair(i, j, dist_c, angleDeg_c, midX_c, midY_c, filteredPnpForComponents(i).ReferenceDesignator, filteredPnpForComponents(j).ReferenceDesignator))
                End If
            Next
        Next

        ' ====================================================================
        ' --- ΠΡΟΕΤΟΙΜΑΣΙΑ RESCUE ΔΕΔΟΜΕΝΩΝ ---
        ' ====================================================================
        Dim columnIndexPadPairs As New List(Of PadPair)
        ' Pad pairs are paired again by their midpoints within the same distance window; the last
        ' two constructor arguments are indices into padPairs, read back as Index1 and Index2.
        For i = 0 To padPairs.Count - 2
            For j = i + 1 To padPairs.Count - 1
                Dim dx_az = padPairs(j).MidX - padPairs(i).MidX
                Dim dy_az = padPairs(j).MidY - padPairs(i).MidY
                Dim dist_az = CDec(Math.Sqrt(CDbl(dx_az * dx_az + dy_az * dy_az)))
                If dist_az >= distMin AndAlso dist_az <= distMax Then
                    Dim midX_np = (padPairs(i).MidX + padPairs(j).MidX) / 2D
                    Dim midY_np = (padPairs(i).MidY + padPairs(j).MidY) / 2D
                    Dim angleRad_np = Math.Atan2(CDbl(dy_az), CDbl(dx_az))
                    Dim angleDeg_np = CDec(Math.Round(angleRad_np * 180.0 / Math.PI, 8))
                    columnIndexPadPairs.Add(New PadPair(midX_np, midY_np, dist_az, angleDeg_np, midX_np, midY_np, i, j))
                End If
            Next
        Next

        Dim offsetVotes As New Dictionary(Of String, Integer)
        Dim offsetResults As New Dictionary(Of String, MatchResult)

        ' --- ΑΝΤΙΣΤΟΙΧΙΣΗ ΕΞΑΡΤΗΜΑΤΩΝ ΜΕ INDEX-PADPAIRS ---
        ' ------------------------------------------------------------------------------------------------
        For Each compPair In componentPairs
            For Each indexPair In columnIndexPadPairs
                ' A component pair matches when its length is within matchDistTol and its
                ' direction within matchAngleTol of a pad-pair link; NormalizeAngleDeg makes 179
                ' and -179 count as 2 degrees apart.
                If Math.Abs(compPair.Distance - indexPair.Distance) > matchDistTol OrElse Math.Abs(NormalizeAngleDeg(compPair.AngleDeg - indexPair.AngleDeg)) > matchAngleTol Then Continue For

                ' Υπολογισμός του offset
                Dim pnpItem = filteredPnpForComponents(compPair.IndexA)
                Dim matchedPadPair = padPairs(indexPair.Index1)
                ' The offset moves the pair's first component onto the midpoint of the first pad
                ' pair: a midpoint X of 12.5 and a component X of 2.5 give an offset X of 10.
                Dim currentOffsetX = matchedPadPair.MidX - CDec(pnpItem.D_LocationX)
                Dim currentOffsetY = matchedPadPair.MidY - CDec(pnpItem.D_LocationY)

                ' Πρώτα μετατρέπουμε το Decimal σε String με InvariantCulture,
                ' και μετά το ενώνουμε με το "|"
                Dim offsetKey = Math.Round(currentOffsetX, 8).ToString(CultureInfo.InvariantCulture) & "|" & Math.Round(currentOffsetY, 8).ToString(CultureInfo.InvariantCulture)

                ' Ψηφοφορία
                If Not offsetVotes.ContainsKey(offsetKey) Then offsetVotes(offsetKey) = 0
                offsetVotes(offsetKey) += 1

                ' Αποθήκευση του πρώτου αποτελέσματος για κάθε offset και καταμέτρηση των επόμενων.
                If Not offsetResults.ContainsKey(offsetKey) Then
                    offsetResults(offsetKey) = New MatchResult() With {
                    .RefDesA = compPair.RefDesA,
                    .RefDesB = compPair.RefDesB,
                    .PadPairA = matchedPadPair,
                    .PadPairB = padPairs(indexPair.Index2),
                    .Offset = New OffsetResult() With {.OffsetX = currentOffsetX, .OffsetY = currentOffsetY},
                    .MatchesCount = 1
                }
                Else
                    ' MatchesCount therefore equals the vote count for the same key, while the
                    ' stored pair details come from the first match only.
                    offsetResults(offsetKey).MatchesCount += 1
                End If
            Next
        Next

        ' --- ΕΠΙΛΟΓΗ ΤΟΥ ΠΙΟ ΔΗΜΟΦΙΛΟΥΣ OFFSET ---
        ' ------------------------------------------------------------------------------------
        Dim bestKey As String = Nothing
        Dim maxVotes As Integer = 0
        For Each kvp In offsetVotes
            ' Strictly greater keeps the earliest key that reaches the highest vote count.
            If kvp.Value > maxVotes Then
                bestKey = kvp.Key
                maxVotes = kvp.Value
            End If
        Next

        ' If nothing matched, bestKey stays Nothing and the result is Nothing, as with the input
        ' checks.
        If bestKey IsNot Nothing AndAlso offsetResults.ContainsKey(bestKey) Then
            Return offsetResults(bestKey)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Wraps the difference into [-180, 180] and returns its magnitude, so the result lies in
    ''' 0..180: 350 becomes -10 and then 10, and -190 becomes 170.
    ''' </summary>
    Private Shared Function NormalizeAngleDeg(ByVal angle As Decimal) As Decimal
        Dim result = angle
        While result < -180D : result += 360D : End While
        While result > 180D : result -= 360D : End While
        If result < 0D Then result = -result
        Return result
    End Function

End Class
