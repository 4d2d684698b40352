' Carries request and reply bytes between the driver and a PLC over one socket. SendData opens the
' connection on demand, starts an asynchronous read when a reply is expected, sends the packet and
' waits for the read. DataReceivedCallback keeps reading into the same state buffer until a header
' plus the length in that header has arrived, then raises DataReceived. Failures are reported
' through ComError. CloseConnection raises ConnectionClosed and discards the socket, so the next
' SendData reconnects.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports SeltaVel.AdvancedHMI.Drivers.Common

Public Class EIPTransport
    Implements IDisposable

    Private TCPSocket As Socket
    Public Event DataReceived As EventHandler(Of TCPComEventArgs)
    Public Event ConnectionClosed As EventHandler
    Public Event ComError As EventHandler(Of PlcComEventArgs)

    ''' <summary>
    ''' The delegate is built once here and reused by each BeginReceive in SendData.
    ''' </summary>
    Private DataReceivedCallBackDelegate As AsyncCallback

    Private m_IPAddress As String = "192.168.0.1"
    ''' <summary>
    ''' 44818 is the standard EtherNet/IP TCP port.
    ''' </summary>
    Private m_Port As UInt16 = 44818

    Public Sub New()
        DataReceivedCallBackDelegate = AddressOf DataReceivedCallback
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If disposing Then
            CloseConnection()
        End If
    End Sub

    Public Property IPAddress As String
        Get
            Return m_IPAddress
        End Get
        Set(ByVal value As String)
            ' The text is kept as given, an IP address or a host name that connect resolves. A
            ' change drops an open connection, and the next SendData reconnects.
            If m_IPAddress <> value Then
                If TCPSocket IsNot Nothing AndAlso TCPSocket.Connected Then
                    CloseConnection()
                End If
                m_IPAddress = value
            End If
        End Set
    End Property

    Friend Property Port As UInt16
        Get
            Return m_Port
        End Get
        Set(value As UInt16)
            ' As with IPAddress, changing the port closes any open connection, and the next
            ' SendData reconnects.
            If Not m_Port = value Then
                If TCPSocket IsNot Nothing AndAlso TCPSocket.Connected Then
                    CloseConnection()
                End If
                m_Port = value
            End If
        End Set
    End Property

    Private Property m_ProtocolType As Net.Sockets.ProtocolType = Net.Sockets.ProtocolType.Tcp
    Public Property ProtocolType As Net.Sockets.ProtocolType
        Get
            Return m_ProtocolType
        End Get
        Set(value As Net.Sockets.ProtocolType)
            m_ProtocolType = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed header length in bytes that must be received before the length field is trusted.
    ''' </summary>
    Private m_HeaderSize As Integer = 24
    Public Property HeaderSize As Integer
        Get
            Return m_HeaderSize
        End Get
        Set(value As Integer)
            m_HeaderSize = value
        End Set
    End Property

    ''' <summary>
    ''' The length field is read little-endian from these two header positions. Example: byte 2 = 16
    ''' and byte 3 = 1 give 16 + 256 = 272, so a message is complete at 24 + 272 = 296 bytes.
    ''' </summary>
    Private m_LowByteSizeIndex As Integer = 2
    Public Property LowByteSizeIndex As Integer
        Get
            Return m_LowByteSizeIndex
        End Get
        Set(value As Integer)
            m_LowByteSizeIndex = value
        End Set
    End Property

    Private m_HighByteSizeIndex As Integer = 3
    Public Property HighByteSizeIndex As Integer
        Get
            Return m_HighByteSizeIndex
        End Get
        Set(value As Integer)
            m_HighByteSizeIndex = value
        End Set
    End Property

    ''' <summary>
    ''' A literal address is used directly. Otherwise the host name is resolved through DNS and its
    ''' first address is taken. Any resolution error becomes PLCDriverException.
    ''' </summary>
    Private Sub connect()
        Dim ip As New System.Net.IPAddress(0)
        Dim endPoint As IPEndPoint

        'Determine if this is a valid ip address. 
        'Setup a TCP/IP Connection
        If System.Net.IPAddress.TryParse(m_IPAddress, ip) Then
            endPoint = New IPEndPoint(ip, m_Port)
        Else
            Dim iphost As Net.IPHostEntry
            Try
                iphost = Dns.GetHostEntry(m_IPAddress)
                endPoint = New IPEndPoint(iphost.AddressList(0), m_Port)
            Catch ex As Exception
                ' Socket Invalid Address
                Throw New PLCDriverException("Can't resolve the address " & m_IPAddress)
            End Try
        End If

        'Create the socket object
        If TCPSocket Is Nothing OrElse Not TCPSocket.Connected Then

            If (m_ProtocolType = Net.Sockets.ProtocolType.Tcp) Then

                TCPSocket = New Socket(endPoint.AddressFamily, SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)

                TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, 5000)
                TCPSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            Else
                'This is for possible usage with UDP, but the driver needs additional work for that. 
                TCPSocket = New Socket(endPoint.AddressFamily, SocketType.Dgram, m_ProtocolType)
            End If
            TCPSocket.SendTimeout = 2000
            TCPSocket.ReceiveBufferSize = 20480
        End If

        Try
            TCPSocket.Blocking = False
            ' The connect runs non-blocking. Connected is polled every 10 ms for up to 150 tries,
            ' about 1.5 seconds, before the connection is closed and code -34 is thrown.
            Dim result As IAsyncResult = TCPSocket.BeginConnect(endPoint, AddressOf ConnectCallback, Nothing)
            Dim i As Integer
            While Not TCPSocket.Connected And i < 150
                Thread.Sleep(10)
                i += 1
            End While
            If i >= 150 Then
                CloseConnection()
                Throw New PLCDriverException(-34, "Could not connect to " & m_IPAddress & ", port " & m_Port & ". Timed out")
            End If

        Catch ex As SocketException
            ' Socket error code 10035 is let through to the writability check below. Any other
            ' socket error is rethrown with the address attached.
            If Not ex.NativeErrorCode.Equals(10035) Then
                Throw New PLCDriverException(m_IPAddress & " " & ex.Message)
            End If
        End Try

        TCPSocket.Blocking = True

        'Check Socket Status
        If TCPSocket.Poll(2000, SelectMode.SelectWrite) = False Then
            CloseConnection()
            'throw an exception here.
            Throw New PLCDriverException(-35, "Could not connect to " & m_IPAddress & ". ")
        End If

        TCPSocket.SendBufferSize = 1
    End Sub


    ''' <summary>
    ''' Exceptions from EndConnect are swallowed. connect judges success only by the socket's
    ''' Connected flag.
    ''' </summary>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Try
            If Not TCPSocket Is Nothing Then
                TCPSocket.EndConnect(ar)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Each call adds the bytes just read to state.data at CurrentIndex, so one buffer collects a
    ''' reply that arrives in several pieces.
    ''' </summary>
    Private Sub DataReceivedCallback(ByVal ar As IAsyncResult)

        Dim state As TcpStateObject = CType(ar.AsyncState, TcpStateObject)

        ' When the socket is already closed, the callback returns without calling EndReceive and
        ' without raising any event.
        If Not state.WorkSocket.Connected Then Exit Sub


        Dim received As Integer
        Try
            received = state.WorkSocket.EndReceive(ar) ' Get the rest of the data.
            state.CurrentIndex += received

        Catch ex As Exception
            ' A failed EndReceive is reported as code -1, and no further read is issued.
            OnComError(New PlcComEventArgs(-1, "Socket Error : " & ex.Message))
            Exit Sub
        End Try
        ' Zero bytes means the peer closed the connection, so no further read is issued.
        If received = 0 Then
            CloseConnection()
            Exit Sub
        End If

        Dim bytesize As Integer
        Try
            ' When the two indexes are equal, bytesize stays 0, so the header alone completes a
            ' message.
            If Not m_LowByteSizeIndex = m_HighByteSizeIndex Then bytesize = state.data(m_LowByteSizeIndex) + state.data(m_HighByteSizeIndex) * 256


            ' Reading continues into the rest of the buffer until at least the header has arrived
            ' and then header plus payload. Example: with 24 of 296 bytes received, another read
            ' is issued.
            If state.CurrentIndex < m_HeaderSize OrElse state.CurrentIndex < bytesize + m_HeaderSize Then
                TCPSocket.BeginReceive(state.data, state.CurrentIndex, state.data.Length - state.CurrentIndex, SocketFlags.None, AddressOf DataReceivedCallback, state)
            Else
                Try
                    ' Exceptions thrown by DataReceived handlers are caught here and reported as
                    ' code -3, so they do not escape the socket's callback thread.
                    OnDataReceived(New TCPComEventArgs(state))
                Catch ex As Exception
                    OnComError(New PlcComEventArgs(-3, ex.Message & "- edr(5)"))
                End Try
            End If

        Catch ex As Exception
            ' Code -2 covers failures while indexing the buffer or issuing the follow-up read.
            OnComError(New PlcComEventArgs(-2, ex.Message & "- edr(2)"))
        End Try

    End Sub

    ''' <summary>
    ''' Errors while closing are swallowed. Setting the field to Nothing is what makes SendData and
    ''' connect build a new socket.
    ''' </summary>
    Public Sub CloseConnection()
        Try
            If Not TCPSocket Is Nothing Then

                TCPSocket.Close()
                OnConnectionClosed(EventArgs.Empty)

                ' The socket is checked again because a ConnectionClosed handler runs before this
                ' point and may already have closed it.
                If Not TCPSocket Is Nothing Then
                    TCPSocket.Dispose()
                    TCPSocket = Nothing
                End If

            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A Nothing packet returns Nothing without connecting. When listenForResponse is False, the
    ''' packet is sent and Nothing is returned.
    ''' </summary>
    Public Function SendData(ByVal packet As IStreamable, ByVal listenForResponse As Boolean, ByVal timeOut As Integer) As IAsyncResult
        If Not packet Is Nothing Then

            Dim result As IAsyncResult = Nothing

            If TCPSocket Is Nothing OrElse Not TCPSocket.Connected Then
                connect()
            End If

            Try
                If listenForResponse Then
                    ' Create the state object.
                    Dim state As New TcpStateObject(TCPSocket, m_HeaderSize)
                    state.OwnerObjectID = packet.OwnerObjectID
                    state.TransactionNumber = packet.TransactionNumber
                    ' The read is started before the send, so a fast reply has a pending receive
                    ' ready to take it.
                    result = TCPSocket.BeginReceive(state.data, 0, state.data.Length, SocketFlags.None, DataReceivedCallBackDelegate, state)
                End If
            Catch ex As Exception
                Dim data As New PlcComEventArgs(-80, ex.Message)
                OnComError(data)
                CloseConnection()
            End Try
            Dim bytes() As Byte
            bytes = packet.GetBytes
            Try
                TCPSocket.Send(bytes, bytes.Length, SocketFlags.None)
                If listenForResponse Then
                    ' The wait covers only this first BeginReceive, up to timeOut milliseconds.
                    ' Further reads issued from the callback are not waited on here. An unfinished
                    ' read closes the connection.
                    result.AsyncWaitHandle.WaitOne(timeOut, True)
                    If result.IsCompleted = False Then
                        CloseConnection()
                    End If
                End If
            Catch ex As Exception
                ' Send failures use the same code, -80, as a failed read setup, and both close the
                ' connection.
                Dim data As New PlcComEventArgs(-80, ex.Message)
                OnComError(data)
                CloseConnection()
            End Try
            Return result
        End If
        Return Nothing
    End Function

#Region "Event Overrides"
    ''' <summary>
    ''' These Overridable hooks let a subclass act before or instead of raising the public events.
    ''' </summary>
    Protected Overridable Sub OnDataReceived(e As TCPComEventArgs)
        RaiseEvent DataReceived(Me, e)
    End Sub

    Protected Overridable Sub OnComError(ByVal e As PlcComEventArgs)
        RaiseEvent ComError(Me, e)
    End Sub

    Protected Overridable Sub OnConnectionClosed(ByVal e As EventArgs)
        RaiseEvent ConnectionClosed(Me, e)
    End Sub


#End Region

End Class
