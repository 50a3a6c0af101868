''' <summary>
''' Describes the general status of any IncomingDataDestination. This is NOT port peculiar!!
''' </summary>
''' <remarks></remarks>
Public Enum PortStatus
    Closed = 0
    Listening = 1
    Connecting = 2
    Open = 3
    Err = 4
End Enum
