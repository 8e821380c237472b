' Keeps at most one ResultMessage per property name and exposes it through INotifyDataErrorInfo.
' It raises ErrorsChanged when entries are removed, so bound views can refresh. Derived models add
' entries with AddError and clear them with RemoveError or CleanErrors.
Imports System.ComponentModel
Public MustInherit Class NotifyValidator
    Inherits NotifyPropertyChanged
    Implements INotifyDataErrorInfo


    Protected ModelErrors As New Dictionary(Of String, ResultMessage)

    Public Overridable ReadOnly Property HasErrors As Boolean Implements INotifyDataErrorInfo.HasErrors
        Get
            Return ModelErrors.Any()
        End Get
    End Property

    Public Event ErrorsChanged As EventHandler(Of DataErrorsChangedEventArgs) Implements INotifyDataErrorInfo.ErrorsChanged

    Public Function GetErrors(propertyName As String) As IEnumerable Implements INotifyDataErrorInfo.GetErrors
        ' A null, empty or unknown name returns Nothing rather than an empty list.
        If String.IsNullOrEmpty(propertyName) OrElse ModelErrors.ContainsKey(propertyName) = False Then
            Return Nothing
        Else
            Return New List(Of ResultMessage)() From {ModelErrors(propertyName)}
        End If

    End Function

    Public Sub ReportErrorsChanged(propertyName As String)
        RaiseEvent ErrorsChanged(Me, New DataErrorsChangedEventArgs(propertyName))
    End Sub

    Public Sub AddError(propertyName As String, errorMsg As ResultMessage)
        ' Any existing entry is removed first, which raises ErrorsChanged for that name before the
        ' new message is stored.
        If ModelErrors.ContainsKey(propertyName) Then
            RemoveError(propertyName)
        End If
        ModelErrors.Item(propertyName) = errorMsg

    End Sub

    Public Sub RemoveError(propertyName As String)
        If ModelErrors.ContainsKey(propertyName) Then
            ModelErrors.Remove(propertyName)
        End If
        ReportErrorsChanged(propertyName)
    End Sub


    Public Sub CleanErrors()

        ' ToList takes a snapshot because removing from the dictionary while enumerating it
        ' directly would throw.
        For Each item In ModelErrors.ToList
            ModelErrors.Remove(item.Key)
            ReportErrorsChanged(item.Key)
        Next

    End Sub
End Class
