' A text box for search input that shows a label through LabelText and LabelTextColor and tracks
' whether it has text. Before raising Search, it pushes the Text binding to its source. Search
' fires on Enter, on Escape after clearing the text, on the search button, and when a press and
' release on the template's icon border clears non-empty text.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Input
Imports Microsoft.Win32
Imports System.Windows.Media


Public Class SearchTextBox
    Inherits TextBox

    Public Shared ReadOnly LabelTextProperty As DependencyProperty = DependencyProperty.Register("LabelText", GetType(String), GetType(SearchTextBox))
    Public Shared ReadOnly LabelTextColorProperty As DependencyProperty = DependencyProperty.Register("LabelTextColor", GetType(Brush), GetType(SearchTextBox))
    Public Shared ReadOnly HasTextProperty As DependencyProperty = DependencyProperty.Register("HasText", GetType(Boolean), GetType(SearchTextBox))

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Members"

    Event Search As EventHandler

    Public Property LabelText As String
        Get
            Return GetValue(LabelTextProperty)
        End Get
        Set(value As String)
            SetValue(LabelTextProperty, value)
        End Set
    End Property

    Public Property LabelTextColor As Brush
        Get
            Return GetValue(LabelTextColorProperty)
        End Get
        Set(value As Brush)
            SetValue(LabelTextColorProperty, value)
        End Set
    End Property

    Public Property HasText As Boolean
        Get
            Return GetValue(HasTextProperty)
        End Get
        Set(value As Boolean)
            SetValue(HasTextProperty, value)
        End Set
    End Property

    Public Shared ReadOnly IsMouseLeftButtonDownProperty As DependencyProperty = DependencyProperty.Register("IsMouseLeftButtonDown", GetType(Boolean), GetType(SearchTextBox))
    Public Property IsMouseLeftButtonDown As Boolean
        Get
            Return GetValue(IsMouseLeftButtonDownProperty)
        End Get
        Set(value As Boolean)
            SetValue(IsMouseLeftButtonDownProperty, value)
        End Set
    End Property

    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()

        ' A template without a border of this name gets no icon behavior.
        Dim iconBorder As Border = Me.GetTemplateChild("PART_SearchIconBorder")
        If iconBorder IsNot Nothing Then
            AddHandler iconBorder.MouseLeftButtonDown, AddressOf IconBorder_MouseLeftButtonDown
            AddHandler iconBorder.MouseLeftButtonUp, AddressOf IconBorder_MouseLeftButtonUp
            AddHandler iconBorder.MouseLeave, AddressOf IconBorder_MouseLeave
        End If
    End Sub


    ''' <summary>
    ''' Leaving the icon resets the press, so a release after dragging off the icon does nothing.
    ''' </summary>
    Private Sub IconBorder_MouseLeave(sender As Object, e As MouseEventArgs)
        IsMouseLeftButtonDown = False
    End Sub

    ''' <summary>
    ''' Text is cleared and searched only when the press started on the icon and the box had text;
    ''' on an empty box, the release just resets the flag.
    ''' </summary>
    Private Sub IconBorder_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If IsMouseLeftButtonDown Then
            If HasText Then
                Text = ""
                DoSearch(e)
            End If

            IsMouseLeftButtonDown = False
        End If
    End Sub

    Private Sub DoSearch(ev As EventArgs)
        ' Text must be data-bound, because GetBindingExpression returns Nothing otherwise and this
        ' call then throws. Pushing the value first means Search handlers read the updated source
        ' value.
        GetBindingExpression(TextBox.TextProperty).UpdateSource()
        RaiseEvent Search(Me, ev)
    End Sub

    Private Sub IconBorder_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        IsMouseLeftButtonDown = True
    End Sub

#End Region

#Region "Private"

    Private Sub TextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' An empty string gives False.
        HasText = Text.Length > 0
    End Sub

#End Region

#Region "Template Events"

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs)
        DoSearch(e)
    End Sub

#End Region

    ''' <summary>
    ''' Enter and Escape are consumed without the base TextBox handling. Escape clears Text first,
    ''' so the Search it raises sees an empty value. Every other key goes to the base class.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)

        Select Case e.Key
            Case Key.Enter
                DoSearch(e)
            Case Key.Escape
                Text = ""
                DoSearch(e)
            Case Else
                MyBase.OnKeyDown(e)
        End Select
    End Sub
End Class
