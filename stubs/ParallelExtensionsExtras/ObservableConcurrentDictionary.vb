' Stand-in for ObservableConcurrentDictionary of the ParallelExtensionsExtras package, which is not
' served here: a thread-safe dictionary that reports every change. Only the members the program
' calls are written.
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace System.Collections.Concurrent

    Public Class ObservableConcurrentDictionary(Of TKey, TValue)
        Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)), INotifyCollectionChanged, INotifyPropertyChanged

        Private ReadOnly Dictionary As New ConcurrentDictionary(Of TKey, TValue)

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Public ReadOnly Property Count As Integer
            Get
                Return Dictionary.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(key As TKey) As TValue
            Get
                Return Dictionary(key)
            End Get
        End Property

        ''' <summary>A snapshot, so callers may change the dictionary while looping over it.</summary>
        Public ReadOnly Property Keys As ICollection(Of TKey)
            Get
                Return Dictionary.Keys.ToList()
            End Get
        End Property

        ''' <summary>A snapshot, so callers may change the dictionary while looping over it.</summary>
        Public ReadOnly Property Values As ICollection(Of TValue)
            Get
                Return Dictionary.Values.ToList()
            End Get
        End Property

        ''' <summary>Throws ArgumentException when the key is already present.</summary>
        Public Sub Add(key As TKey, value As TValue)
            If Not Dictionary.TryAdd(key, value) Then Throw New ArgumentException($"An item with the key '{key}' has already been added.")
            OnChanged()
        End Sub

        Public Function ContainsKey(key As TKey) As Boolean
            Return Dictionary.ContainsKey(key)
        End Function

        Public Function Remove(key As TKey) As Boolean
            Dim removed As TValue = Nothing
            If Not Dictionary.TryRemove(key, removed) Then Return False
            OnChanged()
            Return True
        End Function

        Public Function GetEnumerator() As IEnumerator(Of KeyValuePair(Of TKey, TValue)) Implements IEnumerable(Of KeyValuePair(Of TKey, TValue)).GetEnumerator
            Return Dictionary.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        ''' <summary>Raised on the thread that made the change.</summary>
        Private Sub OnChanged()
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Count)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Keys)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Values)))
        End Sub
    End Class

End Namespace
