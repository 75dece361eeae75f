' Forwards trace text to a Traceable through printInfo while Enabled is set. The object overloads
' pass on only exceptions, built into one text from the category, the exception message and its
' stack trace. Any other object, including Nothing, is dropped.
Imports edu.obrelia.zalbemex.modeling.process

Namespace tracer

' The class is to redirect the Trace output stream to a Traceable output.
Public Class MPanelTraceListener
    Inherits TraceListener

    Private tracer As Traceable

    Public Sub New(ByVal p As Traceable)
        MyBase.New()
        tracer = p
        Enabled = True
    End Sub

    Public Overrides Sub Write(ByVal message As String)
        ' The Try has no Catch, so an exception from printInfo still reaches the caller.
        Try
            If Enabled Then
                tracer.printInfo(message)
            End If
        Finally
        End Try
    End Sub
    Public Overrides Sub WriteLine(ByVal message As String)
        Try
            If Enabled Then
                tracer.printInfo(message)
            End If
        Finally
        End Try
    End Sub

    Public Overrides Sub WriteLine(ByVal o As Object, ByVal category As String)

        Try
            If TypeOf o Is Exception = False Then Exit Sub
            Dim ex As Exception = o
            If ex IsNot Nothing Then
                ' Layout: the category, a line break, " because of " with the message, another
                ' line break, then the stack trace.
                Dim message As String = category & vbCrLf & " because of " & ex.Message & vbCrLf & ex.StackTrace
                If Enabled Then
                    tracer.printInfo(message)
                End If
            End If
        Catch ex As Exception
            ' The failure report goes through Trace again, so if this listener is registered, the
            ' report arrives at the string WriteLine above.
            Trace.WriteLine("Failed to print trace information." & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    Public Overrides Sub Write(ByVal o As Object, ByVal category As String)

        Try
            If TypeOf o Is Exception = False Then Exit Sub
            Dim ex As Exception = o
            If ex IsNot Nothing Then
                Dim message As String = category & " because of " & ex.Message & " " & ex.StackTrace
                If Enabled Then
                    tracer.printInfo(message)
                End If
            End If
        Catch ex As Exception
            System.Diagnostics.Trace.WriteLine("Failed to print trace information." & vbCrLf & ex.StackTrace)
        End Try

    End Sub

    Public Property Enabled As Boolean

End Class
End Namespace
