' Stand-in for ObservableConcurrentCollection of the ParallelExtensionsExtras package, which is not
' served here: a thread-safe collection that reports every change. Only the members the program
' calls are written.
Imports System.Collections.Specialized

Namespace System.Collections.Concurrent

    Public Class ObservableConcurrentCollection(Of T)
        Implements IEnumerable(Of T), INotifyCollectionChanged

        Private ReadOnly Items As New List(Of T)

        Public Event CollectionChanged As NotifyCollectionChangedEventHandler Implements INotifyCollectionChanged.CollectionChanged

        Public ReadOnly Property Count As Integer
            Get
                SyncLock Items
                    Return Items.Count
                End SyncLock
            End Get
        End Property

        Public Sub AddFromEnumerable(collection As IEnumerable(Of T))
            SyncLock Items
                Items.AddRange(collection)
            End SyncLock
            ' Raised on the calling thread in this stub, with no PropertyChanged for Count;
            ' ParallelExtensionsExtras posts both to the synchronization context captured at
            ' construction.
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

        Public Sub Clear()
            SyncLock Items
                Items.Clear()
            End SyncLock
            RaiseEvent CollectionChanged(Me, New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

        ''' <summary>Enumerates a snapshot.</summary>
        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            SyncLock Items
                Return Items.ToList().GetEnumerator()
            End SyncLock
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
