Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace tracer

''' <summary>
''' Collects the Trace output (it adds a MulticorpTraceListener for itself). SaveCollection writes
''' the messages to the current case's temp folder as its trace file, which the case archive takes.
''' </summary>
Public Class TraceManager
    Implements Traceable

    Private ReadOnly mMessages As New List(Of TraceMessage)

    Public Sub New()
        Trace.Listeners.Add(New MulticorpTraceListener(Me))
    End Sub

    Public Sub printInfo(ByVal message As String) Implements Traceable.printInfo
        print(New TraceMessage(message, TraceEventType.Information))
    End Sub

    Public Sub print(ByVal msg As TraceMessage) Implements Traceable.print
        SyncLock mMessages
            mMessages.Add(msg)
        End SyncLock
    End Sub

    Public Sub SaveCollection()
        Dim cc As basemodel.AggregateModel = DataController.getCorrosionCase()
        If cc Is Nothing Then Return
        SyncLock mMessages
            System.IO.File.WriteAllLines(cc.fileManager.mtempFolderPath & cc.fileManager.CaseID & NameList.MULTICORP_TRACE_FILE_EXT, mMessages.Select(Function(m) m.ToString()))
        End SyncLock
    End Sub
End Class

End Namespace
