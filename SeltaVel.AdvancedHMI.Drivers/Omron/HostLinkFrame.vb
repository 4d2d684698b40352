' Builds outgoing Host Link ASCII frames and decodes received ones. A frame is '@' (&H40), a
' two-digit unit number, a two-character header code, the payload, a two-character check sequence,
' '*' (&H2A) and a carriage return. The first two constructors set unit, header and payload for
' sending. The byte-array and list constructors parse a received frame into UnitNumber,
' HeaderCode, EndCode and EncapsulatedData. GetByteStream builds the frame through
' RefreshByteStream on first use and caches it. Setting UnitNumber or HeaderCode clears
' RefreshNotNeeded so the next call rebuilds, reusing FullPacket as the working list.
Imports System.Globalization
Imports System.Text

Namespace Omron
Public Class HostLinkFrame

#Region "  Fields  "

    ''' <summary>
    ''' Last frame built by RefreshByteStream; GetByteStream returns this same array while
    ''' RefreshNotNeeded is True.
    ''' </summary>
    Dim ByteStream() As Byte
    ''' <summary>
    ''' False after construction and after UnitNumber or HeaderCode is set; only the end of a
    ''' rebuild sets it True.
    ''' </summary>
    Dim RefreshNotNeeded As Boolean
    Dim FullPacket As New System.Collections.Generic.List(Of Byte)

#End Region

#Region "  Properties  "

    Private m_UnitNumber As Byte
    Public Property UnitNumber As Byte
        Get
            Return m_UnitNumber
        End Get
        Set(value As Byte)
            m_UnitNumber = value
            RefreshNotNeeded = False
        End Set
    End Property
    Private m_HeaderCode As String
    Public Property HeaderCode As String
        Get
            Return m_HeaderCode
        End Get
        Set(value As String)
            ' Length is tested after Trim; the first two characters are stored upper-cased, e.g.
            ' "rd " gives "RD".
            If value.Trim.Length >= 2 Then
                m_HeaderCode = value.Trim.Substring(0, 2).ToUpper(CultureInfo.CurrentCulture)
                RefreshNotNeeded = False
            Else
                Throw New Common.PLCDriverException("Host Link Header Code Must be 2 characters")
            End If
        End Set
    End Property
    Private m_EndCode As UShort
    ''' <summary>
    ''' Filled only by the parsing constructors, from the two hex characters after the header; it
    ''' stays 0 for frames built to send.
    ''' </summary>
    Public ReadOnly Property EndCode As UShort
        Get
            Return m_EndCode
        End Get
    End Property
    Private m_OwnerObjectID As Long
    Public Property OwnerObjectID As Long
        Get
            Return m_OwnerObjectID
        End Get
        Set(value As Long)
            m_OwnerObjectID = value
        End Set
    End Property
    Public Property TransactionNumber As UShort
        Get
            Return m_TransactionNumber
        End Get
        Set(value As UShort)
            m_TransactionNumber = value
        End Set
    End Property
    Private m_TransactionNumber As UShort

    Private m_EncapsulatedData As System.Collections.Generic.List(Of Byte)
    Public ReadOnly Property EncapsulatedData As System.Collections.Generic.List(Of Byte)
        Get
            Return m_EncapsulatedData
        End Get
    End Property

#End Region

#Region "  Constructors  "

    ''' <summary>
    ''' Goes through the property setters, so a header shorter than two characters after Trim throws
    ''' PLCDriverException. The payload is copied into a new list, and Nothing gives an empty one.
    ''' </summary>
    Public Sub New(ByVal unitNumber As Byte, ByVal headerCode As String, ByVal data() As Byte)
        Me.UnitNumber = unitNumber
        Me.HeaderCode = headerCode

        If data IsNot Nothing Then
            m_EncapsulatedData = New System.Collections.Generic.List(Of Byte)(data)
        Else
            m_EncapsulatedData = New System.Collections.Generic.List(Of Byte)
        End If
    End Sub

    ''' <summary>
    ''' Unit 0 and header "FA", which makes RefreshByteStream write an ASCII "0" right after the
    ''' header.
    ''' </summary>
    Public Sub New()
        m_EncapsulatedData = New System.Collections.Generic.List(Of Byte)
        m_HeaderCode = "FA"  '' default to receipt of data
    End Sub

    ''' <summary>
    ''' Needs at least five bytes, '@' at index 0 and a '*' after it; otherwise every field keeps
    ''' its default and EncapsulatedData stays Nothing.
    ''' </summary>
    Public Sub New(ByVal data() As Byte)
        Dim endCodeLoc As Integer
        Dim i As Integer
        If data.Length > 4 Then

            endCodeLoc = Array.IndexOf(data, CByte(&H2A), 0)

            If data(0) = &H40 And endCodeLoc > 0 Then
                ' The unit number is read as decimal text ("12" gives 12), while the end code and
                ' payload are read as hex pairs.
                m_UnitNumber = CByte(Convert.ToChar(data(1)) & Convert.ToChar(data(2)))
                m_HeaderCode = Convert.ToChar(data(3)) & Convert.ToChar(data(4))
                m_EndCode = Common.CalculationsAndConversions.HexToByte(Convert.ToChar(data(5)) & Convert.ToChar(data(6)))

                m_EncapsulatedData = New System.Collections.Generic.List(Of Byte)

                i = 7
                ' Stops before the two check characters ahead of '*': with '*' at index 13, i
                ' takes 7 and 9, decoding two payload bytes from indices 7 to 10.
                Do While i < endCodeLoc - 2
                    m_EncapsulatedData.Add(Common.CalculationsAndConversions.HexToByte(Convert.ToChar(data(i)) & Convert.ToChar(data(i + 1))))
                    i += 2
                Loop

            End If
        End If
    End Sub


    ''' <summary>
    ''' Same decoding as the array constructor; with '*' at index 13 this bound also stops after i =
    ''' 9.
    ''' </summary>
    Public Sub New(ByVal data As System.Collections.Generic.List(Of Byte))
        Dim endCodeLoc As Integer
        Dim i As Integer

        If data.Count > 4 Then

            endCodeLoc = data.IndexOf(CByte(&H2A))

            If data(0) = &H40 And endCodeLoc > 0 Then
                m_UnitNumber = CByte(Convert.ToChar(data(1)) & Convert.ToChar(data(2)))
                m_HeaderCode = Convert.ToChar(data(3)) & Convert.ToChar(data(4))
                m_EndCode = Common.CalculationsAndConversions.HexToByte(Convert.ToChar(data(5)) & Convert.ToChar(data(6)))

                m_EncapsulatedData = New System.Collections.Generic.List(Of Byte)

                i = 7
                Do While i <= endCodeLoc - 4
                    m_EncapsulatedData.Add(Common.CalculationsAndConversions.HexToByte(Convert.ToChar(data(i)) & Convert.ToChar(data(i + 1))))
                    i += 2
                Loop

            End If
        End If
    End Sub

#End Region

#Region "  Methods  "

    ''' <summary>
    ''' Calculate all of the properties and rebuild the byte stream
    ''' </summary>
    ''' <remarks>This is done for efficiency since the byte stream is 
    ''' typically called more then once it only needs calculated after it has
    ''' been flagged that it needs recalculated</remarks>
    Private Sub RefreshByteStream()
        ' Build header
        FullPacket.Clear()
        FullPacket.Add(&H40S)

        ' String.Compare returns nonzero when the strings differ, so every header except "**" gets
        ' the unit number. "{0:00}" turns 5 into "05", and only the first two digits of a
        ' three-digit value are kept.
        If CBool(String.Compare(m_HeaderCode, "**")) Then
            Dim unitNumberText As String = String.Format("{0:00}", m_UnitNumber)
            FullPacket.Add(System.Text.Encoding.ASCII.GetBytes(unitNumberText.Substring(0, 1))(0))
            FullPacket.Add(System.Text.Encoding.ASCII.GetBytes(unitNumberText.Substring(1, 1))(0))
        End If
        FullPacket.AddRange(System.Text.Encoding.ASCII.GetBytes(m_HeaderCode.Substring(startIndex:=0, length:=2)))

        If m_HeaderCode = "FA" Then FullPacket.Add(&H30)

        ' Case-insensitive. For any header other than WP the payload bytes are written unchanged,
        ' and only for WP each byte becomes the first two characters of its ByteToHex text.
        If CBool(String.Compare(m_HeaderCode, "WP", ignoreCase:=True)) Then  '' HMI to Host
            ' RB and WB commands
            For i As Integer = 0 To m_EncapsulatedData.Count - 1
                FullPacket.Add(m_EncapsulatedData(i))
            Next
        Else
            Dim byteHex As String
            ' possible Host to HMI
            For i As Integer = 0 To m_EncapsulatedData.Count - 1
                byteHex = Common.CalculationsAndConversions.ByteToHex(m_EncapsulatedData(i))
                FullPacket.AddRange(System.Text.Encoding.ASCII.GetBytes(byteHex.Substring(startIndex:=0, length:=2)))
            Next
        End If

        If CBool(String.Compare(m_HeaderCode, "**")) Then
            ' Possible HMI to Host, add check sum if not understatement
            Dim checkSumHex As String = Common.CalculationsAndConversions.ByteToHex(Common.CalculationsAndConversions.FrameCheckSequence(FullPacket, FullPacket.Count))
            FullPacket.AddRange(System.Text.Encoding.ASCII.GetBytes(checkSumHex.Substring(startIndex:=0, length:=2)))
            FullPacket.Add(&H2A)
        End If
        FullPacket.Add(&HD)
        ByteStream = FullPacket.ToArray
        RefreshNotNeeded = True
    End Sub

    Public Function GetByteStream() As Byte()
        ' After a build every call returns the same cached array until UnitNumber or HeaderCode
        ' is set, so changes to EncapsulatedData are not included and changing the array alters
        ' what later callers get.
        If Not RefreshNotNeeded Then
            RefreshByteStream()
        End If
        Return ByteStream
    End Function

#End Region

End Class
End Namespace
