Namespace Omron
''' <summary>
''' Enumeration of the gateway count option for the Omron local router
''' </summary>
''' <remarks>
''' This enumeration is used in main form where communication should occure.
''' </remarks>
Public Enum GatewayCountOption As Integer
    ''' <summary>
    ''' List three devices in the gateway path
    ''' </summary>
    Three = 0
    ''' <summary>
    ''' List 8 devices in the gateway path
    ''' </summary>
    Eight = 1
End Enum
End Namespace
