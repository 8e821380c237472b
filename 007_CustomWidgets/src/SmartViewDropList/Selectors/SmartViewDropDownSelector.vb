' Chooses a row template for the drop-down. A header item gets HeaderTemplate whatever its
' concrete type, and otherwise GlobalViewItem and ProjectViewItem get their own templates. The
' header check comes first, so a model type that reported IsHeader true would still be drawn as a
' header.
Namespace SmartViewDropList.Selectors
Public Class SmartViewDropDownSelector

    Inherits System.Windows.Controls.DataTemplateSelector

    Public Property HeaderTemplate As System.Windows.DataTemplate

    Public Property GlobalTemplate As System.Windows.DataTemplate

    Public Property ProjectTemplate As System.Windows.DataTemplate

    Public Property ActionTemplate As System.Windows.DataTemplate

    Public Overrides Function SelectTemplate(item As Object, container As System.Windows.DependencyObject) As System.Windows.DataTemplate

        If TypeOf item Is IDropDownItem Then

            If DirectCast(item, IDropDownItem).IsHeader Then
                Return HeaderTemplate

            ElseIf TypeOf item Is Models.GlobalViewItem Then
                Return GlobalTemplate

            ElseIf TypeOf item Is Models.ProjectViewItem Then
                Return ProjectTemplate

            End If

        End If

        ' The base selector returns Nothing, which leaves WPF to its default template lookup. An
        ' unset template property likewise returns Nothing.
        Return MyBase.SelectTemplate(item, container)

    End Function
End Class
End Namespace
