' Base class that raises INotifyPropertyChanged notifications for derived classes, passing each
' given property name to listeners.
Imports System.ComponentModel

Public MustInherit Class NotifyPropertyChanged
    Implements INotifyPropertyChanged

    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
