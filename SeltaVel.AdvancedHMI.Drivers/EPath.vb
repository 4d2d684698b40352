''' <summary>
''' CIP path: a port segment when a port is set, then 8- or 16-bit logical class and instance
''' segments when a class is set, then the symbolic segment.
''' </summary>
Public Class EPath

    Public Property ClassID As UInt16
    Public Property InstanceID As UInt16
    ''' <summary>0 leaves out the port segment</summary>
    Public Property PortNumber As Integer
    ''' <summary>The link address of the port segment</summary>
    Public Property ProcessorSlot As Integer
    ''' <summary>Symbolic and element segments, as CLXAddress.GenerateIOI writes them</summary>
    Public Property SymbolicSegmentIOI As Byte()

    Public Sub New()
    End Sub

    Public Sub New(ByVal classID As UInt16, ByVal instanceID As UInt16)
        Me.ClassID = classID
        Me.InstanceID = instanceID
    End Sub

    Public Function GetBytes() As Byte()
        Dim bytes As New List(Of Byte)
        If PortNumber > 0 Then
            bytes.Add(CByte(PortNumber))
            bytes.Add(CByte(ProcessorSlot))
        End If
        If ClassID > 0 Then
            AddLogicalSegment(bytes, &H20, ClassID)
            AddLogicalSegment(bytes, &H24, InstanceID)
        End If
        If SymbolicSegmentIOI IsNot Nothing Then bytes.AddRange(SymbolicSegmentIOI)
        Return bytes.ToArray
    End Function

    ''' <summary>
    ''' An 8-bit segment (type, value) up to 255, else a 16-bit one (type + 1, pad, value).
    ''' </summary>
    Private Shared Sub AddLogicalSegment(ByVal bytes As List(Of Byte), ByVal segmentType As Byte, ByVal value As UInt16)
        If value <= 255 Then
            bytes.Add(segmentType)
            bytes.Add(CByte(value))
        Else
            bytes.Add(segmentType + CByte(1))
            bytes.Add(0)
            bytes.AddRange(BitConverter.GetBytes(value))
        End If
    End Sub

End Class
