' Holds one error log instance shared by all code in the assembly, created with the module.
Option Compare Text
Option Strict On

Friend Module Globals
    '------------------------------------------------------------------------------
    '   Declarations/Enums
    '------------------------------------------------------------------------------
    Public g_ErrorLog As New CErrorLog

End Module
