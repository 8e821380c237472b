''' <summary>
''' Carries one grid result: bounding box, a Rows by Cols array of SinglePCBArea cells, one master
''' cell and X/Y offsets.
''' </summary>
<Serializable()> Public Class PCBGridAnalysisResult
    Public Property BoundingBox As FloatRectangle
    Public Property Rows As Integer
    Public Property Cols As Integer
    Public Property Cells As SinglePCBArea(,)
    Public Property MasterCell As SinglePCBArea
    Public Property OffsetX As Double
    Public Property OffsetY As Double
End Class
