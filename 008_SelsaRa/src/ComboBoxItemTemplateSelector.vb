' Chooses between two templates for ComboBox content. The presenter that shows the current
' selection in the closed box gets SelectedItemTemplate, and each entry in the drop-down list gets
' ItemTemplate.
Imports System.Windows.Controls

Public Class ComboBoxItemTemplateSelector
    Inherits DataTemplateSelector

    Private _SelectedItemTemplate As DataTemplate
    Private _ItemTemplate As DataTemplate

    Public Property SelectedItemTemplate() As DataTemplate
        Get
            Return _SelectedItemTemplate
        End Get
        Set(ByVal value As DataTemplate)
            _SelectedItemTemplate = value
        End Set
    End Property

    Public Property ItemTemplate() As DataTemplate
        Get
            Return _ItemTemplate
        End Get
        Set(ByVal value As DataTemplate)
            _ItemTemplate = value
        End Set
    End Property

    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Dim p = TryCast(container, ContentPresenter)
        ' The selection box's presenter belongs to the ComboBox template, while each list entry's
        ' presenter belongs to a ComboBoxItem.
        If p IsNot Nothing AndAlso TypeOf p.TemplatedParent Is ComboBox Then
            Return SelectedItemTemplate
        End If
        Return ItemTemplate
    End Function

End Class
