''' <summary>
''' Enumeration of Beckhoff ADS data type Ids
''' </summary>
''' <remarks>
''' This enumeration is based off the Beckhoff ADS Development API,
''' AdsDll.dll.
''' </remarks>
Public Enum ADSDatatypeId As UInteger
    ''' <summary>
    ''' These are ADS type IDs and are not sequential, so change no number when reordering members.
    ''' </summary>
    None = 0

    ADST_Int8 = 16

    ADST_UInt8 = 17

    ADST_Int16 = 2

    ADST_UInt16 = 18

    ADST_Int32 = 3

    ADST_UInt32 = 19

    ADST_Int64 = 20

    ADST_UInt64 = 21

    ADST_Real32 = 4

    ADST_Real64 = 5

    ADST_BigType = 65

    ADST_String = 30

    ADST_WString = 31

    ADST_Real80 = 32

    ADST_Bit = 33

    ADST_MaxTypes = 34

End Enum
