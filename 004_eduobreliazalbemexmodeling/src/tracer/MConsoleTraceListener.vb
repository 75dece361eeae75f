' Sends trace text to the console. Write always prints, while each WriteLine overload checks
' Flags.DEBUG_LEVEL. At 1 it prints the bare message, at 2 it adds the time of day and
' milliseconds first, and at 0 or any other value it prints nothing.
Namespace tracer

Public Class MConsoleTraceListener
    Inherits TraceListener

    Public Overrides Sub Write(ByVal message As String)
        Console.Write(message)
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String)
        If Flags.DEBUG_LEVEL = 0 Then
            Return
        ElseIf Flags.DEBUG_LEVEL = 1 Then
            Console.WriteLine(message)
        ElseIf Flags.DEBUG_LEVEL = 2 Then
            Console.WriteLine(TimeOfDay & "," & Date.Now.Millisecond.ToString & "," & message)
        End If
    End Sub

    Public Overrides Sub WriteLine(ByVal message As String, ByVal marks As String)

        If Flags.DEBUG_LEVEL = 0 Then
            Return
        ElseIf Flags.DEBUG_LEVEL = 1 Then
            Console.WriteLine(message)
        ElseIf Flags.DEBUG_LEVEL = 2 Then
            Console.WriteLine(TimeOfDay & "," & Date.Now.Millisecond.ToString & "," & marks & message)
        End If
    End Sub

    Public Overloads Sub WriteLine(ByVal message As String, ByVal mark As String, ByVal indetLevel As Integer)

        Dim i As Integer
        Dim indent As String = ""
        ' The loop is inclusive, so mark ">" at indetLevel 2 gives ">>>", and a negative level
        ' gives no indent. The indent is used only at level 2.
        For i = 0 To indetLevel
            indent &= mark
        Next
        If Flags.DEBUG_LEVEL = 0 Then
            Return
        ElseIf Flags.DEBUG_LEVEL = 1 Then
            Console.WriteLine(message)
        ElseIf Flags.DEBUG_LEVEL = 2 Then
            Console.WriteLine(TimeOfDay & "," & Date.Now.Millisecond.ToString & "," & indent & message)
        End If

    End Sub

End Class
End Namespace
