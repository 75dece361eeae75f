Namespace observer

''' <summary>
''' Every interface here inherits the IListener marker, so a notifier can keep them all in one list
''' and call only the ones a listener implements.
''' </summary>
Public Interface ParameterTypeChangeListener
  Inherits IListener
  Sub setAsOutput()
  Sub setAsInput()
End Interface

Public Interface ParamInputListener
  Inherits IListener
  Sub onGetUserInput(ByVal didUserInput As Boolean)
End Interface

Public Interface OptionChangeListener
  Inherits IListener
  Sub onOptionChange(ByVal msgID As String, ByVal index As Integer)
End Interface

Public Interface ProcessStateListener
  Inherits IListener
  Sub onPreProcStateChange(ByVal state As Integer)
End Interface

Public Interface FlowTypeChangeListener
  Inherits IListener
  Sub onFlowTypeChanged()
End Interface

Public Interface CorrosionTypeListener
  Inherits IListener
  Sub onCorrosionTypeChanged()
End Interface

Public Interface SimulationTypeListener
  Inherits IListener
  Sub onSimulationTypeChanged()
End Interface

Public Interface InsulationLayerListener
  Inherits IListener
  ''' <summary>
  ''' Adding and deleting are separate calls, so a listener that mirrors the layers must handle both
  ''' to stay in step.
  ''' </summary>
  Sub onInsulationLayerAdded()
  Sub onInsulationLayerDeleted()
End Interface

Public Interface SimulationStateListener
  Inherits IListener
  Sub onSimulationStateChange()
End Interface

Public Interface VaryingParameterSelectionListener
  Inherits IListener
  Sub onVaryingParameterSelectionChanged()
End Interface

Public Interface SimulationDoneListener
  Inherits IListener
  Sub onSimulationFinished()
End Interface

Public Interface SimulationDataListener
  Inherits IListener
  Sub onRetriveDataFromCorrSim()
  ''' <summary>
  ''' clearData lets a listener drop the data it holds without any new retrieval.
  ''' </summary>
  Sub clearData()
End Interface

Public Interface SimulationProgressListener
  Inherits IListener
  ''' <summary>
  ''' Progress comes as a current value and its maximum, not as a ratio. Nothing in the signature
  ''' keeps current within max.
  ''' </summary>
  Sub updateOnProgressChange(ByVal current As Double, ByVal max As Double)
End Interface

Public Interface SimulationStatusListener
  Inherits IListener
  Sub showStatus(ByVal msg As String, ByVal timeout As Integer)
End Interface

End Namespace
