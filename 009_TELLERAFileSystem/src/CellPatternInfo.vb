''' <summary>
''' The points that fall in one cell (Row, Col) of the grid that PCBGrid.AnalyzeGridAuto lays.
''' </summary>
Public Class CellPatternInfo
    Public Property Row As Integer
    Public Property Col As Integer
    Public Property Points As List(Of PCBElementLocation)
End Class
