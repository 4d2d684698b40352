' Combines a header with a function code and data bytes, and splits received frames back into
' those parts. On serialization the header length is recomputed from the data, then the header
' bytes and the data bytes are concatenated. FunctionCode is kept separately and never written
' into the stream, so any function code sent must sit inside the data, as it does in the arrays
' from GetReadPacket and GetWritePacket.
Namespace ModbusTCP
    Public Class ModbusTCPPacket
        Private RefreshNotNeeded As Boolean
        Private FullPacket As List(Of Byte)

#Region "Packet Fields"
        Private m_Header As ModbusTCPHeaderPacket
        Private m_FunctionCode As Byte
        Private m_EncapsulatedData As List(Of Byte)
        Public Property Header() As ModbusTCPHeaderPacket
            Get
                Return m_Header
            End Get
            Set(value As ModbusTCPHeaderPacket)
                m_Header = value
            End Set
        End Property

        Public Property FunctionCode() As Byte
            Get
                Return m_FunctionCode
            End Get
            Set(value As Byte)
                m_FunctionCode = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the live list, so changes made through it appear in the next GetByteStream;
        ''' GetEncapsulatedData returns a copy instead.
        ''' </summary>
        Public ReadOnly Property EncapsulatedData() As List(Of Byte)
            Get
                Return m_EncapsulatedData
            End Get
        End Property

#End Region

        Public Sub New(ByVal header As ModbusTCPHeaderPacket, ByVal functionCode As Byte, ByVal data As Byte())
            FullPacket = New List(Of Byte)
            Me.Header = header
            Me.FunctionCode = functionCode
            m_EncapsulatedData = New List(Of Byte)(data)
        End Sub

        Public Sub New()
            FullPacket = New List(Of Byte)
            m_EncapsulatedData = New List(Of Byte)
        End Sub

        ''' <summary>
        ''' length is the number of bytes actually received and is capped at the array size. Byte 7
        ''' becomes the function code and bytes from 8 up to length become data, so an 11-byte reply
        ''' yields 3 data bytes.
        ''' </summary>
        Public Sub New(ByVal packet As Byte(), ByVal length As Integer)
            FullPacket = New List(Of Byte)
            m_Header = New ModbusTCPHeaderPacket(packet)
            m_FunctionCode = packet(7)
            m_EncapsulatedData = New List(Of Byte)
            If length > packet.Length Then
                length = packet.Length
            End If
            For X As Integer = 8 To length - 1
                m_EncapsulatedData.Add(packet(X))
            Next
        End Sub

        Private Sub RefreshByteStream()
            FullPacket.Clear()
            ' The length counts the unit ID plus the data, so a 5-byte read request gives 6. This
            ' assignment also marks the shared header object for rebuild.
            m_Header.Length = CByte(m_EncapsulatedData.Count + 1)
            FullPacket.AddRange(m_Header.GetByteStream)
            FullPacket.AddRange(m_EncapsulatedData)
        End Sub

        Public Function GetByteStream() As Byte()
            If RefreshNotNeeded = False Then
                RefreshByteStream()
            End If
            Return FullPacket.ToArray
        End Function

        Public Function GetEncapsulatedData() As Byte()
            Return m_EncapsulatedData.ToArray
        End Function

    End Class
End Namespace
