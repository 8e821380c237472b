''' <summary>
''' Finds the outer rows or columns that hold at least one pair of parts spaced by the given offset.
''' </summary>
Public Class GridLimitFinder
  ''' <summary>
  ''' Возвращает [minY, maxY] или Nothing, если не найдено стопроцентного совпадения.
  ''' </summary>
  Public Shared Function GetYLimits(points As List(Of PCBElementLocation), offset As Decimal, Optional tolerance As Decimal = 0D) As Decimal()
    Dim result(1) As Decimal
    Dim minValue As Decimal = 0
    Dim maxValue As Decimal = 0
    Dim isMatch As Boolean = False

    ' Группируем по Y
    Dim rowGroups = points.
        GroupBy(Function(p) p.Decimal_Y).
        OrderBy(Function(g) g.Key).
        ToList()

    ' Rows group on exact Decimal Y, so 10.00 and 10.01 are separate rows; tolerance applies only
    ' to gaps.
    For Each row In rowGroups
      Dim xList = row.Select(Function(p) p.Decimal_X).OrderBy(Function(x) x).ToList()

      Dim foundPair As Boolean = False
      ' Проверяем все пары (i, j), i < j
      For i = 0 To xList.Count - 2
        For j = i + 1 To xList.Count - 1
          ' Делай сравнение с учётом tolerance
          If Math.Abs(Math.Abs(xList(j) - xList(i)) - offset) <= tolerance Then
            foundPair = True
            Exit For
          End If
        Next
        If foundPair Then Exit For
      Next

      ' Groups are ascending, so the first matching row sets min and each later match moves max.
      ' Non-matching rows between them still fall inside the range.
      If foundPair Then
        ' "Стопроцентное" для строки => её Y участвует в ограничении
        If Not isMatch Then
          minValue = row.Key
          isMatch = True
        End If
        maxValue = row.Key
      End If
    Next

    ' Returns Nothing, not an empty array, when no row matches, so callers must test for it.
    If Not isMatch Then
      Return Nothing
    End If

    result(0) = minValue
    result(1) = maxValue
    Return result
  End Function

  ''' <summary>
  ''' Возвращает [minX, maxX] или Nothing, если не найдено стопроцентного совпадения.
  ''' </summary>
  Public Shared Function GetXLimits(points As List(Of PCBElementLocation), offset As Decimal, Optional tolerance As Decimal = 0D) As Decimal()
    ' Same rule as GetYLimits with the axes swapped: group by X, measure gaps in Y.
    Dim result(1) As Decimal
    Dim minValue As Decimal = 0
    Dim maxValue As Decimal = 0
    Dim isMatch As Boolean = False

    ' Группируем по X
    Dim colGroups = points.
        GroupBy(Function(p) p.Decimal_X).
        OrderBy(Function(g) g.Key).
        ToList()

    For Each col In colGroups
      Dim yList = col.Select(Function(p) p.Decimal_Y).OrderBy(Function(y) y).ToList()

      Dim foundPair As Boolean = False
      For i = 0 To yList.Count - 2
        For j = i + 1 To yList.Count - 1
          If Math.Abs(Math.Abs(yList(j) - yList(i)) - offset) <= tolerance Then
            foundPair = True
            Exit For
          End If
        Next
        If foundPair Then Exit For
      Next

      If foundPair Then
        If Not isMatch Then
          minValue = col.Key
          isMatch = True
        End If
        maxValue = col.Key
      End If
    Next

    If Not isMatch Then
      Return Nothing
    End If

    result(0) = minValue
    result(1) = maxValue
    Return result
  End Function
End Class
