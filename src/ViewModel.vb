' Base for the view models. It raises PropertyChanged for a named property, and SetField stores a
' value and raises the event only when the value differs.
Imports System.ComponentModel


Public MustInherit Class ViewModel
    Implements INotifyPropertyChanged

    Protected Function SetField(Of T)(ByRef field As T, value As T, propertyName As String) As Boolean
        ' Uses the type's default equality, so assigning an equal value returns False and raises
        ' nothing.
        If EqualityComparer(Of T).Default.Equals(field, value) Then Return False
        field = value
        OnPropertyChanged(propertyName)
        Return True
    End Function

    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
