Namespace multicorp.factory
    ''' <summary>
    ''' Base of the model factories. getFactory hands out the shared factory of each kind.
    ''' </summary>
    Public MustInherit Class AbstractModelFactory

        ''' <summary>
        ''' Each value selects one factory kind in getFactory; a value added here falls through to
        ''' Nothing there until it gets its own Case.
        ''' </summary>
        Public Enum AbstractModels
            FLOW
            PIPELINE
            CONDENSATION
            CORROSION
            COMPOSITION
        End Enum

        ''' <summary>
        ''' Delegates to the accessor of the matching factory class, so what a caller gets for a
        ''' kind is whatever that accessor returns.
        ''' </summary>
        Public Shared Function getFactory(ByVal kind As AbstractModels) As AbstractModelFactory
            Select Case kind
                Case AbstractModels.FLOW
                    Return FlowFactory.getFlowFactory()
                Case AbstractModels.PIPELINE
                    Return PipeLineFactory.getPipeLineFactory()
                Case AbstractModels.CONDENSATION
                    Return CondensationFactory.getCondensationFactory()
                Case AbstractModels.CORROSION
                    Return CorrosionFactory.getCorrosionFactory()
                Case AbstractModels.COMPOSITION
                    Return CompositionFactory.getCompositionFactory()
            End Select
            ' Reached only for an integer outside the enum, for example CType(9, AbstractModels).
            Return Nothing
        End Function

    End Class
End Namespace
