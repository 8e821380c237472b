' Multi-value converter that shows a measurement in another unit, taking the number or its text,
' the source unit and the target unit. Convert stores the input and both units in fields.
' ConvertBack reuses those fields to convert edited text back to the source unit, and it returns
' the result with the two units in the same form as the input, string or number. One instance
' therefore carries state from each Convert call to the next ConvertBack call.
Imports System.Globalization

Public Class MeasurementConverter
    Implements IMultiValueConverter

    Public Format As String = "F3"
    Private UnitFrom As Units
    Private UnitTo As Units
    Private input As Object
    ''' <summary>
    ''' Output format for each target unit. Converting to a unit without an entry throws
    ''' KeyNotFoundException at the format lookup.
    ''' </summary>
    Public Formats As New Dictionary(Of Units, String) From
    {
        {Units.inch, "F4"},
        {Units.mil, "F2"},
        {Units.cm, "F4"},
        {Units.mm, "F4"}
    }

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim newValue As Object
        Dim numberValue As Double = Double.NaN
        If values Is Nothing Then
            Throw New ArgumentNullException("values")
        End If
        If values(0) Is DependencyProperty.UnsetValue OrElse values(1) Is DependencyProperty.UnsetValue OrElse values(2) Is DependencyProperty.UnsetValue Then
            newValue = DependencyProperty.UnsetValue
        Else
            Try
                input = values.ElementAt(0)
                Dim InputNumber As Double = Double.NaN
                If TypeOf input Is String Then
                    If Double.TryParse(input.ToString().Trim(), NumberStyles.Any, culture, InputNumber) Then
                    Else
                        ' Text that does not parse is returned unchanged, so partial input stays
                        ' as typed.
                        Return input
                    End If
                Else
                    InputNumber = values.ElementAt(0)
                End If
                UnitFrom = values.ElementAt(1)
                UnitTo = values.ElementAt(2)
                numberValue = MeasurementUnit.ConvertMeasurementValue(UnitFrom, UnitTo.ToString(), InputNumber)
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
            ' If the conversion threw, numberValue is still NaN and the culture's NaN text is
            ' shown. Example for mm: 12.00004 formats as "12.0000", parses to 12 and is shown as
            ' "12", while 12.5 stays "12.5000".
            Dim convertedValue = numberValue.ToString(Formats(UnitTo), culture)
            Dim parsedValue = Double.Parse(convertedValue, NumberStyles.Any, culture)
            ' Check if the parsed value is a whole number and convert to integer
            If parsedValue Mod 1 = 0 Then
                newValue = Math.Truncate(parsedValue).ToString(culture)
            Else
                newValue = convertedValue
            End If
        End If
        Return newValue
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Dim newValue As Double
        Dim fieldValue As Double

        If Not Double.TryParse(value.ToString(), NumberStyles.Any, culture, fieldValue) Then
            Return {Binding.DoNothing}
        End If
        ' The units are swapped relative to Convert and taken from the last Convert call.
        newValue = MeasurementUnit.ConvertMeasurementValue(UnitTo, UnitFrom.ToString(), fieldValue)
        If TypeOf input Is String Then
            Return {newValue.ToString(culture), UnitFrom, UnitTo}
        Else
            Return {newValue, UnitFrom, UnitTo}
        End If
    End Function
End Class
