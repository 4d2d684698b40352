Namespace Omron
    ''' <summary>
    ''' FINS frame: the 10 header bytes ICF RSV GCT DNA DA1 DA2 SNA SA1 SA2 SID, the 2-byte command
    ''' code (MRC SRC), then the command's data.
    ''' </summary>
    Public Class FINSFrame
        ''' <summary>Information control field; &amp;H80 is a command that wants a response.</summary>
        Public Property ICF As Byte = &H80
        ''' <summary>Written into GCT as 2 for Three and 7 for Eight.</summary>
        Public Property GatewayCount As GatewayCountOption
        Public Property DNA As Byte
        Public Property DA1 As Byte
        Public Property DA2 As Byte
        Public Property SNA As Byte
        Public Property SA1 As Byte
        Public Property SA2 As Byte
        Public Property SID As Byte
        Public Property CommandCode As UInt16
        Public Property Data As New List(Of Byte)
        ''' <summary>FINSPriorityQueue sends the lowest value first.</summary>
        Public Property Priority As Integer

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Parses a frame that starts at index and runs for length bytes.
        ''' </summary>
        Public Sub New(ByVal data() As Byte, ByVal index As Integer, ByVal length As Integer)
            ICF = data(index)
            If data(index + 2) >= 7 Then
                GatewayCount = GatewayCountOption.Eight
            Else
                GatewayCount = GatewayCountOption.Three
            End If
            DNA = data(index + 3)
            DA1 = data(index + 4)
            DA2 = data(index + 5)
            SNA = data(index + 6)
            SA1 = data(index + 7)
            SA2 = data(index + 8)
            SID = data(index + 9)
            CommandCode = CUShort(data(index + 10) * 256 + data(index + 11))
            For i As Integer = index + 12 To Math.Min(index + length, data.Length) - 1
                Me.Data.Add(data(i))
            Next
        End Sub

        Public Function GetBytes() As Byte()
            Dim gct As Byte = 2
            If GatewayCount = GatewayCountOption.Eight Then gct = 7
            Dim bytes As New List(Of Byte)
            bytes.AddRange(New Byte() {ICF, 0, gct, DNA, DA1, DA2, SNA, SA1, SA2, SID, CByte(CommandCode >> 8), CByte(CommandCode And &HFF)})
            bytes.AddRange(Data)
            Return bytes.ToArray
        End Function

    End Class
End Namespace
