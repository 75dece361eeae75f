' Builds the condensation model for top-of-line corrosion. createModel takes a clone of the
' condensation prototype from ProtoManager only for the TOP_OF_LINE position. It then binds that
' clone to the case and subscribes it both to the case object and to its prerequisite models. Any
' other position yields Nothing. getCondensationFactory creates the single shared instance on its
' first call.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports edu.obrelia.zalbemex.multicorp.prototype
Imports edu.obrelia.zalbemex.modeling.observer

Namespace multicorp.factory

    Public NotInheritable Class CondensationFactory
        Inherits AbstractModelFactory



#Region "Members"
        Private Shared instance As CondensationFactory = Nothing

#End Region

#Region "Region of Singleton"
        Public Shared Function getCondensationFactory() As CondensationFactory
            If instance Is Nothing Then
                instance = New CondensationFactory
            End If
            Return instance
        End Function
#End Region

#Region "External Operation"
        Public Overloads Function createModel(ByVal corrosionCase As basemodel.AbstractCase, ByVal corrosiontype As basemodel.AbstractCase.CorrosionPosition) As condensation.AbstractCondensationModel
            Dim model As AbstractCondensationModel = Nothing

            ' Only TOP_OF_LINE is handled here. Every other position leaves model as Nothing, and
            ' the method returns Nothing without wiring anything.
            Select Case corrosiontype

                Case basemodel.AbstractCase.CorrosionPosition.TOP_OF_LINE

                    model = ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_CONDENSATION)

            End Select

            If model IsNot Nothing Then
                model.setCorrosionCase(corrosionCase)
                ' Unlike the models from the composition and flow factories, this model also
                ' listens to the case object directly, not only to its prerequisite models.
                model.listenToModel(corrosionCase)

                model.listenToPrerequisiteModels()
            End If

            Return model
        End Function

#End Region

    End Class

End Namespace
