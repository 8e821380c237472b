Imports CustomWidgets
Imports CustomWidgets.SmartViewDropList.Commands
Imports CustomWidgets.SmartViewDropList.Models
Imports Xunit

' J40: the drop-down's rows. WPF does not run under Mono, so a row command is driven the way a bound
' button drives it (CanExecute, then Execute); the template selector and the selection
' handler tell a group header from a view by IsHeader, and a header shows no text.
Public Class RowModelTests

    <Fact>
    Public Sub RowCommandsRunWhereTheirCheckAllows()
        Dim sharedItem As Object = Nothing
        Dim item As New ProjectViewItem With {.Name = "Top side"}
        item.ShareCommand = New ActionCommand(Sub(p) sharedItem = p, Function(p) TypeOf p Is ProjectViewItem)
        Assert.False(item.ShareCommand.CanExecute(Nothing))
        Assert.True(item.ShareCommand.CanExecute(item))
        item.ShareCommand.Execute(item)
        Assert.Same(item, sharedItem)

        ' The form and the drop-down build all their commands with Nothing as canExecute.
        Dim template As New GlobalViewItem With {.ViewCommand = New ActionCommand(Sub(p) sharedItem = Nothing, Nothing)}
        Assert.True(template.ViewCommand.CanExecute(Nothing))
    End Sub

    <Fact>
    Public Sub HeaderRowIsTheOnlyHeaderAndShowsNoText()
        Dim header As New DropDownHeaderItem With {.GroupLabel = "RECENT VIEWS"}
        Dim project As New ProjectViewItem With {.Name = "Top side"}
        Dim template As New GlobalViewItem With {.Name = "Assembly"}

        Assert.True(header.IsHeader)
        Assert.Equal(String.Empty, header.ToString())
        Assert.False(project.IsHeader)
        Assert.Equal("Top side", project.ToString())
        Assert.False(template.IsHeader)
        Assert.Equal("Assembly", template.ToString())
    End Sub
End Class
