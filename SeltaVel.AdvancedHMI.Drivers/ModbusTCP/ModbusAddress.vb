' Turns a Modbus address string such as 40001 or L40001 into a zero-based element offset, read and
' write function codes and an element width, and builds request packet prefixes from them. Setting
' Address, directly or through a constructor, runs the parser. Until an address is assigned, the
' function codes are zero and the width keeps its initial value. NumberOfElements then picks the
' write code and fills the quantity fields of both packets. The IsWrite, Responded, ErrorReturned,
' InternallyRequested and Tag members only hold values for the driver and play no part in building
' packets.
Imports SeltaVel.AdvancedHMI.Drivers.Common

Namespace ModbusTCP
    ''' <summary>
    ''' Class to hold information from a Modbus address and associate extra items that are valid to ther driver but not transmitted
    ''' to the PLC.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ModbusAddress
        Implements ICloneable

#Region "Address Members"
        Private WriteSingleFunctionCode As Byte
        Private WriteMultiFunctionCode As Byte
        Private m_Address As String
        Private m_ReadFunctionCode As Byte
        Private m_WriteFunctionCode As Byte
        Private m_Element As Integer
        Private m_BitsPerElement As Integer = 2
        Private m_NumberOfElements As Integer = 1

        Public Property Address() As String
            Get
                Return m_Address
            End Get
            Set(ByVal value As String)
                m_Address = value
                ParseAddress()
            End Set
        End Property
        Public ReadOnly Property ReadFunctionCode() As Byte
            Get
                Return m_ReadFunctionCode
            End Get
        End Property

        ''' <summary>
        ''' With more than one element this returns the multiple-write code: 16 for holding
        ''' registers, 15 for coils. Otherwise it returns the single-write code, 6 or 5. Tables 1
        ''' and 3 set the multiple code to 0.
        ''' </summary>
        Public ReadOnly Property WriteFunctionCode() As Byte
            Get
                If m_NumberOfElements > 1 Then
                    Return WriteMultiFunctionCode
                End If
                Return WriteSingleFunctionCode
            End Get
        End Property

        Public Property Element() As Integer
            Get
                Return m_Element
            End Get
            Set(ByVal value As Integer)
                m_Element = value
            End Set
        End Property

        Public ReadOnly Property BitsPerElement() As Integer
            Get
                Return m_BitsPerElement
            End Get
        End Property

        ''' <summary>
        ''' Changing this after parsing switches WriteFunctionCode between the single and multiple
        ''' codes and changes the quantity fields in both packets.
        ''' </summary>
        Public Property NumberOfElements() As Integer
            Get
                Return m_NumberOfElements
            End Get
            Set(ByVal value As Integer)
                m_NumberOfElements = value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' Extra Driver items
        ''' </summary>
        ''' <remarks></remarks>
        Private m_IsWrite As Boolean
        Private m_Responded As Boolean
        Private m_ErrorReturned As Boolean
        Private m_InternallyRequested As Boolean
        Private m_Tag As Integer

        Public Property IsWrite() As Boolean
            Get
                Return m_IsWrite
            End Get
            Set(ByVal value As Boolean)
                m_IsWrite = value
            End Set
        End Property

        Public Property Responded() As Boolean
            Get
                Return m_Responded
            End Get
            Set(ByVal value As Boolean)
                m_Responded = value
            End Set
        End Property
        Public Property ErrorReturned() As Boolean
            Get
                Return m_ErrorReturned
            End Get
            Set(ByVal value As Boolean)
                m_ErrorReturned = value
            End Set
        End Property


        Public Property InternallyRequested() As Boolean
            Get
                Return m_InternallyRequested
            End Get
            Set(ByVal value As Boolean)
                m_InternallyRequested = value
            End Set
        End Property

        Public Property Tag() As Integer
            Get
                Return m_Tag
            End Get
            Set(ByVal value As Integer)
                m_Tag = value
            End Set
        End Property

        Public Sub New()
        End Sub
        Public Sub New(ByVal address As String)
            MyBase.New()
            Me.Address = address
        End Sub
        ''' <summary>
        ''' NumberOfElements is set after parsing and is not range-checked, so any value goes
        ''' straight into the quantity and byte-count fields.
        ''' </summary>
        Public Sub New(address As String, numberOfElements As Integer)
            MyBase.New()
            Me.Address = address
            Me.NumberOfElements = numberOfElements
        End Sub
        Private Function ParseAddress() As Integer
            ' The length is checked on the untrimmed text, before any parsing, and must be five to
            ' seven characters. So 40001, 400001 and L40001 pass, but 4001 is rejected.
            If m_Address.Length < 5 Or m_Address.Length > 7 Then Throw New PLCDriverException("Address must be 5-7 digits, " & m_Address)
            Try
                ' An L4 prefix marks a 32-bit holding-register value. L40001 gives element 0, read
                ' code 3, write codes 6 and 16, and width 32.
                If m_Address.Trim.ToUpper(System.Globalization.CultureInfo.CurrentCulture).Substring(0, 2) = "L4" Then
                    m_Element = CInt(m_Address.Trim.Substring(2)) - 1
                    m_ReadFunctionCode = 3
                    WriteSingleFunctionCode = 6
                    WriteMultiFunctionCode = &H10
                    m_BitsPerElement = 32
                    Exit Function
                End If
                ' The first digit selects the table, and the remaining digits minus one give the
                ' zero-based offset. For example, 00010 gives coil element 9 with read code 1 and
                ' write codes 5 and 15.
                Dim dataTable As Integer = CInt(m_Address.Substring(0, 1))
                m_Element = CInt(Address.Substring(1)) - 1
                Select Case dataTable
                    Case 0
                        m_ReadFunctionCode = 1
                        WriteSingleFunctionCode = 5
                        WriteMultiFunctionCode = &HF
                        m_BitsPerElement = 1
                    ' Tables 1 and 3 get a multiple-write code of 0 and leave the single-write
                    ' code at whatever it held before.
                    Case 1
                        m_ReadFunctionCode = 2
                        WriteMultiFunctionCode = 0
                        m_BitsPerElement = 1
                    Case 3
                        m_ReadFunctionCode = 4
                        WriteMultiFunctionCode = 0
                        m_Element = CInt(Address.Substring(1)) - 1
                        m_BitsPerElement = 16
                    Case 4
                        m_ReadFunctionCode = 3
                        WriteSingleFunctionCode = 6
                        WriteMultiFunctionCode = &H10
                        m_Element = CInt(Address.Substring(1)) - 1
                        m_BitsPerElement = 16
                    Case Else
                        Throw New PLCDriverException("Invalid Address")
                End Select
            Catch ex As Exception
                Throw New PLCDriverException("Invalid Adress " & m_Address)
            End Try
        End Function

        ''' <summary>
        ''' Only the address is copied and reparsed. The clone therefore has one element, all flags
        ''' false and Tag 0.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Dim item As New ModbusAddress
            If m_Address IsNot Nothing Then
                item.Address = m_Address
            End If
            Return item
        End Function

        ''' <summary>
        ''' Return just the read portion of the packet
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetReadPacket() As Byte()
            ' Quantity is counted in 16-bit registers. 40101 with 3 elements gives {3, 0, 100, 0,
            ' 3}, while L40101 with 3 elements doubles the quantity to {3, 0, 100, 0, 6}.
            If m_BitsPerElement <= 16 Then
                Return New Byte() {ReadFunctionCode, m_Element >> 8, CByte(m_Element And 255), _
                                   m_NumberOfElements >> 8, CByte(m_NumberOfElements And 255)}
            Else : Return New Byte() {ReadFunctionCode, m_Element >> 8, CByte(m_Element And 255), _
                                   (m_NumberOfElements * 2) >> 8, CByte((m_NumberOfElements * 2) And 255)}
            End If
        End Function

        Public Function GetWritePacket() As Byte()
            ' Byte count is elements times bits per element divided by 8, rounded up to whole
            ' bytes, so 10 registers of 16 bits give 20 and 10 coils give 2. A 32-bit element
            ' spans two registers, as in GetReadPacket.
            Dim quantity As Integer = m_NumberOfElements
            If m_BitsPerElement > 16 Then quantity = m_NumberOfElements * 2
            ' A multiple write gets code, offset, quantity and byte count; two L4 elements at
            ' offset 0 give {16, 0, 0, 0, 4, 8}. A single write gets only code and offset, and the
            ' value bytes are not part of either array.
            If m_NumberOfElements > 1 Then
                Return New Byte() {WriteFunctionCode, m_Element >> 8, CByte(m_Element And 255), _
               quantity >> 8, CByte(quantity And 255), CByte((m_NumberOfElements * m_BitsPerElement + 7) \ 8)}

            Else
                Return New Byte() {WriteFunctionCode, m_Element >> 8, CByte(m_Element And 255)}
            End If
        End Function


    End Class
End Namespace
