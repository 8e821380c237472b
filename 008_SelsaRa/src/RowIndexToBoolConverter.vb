' Reports whether a DataGrid row's index is among the marked row indexes, given in the first bound
' value either as a collection of integers or as a single integer.
Imports System.Globalization
Imports System.Windows.Controls
Imports System.Windows.Data

Public Class RowIndexToBoolConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object,
                            culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim retVal As Boolean = False

        ' The last bound value must be the DataGridRow itself; any other type makes CType throw.
        Dim row As DataGridRow = CType(values.Last, DataGridRow)
        Dim curindex As Integer = row.GetIndex

        ' With indexes {2, 5}, a row at index 5 returns True and a row at index 3 falls through to
        ' False.
        If True = TypeOf (values.First) Is IEnumerable(Of Integer) Then
            Dim lstIndexes As IEnumerable(Of Integer) = CType(values.First, IEnumerable(Of Integer))

            If lstIndexes.Where(Function(item) item = curindex).Any Then
                Return True
            End If

        ElseIf True = (TypeOf (values.First) Is Integer AndAlso curindex = values.First) Then
            Return True
        End If

        Return retVal
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object,
                                 culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack

        Throw New NotImplementedException()

    End Function
End Class
