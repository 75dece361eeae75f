' Declares the calls a simulation-capable model exposes: a Boolean-returning preparation step,
' then start, pause, continue, stop, abort and finish, plus refreshing states during a run.
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace basemodel
    Public Interface simulateBehavior
        Function prepareSimulation() As Boolean
        Sub starSimulation()
        Sub pauseSimulation()
        Sub continueSimulation()
        Sub stopSimulation()
        Sub abortSimulation()
        Sub simulationFihished()
        Sub updateStatesWhenSimulation()

    End Interface


End Namespace
