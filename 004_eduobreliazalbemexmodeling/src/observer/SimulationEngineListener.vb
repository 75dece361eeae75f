' Extends IListener with one parameterless callback, onSimulationEngineChanged, so implementers
' receive the notification without any arguments.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.observer

Namespace observer

Public Interface SimulationEngineListener
  Inherits IListener

  Sub onSimulationEngineChanged()

End Interface ' SimulationEngineListener

End Namespace
