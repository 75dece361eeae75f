' Turns trace output into TraceMessage objects for a Traceable. Every Write and WriteLine ends in
' WriteLine(message, category), and plain messages get the Verbose category.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace tracer

Public Class MulticorpTraceListener
    Inherits TraceListener

    Private mModel As AbstractModel
    Private TraceOutput As Traceable

    Public Sub New(ByVal t As Traceable)
        MyBase.New()
        TraceOutput = t
        Enabled = True
    End Sub

    Public Overloads Overrides Sub Write(ByVal message As String)
        WriteLine(message, TraceEventType.Verbose.ToString())
    End Sub

    Public Overloads Overrides Sub Write(ByVal message As String, ByVal category As String)
        WriteLine(message, category)
    End Sub

    Public Overloads Overrides Sub WriteLine(ByVal message As String)
        WriteLine(message, TraceEventType.Verbose.ToString())
    End Sub

    Public Overloads Overrides Sub WriteLine(ByVal message As String, ByVal category As String)
        Try
            If Enabled Then
                ' The category must be a TraceEventType name such as "Error". Any other text makes
                ' Enum.Parse throw, and the empty Catch silently drops the message.
                TraceOutput.print(New TraceMessage(message, CType([Enum].Parse(GetType(TraceEventType), category), TraceEventType)))
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Enabled is Shared, so one switch covers every instance, and constructing a new listener
    ''' switches all of them back on.
    ''' </summary>
    Public Shared Property Enabled As Boolean


    Public Sub setModel(ByVal model As AbstractModel)
        mModel = model
        mModel.registerListener(Me)
    End Sub
End Class

End Namespace
