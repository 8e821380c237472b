''' <summary>
''' A grid cell holding element centers. Its signature lists each center relative to the first one,
''' rounded to two decimals and sorted, so identical layouts at different positions give the same
''' string.
''' </summary>
Public Class PCBCell
  Public Property Row As Integer
  Public Property Col As Integer
  Public Property Centers As List(Of PCBElementLocation)
  Public Property BoundingBox As FloatRectangle

  Public Function GetPatternSignature() As String
    If Me.Centers.Count = 0 Then Return ""
    Dim bx = Me.Centers(0).D_LocationX, by = Me.Centers(0).D_LocationY
    Return String.Join("|",
                     Me.Centers.Select(Function(c) $"{Math.Round(c.D_LocationX - bx, 2)},{Math.Round(c.D_LocationY - by, 2)}").OrderBy(Function(s) s))
  End Function

End Class
