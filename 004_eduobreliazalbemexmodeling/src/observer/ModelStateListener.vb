Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace observer

Public Interface ModelStateListener
  Inherits IListener
  ''' <summary>
  ''' The changed model is passed in, so one listener can serve several models.
  ''' </summary>
  Sub onModelStateChanged(ByVal sender As AbstractModel)
End Interface

End Namespace
