Imports edu.obrelia.zalbemex.modeling.param

Namespace observer

Public Interface ParameterValueChangeListener
  Inherits IListener
  Sub onParamValueChanged(ByRef sender As AbstractParameter)
  ''' <summary>An empty text clears the mark; any other text marks the value out of soft limits.</summary>
  Sub markOutOfSoftLimits(ByVal resultOfCheck As String)
End Interface

End Namespace
