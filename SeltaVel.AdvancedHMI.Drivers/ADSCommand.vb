''' <summary>
''' List of AmSAdsCommand objects
''' </summary>
''' <remarks>
''' These commands can be used to implement communication with an AMS Network.
''' Primary use is to read/write information from symbols to TwinCAT enabled
''' PLC devices.
''' </remarks>
Public Enum ADSCommand As UInt16
    ''' <summary>
    '''  Read Device is used to read error information from the TwinCAT router
    '''  It can also be used to identify the TwinCAT version
    ''' </summary>
    ReadDeviceInfo = &H1

    ''' <summary>
    ''' Read is used to read data stored in arbitrary index groups
    ''' It can be used to query variables, or read block data
    ''' </summary>
    Read = &H2

    ''Writing to a Variable using an ADS command
    Write = &H3
    ''' <summary>
    ''' Command IDs are 16-bit values that must match ADS numbering. ReadWrite takes the next
    ''' implicit value, 9, so inserting a member above it would shift it.
    ''' </summary>
    ReadState = &H4
    ''' <summary>
    ''' Changes the ADS and device state of the target.
    ''' </summary>
    WriteControl = &H5
    ''' <summary>
    ''' Registers a notification, so the device sends DeviceNotification messages until
    ''' DeleteDeviceNotification cancels it.
    ''' </summary>
    AddDeviceNotification = &H6

    ''' <summary>
    '''  Deletes a Device Notification to cancel the monitoring of system variables
    '''  TouchScreen/HMI type devices should use this with caution to avoid communication overhead
    '''  and utilization of excess communication bandwidth.
    ''' </summary>
    DeleteDeviceNotification = &H7

    ''' <summary>
    '''  Device Notification is part of the AddDeviceNotification command.
    '''  Device notifications are sent to the client from the server as 
    '''  ADS Stream object.  It contains a stream byte array length followed
    '''  by the number of stamps, a TimeStamp, the number of samples and the 
    '''  value of the sample.
    ''' </summary>
    DeviceNotification = &H8

    ''' <summary>
    ''' Read Write command contains an AMSI object that has arbitrary data in the payload
    ''' along with instructions for the PLC device on which memory locations can be read
    ''' from or written to.  It is similar to the read command but parameters in the payload
    ''' and index group and index offset are used to designate the location to read.
    ''' </summary>
    ReadWrite

End Enum
