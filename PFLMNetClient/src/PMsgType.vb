' Names the message kinds exchanged; values count up from zero in declaration order, so reordering
' renumbers them.
Option Explicit On

Friend Enum PMsgType
    PMSG_HELLO
    PMSG_HELLO_RESPONSE
    PMSG_LICENSE_REQUEST
    PMSG_LICENSE_REQUEST_RESPONSE
    PMSG_HEARTBEAT
    PMSG_HEARTBEAT_RESPONSE
    PMSG_LICENSE_RELEASE
    PMSG_STATUS_REQUEST
    PMSG_STATUS_RESPONSE
    PMSG_UNKNOWN
End Enum
