' Extends IListener with one parameterless notification, onOptionsReset, so implementers receive
' the call without any data.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.observer

Namespace observer

Public Interface OptionsResetListener
  Inherits IListener

  Sub onOptionsReset()

End Interface ' OptionsResetListener

End Namespace
