' Holds pending EIPPacket objects keyed by integer and picks the next one by its Priority. Every
' method locks the same object, so a search and the read of its result happen together; Peek's
' nested lock is allowed because .NET monitors are re-entrant.
Imports System.Collections.Concurrent
Imports SeltaVel.AdvancedHMI.Drivers.Common
Public Class EIPPriorityQueue
    Inherits ConcurrentDictionary(Of Integer, EIPPacket)
    Private LockObject As New Object
    Public Sub EnQueue(ByVal EIPPack As EIPPacket, ByVal key As Integer)
        SyncLock LockObject
            ' A duplicate key throws PLCDriverException code 120 rather than replacing the stored
            ' packet.
            If Not ContainsKey(key) Then
                TryAdd(key, EIPPack)
            Else
                Throw New PLCDriverException(120, "Key already exists in que")
            End If
        End SyncLock
    End Sub
    Public Sub DeQueue(ByVal key As Integer)
        SyncLock LockObject
            Dim offthequeue As New EIPPacket   'Used to Dequeue
            ' A key that is not present leaves the dictionary unchanged and raises no error.
            TryRemove(key, offthequeue)
        End SyncLock
    End Sub
    Public Function Peek() As EIPPacket
        SyncLock LockObject
            If Count > 0 Then
                Return Item(FindHighestPriority)
            Else
                Return Nothing
            End If
        End SyncLock
    End Function
    Public Function FindHighestPriority() As Integer
        SyncLock LockObject
            If Count <= 0 Then Return -1
            Dim CurrentPriority As Integer = 65535
            Dim ReturnKey As Integer
            For Each Key In Keys
                ' A lower Priority wins. On a tie, either a key more than 1000 above the current
                ' pick or a smaller key takes over. Example: with keys 5 and then 3 at priority 1,
                ' the result is 3.
                If (Item(Key).Priority < CurrentPriority OrElse (Item(Key).Priority = CurrentPriority And Key - ReturnKey > 1000)) OrElse (Item(Key).Priority = CurrentPriority And Key - ReturnKey <= 100 And Key < ReturnKey) Then
                    ReturnKey = Key
                    CurrentPriority = Item(Key).Priority
                End If
            Next
            Return ReturnKey
        End SyncLock
    End Function
End Class
