' Builds a pipeline model for a case. createModel clones the pipeline prototype from ProtoManager,
' binds it to the case, subscribes it to its prerequisite models and then adds one section, so
' every pipeline it returns already holds a section from addSection. getPipeLineFactory creates
' the shared instance on its first call.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.prototype

Namespace multicorp.factory
    Public NotInheritable Class PipeLineFactory
        Inherits AbstractModelFactory

#Region "Local Members"

        Private Shared instance As PipeLineFactory = Nothing

#End Region
#Region "Region of Singleton"

        Public Shared Function getPipeLineFactory() As PipeLineFactory
            If instance Is Nothing Then
                instance = New PipeLineFactory

            End If
            Return instance
        End Function

#Region "External Reference"
        Public Function createModel(ByVal corrosionCase As basemodel.AbstractCase) As AbstractPipeline
            Dim model As AbstractPipeline = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_PIPELINE)
            model.setCorrosionCase(corrosionCase)
            model.listenToPrerequisiteModels()
            model.addSection()

            Return model
        End Function
#End Region


#End Region
    End Class

End Namespace
