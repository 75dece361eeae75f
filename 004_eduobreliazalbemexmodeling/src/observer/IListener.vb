Namespace observer

''' <summary>
''' Marker of every listener; notifiers keep lists of it and test for the specific interfaces.
''' </summary>
Public Interface IListener
End Interface

Public Interface INotifier
  Sub notifyListeners(ByVal msg As String)
  Sub registerListener(ByVal vl As IListener)
  Sub removeListener(ByVal vl As IListener)
End Interface

End Namespace
