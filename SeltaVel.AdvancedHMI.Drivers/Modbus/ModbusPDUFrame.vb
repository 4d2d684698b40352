Imports System.Collections.ObjectModel
Namespace Modbus
    ''' <summary>
    ''' Base class for the protocol data unit frame.
    ''' </summary>
    Public Class ModbusPDUFrame
        Private RefreshNotNeeded As Boolean
        Private FullPacket As New List(Of Byte)
        Public Property FunctionCode() As Byte
            Get
                Return m_FunctionCode
            End Get
            Set(ByVal value As Byte)
                m_FunctionCode = value
                RefreshNotNeeded = False
            End Set
        End Property
        Private m_FunctionCode As Byte

        Public ReadOnly Property EncapsulatedData() As Collection(Of Byte)
            Get
                Return m_EncapsulatedData
            End Get
        End Property

        ''' <summary>
        ''' Used on Response only
        ''' </summary>
        Public ReadOnly Property ExceptionCode() As Integer
            Get
                Return m_ExceptionCode
            End Get
        End Property
        Private m_ExceptionCode As Integer

        ''' <summary>
        ''' Only used on Non Serial connections as ModbusTCP, to identify the packet
        ''' </summary>
        Public Property TransactionID() As Integer
            Get
                Return m_TransactionID
            End Get
            Set(ByVal value As Integer)
                m_TransactionID = value
                RefreshNotNeeded = False
            End Set
        End Property
        Private m_TransactionID As Integer

        ''' <summary>
        ''' Contains the data as a byte[].
        ''' First byte indicates the function code
        ''' Next bytes contains functionCode specific data
        ''' </summary>
        Public Sub New(ByVal functionCode As Byte)
            Me.FunctionCode = functionCode
            m_EncapsulatedData = New Collection(Of Byte)()
        End Sub

        ''' <summary>
        ''' Constructor with sending data
        ''' </summary>
        ''' <param name="functionCode">Function code to send.</param>
        ''' <param name="data">Data to include within this PDU (without CRC).</param>
        Public Sub New(ByVal functionCode As Byte, ByVal data As Byte())
            Me.FunctionCode = functionCode
            ' The collection wraps the given array rather than copying it, so changes to the array
            ' show in this frame, and adding bytes fails because an array has a fixed size.
            m_EncapsulatedData = New Collection(Of Byte)(data)
        End Sub

        ''' <summary>
        ''' Create a ModbusPDUFrame when sending data
        ''' </summary>
        ''' <param name="functionCode">Function code to include within the ModbusPDUFrame.</param>
        ''' <param name="address">Starting Modbus address to include within the frame.</param>
        Public Sub New(ByVal functionCode As Byte, ByVal address As ModbusAddress)
            Me.New(functionCode)
            ' These codes carry only the element address and no count. A write adds the value
            ' bytes after it.
            If m_FunctionCode = 5 Or m_FunctionCode = 6 Or m_FunctionCode = 22 Then
                ' Single element only
                m_EncapsulatedData.Add(CByte((address.Element >> 8)))
                m_EncapsulatedData.Add(CByte((address.Element And 255)))
            Else
                ' Starting element
                m_EncapsulatedData.Add(CByte((address.Element >> 8)))
                m_EncapsulatedData.Add(CByte((address.Element And 255)))
                If address.BitsPerElement = 32 Then
                    ' Number of array elements (02 * 16 bits each) 1 register is a 16 bit value.
                    m_EncapsulatedData.Add(CByte((address.NumberOfElements * 2 >> 8)))
                    m_EncapsulatedData.Add(CByte((address.NumberOfElements * 2 And 255)))
                Else
                    ' Number of array elements (1 or greater 16 bit values)
                    m_EncapsulatedData.Add(CByte((address.NumberOfElements >> 8)))
                    m_EncapsulatedData.Add(CByte((address.NumberOfElements And 255)))
                End If

            End If

        End Sub

        Public Sub New(ByVal functionCode As Byte, ByVal address As ModbusAddress, ByVal transactionID As Integer)
            Me.New(functionCode, address)
            m_TransactionID = transactionID
        End Sub

        ''' <summary>
        ''' Create a WRITE ModbusPDUFrame when sending data
        ''' </summary>
        ''' <param name="functionCode">Function code to include within the ModbusPDUFrame.</param>
        ''' <param name="address">Starting Modbus address to include within the frame.</param>
        ''' <param name="transactionID"></param>
        ''' <param name="data">Data to be sent to PLC as a byte array.</param>
        Public Sub New(ByVal functionCode As Byte, ByVal address As ModbusAddress, ByVal transactionID As Integer, ByVal data As Byte())
            Me.New(functionCode, address, transactionID)

            If functionCode = 15 Or functionCode = 16 Then
                ' If writing multiple coils or registers, include byte count of the values
                m_EncapsulatedData.Add(CByte((data.Length)))
            End If
            For i = 0 To data.Length - 1
                m_EncapsulatedData.Add(data(i))
            Next i
        End Sub

        ''' <summary>
        ''' Contains the data as a byte[].
        ''' First byte indicates the function code
        ''' Next bytes contains functionCode specific data
        ''' </summary>
        Public Sub New()
            m_EncapsulatedData = New Collection(Of Byte)()
        End Sub

        Private m_EncapsulatedData As Collection(Of Byte)

        ''' <summary>
        ''' Create a ModbusPDUFrame from existing byte packets.
        ''' </summary>
        ''' <param name="packet">Byte array to generate the frame.</param>
        ''' <param name="length">Length of the packet byte array.</param>
        ''' <param name="offset">Start of the data of interest in the packet stream.</param>
        Public Sub New(ByVal packet As Byte(), ByVal length As Integer, ByVal offset As Integer)
            ' Always include the packet, bad packets from PLC can get thru and we'll display them.
            If offset < 0 Then
                offset = 0
            End If
            ' An empty packet throws here, since index 0 must exist even after offset is clamped.
            m_FunctionCode = packet(0 + offset)
            ' In an exception: second byte is exception byte
            ' If response is good, then just need to find the function code.
            If m_FunctionCode >= 128 AndAlso packet.Length > 1 Then
                m_ExceptionCode = packet(1 + offset)
            Else
                m_ExceptionCode = 0
            End If

            m_EncapsulatedData = New Collection(Of Byte)()

            ' Clamping to the array size keeps the copy loop from reading past the end when the
            ' caller passes a larger length.
            If length > packet.Length Then
                length = packet.Length
            End If
            ' Data is taken from offset + 2, so the function code and the byte after it are never
            ' stored here. The loop stops at index length - 1 of the whole array, and an end at or
            ' before offset + 2 leaves the data empty.
            For i = offset + 2 To length - 1
                m_EncapsulatedData.Add(packet(i))
            Next i
        End Sub

        Private Sub RefreshByteStream()

            FullPacket.Clear()
            FullPacket.Add(m_FunctionCode)
            FullPacket.AddRange(m_EncapsulatedData)
        End Sub

        Public Function GetByteStream() As Byte()
            If Not RefreshNotNeeded Then
                RefreshByteStream()
            End If
            ' ToArray hands out a copy, so callers cannot change the cached packet.
            Return FullPacket.ToArray()
        End Function

        Public Function GetEncapsulatedDataArray() As Byte()
            ' A VB array bound is the last index, so an empty collection gives a zero-length
            ' array.
            Dim pdu As Byte() = New Byte(m_EncapsulatedData.Count - 1) {}
            m_EncapsulatedData.CopyTo(pdu, 0)
            Return pdu

        End Function

    End Class
End Namespace
