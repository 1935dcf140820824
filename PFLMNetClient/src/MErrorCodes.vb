' Lists the numeric result codes used across the client, with zero meaning success and each
' nonzero value naming one kind of failure.
Option Compare Text
Option Strict On

Friend Module MErrorCodes

    Public Enum PErrorType
        PERROR_SUCCESS = 0
        PERROR_NO_LICENSE_AVAILABLE = 1
        PERROR_LICENSE_ALREADY_EXISTS = 2
        PERROR_NO_LICENSE_EXISTS = 3
        PERROR_TIMEOUT = 4
        PERROR_COULD_NOT_VALIDATE_SCHEMA = 5
        PERROR_INVALID_MESSAGE = 6
        PERROR_WINDOWS_ERROR = 7
        PERROR_INVALID_SIGNATURE = 8
        PERROR_ALREADY_LISTENING = 9
    End Enum
End Module
