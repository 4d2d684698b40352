''' <summary>
''' Combinable bit flags: each member is one bit, except ContextMask, which spans bits 8 through 11.
''' </summary>
<Flags()>
Friend Enum ADSSymbolFlag As Short

    Persistent = 1

    BitValue = 2

    ReferenceTo = 4

    TypeGUID = 8

    TcComIFacePtr = 16

    ReadOnlyVar = 32

    ContextMask = &HF00

End Enum
