Imports System.Net.Sockets
Imports System.Net
Imports System.Net.NetworkInformation
Imports System.Threading
Imports System.Windows.Forms
Imports SeltaVel.AdvancedHMI.Drivers.Common
Imports System.Collections.Concurrent
Imports System.ComponentModel
Imports Microsoft.Win32
Imports System.Globalization

Public Class ADSforTwinCAT
    Implements IDisposable

#Region "Events and Event Handlers"

#Region "Event Handlers"

    ''' <summary>
    ''' Raised when data has been received by the transport layer
    ''' </summary>
    ''' <param name="sender">ADS DLL</param>
    ''' <param name="e">Additional information about the event</param>
    ''' <remarks></remarks>
    Public Event DataReceived As EventHandler(Of PlcComEventArgs)

    ''' <summary>
    ''' Raised when the remote device closes the connection or the connection times out
    ''' </summary>
    ''' <param name="sender">transport layer object</param>
    ''' <param name="e">Additional information about the event.</param>
    ''' <remarks>When raised the application should call CloseConnection</remarks>
    Public Event ConnectionClosed As EventHandler

    ''' <summary>
    ''' Raised when an internal communication error has occured.
    ''' </summary>
    ''' <param name="sender">EIP DLL</param>
    ''' <param name="e">Additional information about the event.</param>
    ''' <remarks></remarks>
    Public Event ComError As EventHandler(Of PlcComEventArgs)

#End Region
#Region "Event Callers"

    ''' <summary>
    ''' Raises the ConnectionClosed event.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnConnectionClosed(ByVal e As EventArgs)
        RaiseEvent ConnectionClosed(Me, e)
    End Sub

    ''' <summary>
    ''' Raises the DataReceived event.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Protected Overridable Sub OnDataReceived(ByVal e As PlcComEventArgs)
        RaiseEvent DataReceived(Me, e)
    End Sub

    ''' <summary>
    ''' Raises a ComError event.
    ''' </summary>
    ''' <param name="e"></param>
    ''' <remarks>Derived classes may want to override this method.</remarks>
    Protected Overridable Sub OnComError(ByVal e As PlcComEventArgs)
        RaiseEvent ComError(Me, e)
    End Sub

#End Region
#End Region

#Region "Public Methods"
    Public Sub New()
        Dim addr As System.Net.IPAddress
        Dim ipHostInfo As System.Net.IPHostEntry
        Dim NumberOfNICs As Integer

        ' Get mac address to create unique ID
        NumberOfNICs = NetworkInterface.GetAllNetworkInterfaces().Length
        MacID = ""

        Dim i As Integer
        ' The loop stops at the first interface whose physical address string has at least 12 hex
        ' digits.
        While i < NumberOfNICs And MacID.Length < 12
            MacID = NetworkInterface.GetAllNetworkInterfaces()(i).GetPhysicalAddress.ToString()
            i += 1
        End While

        ipHostInfo = Dns.GetHostEntry(Dns.GetHostName)
        i = 0
        ' Field initializers run before this body, so the target address compared here is always
        ' the default in m_IPAddress, never one set later through TargetIPAddress.
        Dim TargetArray As Byte() = IPAddress.Parse(m_IPAddress).GetAddressBytes
        While (i < ipHostInfo.AddressList.Length) AndAlso Not (ipHostInfo.AddressList(i).GetAddressBytes.Length = 4 AndAlso TargetArray(0) = ipHostInfo.AddressList(i).GetAddressBytes()(0))
            i += 1
        End While
        If i < ipHostInfo.AddressList.Length Then
            addr = ipHostInfo.AddressList(i)
            Dim b As Byte() = addr.GetAddressBytes()
            If b.Length >= 4 Then
                m_myAMSNetID = New Byte() {b(0), b(1), b(2), b(3), 1, 1}
            Else
                m_myAMSNetID = New Byte() {&H63, &H63, &H63, &H63, 1, 1}
            End If
        Else
            ' With no interface reporting a 12-digit MAC, the net ID keeps its field default.
            If MacID.Length >= 12 Then
                Mac1 = UInt16.Parse(MacID.Substring(6, 2), System.Globalization.NumberStyles.HexNumber)
                Mac2 = UInt16.Parse(MacID.Substring(8, 2), System.Globalization.NumberStyles.HexNumber)
                Mac3 = UInt16.Parse(MacID.Substring(10, 2), System.Globalization.NumberStyles.HexNumber)
                ' Fallback when no address matches: 99 followed by the last three MAC bytes, then
                ' .1.1.
                m_myAMSNetID = New Byte() {&H63, CByte(Mac1 And &HFF), CByte(Mac2 And &HFF), CByte(Mac3 And &HFF), 1, 1}
            End If
        End If
        Dim Path As String = "HKEY_LOCAL_MACHINE\Software\Beckhoff\TwinCAT\System"

        ' Check registry for override
        If Not Microsoft.Win32.Registry.GetValue(Path, "AmsNetId", Nothing) Is Nothing Then
            Dim b As Byte() = CType(Microsoft.Win32.Registry.GetValue(Path, "AmsNetId", Nothing), Byte())
            If b.Length >= 6 Then
                m_myAMSNetID = New Byte() {b(0), b(1), b(2), b(3), b(4), b(5)}
            End If
        End If

        TransportLayer = New EIPTransport
        ' 38 bytes is the 6-byte TCP prefix plus the 32-byte AMS header. Bytes 26 and 27 are the
        ' low word of the AMS data length field, which the transport uses to find the end of a
        ' frame.
        TransportLayer.HeaderSize = 38
        TransportLayer.LowByteSizeIndex = 26
        TransportLayer.HighByteSizeIndex = 27
        ' 48898 is the standard AMS over TCP port.
        TransportLayer.Port = 48898

        ' We must hook up the events from the transport layer
        ' at this level and raise them again, changing the 
        ' PLCComEventargs, adding the buffers.
        AddHandler TransportLayer.DataReceived, AddressOf TransportDataReceived
        AddHandler TransportLayer.ConnectionClosed, AddressOf TransportConnectionClosed
        AddHandler TransportLayer.ComError, AddressOf TransportError
    End Sub


#Region "Public TC Methods"


    ''' <summary>
    ''' This method sends a ReadAny command to a server. Poll the EIP dll for receive data
    ''' format to interpret it.
    ''' </summary>
    ''' <param name="indexGroup">Index group to read from</param>
    ''' <param name="indexOffset">Index Offset to read from</param>
    ''' <param name="bytesToRead">Number of bytes to read</param>
    ''' <returns>Invoke ID of transactions or negative error code.</returns>
    ''' <remarks></remarks>
    Public Function ReadAny(ByVal indexGroup As Long, ByVal indexOffset As Long, ByVal bytesToRead As Integer, ByVal invokeID As Integer, ByVal ownerObjectID As Long) As Integer
        Dim readData(11) As Byte

        BitConverter.GetBytes(Convert.ToUInt32(indexGroup)).CopyTo(readData, 0)
        BitConverter.GetBytes(Convert.ToUInt32(indexOffset)).CopyTo(readData, 4)
        ' The 12-byte request is index group, index offset and length, each four bytes in
        ' BitConverter order.
        BitConverter.GetBytes(bytesToRead).CopyTo(readData, 8)

        Return SendAMSPacket(ADSCommand.Read, readData, invokeID, ownerObjectID)
    End Function


    Public Function ReadSymbolInfo(ByVal symbol As String, ByVal invokeID As Integer, ByVal ownerObjectID As Long) As TcAdsSymbolInfo

        ' Symbol lookups run one at a time because each one blocks until its own reply arrives.
        SyncLock ReadSymbolLock
            Dim sendData() As Byte
            Dim Results As Integer
            Dim arr() As Byte
            Dim info As TcAdsSymbolInfo

            Dim writeData As List(Of Byte)
            arr = System.Text.Encoding.ASCII.GetBytes(symbol.ToUpper(CultureInfo.InvariantCulture))
            ' The buffer is 16 header bytes, the name, and one trailing zero byte. For "MAIN.X"
            ' the write length is 7 and the buffer is 23 bytes. Bytes 4 to 7 stay zero for the
            ' index offset.
            sendData = New Byte(16 + arr.Length + 1 - 1) {}
            BitConverter.GetBytes(Convert.ToUInt32(&HF009)).CopyTo(sendData, 0)
            ' The read length is 65535, so the reply may be as long as the server needs.
            BitConverter.GetBytes(Convert.ToUInt32(UShort.MaxValue)).CopyTo(sendData, 8)
            BitConverter.GetBytes(Convert.ToUInt32(arr.Length + 1)).CopyTo(sendData, 12)
            arr.CopyTo(sendData, 16)
            SendAMSPacket(ADSCommand.ReadWrite, sendData, invokeID, ownerObjectID)
            ' The first lookup is allowed 25000 ms and later ones 2000 ms. The flag is only set
            ' after a lookup gets a reply.
            If FirstReadCompleted = True Then
                Results = WaitForResponse(invokeID, 2000)
            Else
                Results = WaitForResponse(invokeID, 25000)
            End If
            If Not Results = 0 Then
                Throw New PLCDriverException(Results, "No Response from TwinCAT (GetSymbolInfo)")
            End If
            FirstReadCompleted = True
            ' get data here
            Dim Response As AMSTCPPacket
            ' The reply is read from the slot filled by TransportDataReceived for this invoke ID's
            ' low byte. The caller's ID must not share that low byte with another pending request.
            Response = New AMSTCPPacket(ReturnedData(invokeID And &HFF).RawData, ReturnedData(invokeID And &HFF).RawData.Length)
            Dim r As New ADSReadWriteResponse(Response.EncapsulatedData)
            If r.Result = 0 Then
                writeData = r.EncapsulatedData
                ' Deconstruct the ADS header
                info = New TcAdsSymbolInfo(writeData)
                Return info
            Else
                Throw New PLCDriverException(Convert.ToInt32(r.Result), "ADS Error (GetSymbolInfo)")
            End If
        End SyncLock
    End Function

    Public Function ReadGroup(ByVal itemGroup As List(Of TcAdsSymbolReadWrite), ByVal invokeID As Integer, ByVal ownerObjectID As Long) As Integer
        Dim Size As Long
        ' calculate the size of the Read Group:

        Dim readData(15 + (12 * itemGroup.Count)) As Byte
        For j = 0 To itemGroup.Count - 1
            Size += itemGroup(j).Size * itemGroup(j).Elements
        Next
        ' Set up the header
        BitConverter.GetBytes(&HF080).CopyTo(readData, 0)
        ' The item count goes in the index offset field.
        BitConverter.GetBytes(itemGroup.Count).CopyTo(readData, 4)
        ' The read length adds 4 bytes per item for the per-item result code. For one 4-byte item
        ' and one 2-byte item with 10 elements: 4 + 20 + 8 = 32, the write length is 24, and the
        ' buffer is 16 + 24 = 40 bytes. An empty list sends only the 16-byte header with zero
        ' counts.
        BitConverter.GetBytes(Convert.ToUInt32(Size + (4 * itemGroup.Count))).CopyTo(readData, 8)
        BitConverter.GetBytes(Convert.ToUInt32(itemGroup.Count * 12)).CopyTo(readData, 12)

        'Now set up the subsequent groups of subitems:
        For j = 0 To itemGroup.Count - 1
            ' uint32, uint32, uint32
            BitConverter.GetBytes(Convert.ToUInt32(itemGroup(j).IndexGroup)).CopyTo(readData, 16 + (j * 12))
            BitConverter.GetBytes(Convert.ToUInt32(itemGroup(j).IndexOffset)).CopyTo(readData, 20 + (j * 12))
            BitConverter.GetBytes(Convert.ToUInt32(itemGroup(j).Size * itemGroup(j).Elements)).CopyTo(readData, 24 + (j * 12))
        Next

        Return SendAMSPacket(ADSCommand.ReadWrite, readData, invokeID, ownerObjectID)
    End Function

    ''' <summary>
    ''' This method sends a WriteAny command to the server. Poll the respective resource
    ''' to verify write was successful.
    ''' </summary>
    ''' <param name="indexGroup">IndexGroup in server to write to</param>
    ''' <param name="indexOffset">IndexOffset within group to write to</param>
    ''' <param name="bytesToWrite">Bytes to be written.</param>
    ''' <returns>String value containing the invokeID to identify the transaction.</returns>
    ''' <remarks></remarks>
    Public Function WriteAny(ByVal indexGroup As Long, ByVal indexOffset As Long, ByVal bytesToWrite() As Byte, ByVal invokeID As Integer, ByVal ownerObjectID As Long) As String
        Dim WriteDataS() As Byte
        ' ReDim takes an upper bound, so the buffer is 12 + data length bytes.
        ReDim WriteDataS(Convert.ToInt32(11 + bytesToWrite.Length))
        Try
            BitConverter.GetBytes(Convert.ToUInt32(indexGroup)).CopyTo(WriteDataS, 0)
            BitConverter.GetBytes(Convert.ToUInt32(indexOffset)).CopyTo(WriteDataS, 4)
            BitConverter.GetBytes(Convert.ToUInt32(bytesToWrite.Length)).CopyTo(WriteDataS, 8)
            bytesToWrite.CopyTo(WriteDataS, 12)
        Catch ex As Exception
            Throw New PLCDriverException(-21, "BitConvert " & ex.Message)
        End Try
        Try
            SendAMSPacket(ADSCommand.Write, WriteDataS, invokeID, ownerObjectID)
        Catch ex As Exception
            Throw New PLCDriverException(-23, "SendAMS " & ex.Message)
        End Try
        ' The caller's invoke ID is returned as a string, not the value returned by SendAMSPacket.
        Return Convert.ToString(invokeID)
    End Function
    ''' <summary>
    ''' Gets the current invoke ID.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetInvokeID() As Integer
        ' LastInvokeID is shared by every instance, so the lock is too.
        SyncLock GetType(ADSforTwinCAT)
            Dim inUse As Boolean
            If LastInvokeID < UInt16.MaxValue Then
                LastInvokeID += 1
            Else
                LastInvokeID = 1
            End If
            ' IDs run from 1 to 65535 and skip any number still carried by a queued packet. The
            ' scan repeats after each increment until a free number is found.
            Do While True
                For Each item As AMSTCPPacket In SendQue
                    If item.TransactionNumber = LastInvokeID Then
                        inUse = True
                    End If
                Next
                If inUse Then
                    LastInvokeID += 1
                    If LastInvokeID > UInt16.MaxValue Then LastInvokeID = 0
                    inUse = False
                Else
                    Exit Do
                End If
            Loop
            Return LastInvokeID
        End SyncLock
    End Function
    ''' <summary>
    ''' Sends a command (AMS Packet) to the server. This is level 1, and is placed in a que.
    ''' </summary>
    ''' <param name="CommandID">AMS Command value to be sent.</param>
    ''' <param name="dataS">AMS Data to be sent.</param>
    ''' <param name="invokeID">InvokeID to use for source port.</param>
    ''' <returns>TransactionNumber(InvokeID) for polling comms to determine
    ''' if the command succeded.</returns>
    ''' <remarks></remarks>
    Public Function SendAMSPacket(ByVal commandID As UInt16, ByVal dataS() As Byte, ByVal invokeID As Integer, ByVal ownerObjectID As Long _
                              ) As Integer

        Dim p As New AMSTCPPacket(Me.ServerNetID, Me.ServerPort, Me.MyAMSNetID, Me.m_SourceAMSPort)
        p.CommandId = commandID
        Dim i As Integer
        For i = 0 To dataS.Length - 1
            p.EncapsulatedData.Add(dataS(i))
        Next
        p.TransactionNumber = invokeID
        p.OwnerObjectID = ownerObjectID
        ' connect is called on every send until a derived class sets RouteAdded.
        If Not RouteAdded Then connect()
        ' The slot is cleared before queuing so a flag left over from an earlier transaction with
        ' the same low byte is not taken as this reply.
        Responded(invokeID And &HFF) = False
        QueuePacket(p)
        ' Only the low byte is returned, which is the slot index used by Responded and
        ' ReturnedData.
        Return p.TransactionNumber And &HFF

    End Function
    ''' <summary>
    ''' Overriden by the OPC DLL
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overridable Sub connect()

    End Sub
#End Region

    Public Sub TransportDataReceived(ByVal sender As Object, ByVal e As TCPComEventArgs)
        Dim referencedBuffer() As Byte
        ReDim referencedBuffer(e.StateObject.CurrentIndex - 1)
        Array.ConstrainedCopy(e.StateObject.data, 0, referencedBuffer, 0, referencedBuffer.Length)
        ' Offset 34 is the invoke ID field: a 6-byte TCP prefix plus 28 bytes into the 32-byte AMS
        ' header. The reply is stored in slot (invokeID And &HFF), so IDs that share a low byte,
        ' such as 5 and 261, overwrite each other's reply and flag.
        Dim invokeID As Integer = BitConverter.ToInt32(referencedBuffer, 34)
        Me.ReturnedData(invokeID And &HFF) = New PlcComEventArgs(referencedBuffer, Nothing, CType(invokeID, UShort), e.StateObject.OwnerObjectID)
        Responded(CByte(invokeID And &HFF)) = True
        OnDataReceived(Me.ReturnedData(invokeID And &HFF))
    End Sub
    Private Sub TransportConnectionClosed(ByVal sender As Object, ByVal e As EventArgs)
        ' Stopping the worker and clearing RouteAdded makes the next SendAMSPacket call connect()
        ' and requeue through a new thread.
        StopThread = True
        RouteAdded = False
        OnConnectionClosed(e)
    End Sub

    Public Sub TransportError(ByVal sender As Object, ByVal e As PlcComEventArgs)
        OnComError(e)
    End Sub
    ''' <summary>
    ''' Level 2:Polls the que checking first if there's a response from the PLC,
    ''' next if the data to be written is (=) to our last transactions request. (No response yet)
    ''' Then if no new data to be sent, we send our Read request for our selected item, data returned
    ''' events are fired as the data is received.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function QueuePacket(ByVal e As AMSTCPPacket) As Integer
        If Me.disposed Then
            Throw New System.ObjectDisposedException("ADS DataLinkLayer")
        End If
        If StopThread Then
            Throw New PLCDriverException("ADSforTwinCAT DLL being stoppped")
        End If
        ' stack overflow is too deep if we start to behave badly, so we put an upper
        ' limit on the maxinum number of simultaneous writes allowed.
        If e Is Nothing Then
            Return 0
        End If
        If e.GetBytes Is Nothing Then
            Return 0
        End If
        If e.GetBytes.Length <= 0 Then
            Return 0
        End If
        ' With more than 50 packets waiting and the worker running, new requests are refused. If
        ' the worker is not running, the packet is still queued and the worker is restarted.
        If SendQue.Count > 50 Then
            If SendQueueThread IsNot Nothing AndAlso SendQueueThread.IsAlive Then
                Throw New PLCDriverException(-21, "Send que full, data request too fast or may have lost connection.")
            End If
        End If
        SyncLock QueueLockObject
            SendQue.Enqueue(e)
        End SyncLock

        SyncLock SendLockObject
            If Not ThreadStarted And Not StopThread Then
                Dim i As Integer
                ' Tries for about one second, 100 × 10 ms, until the worker reports ThreadStarted.
                Do While i < 100 And Not ThreadStarted And Not StopThread
                    Try
                        If SendQueueThread Is Nothing OrElse (Not SendQueueThread.IsAlive And Not ThreadStarted And Not StopThread) Then
                            SendQueueThread = New System.Threading.Thread(New System.Threading.ThreadStart(AddressOf SendQueProcessor))
                            SendQueueThread.Name = "SendQueProcessor"
                            SendQueueThread.IsBackground = True
                            SendQueueThread.Start()
                        End If
                    Catch exS As ThreadStateException
                        Using sw As New System.IO.StreamWriter("DriverErrorLog.log", True)
                            sw.WriteLine("DLLSendData-" & exS.Message)
                            sw.Close()
                        End Using
                    End Try
                    System.Threading.Thread.Sleep(10)
                    i += 1
                Loop
            End If
        End SyncLock
    End Function

    Private Sub SendQueProcessor()
        ThreadStarted = True
        Dim Packet As AMSTCPPacket = Nothing
        While Not StopThread
            Try
                If SendQue.Count > 0 Then

                    ' The packet is peeked, not dequeued, so it stays in SendQue while awaiting
                    ' its reply and GetInvokeID will not hand out its number. Only one packet is
                    ' in flight at a time.
                    SendQue.TryPeek(Packet)
                    If Packet IsNot Nothing Then
                        Try
                            Responded(Packet.TransactionNumber And &HFF) = False
                            TransportLayer.SendData(Packet, True, 35000)
                            ' After a failed wait the packet is dequeued and reported as ComError
                            ' -21. It is not sent again.
                            If WaitForResponse(Packet.TransactionNumber, 4000) <> 0 Then
                                SendRetries += 1
                                If SendRetries > 0 Then
                                    SendRetries = 0
                                    If SendQue.Count > 0 Then
                                        SendQue.TryDequeue(Packet)
                                    End If
                                    OnComError(New PlcComEventArgs(-21, "No Response from PLC(21)", CType(Packet.TransactionNumber, UInt16), Packet.OwnerObjectID))
                                End If
                            Else
                                SendRetries = 0
                                SendQue.TryDequeue(Packet)
                            End If
                        Catch exD As PLCDriverException
                            If SendQue.Count > 0 Then
                                SendQue.TryDequeue(Packet)
                            End If
                            OnComError(New PlcComEventArgs(exD.ErrorCode, exD.Message, CType(Packet.TransactionNumber, UInt16)))
                        End Try
                    Else
                        Try

                            If SendQue.Count > 0 Then
                                SendQue.TryDequeue(Packet)
                            End If
                        Catch ex As Exception

                        End Try
                    End If
                Else
                    ' A 1 ms sleep keeps the idle loop from spinning a core.
                    System.Threading.Thread.Sleep(1)
                End If
            Catch ex As PLCDriverException
                If SendQue.Count > 0 Then
                    SendQue.TryDequeue(Packet)
                End If
                OnComError(New PlcComEventArgs(ex.ErrorCode, ex.Message))
            Catch ex As Exception
                If SendQue.Count > 0 Then
                    SendQue.TryDequeue(Packet)
                    OnComError(New PlcComEventArgs(-23, ex.Message, CType(Packet.TransactionNumber, UInt16), Packet.OwnerObjectID))
                End If
            End Try
        End While
        ' Both flags are reset on exit so a later QueuePacket can start a fresh worker after a
        ' lost connection.
        ThreadStarted = False
        StopThread = False
    End Sub
    Private Function WaitForResponse(ByVal TNS As Integer, ByVal maxWaitTime As Integer) As Integer
        Dim i As Integer = 0
        Dim j As Integer = TNS And &HFF
        ' Polls in 1 ms sleeps and counts iterations, so the real wait is at least maxWaitTime ms
        ' and often longer. Returns -20 on timeout.
        While Not Responded(j) And i < maxWaitTime
            Thread.Sleep(1)
            i += 1
        End While
        If i >= maxWaitTime Then
            Return -20
        Else
            Return 0
        End If
    End Function

#End Region

#Region "Public Properties"

    Public Property TargetIPAddress() As String
        Get
            Return Me.m_IPAddress
        End Get
        Set(ByVal value As String)
            Try
                ' The transport gets the new address before it is stored. If that throws, a
                ' message box is shown and the old address is kept.
                If Not m_IPAddress = value Then
                    If Not TransportLayer Is Nothing Then
                        TransportLayer.IPAddress = value
                    End If
                    Me.m_IPAddress = value
                End If
            Catch ex As Exception
                MessageBox.Show("Invalid IP address")
            End Try
        End Set
    End Property

    Public Property ServerNetID() As String
        Get
            Return m_ServerNetID(0) & "." & m_ServerNetID(1) & "." & m_ServerNetID(2) & "." & m_ServerNetID(3) & "." & m_ServerNetID(4) & "." & m_ServerNetID(5)
        End Get
        Set(ByVal value As String)
            Try
                ' A value that cannot be parsed shows a message box and leaves the previous net ID
                ' in place.
                m_ServerNetID = ADSUtilities.ParseAMSAddress(value)
            Catch ex As Exception
                MessageBox.Show("Invalid AMS Address")
            End Try
        End Set
    End Property

    Public Property ServerPort() As Integer
        Get
            Return Me.m_ServerPort
        End Get
        Set(ByVal value As Integer)
            Me.m_ServerPort = value
        End Set
    End Property
    ''' <summary>
    ''' Gets or Sets the current local AMSNetID
    ''' </summary>
    ''' <value>string representing the current AMSNetId</value>
    ''' <returns>string representing the current AMSNetId</returns>
    ''' <remarks></remarks>
    Private ReadOnly Property MyAMSNetID() As String
        Get
            Return m_myAMSNetID(0) & "." & m_myAMSNetID(1) & "." & m_myAMSNetID(2) & "." & m_myAMSNetID(3) & "." & m_myAMSNetID(4) & "." & m_myAMSNetID(5)
        End Get

    End Property
#End Region
#Region "Private and protected declarations"
    ' Transport layer (EIP for OPC. UDP for ADS.
    ' Since both protocols use IP, DLL's e.g. error codes, sockets
    ' can be closed and disposed of in the UDP DLL.
    Private TransportLayer As EIPTransport
    Protected UDPSocket As Socket
    Protected RouteAdded As Boolean

#Region "Event Fields"

    ''' <summary>
    ''' Both this array and ReturnedData hold 256 slots indexed by the low byte of the invoke ID.
    ''' Only 256 distinct transactions can be tracked at once.
    ''' </summary>
    Private Responded(255) As Boolean
    Protected MacID As String

    '***********************************
    '* IP Address and Port Information *
    '***********************************
    Protected Mac1 As UInt16
    Protected Mac2 As UInt16
    Protected Mac3 As UInt16
    Protected Mac4 As UInt16
    Protected m_IPAddress As String = "192.168.2.6"
    Protected m_ServerNetID() As Byte = New Byte() {192, 168, 0, 1, 1, 1}
    Protected m_ServerPort As Integer = 801
    Protected m_myAMSNetID() As Byte = New Byte() {99, 99, CByte(Mac1 And &HFF), CByte(Mac2 And &HFF), 1, 1}
    ''' <summary>
    ''' The source port is chosen at random from 32000 to 32199 for each instance.
    ''' </summary>
    Protected m_SourceAMSPort As Integer = 32000 + rnd.Next(200)

    Private Shared rnd As New Random

#End Region
#End Region

#Region "Driver helper methods and properties"

    Private ReadSymbolLock As New Object

    Private FirstReadCompleted As Boolean

#End Region

#Region "Que Variables"

    Private Shared LastInvokeID As Integer

    Private ReturnedData(255) As PlcComEventArgs


    ' AMS commands with data have an invokeID higher byte used as unique transaction number
    ' and the lower byte is a pointer to the receive need to set flags in responded array
    ' so if we are to use more that 256 at one time, we must have space for them.
    ' Not all commands are written before they are received, therefore must queue them.
    ' this is called by each command and the responses are returned here. IF we establish a maximum
    ' buffer size of 256 (levels) then the responses can be retrieved by using &H0ff as the pointer to the slot
    ' we can use a single exception for the communications buffer being full.
    ' levels may have to be deep enough to account for transmission delays (~5 seconds?)
    Private SendQue As New ConcurrentQueue(Of AMSTCPPacket)
    Private SendLockObject As New Object()
    Private QueueLockObject As New Object()
    Private StopThread As Boolean
    Private ThreadStarted As Boolean
    Private SendQueueThread As Thread
    Private SendRetries As Integer
#End Region

#Region "IDisposable Support"
    Private disposed As Boolean
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) below.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        Dim i As Integer
        If Not Me.disposed Then
            If disposing Then
                StopThread = True
                disposed = True
                If SendQueueThread IsNot Nothing Then
                    ' Waits up to about one second for the worker loop to see StopThread and exit
                    ' before the transport is closed.
                    While i < 100 And ThreadStarted
                        i += 1
                        Thread.Sleep(10)
                    End While
                End If
                If TransportLayer IsNot Nothing Then
                    TransportLayer.CloseConnection()
                    TransportLayer.Dispose()
                End If
                System.Threading.Thread.Sleep(10)
                SendQueueThread = Nothing
                Try
                    If UDPSocket IsNot Nothing Then
                        UDPSocket.Close()
                        UDPSocket.Dispose()
                    End If
                Catch ex As Exception
                End Try
                If TransportLayer IsNot Nothing Then
                    TransportLayer.CloseConnection()
                    TransportLayer.Dispose()
                End If
            End If
        End If
    End Sub
#End Region

End Class
