Imports System.Threading
Imports SeltaVel.AdvancedHMI.Drivers.Common

''' <summary>
''' EtherNet/IP encapsulation layer under CIP, over EIPTransport. It registers a session before the
''' first request, then sends each packet of SendQue in priority order, one in flight at a time,
''' and raises the reply's data as UnconnectedDataReceived or ConnectedDataReceived.
''' </summary>
Public Class EIPEncapsulation
    Implements IDisposable

    Public Event UnconnectedDataReceived As EventHandler(Of PlcComEventArgs)
    Public Event ConnectedDataReceived As EventHandler(Of PlcComEventArgs)
    Public Event ComError As EventHandler(Of PlcComEventArgs)
    Public Event ConnectionClosed As EventHandler

    ''' <summary>Packets waiting to be sent or answered, under their transaction numbers</summary>
    Public SendQue As New EIPPriorityQueue

    Private Const RegisterSessionCommand As UInt16 = &H65
    Private Const SendRRDataCommand As UInt16 = &H6F
    Private Const SendUnitDataCommand As UInt16 = &H70
    ''' <summary>
    ''' Milliseconds from a send to its -20. CIP waits 1000 ms for a tag's type, 1500 ms for a
    ''' Forward Close and 2000 ms for a Forward Open, which may first register a session, so the -20
    ''' reaches CIP while it still waits.
    ''' </summary>
    Private Const ReplyTimeout As Integer = 750

    Private WithEvents TransportLayer As New EIPTransport
    Private SessionHandle As UInt32
    Private SessionRegistered As New AutoResetEvent(False)
    Private ReplyReceived As New AutoResetEvent(False)
    Private InFlight As EIPPacket
    Private SendQueueThread As Thread
    Private StopThread As Boolean
    Private SendLock As New Object
    Private NumberLock As New Object
    Private LastTransactionNumber As Integer

    ''' <summary>The controller's address, handed to the transport</summary>
    Public Property IPAddress As String
        Get
            Return TransportLayer.IPAddress
        End Get
        Set(value As String)
            TransportLayer.IPAddress = value
        End Set
    End Property

#Region "Send"

    ''' <summary>
    ''' Sends an unconnected message (SendRRData): a null address item and an &amp;HB2 data item.
    ''' The transaction number travels in the sender context.
    ''' </summary>
    Public Sub SendRRData(ByVal data As Byte(), ByVal transactionNumber As Integer, ByVal ownerObjectID As Long)
        Dim packet As New EIPPacket
        packet.Command = SendRRDataCommand
        packet.TransactionNumber = transactionNumber
        packet.OwnerObjectID = ownerObjectID
        packet.SenderContext = BitConverter.GetBytes(CLng(transactionNumber))
        QueuePacket(packet, New CommonPacketItem, &HB2, data)
    End Sub

    ''' <summary>
    ''' Sends a connected message (SendUnitData): an &amp;HA1 address item with the connection ID
    ''' and an &amp;HB1 data item led by sequenceNumber as the sequence count.
    ''' </summary>
    Public Sub SendUnitData(ByVal data As Byte(), ByVal connectionID As UInt32, ByVal sequenceNumber As Integer, ByVal ownerObjectID As Long)
        Dim packet As New EIPPacket
        packet.Command = SendUnitDataCommand
        packet.TransactionNumber = sequenceNumber
        packet.OwnerObjectID = ownerObjectID
        Dim address As New CommonPacketItem
        address.TypeID = &HA1
        address.Data.AddRange(BitConverter.GetBytes(connectionID))
        Dim unitData(data.Length + 1) As Byte
        BitConverter.GetBytes(CUShort(sequenceNumber And &HFFFF)).CopyTo(unitData, 0)
        data.CopyTo(unitData, 2)
        QueuePacket(packet, address, &HB1, unitData)
    End Sub

    ''' <summary>
    ''' The interface handle and time-out (6 zero bytes) come before the common packet format, so
    ''' the message's service code stands at CommandSpecificData(16).
    ''' </summary>
    Private Sub QueuePacket(ByVal packet As EIPPacket, ByVal address As CommonPacketItem, ByVal dataType As UInt16, ByVal data As Byte())
        Dim cpf As New CommonPacket
        cpf.Items.Add(address)
        Dim item As New CommonPacketItem
        item.TypeID = dataType
        item.Data.AddRange(data)
        cpf.Items.Add(item)
        packet.CommandSpecificData.AddRange(New Byte(5) {})
        packet.CommandSpecificData.AddRange(cpf.GetBytes)
        SendQue.EnQueue(packet, packet.TransactionNumber)
        SyncLock SendLock
            If SendQueueThread Is Nothing OrElse Not SendQueueThread.IsAlive Then
                StopThread = False
                SendQueueThread = New Thread(AddressOf SendQueProcessor)
                SendQueueThread.Name = "EIPSendQueProcessor"
                SendQueueThread.IsBackground = True
                SendQueueThread.Start()
            End If
        End SyncLock
    End Sub

    Private Sub SendQueProcessor()
        While Not StopThread
            Dim packet As EIPPacket = SendQue.Peek
            If packet Is Nothing Then
                Thread.Sleep(1)
                Continue While
            End If
            Try
                If SessionHandle = 0 Then RegisterSession()
                packet.SessionHandle = SessionHandle
                InFlight = packet
                ReplyReceived.Reset()
                If Not SendAndWait(packet, ReplyReceived) Then
                    SendQue.DeQueue(packet.TransactionNumber)
                    OnComError(New PlcComEventArgs(-20, "No response from controller", CUShort(packet.TransactionNumber And &HFFFF), packet.OwnerObjectID))
                End If
            Catch ex As Exception
                SendQue.DeQueue(packet.TransactionNumber)
                Dim errorCode As Integer = -20
                If TypeOf ex Is PLCDriverException AndAlso CType(ex, PLCDriverException).ErrorCode <> 0 Then errorCode = CType(ex, PLCDriverException).ErrorCode
                OnComError(New PlcComEventArgs(errorCode, ex.Message, CUShort(packet.TransactionNumber And &HFFFF), packet.OwnerObjectID))
            End Try
        End While
    End Sub

    Private Sub RegisterSession()
        Dim register As New EIPPacket
        register.Command = RegisterSessionCommand
        ' Protocol version 1, no options.
        register.CommandSpecificData.AddRange(New Byte() {1, 0, 0, 0})
        SessionRegistered.Reset()
        If Not SendAndWait(register, SessionRegistered) OrElse SessionHandle = 0 Then
            Throw New PLCDriverException(-20, "No session registered with " & IPAddress)
        End If
    End Sub

    ''' <summary>
    ''' Sends a packet and waits until its reply sets replied, ReplyTimeout in all: SendData waits
    ''' for the reply's first bytes, and the reply's handler gets what is left.
    ''' </summary>
    Private Function SendAndWait(ByVal packet As EIPPacket, ByVal replied As AutoResetEvent) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew
        TransportLayer.SendData(packet, True, ReplyTimeout)
        Return replied.WaitOne(CInt(Math.Max(0, ReplyTimeout - watch.ElapsedMilliseconds)))
    End Function

    ''' <summary>
    ''' The next number from 1 to max that no packet in SendQue holds.
    ''' </summary>
    Public Function GetNextTransactionNumber(ByVal max As Integer) As Integer
        SyncLock NumberLock
            Do
                If LastTransactionNumber >= max Then
                    LastTransactionNumber = 1
                Else
                    LastTransactionNumber += 1
                End If
            Loop While SendQue.ContainsKey(LastTransactionNumber)
            Return LastTransactionNumber
        End SyncLock
    End Function

#End Region

#Region "Receive"

    Private Sub TransportLayer_DataReceived(ByVal sender As Object, ByVal e As TCPComEventArgs) Handles TransportLayer.DataReceived
        Dim received(e.StateObject.CurrentIndex - 1) As Byte
        Array.Copy(e.StateObject.data, received, received.Length)
        Dim reply As New EIPPacket(received)
        If reply.Command = RegisterSessionCommand Then
            If reply.Status = 0 Then SessionHandle = reply.SessionHandle
            SessionRegistered.Set()
            Return
        End If
        Dim request As EIPPacket = InFlight
        If reply.Status <> 0 Then
            Finish(request.TransactionNumber)
            OnComError(New PlcComEventArgs(CInt(reply.Status), "EtherNet/IP encapsulation status " & reply.Status, CUShort(request.TransactionNumber And &HFFFF), request.OwnerObjectID))
            Return
        End If
        Dim items(reply.CommandSpecificData.Count - 7) As Byte
        reply.CommandSpecificData.CopyTo(6, items, 0, items.Length)
        Dim cpf As New CommonPacket(items)
        Dim pending As EIPPacket = Nothing
        Dim owner As Long = 0
        If reply.Command = SendRRDataCommand Then
            ' The request is found again through the sender context.
            Dim transactionNumber As Integer = CInt(BitConverter.ToInt64(reply.SenderContext, 0))
            If SendQue.TryGetValue(transactionNumber, pending) Then owner = pending.OwnerObjectID
            Finish(transactionNumber)
            RaiseEvent UnconnectedDataReceived(Me, New PlcComEventArgs(cpf.FindType(&HB2).Data.ToArray, "", CUShort(transactionNumber), owner))
        ElseIf reply.Command = SendUnitDataCommand Then
            ' The connected data starts with the request's sequence count.
            Dim data As Byte() = cpf.FindType(&HB1).Data.ToArray
            Dim sequenceNumber As UInt16 = BitConverter.ToUInt16(data, 0)
            If SendQue.TryGetValue(sequenceNumber, pending) Then owner = pending.OwnerObjectID
            Finish(sequenceNumber)
            Dim message(data.Length - 3) As Byte
            Array.Copy(data, 2, message, 0, message.Length)
            RaiseEvent ConnectedDataReceived(Me, New PlcComEventArgs(message, "", sequenceNumber, owner))
        End If
    End Sub

    ''' <summary>
    ''' Only the reply to the packet in flight wakes the send loop.
    ''' </summary>
    Private Sub Finish(ByVal transactionNumber As Integer)
        SendQue.DeQueue(transactionNumber)
        If InFlight IsNot Nothing AndAlso InFlight.TransactionNumber = transactionNumber Then ReplyReceived.Set()
    End Sub

    Private Sub TransportLayer_ComError(ByVal sender As Object, ByVal e As PlcComEventArgs) Handles TransportLayer.ComError
        OnComError(e)
    End Sub

    Private Sub TransportLayer_ConnectionClosed(ByVal sender As Object, ByVal e As EventArgs) Handles TransportLayer.ConnectionClosed
        ' A new connection needs a new session.
        SessionHandle = 0
        RaiseEvent ConnectionClosed(Me, e)
    End Sub

    Protected Overridable Sub OnComError(ByVal e As PlcComEventArgs)
        RaiseEvent ComError(Me, e)
    End Sub

#End Region

    Public Sub CloseConnection()
        TransportLayer.CloseConnection()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopThread = True
        TransportLayer.Dispose()
        GC.SuppressFinalize(Me)
    End Sub

End Class
