Namespace SmartViewDropList.Commands
''' <summary>
''' CanDelete starts True: the item is removed unless a subscriber cancels.
''' </summary>
Public Class ItemDeleteRequestedEventArgs
    Inherits ItemEventArgs

    Public Property CanDelete As Boolean = True

    Public Sub New(item As Object)
        MyBase.New(item)
    End Sub
End Class
End Namespace
