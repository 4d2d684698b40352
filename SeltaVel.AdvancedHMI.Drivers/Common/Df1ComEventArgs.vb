' Wraps a Df1StateObject in EventArgs so a received packet can be passed to event handlers.
Namespace Common

    Public Class Df1ComEventArgs
        Inherits EventArgs

        Private m_StateObject As Df1StateObject

        ''' <summary>
        ''' Leaves StateObject as Nothing, so handlers must check it before use.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal so As Df1StateObject)
            m_StateObject = so
        End Sub

        ''' <summary>The state object holding the received data</summary>
        Public ReadOnly Property StateObject() As Df1StateObject
            Get
                Return m_StateObject
            End Get
        End Property

    End Class
End Namespace
