''' <summary>
''' Finds the most frequent horizontal and vertical spacing among points. Rows are cut wherever
''' Decimal_Y changes between consecutive input points, so input not already grouped by Y splits one
''' row into several. Columns come from a copy sorted by X, then Y. Each pair within a row tallies
''' its nonzero X gap, and each pair within a column its Y gap. When tolerance is positive, each gap
''' is snapped to a multiple of it (gap 2.04, tolerance 0.1 counts as 2.0). Per axis the highest
''' count wins, and an axis with no gap gets 0. With fewer than two points, the new OffsetResult is
''' returned without its offsets set.
''' </summary>
Public Class GridOffsetDetector
  Public Shared Function DetectOffsets(points As List(Of PCBElementLocation), Optional tolerance As Decimal = 0D) As OffsetResult
    Dim result As New OffsetResult()

    If points.Count < 2 Then
      Return result
    End If

    ' ================== 1) Группируем точки по строкам (по Y) ==================
    Dim rows As New List(Of List(Of PCBElementLocation))()
    Dim currentRow As New List(Of PCBElementLocation)()
    Dim lastY As Decimal = points(0).Decimal_Y

    For i = 0 To points.Count - 1
      If points(i).Decimal_Y <> lastY Then
        rows.Add(currentRow)
        currentRow = New List(Of PCBElementLocation)()
        lastY = points(i).Decimal_Y
      End If
      currentRow.Add(points(i))
    Next
    If currentRow.Count > 0 Then
      rows.Add(currentRow)
    End If

    ' ================== 2) Группируем точки по столбцам (по X) ==================
    Dim pointsSortedByXY = New List(Of PCBElementLocation)(points)
    pointsSortedByXY.Sort(Function(a, b)
                            If a.Decimal_X = b.Decimal_X Then
                              Return a.Decimal_Y.CompareTo(b.Decimal_Y)
                            Else
                              Return a.Decimal_X.CompareTo(b.Decimal_X)
                            End If
                          End Function)

    Dim cols As New List(Of List(Of PCBElementLocation))()
    Dim currentCol As New List(Of PCBElementLocation)()
    Dim lastX As Decimal = pointsSortedByXY(0).Decimal_X

    For i = 0 To pointsSortedByXY.Count - 1
      If pointsSortedByXY(i).Decimal_X <> lastX Then
        cols.Add(currentCol)
        currentCol = New List(Of PCBElementLocation)()
        lastX = pointsSortedByXY(i).Decimal_X
      End If
      currentCol.Add(pointsSortedByXY(i))
    Next
    If currentCol.Count > 0 Then
      cols.Add(currentCol)
    End If

    ' ================== 3) Считаем "частые" смещения по X (AB) ==================
    Dim freqAB As New Dictionary(Of Decimal, Integer)()
    For Each singleRow In rows
      If singleRow.Count < 2 Then Continue For

      For i = 0 To singleRow.Count - 2
        For j = i + 1 To singleRow.Count - 1
          Dim diffXRaw As Decimal = Math.Abs(singleRow(j).Decimal_X - singleRow(i).Decimal_X)
          If diffXRaw = 0 Then Continue For

          ' Если есть tolerance — условно "округляем" diffXRaw до шага tolerance
          Dim diffX As Decimal = diffXRaw
          If tolerance > 0 Then
            diffX = Math.Round(diffX / tolerance) * tolerance
          End If

          If freqAB.ContainsKey(diffX) Then
            freqAB(diffX) += 1
          Else
            freqAB(diffX) = 1
          End If
        Next
      Next
    Next

    ' ================== 4) Считаем "частые" смещения по Y (BA) ==================
    Dim freqBA As New Dictionary(Of Decimal, Integer)()
    For Each singleCol In cols
      If singleCol.Count < 2 Then Continue For

      For i = 0 To singleCol.Count - 2
        For j = i + 1 To singleCol.Count - 1
          Dim diffYRaw As Decimal = Math.Abs(singleCol(j).Decimal_Y - singleCol(i).Decimal_Y)
          If diffYRaw = 0 Then Continue For

          Dim diffY As Decimal = diffYRaw
          If tolerance > 0 Then
            diffY = Math.Round(diffY / tolerance) * tolerance
          End If

          If freqBA.ContainsKey(diffY) Then
            freqBA(diffY) += 1
          Else
            freqBA(diffY) = 1
          End If
        Next
      Next
    Next

    ' ================== 5) Возвращаем наиболее частые смещения ==================
    result.OffsetX = If(freqAB.Count = 0, 0D, freqAB.OrderByDescending(Function(pair) pair.Value).First().Key)
    result.OffsetY = If(freqBA.Count = 0, 0D, freqBA.OrderByDescending(Function(pair) pair.Value).First().Key)

    Return result
  End Function

End Class
