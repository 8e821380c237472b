' Model for a template row in the drop-down list. It is never a header, it always reports the
' fixed group label "TEMPLATES", and it renders as its Name wherever it is shown as text.
Imports CustomWidgets.SmartViewDropList.Commands

Namespace SmartViewDropList.Models
Public Class GlobalViewItem
    Implements IDropDownItem

    Public Property Name As String

    Public Property Description As String

    Public Property ThumbnailPath As String

    Public Property ViewCommand As ActionCommand

    Public ReadOnly Property GroupLabel As String
        Get
            Return "TEMPLATES"
        End Get
    End Property

    Public ReadOnly Property IsHeader As Boolean Implements IDropDownItem.IsHeader
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when Name is unset.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Class
End Namespace
