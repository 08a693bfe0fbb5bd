' Base class for view models: subclasses call OnPropertyChanged with a property name to notify
' bound views.
Imports System.ComponentModel

Public Class ObservableObject
    Implements INotifyPropertyChanged

    Protected Overridable Sub OnPropertyChanged(propname As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propname))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
