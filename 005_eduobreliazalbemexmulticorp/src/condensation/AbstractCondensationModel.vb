Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.chemistry
Imports edu.obrelia.zalbemex.modeling.controller

Namespace condensation
    ''' <summary>
    ''' Condensation model to handle the condensation of liquid media.
    ''' This model is used to achieve in-tube and in-cavity condensational
    ''' corrosion.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public MustInherit Class AbstractCondensationModel
        Inherits AbstractModel
        Implements FlowTypeChangeListener, OptionChangeListener

        ''' <summary>
        ''' The TLC water chemistry that this model owns.
        ''' </summary>
        Protected mTLCCompositionModel As ChemistryModel

        ''' <summary>
        ''' This constructor to be used to construct the mosule for manual input cases
        ''' </summary>
        ''' <param name="cc">An instant of CorrosionCase</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef cc As AggregateModel)
            Me.New(cc, NameList.MODEL_NAME_CONDENSATION)
        End Sub
        ''' <summary>
        ''' This constructor enable construction of the model by specifying the model name, which is required for reading from a 
        ''' data file.
        ''' </summary>
        ''' <param name="cc">An instant of CorrosionCase </param>
        ''' <param name="name">The name of the model</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef cc As AggregateModel, ByVal name As String)
            ' Registration always uses the condensation slot, even when a subclass passes another
            ' name, so one case holds only one condensation model.
            MyBase.New(cc, name)

            'add model to cc
            If cc IsNot Nothing Then
                cc.setModel(NameList.MODEL_NAME_CONDENSATION, Me)
            End If
        End Sub

        ''' <summary>
        ''' Get the name of the corresponding model
        ''' </summary>
        ''' <returns>name of the model</returns>
        ''' <remarks></remarks>
        Public Overrides Function getModelType() As String
            Return NameList.MODEL_TYPE_CONDENSATION
        End Function

        ''' <summary>
        ''' Get the composition model
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property CompositionModel() As ChemistryModel
            Get
                Return mTLCCompositionModel
            End Get
        End Property

        ''' <summary>
        ''' Determine if the preprocessing condition for the model has been met.
        ''' This method override the base class trivial implementation. The condensation model preprocessing condition requires the particle composition model have completed.
        ''' </summary>
        ''' <returns>true if the preprocessing condition has been met, or false otherwise</returns>
        ''' <remarks></remarks>
        Public Overrides Function arePreprocsDone() As Boolean
            ' "And" does not short-circuit, so both prerequisite checks always run even when the
            ' first one fails.
            Return (isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION)) And isPrereqDone(mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL)))
        End Function

        ''' <summary>
        ''' Return true if the calculation is done.
        ''' In general, there is at least one sub-calculation for each model,
        ''' get the isCalculationDone condition of all the sub-calculations. If all 
        ''' sub-calculations are completed, return true, otherwise return false.
        ''' Override the abstract implementation in the mother class.
        ''' </summary>
        ''' <returns>true if calculation conditions are met; false otherwise</returns>
        ''' <remarks></remarks>
        Public Overrides Function areSubProcsDone() As Boolean

            ' This only reports the flag; subclasses must set mIsCalculationDone when their work
            ' finishes.
            Return mIsCalculationDone
        End Function

        ''' <summary>
        ''' Keep these two in step with arePreprocsDone, which waits on the same composition and
        ''' flow models.
        ''' </summary>
        Public Overrides Sub listenToPrerequisiteModels()
            listenToModel(mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION))

            listenToModel(mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL))
        End Sub

        Public Sub onFlowTypeChanged() Implements edu.obrelia.zalbemex.modeling.observer.FlowTypeChangeListener.onFlowTypeChanged
            ' The flow type is read from the controller's current case, not from mCorrosionCase.
            Select Case DataController.getCorrosionCase().getParameter(NameList.FLOW_TYPE).getIntegerValue
                Case 0
                Case 1
                Case Else
                    Exit Select
            End Select

            'must also listen to flow model again
            listenToModel(mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL))
            ' State is re-evaluated only after the listener is re-attached, so it is judged
            ' against the current flow model.
            identifyState()
        End Sub
        Public Overloads Sub onOptionChange(ByVal msgID As String, ByVal index As Integer) Implements edu.obrelia.zalbemex.modeling.observer.OptionChangeListener.onOptionChange
        End Sub

        '''<summary>
        '''Calculate condensation amount
        '''This method needs to be overridden in the extended classes.
        '''</summary>
        '''<remarks>the condensation amount for a specific element of a alloy component for each element of chromium matrix</remarks>
        Public Overridable Function calcCondensationAmount() As Double
            'condensation amount needs to be implemented in other class
            Throw New MulticorpException("ERROR: method calcCondensationAmount() needs to be implemented in " & Me.getClassName)
        End Function

        Public Overridable Function getComposition() As ChemistryModel
            Throw New MulticorpException("ERROR: method getComposition() needs to be implemented in " & Me.getClassName)
        End Function

        ''' <summary>
        ''' Write information of the particle model into data file.
        ''' Override the base class method.
        ''' </summary>
        ''' <param name="caseFileStream">the output data stream</param>
        ''' <remarks></remarks>
        Public Overrides Sub writeCaseFile(ByRef caseFileStream As System.IO.StreamWriter)
            Dim regimeSelection As Integer

            ' Array.IndexOf gives -1 when the stored regime is not one of the listed options.
            regimeSelection = Array.IndexOf(NameList.CONDENSATION_REGIME_OPTIONS, getParameter(NameList.CONDENSATION_REGIME).getValue)

            ' Names and values are matched by position: rate, regime, maximum droplet. Reorder
            ' both arrays together or the file will pair the wrong value with a name.
            writeParamsToCaseFile(caseFileStream, _
                New String() {NameList.CONDENSATION_RATE, _
                                NameList.CONDENSATION_REGIME, _
                                NameList.MAX_DROPLET}, _
                                New Double() {CDbl(getParameter(NameList.CONDENSATION_RATE).getValue), _
                                                getParameter(NameList.CONDENSATION_REGIME).getIntegerValue, _
                                                CDbl(getParameter(NameList.MAX_DROPLET).getValue)})
            ' A blank line ends this model's block in the case file.
            caseFileStream.Write(vbCrLf)
        End Sub

        Public Overridable Sub addInsulationLayer()

        End Sub
        Public Overridable Sub removeInsulationLayer()

        End Sub

        Public Overrides Sub addSection()
            'Not used for the condensation model
        End Sub
        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
            'Not used for the condensation model
        End Sub
    End Class

    ''' <summary>
    ''' This class present the physical insulation layer.
    ''' Right now, the insulation layer is modeled as an alloy.
    ''' In the future, a parameter from an external source will indicate the alloy ID, and default alloy composition may be used.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class Insulation1
        Inherits ParamGroup

        Public Sub New(ByRef parent As AbstractModel, ByVal name As String)
            MyBase.New(parent, name)
        End Sub

        ''' <summary>
        ''' Layers are keyed by name plus index, so removal only works when they are named 1..N.
        ''' With three layers the key ends in "3", and with none it ends in "0". A missing key
        ''' leaves the table unchanged.
        ''' </summary>
        Public Sub deleteLastLayer()
            'removing a layer based on name:
            mParamGroupsHashTable.Remove(NameList.INSULATION_LAYER & mParamGroupsHashTable.Values.Count.ToString)
        End Sub

        Public Overrides Sub modifyContent(ByVal xDoc As System.Xml.Linq.XDocument, ByVal xDocType As Integer, ByVal xDocPath As String)
            MyBase.modifyContent(xDoc, xDocType, xDocPath)
        End Sub

        ''' <summary>
        ''' Obtaining number of insulation layers
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getNumberOfLayers() As Integer
            ' This counts every group in the table, so only layer groups should be stored here.
            Return mParamGroupsHashTable.Values.Count
        End Function

        ''' <summary>
        ''' Obtaining properties of insulation layer(s) using property name.
        ''' </summary>
        ''' <param name="propName">The name of the property under interest</param>
        ''' <returns>double array</returns>
        ''' <remarks></remarks>
        Public Function getPropertyOfLayers(ByVal propName As String) As Double()
            ' With a count of zero the upper bound is -1, which gives an empty array.
            Dim propArray(mParamGroupsHashTable.Values.Count - 1) As Double
            Dim layersArray() As ParamGroup = getParamGroups()
            If propArray.Count = 0 Then
                Return propArray
            End If
            ' This assumes getParamGroups returns at least as many groups as the table holds and
            ' that every layer defines propName.
            For i As Integer = 0 To propArray.Count - 1
                propArray(i) = layersArray(i).getParameter(propName).getDoubleValue
            Next
            Return propArray
        End Function

    End Class

    ''' <summary>
    ''' This class present the each insulation layer.
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class InsulationLayer1
        Inherits ParamGroup

        Public Sub New(ByRef parent As AbstractModel, ByVal name As String)
            MyBase.New(parent, name)
        End Sub
        ''' <summary>
        ''' Every layer returns the same XML id whatever the docType, so all layers share one
        ''' element name.
        ''' </summary>
        Public Overrides Function getXMLId(ByVal docType As Integer) As String
            Return NameList.INSULATION_LAYER
        End Function
    End Class

End Namespace
