Imports System.Globalization
Imports System.Windows.Data

Public Class StepToStateNavigatorConverter
    Implements IMultiValueConverter


    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim currentStep = values(0)
        Dim lstSteps = CType(values(1), List(Of String))
        Dim navigatorStep As String = values(2)

        ' A step missing from the list has index -1. A missing navigator step therefore shows
        ' DONE, or ACTIVE when the current step is missing too.
        Dim currentIndex As Integer = lstSteps.IndexOf(currentStep)
        Dim navigatorIndex As Integer = lstSteps.IndexOf(navigatorStep)

        If currentIndex = navigatorIndex Then
            Return "ACTIVE"
        ElseIf navigatorIndex < currentIndex Then
            Return "DONE"
        Else
            Return "TODO"
        End If

    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object,
                                culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function
End Class
