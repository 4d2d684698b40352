' Wraps a FINS frame in the FINS/TCP envelope and unwraps received ones. An outgoing packet is the
' ASCII header "FINS", then three big-endian 32-bit fields (length, command code and a zeroed
' error code), then the FINS frame bytes. The receiving constructor reads the same layout from
' offset 0 and hands the bytes after offset 16 to FINSFrame. GetBytes builds the packet on its
' first call and returns the cached array afterwards.
Imports SeltaVel.AdvancedHMI.Drivers.Common

Namespace Omron
    Friend Class FinsTCPFrame
        Implements IStreamable

        Private ByteStream() As Byte
        Private RefreshNotNeeded As Boolean

        Private FullPacket As New List(Of Byte)

        ''' <summary>
        ''' Defaults to 2 when no command code is given or parsed.
        ''' </summary>
        Private m_CommandCode As UInt32 = 2
        Private m_ErrorCode As UInt32

        Private m_FINSFrame As FINSFrame
        Public Property CommandCode() As UInt32
            Get
                Return m_CommandCode
            End Get
            Set(ByVal value As UInt32)
                m_CommandCode = value
            End Set
        End Property

        Public Property ErrorCode() As UInt32
            Get
                Return m_ErrorCode
            End Get
            Set(ByVal value As UInt32)
                m_ErrorCode = value
            End Set
        End Property

        Public ReadOnly Property FINSFrame() As FINSFrame
            Get
                Return m_FINSFrame
            End Get
        End Property

        Public Sub New(ByVal commandCode As UInt32, ByVal finsFrame As FINSFrame)
            Me.CommandCode = commandCode
            m_FINSFrame = finsFrame
        End Sub

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Only parses when the first four bytes match the "FINS" header. Otherwise the command
        ''' code stays at 2 and FINSFrame stays Nothing. Offsets are counted from the start of data,
        ''' not from index.
        ''' </summary>
        Public Sub New(ByVal data() As Byte, ByVal index As Integer, ByVal length As Integer)

            If data.Length > 4 And length > 4 Then
                If data(0) = &H46 And data(1) = &H49 And data(2) = &H4E And data(3) = &H53 Then
                    ' Bytes 8 to 11 are combined big-endian. For example, 00 00 00 02 gives 2.
                    m_CommandCode = (CUInt(data(8)) << 24) + (CUInt(data(9)) << 16) + (CUInt(data(10)) << 8) + data(11)
                    m_ErrorCode = (CUInt(data(12)) << 24) + (CUInt(data(13)) << 16) + (CUInt(data(14)) << 8) + data(15)
                    m_FINSFrame = New FINSFrame(data, 16, length - 16)
                End If
            End If

        End Sub

        Private Sub RefreshByteStream()
            FullPacket.Clear()

            'Add FINS Header
            FullPacket.Add(&H46)
            FullPacket.Add(&H49)
            FullPacket.Add(&H4E)
            FullPacket.Add(&H53)

            'Get segement lengths
            Dim Bytes() As Byte = m_FINSFrame.GetBytes
            ' The length counts the command and error code fields plus the FINS frame, not the
            ' header or the length field itself. For example, a 20-byte frame gives 28, and the
            ' whole packet is 36 bytes.
            Dim Length As UInt32 = CType(Bytes.Length + 8, UInt32)

            'Add length
            FullPacket.Add(CType(Length >> 24 And &HFF, Byte))
            FullPacket.Add(CType(Length >> 16 And &HFF, Byte))
            FullPacket.Add(CType(Length >> 8 And &HFF, Byte))
            FullPacket.Add(CType(Length And &HFF, Byte))

            'Add Command Code
            FullPacket.Add(CType(m_CommandCode >> 24 And &HFF, Byte))
            FullPacket.Add(CType(m_CommandCode >> 16 And &HFF, Byte))
            FullPacket.Add(CType(m_CommandCode >> 8 And &HFF, Byte))
            FullPacket.Add(CType(m_CommandCode And &HFF, Byte))

            'Add Error Code
            FullPacket.Add(&H0)
            FullPacket.Add(&H0)
            FullPacket.Add(&H0)
            FullPacket.Add(&H0)

            'Add FINS Frame
            For Each Value As Byte In Bytes
                FullPacket.Add(Value)
            Next

            ByteStream = FullPacket.ToArray

            ' After this, GetBytes returns the same array on every call, so later property changes
            ' are not rebuilt into it.
            RefreshNotNeeded = True
        End Sub

        Public Function GetBytes() As Byte() Implements IStreamable.GetBytes
            If Not RefreshNotNeeded Then
                RefreshByteStream()
            End If
            Return ByteStream
        End Function

        Public Property OwnerObjectID As Long Implements IStreamable.OwnerObjectID
        Public Property TransactionNumber As Integer Implements IStreamable.TransactionNumber

    End Class

End Namespace
