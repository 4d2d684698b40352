' Carries one DF1 packet's bytes along with its source and target nodes, owner handle and
' transaction number, so one object can travel with the packet. The constructor allocates the
' buffer, and CurrentIndex tracks how much of it is filled.
Imports Microsoft.VisualBasic
Imports System

Namespace Common

    Public Class Df1StateObject

        ''' <summary>
        ''' Friend, so code in this assembly can fill the buffer directly; its length is the limit
        ''' CurrentIndex checks against.
        ''' </summary>
        Friend data As Byte()

        Private m_CurrentIndex As Integer
        ''' <summary>The index after the last byte that has been filled</summary>
        Public Property CurrentIndex() As Integer
            Get
                Return m_CurrentIndex
            End Get
            Set(value As Integer)
                ' For example, with 2049 bytes an index of 2048 is accepted and 2049 throws.
                If value >= data.Length Then
                    Throw New PLCDriverException("DF1 State object can only hold up to 2048 bytes")
                End If
                m_CurrentIndex = value
            End Set
        End Property

        Private m_SourceNode As Integer
        ''' <summary>Source or our node address</summary>
        Public Property SourceNode() As Integer
            Get
                Return m_SourceNode
            End Get
            Set(value As Integer)
                m_SourceNode = value
            End Set
        End Property

        Private m_TargetNode As Integer
        ''' <summary>Target node address</summary>
        Public Property TargetNode() As Integer
            Get
                Return m_TargetNode
            End Get
            Set(value As Integer)
                m_TargetNode = value
            End Set
        End Property

        ''' <summary>
        ''' Stays zero until set, which marks a packet with no parent.
        ''' </summary>
        Private m_OwnerObjectID As Long
        ''' <summary>Handle for the device that sent this packet or zero if there is no parent</summary>
        Public Property OwnerObjectID() As Long
            Get
                Return m_OwnerObjectID
            End Get
            Set(value As Long)
                m_OwnerObjectID = value
            End Set
        End Property

        Private m_TransactionNumber As Integer
        ''' <summary>lookup value to find transActionNumber</summary>
        Public Property TransactionNumber() As Integer
            Get
                Return m_TransactionNumber
            End Get
            Set(value As Integer)
                m_TransactionNumber = value
            End Set
        End Property

        Public Sub New()
            ' Byte(2048) gives the upper bound, so the buffer holds 2049 bytes.
            data = New Byte(2048) {}
        End Sub

    End Class
End Namespace
