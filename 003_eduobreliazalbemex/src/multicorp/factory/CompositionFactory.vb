' createModel takes a copy of the composition model prototype from ProtoManager, binds it to the
' given corrosion case and then subscribes it to the models it depends on, so a single call
' returns a model that is ready to use. The shared instance is created on the first call to
' getCompositionFactory.
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace multicorp.factory
    ''' <summary>
    ''' Builds the water-chemistry composition model. getCompositionFactory returns this class's
    ''' shared instance.
    ''' </summary>
    Public NotInheritable Class CompositionFactory
        Inherits AbstractModelFactory

#Region "Local Member"

        Public Shared compositionFactory As CompositionFactory = Nothing
#End Region
#Region "Region of Singleton"
        Public Shared Function getCompositionFactory() As CompositionFactory
            If compositionFactory Is Nothing Then
                compositionFactory = New CompositionFactory
            End If
            Return compositionFactory
        End Function
#End Region


#Region "Region of External API"
        Public Function createModel(ByVal corrosionCase As basemodel.AbstractCase) As basemodel.ChemistryModel
            Dim m As basemodel.ChemistryModel = Nothing

            ' Each call receives its own copy, because ProtoManager.getModel clones the cached
            ' prototype for every request.
            m = prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_COMPOSITION)

            m.setCorrosionCase(corrosionCase)
            m.listenToPrerequisiteModels()
            Return m
        End Function
#End Region

    End Class

End Namespace
