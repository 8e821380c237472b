Imports System.Text.RegularExpressions

''' <summary>
''' Integer spinner whose Counter stays a multiple of Accumulate within MinCounter..MaxCounter.
''' </summary>
Public Class CounterSpinner
    Inherits Control

    Public Shared ReadOnly MinCounterProperty As DependencyProperty = DependencyProperty.Register("MinCounter", GetType(Integer), GetType(CounterSpinner), New FrameworkPropertyMetadata(0, FrameworkPropertyMetadataOptions.None))
    Public Shared ReadOnly MaxCounterProperty As DependencyProperty = DependencyProperty.Register("MaxCounter", GetType(Integer), GetType(CounterSpinner), New FrameworkPropertyMetadata(Integer.MaxValue, FrameworkPropertyMetadataOptions.None))
    Public Shared ReadOnly AccumulateProperty As DependencyProperty = DependencyProperty.Register("Accumulate", GetType(Integer), GetType(CounterSpinner), New FrameworkPropertyMetadata(1, FrameworkPropertyMetadataOptions.None))
    Public Shared ReadOnly CounterProperty As DependencyProperty = DependencyProperty.Register("Counter", GetType(Integer), GetType(CounterSpinner), New FrameworkPropertyMetadata(Integer.MaxValue, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, AddressOf OnCounterChangce))

    Public Sub New()

    End Sub

    Shared Sub New()
        DefaultStyleKeyProperty.OverrideMetadata(GetType(CounterSpinner), New FrameworkPropertyMetadata(GetType(CounterSpinner)))
    End Sub

    Public Overrides Sub OnApplyTemplate()
        ' Each template application resets Counter to MinCounter, replacing any earlier value.
        Me.Counter = Me.MinCounter
        MyBase.OnApplyTemplate()
        AddHandler Me.Loaded, AddressOf OnLoadedControl
    End Sub

    Public Property MinCounter As Integer
        Get
            Return CInt(GetValue(MinCounterProperty))
        End Get
        Set(value As Integer)
            SetValue(MinCounterProperty, value)
        End Set
    End Property

    Public Property MaxCounter As Integer
        Get
            Return CInt(GetValue(MaxCounterProperty))
        End Get
        Set(value As Integer)
            SetValue(MaxCounterProperty, value)
        End Set
    End Property

    Public Property Accumulate As Integer
        Get
            Return CInt(GetValue(AccumulateProperty))
        End Get
        Set(value As Integer)
            SetValue(AccumulateProperty, value)
        End Set
    End Property

    Public Property Counter As Integer
        Get
            Return CInt(GetValue(CounterProperty))
        End Get
        Set(value As Integer)
            SetValue(CounterProperty, value)
        End Set
    End Property

    Private Shared Sub OnCounterChangce(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim spinner As CounterSpinner = CType(d, CounterSpinner)
        ' Invalid values are reverted to the old value, which calls back here again. Example:
        ' Accumulate 5, range 0..20. Then 12 and 25 revert, and 15 stays. An old value that is
        ' itself invalid (such as the default Integer.MaxValue) is not restored, or the two would
        ' revert to each other without end. Accumulate must not be zero, or Mod divides by zero.
        Dim isValid = Function(v As Integer) v Mod spinner.Accumulate = 0 AndAlso v >= spinner.MinCounter AndAlso v <= spinner.MaxCounter
        If Not isValid(e.NewValue) AndAlso isValid(e.OldValue) Then
            spinner.Counter = CInt(e.OldValue)
        End If
    End Sub

    Private Sub IncreaseClick(sender As Object, ev As RoutedEventArgs)
        MessageBox.Show("Custom control clicked!")
    End Sub

    Private Sub OnLoadedControl(sender As Object, e As RoutedEventArgs)
        ' Runs once per template: the parts keep their handlers when the control is unloaded and
        ' loaded again, so a second Loaded would attach them twice.
        RemoveHandler Me.Loaded, AddressOf OnLoadedControl
        ' The template must supply all three parts with these types. A missing one is Nothing and
        ' AddHandler throws.
        Dim partIncrease As Border = CType(Me.GetTemplateChild("PART_Increase"), Border)
        Dim partDecrease As Border = CType(Me.GetTemplateChild("PART_Decrease"), Border)
        Dim partInput As TextBox = CType(Me.GetTemplateChild("PART_Input"), TextBox)
        AddHandler partIncrease.PreviewMouseLeftButtonUp, AddressOf OnIncrese_PreviewMouseLeftButtonUp
        AddHandler partDecrease.PreviewMouseLeftButtonUp, AddressOf OnDecrease_PreviewMouseLeftButtonUp
        AddHandler partInput.PreviewKeyDown, AddressOf TextBox_PreviewKeyDown
        AddHandler partInput.PreviewTextInput, AddressOf NumberValidation
        DataObject.AddPastingHandler(partInput, New DataObjectPastingEventHandler(AddressOf TextBox_Pasting))
    End Sub

    Private Sub OnDecrease_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        ' Checked before stepping. With Counter 3, Accumulate 5 and Min 0, nothing happens rather
        ' than reaching -2.
        If (Me.Counter - Me.Accumulate) >= Me.MinCounter Then
            Me.Counter -= Me.Accumulate
        End If
    End Sub

    Private Sub OnIncrese_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        If (Me.Counter + Me.Accumulate) <= Me.MaxCounter Then
            Me.Counter += Me.Accumulate
        End If
    End Sub

    Private Sub NumberValidation(sender As Object, e As TextCompositionEventArgs)
        Dim digitsRegex As Regex = New Regex("[^0-9]+")
        ' Any non-digit is rejected, so a minus sign cannot be typed.
        e.Handled = digitsRegex.IsMatch(e.Text)
    End Sub

    Private Sub TextBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        Dim currentTextBox As TextBox = CType(sender, TextBox)
        ' Space is blocked here because it does not reach PreviewTextInput. Blocking Tab keeps
        ' focus in the box.
        If e.Key = Key.Space Or e.Key = Key.Tab Then
            e.Handled = True
        End If
        If e.Key = Key.Enter Then
            Dim textBinding As BindingExpression = currentTextBox.GetBindingExpression(TextBox.TextProperty)
            If textBinding IsNot Nothing Then
                ' TextBox.Text updates its source on lost focus by default, so Enter pushes it at
                ' once.
                textBinding.UpdateSource()
            End If
        End If
    End Sub

    Private Sub TextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        ' Reads the inserted data, which is the dragged text on a drop. Signed integers such as
        ' "-5" are accepted here, unlike typing.
        Dim pastedText As String = TryCast(e.DataObject.GetData(DataFormats.Text), String)

        Dim number As Integer
        If String.IsNullOrEmpty(pastedText) OrElse Not Integer.TryParse(pastedText.Trim(), number) Then
            ' If the pasted content is not a valid number, cancel the paste
            e.CancelCommand()
        End If
    End Sub

End Class
