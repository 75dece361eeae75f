' Builds the corrosion simulation models. createModel passes the run name to
' genSimulationModelByType, which picks a point, batch, line, transient or steady-state model,
' clones it from a ProtoManager prototype and binds it to the case. createModel then subscribes
' the result to its prerequisite models. The point-based makers accept only the POINT position and
' return Nothing for any other. Option Compare Text makes the string Select Case on run names
' ignore letter case. getCorrosionFactory creates the shared instance on its first call.
Option Compare Text
Imports edu.obrelia.zalbemex.modeling
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer


Namespace multicorp.factory
    Public NotInheritable Class CorrosionFactory
        Inherits AbstractModelFactory
#Region "Local Member"
        Private Shared instance As CorrosionFactory = Nothing

#End Region
#Region "Region of Singleton"
        Public Shared Function getCorrosionFactory() As CorrosionFactory
            If instance Is Nothing Then
                instance = New CorrosionFactory
            End If
            Return instance
        End Function
#End Region

#Region "Public Method"

        ''' <summary>
        ''' Returns Nothing for an unknown run name, or for a position other than POINT on the
        ''' point-based runs. Only a result that is not Nothing gets subscribed to its
        ''' prerequisites.
        ''' </summary>
        Public Function createModel(ByVal corrosionCase As basemodel.AbstractCase, ByVal simulationName As String, ByVal corrosionType As Integer) As basemodel.CorrosionModel
            Dim model As basemodel.CorrosionModel = genSimulationModelByType(corrosionCase, simulationName, corrosionType)

            If Not model Is Nothing Then
                model.listenToPrerequisiteModels()
            End If
            Return model
        End Function


        ''' <summary>
        ''' This is the steady-state variant. Unlike makeFreecorpModel, it calls
        ''' setupParamsDependency without calling buildOutputOptions first.
        ''' </summary>
        Public Function makeFreecorpSteadyStateModel(ByVal corrosionCase As basemodel.AbstractCase, ByVal corrosionType As basemodel.AbstractCase.CorrosionPosition) As basemodel.PointModel
            Dim model As basemodel.PointModel = Nothing

            Select Case corrosionType

                Case basemodel.AbstractCase.CorrosionPosition.POINT

                    model = prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREECORP_STEADY_STATE)
                Case Else
                    model = Nothing
            End Select
            If Not model Is Nothing Then
                model.setCorrosionCase(corrosionCase)
                model.setupParamsDependency()
            End If


            Return model

        End Function

        ''' <summary>
        ''' This is the transient variant, for the POINT position only. Output options are built
        ''' before the parameter dependencies are set up.
        ''' </summary>
        Public Function makeFreecorpModel(ByVal corrosionCase As basemodel.AbstractCase, ByVal corrosionType As basemodel.AbstractCase.CorrosionPosition) As basemodel.PointModel
            Dim model As basemodel.PointModel = Nothing

            Select Case corrosionType

                Case basemodel.AbstractCase.CorrosionPosition.POINT

                    model = prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_FREECORP)
                Case Else
                    model = Nothing
            End Select
            If Not model Is Nothing Then
                model.setCorrosionCase(corrosionCase)
                model.buildOutputOptions()
                model.setupParamsDependency()
            End If


            Return model

        End Function

        ''' <summary>
        ''' Clones the point model for the POINT position. When that model reports that localized
        ''' corrosion is possible, a localized corrosion model is also built for the same case and
        ''' hooked to the case's corrosion model.
        ''' </summary>
        Public Function makePointModel(ByVal corrosionCase As basemodel.AbstractCase, ByVal corrosionType As basemodel.AbstractCase.CorrosionPosition) As basemodel.PointModel
            Dim model As basemodel.PointModel = Nothing

            Select Case corrosionType

                Case basemodel.AbstractCase.CorrosionPosition.POINT

                    model = prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_MULTICORP)
                Case Else
                    model = Nothing
            End Select
            If Not model Is Nothing Then
                model.setCorrosionCase(corrosionCase)
                model.buildOutputOptions()
                If model.isLocalizedCorrosionPossible Then
                    Dim localizedModel As basemodel.CorrosionModel = makeLocalizedCorrosionModel(corrosionCase)
                End If
            End If


            Return model
        End Function

        ''' <summary>
        ''' The case's existing corrosion model is fetched before the localized prototype is cloned,
        ''' so that the new model can be registered as its listener. If the case has no corrosion
        ''' model, the localized model is still bound to the case but listens to nothing.
        ''' </summary>
        Private Function makeLocalizedCorrosionModel(ByVal cc As basemodel.AbstractCase) As basemodel.CorrosionModel
            Dim model As basemodel.CorrosionModel = Nothing
            Dim corrosionModel As basemodel.CorrosionModel = cc.getModel(NameList.MODEL_NAME_CORROSION_MODEL)
            model = prototype.ProtoManager.getProtoManager().getModel(NameList.MODEL_NAME_LOCALIZED_CORROSION)
            If Not model Is Nothing Then
                model.setCorrosionCase(cc)

                If Not corrosionModel Is Nothing Then

                    corrosionModel.registerListener(model)
                End If



            End If

            Return model
        End Function

#End Region

#Region "Private Method"
        Private Function genSimulationModelByType(ByVal cc As basemodel.AbstractCase, ByVal simName As String, ByVal corrType As Integer) As basemodel.CorrosionModel
            Dim model As basemodel.MultiPlexModel = Nothing
            ' The comparison ignores letter case under Option Compare Text. The point-based
            ' branches pass corrType on as a CorrosionPosition, so any code other than POINT gives
            ' Nothing.
            Select Case simName
                Case NameList.SINGLE_RUN


                    Return makePointModel(cc, corrType)


                Case NameList.BATCH_RUN
                    ' Batch and line models are prepared here instead of in a helper. The batch
                    ' model registers itself with the case parameters, while the line model builds
                    ' its output options.
                    model = prototype.ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_BATCH_MODEL)

                    model.setCorrosionCase(cc)

                    model.registerModelToParams()



                    Return model

                Case NameList.LINE_RUN
                    model = prototype.ProtoManager.getProtoManager.getModel(NameList.MODEL_NAME_LINE_MODEL)

                    model.setCorrosionCase(cc)
                    model.buildOutputOptions()

                    Return model
                Case NameList.TRANSIENT_ANALYSIS

                    Return makeFreecorpModel(cc, corrType)
                Case NameList.STEADY_STATE_ANALYSIS

                    Return makeFreecorpSteadyStateModel(cc, corrType)


                Case Else
                    Return Nothing
            End Select

        End Function
#End Region

    End Class


End Namespace
