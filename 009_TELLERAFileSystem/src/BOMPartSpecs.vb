''' <summary>
''' One specification of a BOM part (name and value), matched by SmartView's spec filters.
''' </summary>
<Serializable()>
Public Class BOMPartSpecs
    Property name As String
    Property value As String
End Class
