''' <summary>
''' Numbers message kinds; hello, license request, heartbeat and status each pair with the next
''' value as response, and unknown is 9.
''' </summary>
Friend Enum PMsgType
    PMSG_HELLO = 0
    PMSG_HELLO_RESPONSE = 1
    PMSG_LICENSE_REQUEST = 2
    PMSG_LICENSE_REQUEST_RESPONSE = 3
    PMSG_HEARTBEAT = 4
    PMSG_HEARTBEAT_RESPONSE = 5
    PMSG_LICENSE_RELEASE = 6
    PMSG_STATUS_REQUEST = 7
    PMSG_STATUS_RESPONSE = 8
    PMSG_UNKNOWN = 9
End Enum
