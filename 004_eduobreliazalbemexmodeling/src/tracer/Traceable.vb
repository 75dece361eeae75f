Namespace tracer

''' <summary>
''' Output for trace text; trace writes may come from any thread.
''' </summary>
Public Interface Traceable
    Sub printInfo(ByVal message As String)
    Sub print(ByVal msg As TraceMessage)
End Interface

Public Class TraceMessage
    Public ReadOnly Message As String
    Public ReadOnly Type As TraceEventType
    Public ReadOnly Time As Date = Date.Now

    Public Sub New(ByVal message As String, ByVal type As TraceEventType)
        Me.Message = message
        Me.Type = type
    End Sub

    Public Overrides Function ToString() As String
        Return Time.ToString("yyyy-MM-dd HH:mm:ss") & " " & Type.ToString() & ": " & Message
    End Function
End Class

End Namespace
