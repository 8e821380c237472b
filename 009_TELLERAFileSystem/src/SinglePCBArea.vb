''' <summary>
''' One grid cell: its row, column, bounding box and list of center locations.
''' </summary>
<Serializable()> Public Class SinglePCBArea
    Public Property Row As Integer
    Public Property Col As Integer
    Public Property BoundingBox As FloatRectangle
    Public Property Centers As List(Of PCBElementLocation)
End Class
