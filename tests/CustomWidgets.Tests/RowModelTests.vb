Imports CustomWidgets
Imports CustomWidgets.SmartViewDropList.Models
Imports Xunit

' J40: the drop-down's rows. WPF does not run under Mono; the template selector and the selection
' handler tell a group header from a view by IsHeader, and a header shows no text.
Public Class RowModelTests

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
