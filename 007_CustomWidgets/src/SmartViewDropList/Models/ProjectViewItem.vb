' Model for a recent-view row. Like the template item it is never a header, but it also carries a
' Hash and per-item edit, share and remove commands that the host supplies. Its group label is
' fixed, and it renders as its Name.
Imports CustomWidgets.SmartViewDropList.Commands

Namespace SmartViewDropList.Models
Public Class ProjectViewItem
    Implements IDropDownItem

    Public Property Hash As String

    Public Property Name As String

    Public Property Description As String

    Public Property ThumbnailPath As String

    Public Property ViewCommand As ActionCommand

    Public Property EditCommand As ActionCommand

    Public Property ShareCommand As ActionCommand

    Public Property RemoveCommand As ActionCommand

    Public ReadOnly Property GroupLabel As String
        Get
            Return "RECENT VIEWS"
        End Get
    End Property

    Public ReadOnly Property IsHeader As Boolean Implements IDropDownItem.IsHeader
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns Name, so default text display shows the view's name, or Nothing when the name has
    ''' not been set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
