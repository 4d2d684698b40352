''' <summary>
''' Two service codes held as Integer values: ForwardOpen is &amp;H54 and ForwardClose is &amp;H4E.
''' </summary>
Public Enum ConnectionManagerService As Integer

    ForwardClose = &H4E

    ForwardOpen = &H54

End Enum
