Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace basemodel.manager
    ''' <summary>
    ''' Holds the result object of the current case. createInstance picks its class from the case's
    ''' simulation type, as the corrosion factory picks the model.
    ''' </summary>
    Public Class CorrosionResultManager
        Private Shared mResult As CorrosionResult

        Public Shared Sub createInstance()
            Dim cc As AggregateModel = DataController.getCorrosionCase()
            Select Case cc.getParameter(NameList.SIMU_TYPE).getStringValue
                Case NameList.SINGLE_RUN
                    mResult = New SinglePointModelResult(cc)
                Case NameList.BATCH_RUN
                    mResult = New MultiplexModelResult(cc)
                Case NameList.LINE_RUN
                    mResult = New LineModelResult(cc)
                Case Else
                    mResult = Nothing
            End Select
        End Sub

        Public Shared Function getInstance() As CorrosionResult
            Return mResult
        End Function

        Public Shared Sub setCorrosionResult(ByVal result As CorrosionResult)
            mResult = result
        End Sub
    End Class
End Namespace
