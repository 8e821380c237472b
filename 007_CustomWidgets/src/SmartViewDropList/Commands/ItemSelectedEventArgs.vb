Namespace SmartViewDropList.Commands
''' <summary>
''' The selected row; Nothing when an edit request came from a row that is not a ProjectViewItem.
''' </summary>
Public Class ItemSelectedEventArgs
    Inherits EventArgs

    Public ReadOnly Property SelectedItem As IDropDownItem

    Public Sub New(selectedItem As IDropDownItem)
        Me.SelectedItem = selectedItem
    End Sub
End Class
End Namespace
