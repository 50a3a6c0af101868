''' <summary>
''' 5 = Undefined, for use in ListDevices and others to specify that you don't care which type of IDD you get
''' </summary>
''' <remarks></remarks>
Public Enum PortTypes
    TCPServer = 0
    TCPClient = 1
    UDPTransmitter = 2
    UDPReceiver = 3
    Serial = 4
    Undefined = 5
End Enum
