Namespace SmartViewDropList.Commands
''' <summary>
''' The row item an edit or share request is about.
''' </summary>
Public Class ItemEventArgs
    Inherits EventArgs

    Public ReadOnly Property Item As Object

    Public Sub New(item As Object)
        Me.Item = item
    End Sub
End Class
End Namespace
