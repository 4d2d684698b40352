Imports System.Collections.ObjectModel
Imports System.Text

''' <summary>
''' Symbol Information Read Class
''' </summary>
''' <remarks>
''' This class holds information returned from reading ADS symbol information from a Beckhoff ADS Symbol
''' </remarks>
Public Class TcAdsSymbolInfo
    ''' <summary>
    ''' Name of symbol used by automation interface in PLC
    ''' </summary>
    Private m_Name As String = ""
    ''' <summary>
    ''' Data Type of the symbol
    ''' </summary>
    Private m_Type As String = ""
    ''' <summary>
    ''' Comment information included with the symbol
    ''' </summary>
    ''' <remarks>
    ''' This can typically include units, information related to the physical I/O, or other useful
    ''' information entered by a developer.
    ''' </remarks>
    Private m_Comment As String = ""
    ''' <summary>
    ''' Memory Index Group used to access the address memory in the PLC for this symbol
    ''' </summary>
    Private m_IndexGroup As Long
    ''' <summary>
    ''' Memory Offset used to access the address memory in the PLC for this symbol
    ''' </summary>
    Private m_IndexOffset As Long
    ''' <summary>
    ''' Overall Size of the symbol in bytes
    ''' </summary>
    Private m_Size As UInteger
    ''' <summary>
    ''' ADS Data Type ID
    ''' </summary>
    ''' <remarks>
    ''' This is an enumerated value that specifies a predefined type understood by the Beckhoff ADS API.
    ''' </remarks>
    Private m_DataType As UInteger
    ''' <summary>
    ''' Flag attributes for the symbol
    ''' </summary>
    Private m_Flags As UInteger
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(value As String)
            m_Name = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(value As String)
            m_Type = value
        End Set
    End Property
    Public Property Comment() As String
        Get
            Return m_Comment
        End Get
        Set(value As String)
            m_Comment = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as Long, but GetBytes writes it as UInt32, so a value outside 0 to UInt32.MaxValue
    ''' throws OverflowException there.
    ''' </summary>
    Public Property IndexGroup() As Int64
        Get
            Return m_IndexGroup
        End Get
        Set(value As Int64)
            m_IndexGroup = value
        End Set
    End Property
    Public Property IndexOffset() As Int64
        Get
            Return m_IndexOffset
        End Get
        Set(value As Int64)
            m_IndexOffset = value
        End Set
    End Property
    ''' <summary>
    ''' Converts between Integer and the unsigned field, so setting a negative value, or reading one
    ''' above Integer.MaxValue, throws OverflowException.
    ''' </summary>
    Public Property Size() As Integer
        Get
            Return m_Size
        End Get
        Set(value As Integer)
            m_Size = value
        End Set
    End Property
    ''' <summary>
    ''' .Net Framework data type representing the type
    ''' </summary>
    Public Property dataType2 As Type
    ''' <summary>
    ''' Determines if the Symbol is an array and whether we need to split values
    ''' </summary>
    Public Property IsArray As Boolean
    ''' <summary>
    ''' Used for debugging purposes to reveal the symbol when in Array
    ''' </summary>
    Public Property DebugData As String
    ''' <summary>
    ''' If this is an array this holds the number of elements
    ''' </summary>
    Public Property ArrayElements As Integer
    Public Property DataType() As UInt32
        Get
            Return m_DataType
        End Get
        Set(value As UInt32)
            m_DataType = value
        End Set
    End Property
    Public Property Flags() As UInt32
        Get
            Return m_Flags
        End Get
        Set(value As UInt32)
            m_Flags = value
        End Set
    End Property
    Private m_Value As Collection(Of String)
    Public Property Value() As Collection(Of String)
        Get
            Return m_Value
        End Get
        Set(value As Collection(Of String))
            m_Value = value
        End Set
    End Property
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Decodes at once; any field that a short stream does not reach keeps its default.
    ''' </summary>
    Public Sub New(ByVal byteStream() As Byte)
        Encode(byteStream)
    End Sub

    ''' <summary>
    ''' Copies the list into an array of equal length. An empty list gives an empty array, and
    ''' nothing is decoded.
    ''' </summary>
    Public Sub New(ByVal byteList As List(Of Byte))
        'create a ByteStream for Decoding
        Dim intByte() As Byte
        ReDim intByte(byteList.Count - 1)
        For iLoop As Integer = 0 To intByte.Length - 1 Step 1
            intByte(iLoop) = byteList.Item(iLoop)
        Next
        Encode(intByte)
    End Sub
    ''' <summary>
    ''' Each string is converted to a Byte, so every item must hold numeric text from 0 to 255 or
    ''' the conversion throws.
    ''' </summary>
    Public Sub New(ByVal byteList As Collection(Of String))
        'create a ByteStream for Decoding
        Dim intByte() As Byte
        ReDim intByte(byteList.Count - 1)
        For iLoop As Integer = 0 To intByte.Length - 1 Step 1
            intByte(iLoop) = byteList.Item(iLoop)
        Next
        Encode(intByte)
    End Sub

    ''' <summary>
    ''' Layout: a 30-byte header, then the name, type and comment, each followed by a zero byte. For
    ''' name "A", type "INT" and an empty comment, the record is 30 + 1 + 0 + 3 + 3 = 37 bytes.
    ''' Name, Type and Comment start empty, and each must be shorter than 65536 characters to fit
    ''' its UShort length field.
    ''' </summary>
    Public Function GetBytes() As Byte()
        'Create after we know name, type and comment sizes
        Dim intByte(30 + m_Name.Length + m_Comment.Length + m_Type.Length + 3 - 1) As Byte
        ' The first four bytes hold the total record length, including the header and the three
        ' terminators.
        BitConverter.GetBytes(intByte.Length).CopyTo(intByte, 0)
        BitConverter.GetBytes(CUInt(m_IndexGroup)).CopyTo(intByte, 4)
        BitConverter.GetBytes(CUInt(m_IndexOffset)).CopyTo(intByte, 8)
        BitConverter.GetBytes(m_Size).CopyTo(intByte, 12)
        BitConverter.GetBytes(m_DataType).CopyTo(intByte, 16)
        BitConverter.GetBytes(m_Flags).CopyTo(intByte, 20)
        BitConverter.GetBytes(CUShort(m_Name.Length)).CopyTo(intByte, 24)
        BitConverter.GetBytes(CUShort(m_Type.Length)).CopyTo(intByte, 26)
        BitConverter.GetBytes(CUShort(m_Comment.Length)).CopyTo(intByte, 28)
        ' Offsets use character counts, which match byte counts only because ASCII writes one byte
        ' per character. The terminator bytes stay zero from the array allocation.
        Encoding.ASCII.GetBytes(m_Name).CopyTo(intByte, 30)
        Encoding.ASCII.GetBytes(m_Type).CopyTo(intByte, 30 + m_Name.Length + 1)
        Encoding.ASCII.GetBytes(m_Comment).CopyTo(intByte, 30 + m_Type.Length + m_Name.Length + 2)
        Return intByte
    End Function
    ''' <summary>
    ''' Reads the layout that GetBytes writes. Each header field is read only when the stream
    ''' reaches it, and the total length in bytes 0 to 3 is skipped.
    ''' </summary>
    Public Sub Encode(ByVal byteStream() As Byte)
        Dim lenName As UShort
        Dim lenType As UShort
        Dim lenComment As UShort
        Dim openBracketPosition As Integer
        Dim rangeDotsPosition As Integer
        Dim closeBracketPosition As Integer
        Dim startIdx As Integer
        Dim endIdx As Integer
        If byteStream.Length >= 8 Then
            m_IndexGroup = BitConverter.ToUInt32(byteStream, 4)
            If byteStream.Length >= 12 Then
                m_IndexOffset = BitConverter.ToUInt32(byteStream, 8)
                If byteStream.Length >= 16 Then
                    m_Size = BitConverter.ToUInt32(byteStream, 12)
                    If byteStream.Length >= 20 Then
                        m_DataType = BitConverter.ToUInt32(byteStream, 16)
                        If byteStream.Length >= 24 Then
                            m_Flags = BitConverter.ToUInt32(byteStream, 20)
                        End If
                    End If
                End If
            End If
        End If
        ' Strings are decoded only when the whole 30-byte header is present; otherwise Name, Type,
        ' Comment and IsArray keep their previous values.
        If byteStream.Length >= 30 Then
            lenName = BitConverter.ToUInt16(byteStream, 24)
            lenType = BitConverter.ToUInt16(byteStream, 26)
            lenComment = BitConverter.ToUInt16(byteStream, 28)
            ' If the declared name length runs past the end, only the remaining bytes are used.
            If byteStream.Length > 30 + lenName Then
                m_Name = System.Text.Encoding.UTF8.GetString(byteStream, 30, lenName)
            ElseIf byteStream.Length > 30 Then
                m_Name = System.Text.Encoding.UTF8.GetString(byteStream, 30, byteStream.Length - 30)
            End If
            ' The type offset is the decoded name's character count plus one for its terminator,
            ' which equals the byte offset only for single-byte characters.
            If byteStream.Length > 30 + m_Name.Length + lenType Then
                m_Type = System.Text.Encoding.UTF8.GetString(byteStream, 30 + m_Name.Length + 1, lenType)
            ElseIf byteStream.Length > 30 + m_Name.Length Then
                m_Type = System.Text.Encoding.UTF8.GetString(byteStream, 30 + m_Name.Length + 1, byteStream.Length - m_Name.Length - 31)
            End If
            ' This is a case-sensitive match on the type text, so only uppercase ARRAY sets
            ' IsArray.
            IsArray = (m_Type.IndexOf("ARRAY") >= 0)
            If IsArray Then
                ' Only the first "[", ".." and "]" are searched, so a multi-dimensional type
                ' counts its first dimension only.
                rangeDotsPosition = m_Type.IndexOf("..")
                openBracketPosition = m_Type.IndexOf("[")
                closeBracketPosition = m_Type.IndexOf("]")
                ' The brackets and range must appear in the order [ .. ], or ArrayElements keeps
                ' its previous value. Example: "ARRAY [0..9] OF INT" gives startIdx 0 and endIdx
                ' 10, so there are 10 elements.
                If openBracketPosition > 0 AndAlso rangeDotsPosition > 0 AndAlso closeBracketPosition > rangeDotsPosition AndAlso closeBracketPosition > openBracketPosition Then
                    startIdx = CInt(m_Type.Substring(openBracketPosition + 1, rangeDotsPosition - openBracketPosition))
                    endIdx = CInt(m_Type.Substring(rangeDotsPosition + 2, closeBracketPosition - rangeDotsPosition - 2)) + 1
                    Me.ArrayElements = endIdx - startIdx
                End If
            End If
            ' The comment starts after the name, the type and their two terminators.
            If byteStream.Length > 30 + m_Name.Length + lenType + lenComment + 1 Then
                m_Comment = System.Text.Encoding.UTF8.GetString(byteStream, 30 + m_Name.Length + m_Type.Length + 2, lenComment)
            ElseIf byteStream.Length > 31 + m_Name.Length + m_Type.Length Then
                m_Comment = System.Text.Encoding.UTF8.GetString(byteStream, 30 + m_Name.Length + m_Type.Length + 2, byteStream.Length - m_Name.Length - m_Type.Length - 32)
            End If
        End If
    End Sub


End Class
''' <summary>
''' Symbol Information Read Class
''' </summary>
''' <remarks>
''' This class holds information returned from reading ADS symbol information from a Beckhoff ADS Symbol.
''' It extends the Symbol Information class to allow us to read and write the symbol value
''' </remarks>
Public Class TcAdsSymbolReadWrite
    Inherits TcAdsSymbolInfo
    ''' <summary>
    ''' Number of elements to read or write.
    ''' </summary>
    ''' <remarks>
    ''' This field is typically larger than 1 when used with read or write array symbols
    ''' </remarks>
    Private m_Elements As Integer
    ''' <summary>
    ''' Result of the read operation
    ''' </summary>
    Private m_ReadResult As UInteger
    ''' <summary>
    ''' This list is independent of the inherited Value collection; nothing in this class copies
    ''' between the two.
    ''' </summary>
    Private m_Values As List(Of String)
    ''' <summary>
    ''' Collection of values that can be written to or read back from the symbol
    ''' </summary>
    ''' <remarks>
    ''' This collection stores the string values.  
    ''' </remarks>
    Public Overloads Property Values As List(Of String)
        Get
            Return m_Values
        End Get
        Set(value As List(Of String))
            m_Values = value
        End Set
    End Property
    ''' <summary>
    ''' The number of elements to transfer, set by the caller; decoding fills ArrayElements, not
    ''' this.
    ''' </summary>
    Public Property Elements() As Integer
        Get
            Return m_Elements
        End Get
        Set(ByVal value As Integer)
            m_Elements = value
        End Set
    End Property
    Public Property ReadResult() As UInt32
        Get
            Return m_ReadResult
        End Get
        Set(ByVal value As UInt32)
            m_ReadResult = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the value in byte form, next to the string Values.
    ''' </summary>
    Private m_RawData As Byte()

    Public Property RawData() As Byte()
        Get
            Return m_RawData
        End Get
        Set(ByVal value() As Byte)
            m_RawData = value
        End Set
    End Property
End Class
