''' <summary>
''' Carries one Double as NewValue, set by the one-argument constructor or later through the
''' property; the parameterless constructor leaves it at 0.
''' </summary>
Public Class DoubleValueChangedEventArgs
    Inherits EventArgs

    Private m_NewValue As Double
    Public Property NewValue() As Double
        Get
            Return Me.m_NewValue
        End Get
        Set(value As Double)
            Me.m_NewValue = value
        End Set
    End Property

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(val As Double)
        Me.m_NewValue = val
    End Sub
End Class
