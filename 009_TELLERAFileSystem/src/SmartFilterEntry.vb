''' <summary>
''' A serializable key/value string pair, built either empty or from a given key and value.
''' </summary>
<Serializable()> Public Class SmartFilterEntry
    Public Property Key As String
    Public Property Value As String

    Public Sub New()

    End Sub

    Public Sub New(key As String, value As String)
        Me.Key = key
        Me.Value = value
    End Sub
End Class
