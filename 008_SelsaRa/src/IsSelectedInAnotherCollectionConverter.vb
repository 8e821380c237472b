' Tells whether the last bound value appears, by Equals, in the collection given as the first
' bound value; a missing item, a single value or an unusable collection gives False.
Imports System.Globalization
Imports System.Windows.Data

Public Class IsSelectedInAnotherCollectionConverter
    Implements IMultiValueConverter



    Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim itemToSearch = values.Last
        If itemToSearch Is Nothing OrElse values.Count <= 1 Then Return False

        ' The cast relies on covariance, so a list of a reference type passes, while a list of a
        ' value type such as Integer does not and returns False.
        Dim itemsToSearchIn = TryCast(values.First, IEnumerable(Of Object))

        If itemsToSearchIn Is Nothing OrElse Not itemsToSearchIn.Any Then Return False

        Return itemsToSearchIn.Where(Function(x) itemToSearch.Equals(x)).Any
    End Function

    Public Function ConvertBack(value As Object, targetType() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
