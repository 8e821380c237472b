''' <summary>
''' Holds one Severity and its message text, both set on construction.
''' </summary>
Public Class ResultMessage
    Public Property Type As Severity
    Public Property Message As String

    Public Sub New(ByVal type As Severity, ByVal message As String)
        Me.Type = type
        Me.Message = message
    End Sub
End Class
