Imports System.Net.Sockets

Namespace Common

    ''' <summary>
    ''' Receive buffer of one TCP read, with the socket it is read from. It holds the header and
    ''' the largest payload a two-byte length gives.
    ''' </summary>
    Public Class TcpStateObject
        Inherits Df1StateObject

        Public Property WorkSocket As Socket

        Public Sub New(ByVal workSocket As Socket, ByVal headerSize As Integer)
            Me.WorkSocket = workSocket
            data = New Byte(headerSize + UShort.MaxValue) {}
        End Sub

    End Class

    ''' <summary>
    ''' Carries one received TCP frame from EIPTransport.
    ''' </summary>
    Public Class TCPComEventArgs
        Inherits Df1ComEventArgs

        Public Sub New(ByVal so As TcpStateObject)
            MyBase.New(so)
        End Sub

    End Class
End Namespace
