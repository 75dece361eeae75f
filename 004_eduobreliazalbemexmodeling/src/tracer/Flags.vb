' Shared verbosity level; MConsoleTraceListener's WriteLine prints only at levels 1 and 2.
Namespace tracer

Public Class Flags
    Public Shared DEBUG_LEVEL As Integer = 0
End Class
End Namespace
