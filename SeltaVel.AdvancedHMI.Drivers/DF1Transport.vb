Imports System.IO.Ports
Imports System.Threading
Imports SeltaVel.AdvancedHMI.Drivers.Common

''' <summary>
''' DF1 full-duplex link layer over one serial port. A frame is DLE STX, the destination and source
''' nodes and the application data with every DLE doubled, DLE ETX, then a BCC or CRC-16 checksum. Good frames are answered DLE ACK and
''' raised as DataReceived; bad ones are answered DLE NAK.
''' </summary>
Public Class DF1Transport
    Implements IDisposable

    Public Enum ChecksumOptions
        Crc
        Bcc
    End Enum

    Public Event DataReceived As EventHandler(Of Df1ComEventArgs)
    Public Event Acknowledged As EventHandler
    Public Event NotAcknowledged As EventHandler

    Private Const DLE As Byte = &H10
    Private Const STX As Byte = &H2
    Private Const ETX As Byte = &H3
    Private Const ENQ As Byte = &H5
    Private Const ACK As Byte = &H6
    Private Const NAK As Byte = &H15

    Private WithEvents SerialPort As SerialPort
    Private OpenSync As New Object

    Private m_BaudRate As Integer
    ''' <summary>0 opens the port at the default of 19200.</summary>
    Public Property BaudRate As Integer
        Get
            Return m_BaudRate
        End Get
        Set(value As Integer)
            If value <> m_BaudRate Then CloseConnection()
            m_BaudRate = value
        End Set
    End Property

    Private m_ComPort As String = "COM1"
    Public Property ComPort As String
        Get
            Return m_ComPort
        End Get
        Set(value As String)
            If value <> m_ComPort Then CloseConnection()
            m_ComPort = value
        End Set
    End Property

    ''' <summary>Applies at the next open.</summary>
    Public Property Parity As Parity = Parity.None

    Public Property ChecksumType As ChecksumOptions = ChecksumOptions.Crc

#Region "Send"

    ''' <summary>
    ''' Sends data, the message CMD STS TNS FNC and its data, as one DF1 frame from sourceNode to
    ''' targetNode. A port that will not open sends nothing, so the frame goes unanswered.
    ''' </summary>
    Public Sub SendPCCCPacket(ByVal data As Byte(), ByVal targetNode As Integer, ByVal sourceNode As Integer)
        Try
            OpenCom()
        Catch ex As PLCDriverException
            Return
        End Try
        Dim message As New List(Of Byte)
        message.Add(CByte(targetNode))
        message.Add(CByte(sourceNode))
        message.AddRange(data)
        Dim frame As New List(Of Byte)
        frame.Add(DLE)
        frame.Add(STX)
        For i As Integer = 0 To message.Count - 1
            frame.Add(message(i))
            If message(i) = DLE Then frame.Add(DLE)
        Next
        frame.Add(DLE)
        frame.Add(ETX)
        frame.AddRange(Checksum(message))
        Send(frame.ToArray)
    End Sub

    ''' <summary>
    ''' Sends DLE ENQ. Returns 0 when DLE ACK or DLE NAK comes back, -9 when the port will not
    ''' open and -3 when nothing answers.
    ''' </summary>
    Public Function SendENQ() As Integer
        Try
            OpenCom()
        Catch ex As PLCDriverException
            Return -9
        End Try
        AckOrNakReceived = False
        Send(New Byte() {DLE, ENQ})
        Dim ticks As Integer
        While Not AckOrNakReceived And ticks < 50
            Thread.Sleep(10)
            ticks += 1
        End While
        If AckOrNakReceived Then
            Return 0
        Else
            Return -3
        End If
    End Function

    ''' <summary>
    ''' BCC: the two's complement of the 8-bit sum of the data. CRC-16: reflected polynomial
    ''' &amp;HA001, start 0, over the data and the ETX, low byte first.
    ''' </summary>
    Private Function Checksum(ByVal data As IList(Of Byte)) As Byte()
        If ChecksumType = ChecksumOptions.Bcc Then
            Dim sum As Integer
            For i As Integer = 0 To data.Count - 1
                sum += data(i)
            Next
            Return New Byte() {CByte((256 - (sum And &HFF)) And &HFF)}
        End If
        Dim dataAndETX(data.Count) As Byte
        data.CopyTo(dataAndETX, 0)
        dataAndETX(data.Count) = ETX
        Dim crc As Integer = ModbusRTU.Checksum.CalculateCRC16(dataAndETX, 0)
        Return New Byte() {CByte(crc And &HFF), CByte(crc >> 8)}
    End Function

    Private Sub Send(ByVal bytes As Byte())
        SyncLock OpenSync
            SerialPort.Write(bytes, 0, bytes.Length)
        End SyncLock
    End Sub

#End Region

#Region "Receive"

    Private AckOrNakReceived As Boolean
    Private LastResponse As Byte = NAK
    Private DLEReceived As Boolean
    Private InFrame As Boolean
    Private Frame As New List(Of Byte)
    Private ReceivedChecksum As New List(Of Byte)
    Private ChecksumBytesExpected As Integer

    Private Sub SerialPort_DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        Dim count As Integer = SerialPort.BytesToRead
        Dim bytes(count - 1) As Byte
        count = SerialPort.Read(bytes, 0, count)
        For i As Integer = 0 To count - 1
            ReceiveByte(bytes(i))
        Next
    End Sub

    Private Sub ReceiveByte(ByVal b As Byte)
        If ChecksumBytesExpected > 0 Then
            ReceivedChecksum.Add(b)
            ChecksumBytesExpected -= 1
            If ChecksumBytesExpected = 0 Then FrameReceived()
        ElseIf DLEReceived Then
            DLEReceived = False
            Select Case b
                Case DLE
                    If InFrame Then Frame.Add(DLE)
                Case STX
                    InFrame = True
                    Frame.Clear()
                Case ETX
                    If InFrame Then
                        InFrame = False
                        ReceivedChecksum.Clear()
                        If ChecksumType = ChecksumOptions.Crc Then
                            ChecksumBytesExpected = 2
                        Else
                            ChecksumBytesExpected = 1
                        End If
                    End If
                Case ACK
                    AckOrNakReceived = True
                    RaiseEvent Acknowledged(Me, EventArgs.Empty)
                Case NAK
                    AckOrNakReceived = True
                    RaiseEvent NotAcknowledged(Me, EventArgs.Empty)
                Case ENQ
                    Send(New Byte() {DLE, LastResponse})
            End Select
        ElseIf b = DLE Then
            DLEReceived = True
        ElseIf InFrame Then
            Frame.Add(b)
        End If
    End Sub

    ''' <summary>
    ''' A frame with a good checksum is acknowledged and raised with its bytes, DST SRC CMD STS TNS
    ''' first; a bad one is answered DLE NAK.
    ''' </summary>
    Private Sub FrameReceived()
        Dim expected As Byte() = Checksum(Frame)
        Dim checksumGood As Boolean = expected.Length = ReceivedChecksum.Count
        For i As Integer = 0 To expected.Length - 1
            If checksumGood AndAlso expected(i) <> ReceivedChecksum(i) Then checksumGood = False
        Next
        If Not checksumGood Then
            LastResponse = NAK
            Send(New Byte() {DLE, NAK})
            Return
        End If
        LastResponse = ACK
        Send(New Byte() {DLE, ACK})
        Dim so As New Df1StateObject
        so.data = Frame.ToArray
        If so.data.Length >= 2 Then
            so.SourceNode = so.data(0)
            so.TargetNode = so.data(1)
        End If
        If so.data.Length >= 6 Then so.TransactionNumber = so.data(4) + so.data(5) * 256
        RaiseEvent DataReceived(Me, New Df1ComEventArgs(so))
    End Sub

#End Region

#Region "Open/Close"

    Private Sub OpenCom()
        SyncLock OpenSync
            If SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then Return
            Try
                Dim portBaudRate As Integer = 19200
                If m_BaudRate > 0 Then portBaudRate = m_BaudRate
                SerialPort = New SerialPort(m_ComPort, portBaudRate, Parity, 8, StopBits.One)
                SerialPort.ReceivedBytesThreshold = 1
                SerialPort.Open()
            Catch ex As Exception
                If SerialPort IsNot Nothing Then SerialPort.Dispose()
                SerialPort = Nothing
                Throw New PLCDriverException(-9, "Failed To Open " & m_ComPort & ". " & ex.Message)
            End Try
            SerialPort.DiscardInBuffer()
        End SyncLock
    End Sub

    Public Sub CloseConnection()
        SyncLock OpenSync
            If SerialPort IsNot Nothing AndAlso SerialPort.IsOpen Then
                SerialPort.DiscardInBuffer()
                SerialPort.Close()
                SerialPort.Dispose()
                SerialPort = Nothing
            End If
            InFrame = False
            DLEReceived = False
            ChecksumBytesExpected = 0
        End SyncLock
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseConnection()
        GC.SuppressFinalize(Me)
    End Sub

#End Region

End Class
