' Builds the flow model that matches a numeric flow-type code. createModel asks genFlowModelByType
' for a clone of the matching ProtoManager prototype. Only when a model is found does it bind that
' model to the case and subscribe it to its prerequisite models. getFlowFactory creates the shared
' instance on its first call.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace multicorp.factory
    Public NotInheritable Class FlowFactory
        Inherits AbstractModelFactory

#Region "Local Member"

        Private Shared instance As FlowFactory = Nothing

#End Region
#Region "Region of Singleton"
        Public Shared Function getFlowFactory() As FlowFactory
            If instance Is Nothing Then
                instance = New FlowFactory
            End If
            Return instance
        End Function
#End Region


#Region "Region of External API"
        Public Function createModel(ByVal corrosionCase As basemodel.AbstractCase, ByVal flowType As Integer) As basemodel.FlowModel
            Dim m As basemodel.FlowModel = genFlowModelByType(flowType)
            ' Code 0 and unknown codes end here, so the caller receives Nothing and no case is
            ' bound.
            If m Is Nothing Then
                Return Nothing
            End If


            m.setCorrosionCase(corrosionCase)

            m.listenToPrerequisiteModels()
            Return m
        End Function
#End Region


#Region "Region of Private Method"

        ''' <summary>
        ''' Codes follow NameList.FLOW_TYPE_OPTIONS: 1 single-phase, 2 liquid-liquid, 3 gas-liquid and
        ''' 4 three-phase. 5 (free flow, another version) is not offered. Any other code gives Nothing.
        ''' </summary>
        Private Function genFlowModelByType(ByVal flowType As Integer) As basemodel.FlowModel

            ' Example: flowType 3 returns a clone of the gas-liquid model and 2 returns the
            ' liquid-liquid model. The order of the cases has no effect because each code appears
            ' only once. Code 5 is still mapped here to the free flow model.
            Select Case flowType

                Case 0
                    Return Nothing

                Case 1

                    Return prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_SINGLE_PHASE_FLOW)


                Case 3

                    Return prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_GAS_LIQUID_MODEL)
                Case 2
                    Return prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_LIQUID_LIQUID_MODEL)


                Case 4

                    Return prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_THREE_PHASE_FLOW)

                Case 5
                    Return prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREE_FLOW_MODEL)
                Case Else
                    Return Nothing

            End Select

        End Function
#End Region

    End Class

End Namespace
