' Keeps outstanding FINS frames keyed by an integer, so that they can be added, removed by key and
' looked up by priority from several threads. EnQueue and DeQueue add and remove entries. Peek
' returns the frame that FindHighestPriority selects. One private lock covers every member, so the
' check-then-add in EnQueue and the scan in FindHighestPriority do not interleave with other calls
' through these methods.
Imports System.Collections.Concurrent
Imports SeltaVel.AdvancedHMI.Drivers.Omron
Imports SeltaVel.AdvancedHMI.Drivers.Common

Public Class FINSPriorityQueue
    Inherits ConcurrentDictionary(Of Integer, Omron.FINSFrame)
    Private LockObject As New Object
    Public Sub EnQueue(ByVal FINSPack As Omron.FINSFrame, ByVal key As Integer)
        'Checks to see if the frame exist before adding it.
        'Throws an exception if it already exists.
        SyncLock LockObject
            If (Not ContainsKey(key)) Then
                TryAdd(key, FINSPack)
            Else
                Throw New PLCDriverException(120, "Key already exists in que")
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Removing a key that is not present does nothing, because TryRemove just returns False and no
    ''' exception is raised.
    ''' </summary>
    Public Sub DeQueue(ByVal key As Integer)
        SyncLock LockObject
            Dim Item As New Omron.FINSFrame
            TryRemove(key, Item)
        End SyncLock
    End Sub

    Public Function Peek() As Omron.FINSFrame
        SyncLock LockObject
            ' An empty queue gives Nothing rather than an index lookup with -1.
            If (Count > 0) Then
                Return Me(FindHighestPriority())
            End If
            Return Nothing
        End SyncLock
    End Function
    ''' <summary>
    ''' A lower Priority value wins. For example, with key 5 at priority 2 and key 3 at priority 1,
    ''' this returns 3. Returns -1 when the queue is empty.
    ''' </summary>
    Public Function FindHighestPriority() As Integer
        SyncLock LockObject
            Dim HighestIndex As Integer
            Dim HighestPriority As Integer
            If Count <= 0 Then
                Return -1
            Else
                HighestPriority = 65535
                For Each key As Integer In Keys
                    ' On equal priority, a key more than 1000 above the current pick replaces it,
                    ' as does a key below it.
                    If (Me(key).Priority < HighestPriority) OrElse ((Me(key).Priority = HighestPriority) And key - HighestIndex > 1000) OrElse ((Me(key).Priority = HighestPriority) And key - HighestIndex <= 100 And key < HighestIndex) Then
                        HighestIndex = key
                        HighestPriority = Me(key).Priority

                    End If
                Next
            End If
            Return HighestIndex
        End SyncLock
    End Function
    Sub New()

    End Sub
End Class
