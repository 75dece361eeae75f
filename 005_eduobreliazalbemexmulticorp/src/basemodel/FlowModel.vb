' Abstract base for the flow models of a corrosion case, which are registered in and read from the
' aggregate case. It decides which flow parameters are inputs and which are outputs, from the
' INPUT_TYPE, VELOCITY_INPUT_TYPE, FLOW_TYPE and GAS_PROPERTIES_INPUT options. It then converts
' between superficial velocities, volumetric flow rates and water cut in standard units. When gas
' properties are to be calculated, it first derives gas density and viscosity from flash
' calculations on the case's gas composition, so the velocity and rate conversion sees the new
' density. Parameters live in this model's table or in the case object mCorrosionCase, and
' mFlowCharacteristics backs the wetting, heat-loss and pressure-drop helpers. The order is
' autoCalculate or calculating, and then afterCalculation, which marks the model done and notifies
' listeners.
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.chemistry
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.condensation
Imports System.Math


Namespace basemodel
    ''' <summary>
    ''' This model returns information on the flow regime of the corroding sysyem
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public MustInherit Class FlowModel : Inherits AbstractModel

        ''' <summary>
        ''' Starts as Nothing and is not assigned in this class. setPipeSection, heatLoss,
        ''' calcFeFluxFactor and the non-oil/water branch of calcFeRatefromFlux dereference it
        ''' directly, so they need a subclass to have set it first; only calcPressureDrop checks it
        ''' for Nothing.
        ''' </summary>
        Protected mFlowCharacteristics As FlowCharacteristics = Nothing
        ''' <summary>
        ''' Created lazily by addFlowProperties, so getFlowProperties returns Nothing until at least
        ''' one entry has been added.
        ''' </summary>
        Protected mFlowProperties As List(Of FlowProperties)

        ''' <summary>
        ''' Default constructor
        ''' </summary>
        ''' <remarks>use this for serialization purposes.</remarks>
        Public Sub New()
            ' The parameterless constructor only sets the model name, which keeps it usable when
            ' deserializing. No case is attached, so anything that reads mCorrosionCase must wait
            ' until one is supplied.
            mModelName = nameList.MODEL_NAME_FLOW_MODEL
        End Sub

        ''' <summary>
        ''' Overloaded constructor
        ''' </summary>
        ''' <param name="cc">The AggregateModel (cc = corrosive case)</param>
        ''' <remarks></remarks>
        Public Sub New(ByRef cc As edu.obrelia.zalbemex.modeling.basemodel.AggregateModel)
            ' The base constructor receives the case and the flow-model name, so parameters can be
            ' resolved against that case.
            MyBase.New(cc, edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_FLOW_MODEL)

            ' Registers this instance in the aggregate under the flow-model name, so other models
            ' that look up the flow model find this object. The check lets a Nothing case be
            ' passed without registration.
            If Not cc Is Nothing Then cc.setModel(nameList.MODEL_NAME_FLOW_MODEL, Me)
        End Sub

        Public Overrides Function getModelType() As String
            Return edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_TYPE_FLOW_MODEL
        End Function

        ''' <summary>
        ''' Takes the parameter table and the parameter-group table returned by the given model's
        ''' getters. The name and case are not set here through FlowModel's own constructors.
        ''' </summary>
        Public Sub New(ByRef fl As edu.obrelia.zalbemex.multicorp.basemodel.FlowModel)
            mParamHashTable = fl.getParameterTable
            mParamGroupsHashTable = fl.getParamGroupTable
        End Sub

        Public Overrides Sub autoCalculate()
            ' Input/output flags must be set before values are computed, because the setIO helpers
            ' decide which parameters calcVelAndFlowRate will read and which it will overwrite.
            setInputsAndOutputs()
            calculateParameters()
        End Sub

        Public Overrides Sub setInputsAndOutputs()
            ' Passes True as hasResult to every setAsOutput call, so all outputs picked by the
            ' current options are marked as having a result. Option codes: INPUT_TYPE 0 is
            ' velocity, 1 is flow rate. VELOCITY_INPUT_TYPE 0 is per-phase, 1 is mixture.
            ' GAS_PROPERTIES_INPUT 0 means entered, any other value means calculated.
            setIO(getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.INPUT_TYPE).getIntegerValue, getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.VELOCITY_INPUT_TYPE).getIntegerValue, True)
            setGasPropInputAndOutput(getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_PROPERTIES_INPUT).getIntegerValue, True)
            ' The contact angle is always an output of this model, whatever the input options are.
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.CONTACT_ANGLE).setAsOutput(True)

        End Sub

        ''' <summary>
        ''' Set parameter(s) with the given input type as either inputs or outputs of this model.
        ''' </summary>
        ''' <param name="inputType">Input type (0=Velocity and Watercut|1=Flow Rate and Watercut)</param>
        ''' <param name="velType">Velocity Input Type (0=Phase|1=Mixed)</param>
        ''' <param name="hasResult">Set True if parameter has value; otherwise, False.</param>
        ''' <remarks></remarks>
        Public Sub setIO(ByVal inputType As Integer, ByVal velType As Integer, ByVal hasResult As Boolean)

            ' Picks one of four configurations. Any other combination of codes, for example
            ' inputType 2, leaves every flag as it was.
            If (inputType = 0) And (velType = 0) Then ' Phase Velocity
                setIOForVelAndOilWater(hasResult)
            ElseIf (inputType = 0) And (velType = 1) Then ' Mixed Velocity
                setIOForVelAndMixture(hasResult)
            ElseIf (inputType = 1) And (velType = 0) Then ' Phase Flow Rate
                setIOForFlowRateAndOilWater(hasResult)
            ElseIf (inputType = 1) And (velType = 1) Then ' Mixed Flow Rate
                setIOForFlowRateAndMixture(hasResult)
            End If
        End Sub

        Private Sub setIOForInputType(ByVal inputType As Integer, ByVal hasResult As Boolean)
            ' Reads the stored velocity type and re-applies setIO with the new input type. Only
            ' the input-type option changes.
            Dim velType As Integer = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.VELOCITY_INPUT_TYPE).getIntegerValue

            ' A parameter missing from this model's table makes getParameter fail. The exception
            ' is logged as a trace error instead of being propagated, so the flags may be only
            ' partly updated.
            Try
                setIO(inputType, velType, hasResult)
            Catch exc As Exception
                Trace.WriteLine("Parameters for Input Type options do not exist for " + ModelName, TraceEventType.Error.ToString)
            End Try

        End Sub

        Private Sub setIOForVelInputType(ByVal velType As Integer, ByVal hasResult As Boolean)
            ' Mirror of setIOForInputType: it keeps the stored INPUT_TYPE and re-applies setIO
            ' with a new velocity type.
            Dim inputType As Integer = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.INPUT_TYPE).getIntegerValue

            Try
                setIO(inputType, velType, hasResult)
            Catch exc As Exception
                Trace.WriteLine("Parameters for Velocity Input Type options do not exist for " + ModelName, TraceEventType.Error.ToString)
            End Try

        End Sub

        Public Sub setIOForVelAndOilWater(ByVal hasResult As Boolean)
            ' Per-phase velocity input: the three superficial velocities are entered. Water cut,
            ' mixture velocity and every flow rate become outputs, and calcVelAndFlowRate fills
            ' them in its inputType 0, velType 0 branch.
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setAsInput()
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setAsInput()
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setAsInput()

            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setAsOutput(hasResult)

            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setAsOutput(hasResult)
        End Sub

        Public Sub setIOForVelAndMixture(ByVal hasResult As Boolean)

            ' FLOW_TYPE on the case is an index into FLOW_TYPE_OPTIONS. An index outside that list
            ' fails here before any flag is changed. The same three-name test appears in
            ' setIOForFlowRateAndMixture and calcVelAndFlowRate, so adding a flow type to one of
            ' them needs the same change in the others.
            Dim nameType As String = nameList.FLOW_TYPE_OPTIONS(MyBase.mCorrosionCase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_TYPE).getIntegerValue)
            ' Adding Liquid-Liquid, OilWater_WW_Flow flow model to multiphase in the correlation below because it has the same set of parameters
            'Go ahead and add other flow model to the list if they have the same set of parameters
            If nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_THREE_PHASE_FLOW_DISP Or _
                nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_LIQUID_LIQUID_MODEL_DISP Or _
                nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_OIL_WATER_WW_FLOW_DISP Then

                ' For the three listed flow types, the mixture velocity, water cut and gas
                ' velocity are entered. The phase velocities and all rates are derived from them.
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setAsInput()
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).setAsInput()
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setAsInput()

                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setAsOutput(hasResult)
            Else
                ' Other flow types only handle water and gas here. Oil velocity, oil rate and
                ' mixture values keep whatever flags they already had.
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setAsInput()
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setAsInput()

                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setAsOutput(hasResult)
            End If
        End Sub

        Public Sub setIOForFlowRateAndOilWater(ByVal hasResult As Boolean)
            ' Per-phase flow-rate input: the three rates are entered. Water cut, mixture velocity,
            ' mixture rate and the superficial velocities become outputs.
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setAsInput()
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setAsInput()
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setAsInput()

            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setAsOutput(hasResult)

            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setAsOutput(hasResult)
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setAsOutput(hasResult)
        End Sub

        Public Sub setIOForFlowRateAndMixture(ByVal hasResult As Boolean)

            ' Same flow-type split as setIOForVelAndMixture, but with rates in place of
            ' velocities.
            Dim nameType As String = nameList.FLOW_TYPE_OPTIONS(MyBase.mCorrosionCase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_TYPE).getIntegerValue)
            If nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_THREE_PHASE_FLOW_DISP Or _
               nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_LIQUID_LIQUID_MODEL_DISP Or _
               nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_OIL_WATER_WW_FLOW_DISP Then

                ' The mixture rate, water cut and gas rate are entered. calcVelAndFlowRate splits
                ' the mixture rate into water and oil using the water cut.
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setAsInput()
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).setAsInput()
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setAsInput()

                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setAsOutput(hasResult)
            Else
                ' For other flow types only the water and gas rates are entered, and only their
                ' two superficial velocities become outputs.
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setAsInput()
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setAsInput()

                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setAsOutput(hasResult)
                getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setAsOutput(hasResult)
            End If
        End Sub

        Public Sub setGasPropInputAndOutput(ByVal gasPropInput As Integer, ByVal hasResult As Boolean)

            Try
                ' 0 marks density and viscosity as user inputs. Any other value makes them
                ' outputs, which calculateParameters only fills when the option equals exactly 1.
                If gasPropInput = 0 Then 'Input
                    getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_DENSITY).setAsInput()
                    getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_VISCOSITY).setAsInput()
                Else 'calculating
                    getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_DENSITY).setAsOutput(hasResult)
                    getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_VISCOSITY).setAsOutput(hasResult)
                End If
            Catch exc As Exception
                ' A missing gas-property parameter is logged instead of thrown, so
                ' setInputsAndOutputs still goes on to set the contact angle flag.
                Trace.WriteLine("Parameters for Gas Properties Input do not exist for " + ModelName, TraceEventType.Error.ToString)
            End Try

        End Sub

        Private Sub calculateParameters()
            ' Gas density is recomputed first because calcVelAndFlowRate reads GAS_DENSITY to
            ' convert between the actual gas velocity and the standard-condition gas rate.
            ' Reversing the order would use a stale density.
            If getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_PROPERTIES_INPUT).getIntegerValue = 1 Then
                calcGasDensityAndViscosity()
            End If
            calcVelAndFlowRate()
        End Sub

        ''' <summary>
        ''' This function actually performs the calculation of the flow properties.
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub calculating()
            Trace.WriteLine(String.Format(edu.obrelia.zalbemex.modeling.globalresources.Messages.TRACE_MODEL_CALCULATION_STARTED, edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_FLOW_MODEL), TraceEventType.Start.ToString)
            ' Runs the base calculation before this model's own parameter calculation, then clears
            ' the droplet deposition rate.
            MyBase.calculating()

            calculateParameters()

            ' Marks the droplet deposition rate as having a NaN result, so this base model reports
            ' no value for it.
            getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.DROPLET_DEPOSITION_RATE).setValue(Double.NaN, True)

            Dim doneMsg As String = String.Format(edu.obrelia.zalbemex.modeling.globalresources.Messages.TRACE_MODEL_CALCULATION_DONE, edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_FLOW_MODEL)
            Trace.WriteLine(doneMsg, TraceEventType.Stop.ToString)
            ' The done message is written twice, once under the Stop category and once under
            ' Information.
            Trace.WriteLine(doneMsg, TraceEventType.Information.ToString)

        End Sub



        ''' <summary>
        ''' Function calculates the mixture and flow rates of the components of the flow phase (water, oil and gas) given velocities
        ''' and vice versa. It also calculates the water cut given the mixture flow rate and the water flow rate.
        ''' </summary>
        ''' <remarks>Function calculates the mixture and flow rates of the components of the flow phase (water, oil and gas) given velocities
        ''' and vice versa. It also calculates the water cut given the mixture flow rate and the water flow rate. All inputs and outputs for this function
        ''' are given in the stadard units, see Unit.vb and NameList.vb for the standard units.
        ''' </remarks>
        Public Sub calcVelAndFlowRate()

            ' INPUT_TYPE selects whether velocities (0) or flow rates (1) were entered. Together
            ' with the velocity type and the flow type, it picks one conversion branch below.
            ' Every branch writes back only the quantities that the matching setIO helper marked
            ' as outputs.
            Dim inputType As Integer = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.INPUT_TYPE).getIntegerValue
            Dim velType As Integer = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.VELOCITY_INPUT_TYPE).getIntegerValue 'If 1, then mixture velocity
            'was given or needs to be calculated. If 0, SWV, SOV and SGV were given or need to be calculated
            Dim nameType As String = nameList.FLOW_TYPE_OPTIONS(MyBase.mCorrosionCase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_TYPE).getIntegerValue)
            ' The diameter is converted to metres, so the pipe area is in square metres. For
            ' example, D = 0.1 m gives an area of π·0.01/4 ≈ 0.007854 m².
            Dim D As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SECTION_DIAMETER).getModelValue(edu.obrelia.zalbemex.util.units.Unit.METER)
            Dim pipeArea As Double = PI * D ^ 2 / 4
            Dim molecularMass As Double = getMixedMolecularWeight()
            ' The reference density is the gas density at the fixed reference state in
            ' getReferenceDensity. The ratio gasDensity/refDensity converts an actual gas volume
            ' into a standard volume.
            Dim refDensity As Double = getReferenceDensity(molecularMass)
            ' Read as a raw value after calculateParameters may have just overwritten it with the
            ' flash-based density.
            Dim gasDensity As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_DENSITY).getDoubleValue
            ' Adding liquid-liquid model and OilWater_WW_Flow_Model to multiphase in the code below because they have the same set of parameters:

            If nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_THREE_PHASE_FLOW_DISP Or _
                nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_LIQUID_LIQUID_MODEL_DISP Or _
                nameType = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_OIL_WATER_WW_FLOW_DISP Then

                ' Mixture velocity and water cut are given. Despite their names, the "MassRate"
                ' locals are volumetric rates in m³/s, computed as velocity times pipe area.
                If inputType = 0 And velType = 1 Then
                    'using the subscript wf for the mass rates of the pseudo water and pseudo oil + word flow in the arithmetic manipulation
                    'to avoid duplicate variable names.
                    'Constants are added to each variable name to form the final variable names
                    Dim superficialGasVelocity As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
                    Dim mixtureVelocity As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).getDoubleValue
                    Dim watercut As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).getDoubleValue
                    ' Example: a mixture velocity of 2 m/s and a water cut of 0.3 give 0.6 m/s of
                    ' water and 1.4 m/s of oil.
                    Dim westWaterVel As Double = mixtureVelocity * watercut
                    Dim westOilVel As Double = mixtureVelocity - westWaterVel
                    Dim westWaterMassRate As Double = westWaterVel * pipeArea
                    ' Standard gas rate = superficial gas velocity × area × (actual density /
                    ' reference density). For example, 5 m/s × 0.007854 m² × (50/0.6475) ≈ 3.03
                    ' standard m³/s.
                    Dim gasMassRate As Double = superficialGasVelocity * pipeArea * (gasDensity / refDensity)
                    Dim westOilMassRate As Double = westOilVel * pipeArea
                    Dim mixtureMassRate As Double = mixtureVelocity * pipeArea

                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setValue(westWaterVel, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setValue(westOilVel, True)
                    ' Volumetric rates are computed per second and then converted to the per-day
                    ' units in which the rate parameters are stored.
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westWaterMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_DAY.convertFrom(gasMassRate, edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westOilMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(mixtureMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                ElseIf inputType = 0 And velType = 0 Then
                    ' Per-phase velocities are given. Water cut and mixture values are derived.
                    Dim westGasVel As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
                    Dim westOilVel As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).getDoubleValue
                    Dim westWaterVel As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue
                    Dim westWaterMassRate As Double = westWaterVel * pipeArea
                    Dim westOilMassRate As Double = westOilVel * pipeArea
                    Dim gasMassRate As Double = westGasVel * pipeArea * (gasDensity / refDensity)
                    Dim westMassRate As Double = westWaterMassRate + westOilMassRate
                    Dim mixtureVelocity As Double = westWaterVel + westOilVel
                    ' Water cut here is a velocity ratio: 0.6/(0.6+1.4) = 0.3. When both liquid
                    ' velocities are zero, the division gives NaN, which is stored as the water
                    ' cut.
                    Dim waterCut As Double = westWaterVel / mixtureVelocity

                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westWaterMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westOilMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_DAY.convertFrom(gasMassRate, edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setValue(mixtureVelocity, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).setValue(waterCut, True)
                ElseIf inputType = 1 And velType = 1 Then
                    ' Mixture rate and water cut are given. Both rates are read back in per-second
                    ' units through getModelValue, so the area division yields m/s.
                    Dim watercut As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).getDoubleValue
                    Dim gasMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_SECOND)
                    Dim mixtureMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND)
                    Dim westWaterMassRate As Double = watercut * mixtureMassRate
                    Dim westOilMassRate As Double = mixtureMassRate - westWaterMassRate
                    Dim westWaterVel As Double = westWaterMassRate / pipeArea
                    Dim westOilVel As Double = westOilMassRate / pipeArea
                    Dim mixtureVelocity As Double = westWaterVel + westOilVel
                    ' Inverse of the gas conversion above: dividing the standard rate by area ×
                    ' density ratio gives the actual superficial gas velocity. A zero gas density
                    ' makes the divisor zero.
                    Dim superficialGasVelocity As Double = gasMassRate / (pipeArea * (gasDensity / refDensity))

                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westWaterMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westOilMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setValue(westWaterVel, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setValue(westOilVel, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setValue(mixtureVelocity, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setValue(superficialGasVelocity, True)
                ElseIf inputType = 1 And velType = 0 Then
                    ' Per-phase rates are given. Velocities, the mixture rate and the water cut
                    ' are derived.
                    Dim westWaterMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND)
                    Dim gasMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_SECOND)
                    Dim westOilMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND)
                    Dim westWaterVel As Double = westWaterMassRate / pipeArea
                    Dim superficialGasVelocity As Double = gasMassRate / (pipeArea * (gasDensity / refDensity))
                    Dim westOilVel As Double = westOilMassRate / pipeArea
                    ' Despite its name, this is the total liquid volumetric rate in m³/s, water
                    ' plus oil, and not a velocity.
                    Dim westFluidVel As Double = westWaterMassRate + westOilMassRate
                    Dim mixtureVelocity As Double = westWaterVel + westOilVel
                    ' Water cut from rates: 0.002 m³/s of water and 0.008 m³/s of oil give 0.2.
                    ' Because both rates share the same area, this equals the velocity ratio used
                    ' in the other branch.
                    Dim waterCut As Double = westWaterMassRate / westFluidVel

                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setValue(westWaterVel, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setValue(superficialGasVelocity, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_OIL_VELOCITY).setValue(westOilVel, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westFluidVel, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).setValue(mixtureVelocity, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_CUT).setValue(waterCut, True)

                End If

            Else
                ' Flow types outside the three-name list only convert between the water and gas
                ' velocities and their rates. Velocity type is ignored, and oil and mixture values
                ' are left untouched.
                If inputType = 0 Then
                    Dim westWaterVel As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).getDoubleValue
                    Dim superficialGasVelocity As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
                    Dim westWaterMassRate As Double = westWaterVel * pipeArea
                    Dim gasMassRate As Double = superficialGasVelocity * pipeArea * (gasDensity / refDensity)

                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_DAY.convertFrom(westWaterMassRate, edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND), True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).setValue(edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_DAY.convertFrom(gasMassRate, edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_SECOND), True)
                Else
                    ' INPUT_TYPE values other than 0 all land here and are treated as flow-rate
                    ' input.
                    Dim westWaterMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.METER_3_PER_SECOND)
                    Dim gasMassRate As Double = MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.STANDARD_METER_3_PER_SECOND)
                    Dim westWaterVel As Double = westWaterMassRate / pipeArea
                    Dim superficialGasVelocity As Double = gasMassRate / (pipeArea * (gasDensity / refDensity))

                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY).setValue(westWaterVel, True)
                    MyBase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).setValue(superficialGasVelocity, True)
                End If
            End If

        End Sub

        ''' <summary>
        ''' Returns the gas mixture's molar mass in g/mol. Each gas-content parameter is divided by
        ''' total pressure, so contents are treated as partial pressures in the same unit as
        ''' TOTAL_PRESSURE.
        ''' </summary>
        Public Function getMixedMolecularWeight() As Double

            'Basic molecular data
            Dim moleWei(13) As Double
            ' Fourteen molar masses in g/mol. Their index order must match the mole array filled
            ' below.
            moleWei(0) = 44.01 'CO2
            moleWei(1) = 28.014 'N2
            moleWei(2) = 34.081 'H2S
            moleWei(3) = 18.015 'H2O
            moleWei(4) = 60.05196 'HAC
            moleWei(5) = 16.043 'CH4
            moleWei(6) = 30.07 'C2H6
            moleWei(7) = 44.097 'C3H8
            moleWei(8) = 58.124 'C4H10
            moleWei(9) = 72.151 'C5H12
            moleWei(10) = 86.178 'C6H14
            moleWei(11) = 100.204 'C7H16
            moleWei(12) = 114.231 'C8H18
            moleWei(13) = 62.08 'MEG
            'Gas molar composition

            Dim totalPressure As Double = (MyBase.mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getDoubleValue
            ' mole(13) is left at zero until the glycol contribution is decided below.
            Dim mole(13) As Double
            mole(0) = (MyBase.mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT)).getDoubleValue
            mole(1) = (MyBase.mCorrosionCase.getParameter(NameList.N2_GAS_CONTENT)).getDoubleValue
            mole(2) = (MyBase.mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT)).getDoubleValue
            mole(3) = (MyBase.mCorrosionCase.getParameter(NameList.H2O_GAS_CONTENT)).getDoubleValue
            mole(4) = (MyBase.mCorrosionCase.getParameter(NameList.HAC_GAS_CONTENT)).getDoubleValue
            mole(5) = (MyBase.mCorrosionCase.getParameter(NameList.CH4_GAS_CONTENT)).getDoubleValue
            mole(6) = (MyBase.mCorrosionCase.getParameter(NameList.C2H6_GAS_CONTENT)).getDoubleValue
            mole(7) = (MyBase.mCorrosionCase.getParameter(NameList.C3H8_GAS_CONTENT)).getDoubleValue
            mole(8) = (MyBase.mCorrosionCase.getParameter(NameList.C4H10_GAS_CONTENT)).getDoubleValue
            mole(9) = (MyBase.mCorrosionCase.getParameter(NameList.C5H12_GAS_CONTENT)).getDoubleValue
            mole(10) = (MyBase.mCorrosionCase.getParameter(NameList.C6H14_GAS_CONTENT)).getDoubleValue
            mole(11) = (MyBase.mCorrosionCase.getParameter(NameList.C7H16_GAS_CONTENT)).getDoubleValue
            mole(12) = (MyBase.mCorrosionCase.getParameter(NameList.C8H18_GAS_CONTENT)).getDoubleValue

            Dim Glycol As Double = 0
            Dim MEGRate As Double = 0

            ' MEG counts only when a condensation model exists and its MEG_DEG parameter, read
            ' from the case, is positive. Otherwise the MEG slot stays zero even if a MEG gas
            ' content is set.
            If Not mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION) Is Nothing Then

                MEGRate = (MyBase.mCorrosionCase.getParameter(NameList.MEG_DEG)).getDoubleValue
            End If
            If MEGRate > 0 Then
                Glycol = (MyBase.mCorrosionCase.getParameter(NameList.MEG_GAS_CONTENT)).getDoubleValue
            End If

            mole(13) = Glycol
            'Calculate mixed molecular weight from mole fraction and molecular weight of each type gas

            Dim MixedWeight As Double = 0
            ' Sums partial pressure / total pressure × molar mass. For example, CH4 at 90 and CO2
            ' at 10 with a total of 100 give 0.9·16.043 + 0.1·44.01 ≈ 18.84 g/mol. A zero total
            ' pressure divides by zero.
            For iGas As Integer = 0 To mole.Length - 1
                MixedWeight += mole(iGas) * moleWei(iGas) / totalPressure
            Next

            Return MixedWeight
        End Function

        Public Function getReferenceDensity(ByVal MixedMW As Double) As Double

            ' Fixed reference state of 100000 Pa and R·T0 at 298 K, so the result depends only on
            ' the molar mass passed in.
            Const P0 As Double = 100000 'Pa
            Const RT0 As Double = 2477.572 'R * T0 in J/mol (8.314 J/K/mol * 298 K)

            ' Ideal-gas density in kg/m³, with molar mass converted from g/mol to kg/mol. For
            ' example, 16.043 g/mol gives 100000·0.016043/2477.572 ≈ 0.648 kg/m³.
            Return P0 * MixedMW / 1000 / RT0
        End Function

        Public Sub calcGasDensityAndViscosity()

            Dim TempInKelvin As Double
            Dim P_Kpa As Double
            Dim results As flashCalculation.results
            Dim partialPressure() As Double
            Dim molarFrac() As Double
            Dim rho As Double
            Dim VaporViscosity As Double

            ' Runs a flash on the case composition, turns the vapour fractions into partial
            ' pressures and back into mole fractions, feeds those to the equation of state for
            ' density, and then computes viscosity from the per-component values.
            TempInKelvin = (MyBase.mCorrosionCase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.TEMPERATURE)).getModelValue(Unit.KELVIN)
            P_Kpa = (mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getValue()
            ' Flag 3 matches neither 0 nor 1 in getFlashResult, so this returns the MEG flash
            ' result unchanged.
            results = getFlashResult(TempInKelvin, 3)
            partialPressure = getPartialPressure(results, TempInKelvin)
            ' Partial pressure is Y × total pressure, and dividing by the same total returns the
            ' flash vapour fractions Y.
            molarFrac = getMoleFraction(partialPressure)
            Dim gasden As New GasDensityEoS
            rho = 0
            ' Pressure is passed as the raw TOTAL_PRESSURE value, while temperature is in Kelvin.
            rho = gasden.CalcGasDensity(TempInKelvin, P_Kpa, molarFrac)
            getParameter(NameList.GAS_DENSITY).setValue(rho, True)

            ' Per-component viscosities at the current temperature, in the fixed 13-component
            ' order of getViscosityByElement. getGasViscosity weights them by mole fraction.
            Dim VaporViscosityByElement() As Double = getViscosityByElement(TempInKelvin)

            ' Calculate gas viscosity using EoS for gas properties


            VaporViscosity = getGasViscosity(TempInKelvin, VaporViscosityByElement)
            getParameter(NameList.GAS_VISCOSITY).setValue(VaporViscosity, True)
        End Sub

        Public Function h2oVaporPressure(ByVal T As Double, ByVal Glycol As Double) As Double

            ' Glycol is a percentage, so it is divided by 100. The first line converts it into a
            ' weighted fraction, and the second into a mole-based fraction using the constants
            ' shown.
            Dim WaterMolarFrac As Double = Glycol / 100 * 1132 / (1132 * Glycol / 100 + (1 - Glycol / 100) * 1000)
            Dim WaterInSol As Double = WaterMolarFrac / 62.067 / (WaterMolarFrac / 62.067 + (1 - WaterMolarFrac) / 18.015)

            ' Blends two vapour-pressure correlations, weighted by the solution fraction and its
            ' complement. With Glycol = 0, both fractions are 0 and only the exponential term
            ' remains, so the result is Exp(23.35013 − 3916.01/(T − 43)).
            Return (100000 * (WaterInSol * 0.013 * 10 ^ (8.0908 - 2088.9 / (T - 273.15 + 203.5)) + (1 - WaterInSol) * Math.Exp(23.35013 - 3916.01 / (T - 43)) / 100000))


        End Function


        'Calculate viscosity of each type gas by element potential method
        Public Function getViscosityByElement(ByVal TempInKelvin As Double) As Double()
            ' Thirteen components in flash order: CO2, N2, H2S, H2O, CH4 through C8H18, then MEG.
            ' This is the layout of getFlashResultMEG's zi, and differs from
            ' getMixedMolecularWeight's 14-entry table, which also has an acetic-acid slot.
            Dim mOleWei() As Double = {44.01, 28.014, 34.081, 18.015, 16.043, 30.07, 44.097, 58.124, 72.151, 86.178, 100.204, 114.231, 62.08}
            'Lennard Jones length parameter
            Dim Sigma() As Double = {3.996, 3.667, 3.911428598977851, 3.486021132981455, 3.78, 4.388, 4.934, 5.604, 5.85, 6.264, 6.663, 7.035, 4.53}
            Dim Epsion() As Double = {190, 99.8, 287.98, 498.2901, 154.0, 232.0, 273.0, 304.0, 326.0, 342.0, 352.0, 361.0, 362.6}

            Dim Ts(Epsion.Length - 1) As Double
            Dim OmegaV(Epsion.Length - 1) As Double
            Dim VaporViscosity(Epsion.Length - 1) As Double

            For iGas As Integer = 0 To Epsion.Length - 1

                ' Reduced temperature T/ε. For example, 300 K for CO2 with ε = 190 gives about
                ' 1.579.
                Ts(iGas) = TempInKelvin / Epsion(iGas)
                ' Collision integral as a function of reduced temperature. It falls as the reduced
                ' temperature rises, so viscosity grows faster than √T.
                OmegaV(iGas) = 1.16145 / Ts(iGas) ^ 0.14874 + 0.52487 / Math.Exp(0.7732 * Ts(iGas)) + 2.16178 / Math.Exp(2.43787 * Ts(iGas))
                ' Viscosity scales as √(M·T)/(σ²·Ω). The final division by 10 sets the output unit
                ' used by getGasViscosity.
                VaporViscosity(iGas) = 2.6693E-05 * (mOleWei(iGas) * TempInKelvin) ^ 0.5 / (Sigma(iGas) ^ 2 * OmegaV(iGas)) / 10

            Next
            Return VaporViscosity
        End Function

        Public Function getGasViscosity(ByVal TempInKelvin As Double, ByVal VaporViscosityByElement() As Double) As Double


            Dim TotalPressure As Double
            Dim mCharacteristicRate As Double

            Dim sumFPp As Double
            Dim VaporViscosity As Double

            Dim molarFrac() As Double

            ' Flag 0 gives a vapour flash with the hydrocarbon slots removed from the feed. Flag 1
            ' gives a flash with water and MEG removed. Their partial pressures are merged below
            ' into one composition.
            Dim flashVapor As flashCalculation.results = getFlashResult(TempInKelvin, 0)
            Dim partialP As Double() = getPartialPressure(flashVapor, TempInKelvin)
            Dim flashMEG As flashCalculation.results = getFlashResult(TempInKelvin, 1)
            Dim MEGP As Double() = getPartialPressure(flashMEG, TempInKelvin)
            TotalPressure = (mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getDoubleValue
            mCharacteristicRate = 0


            ' Despite its name, this holds the water plus MEG partial pressure from the vapour
            ' flash. It is the share of total pressure left out when the flag-1 pressures are
            ' rescaled.
            mCharacteristicRate = partialP(12) + partialP(3) 'get MEG rate from flash calculation results
            ' Per slot: CO2 and H2S come from the flag-1 flash, water and MEG from the flag-0
            ' flash, and N2 is cleared to be filled later. Every other slot is the flag-1 value
            ' scaled to the pressure not taken by water and MEG.
            For iComp As Integer = 0 To 12
                Select Case iComp
                    Case 0
                        partialP(iComp) = MEGP(iComp)
                    Case 1
                        partialP(iComp) = 0.0
                    Case 2
                        partialP(iComp) = MEGP(iComp)
                    Case 3
                        partialP(iComp) = partialP(iComp)
                    Case 12
                        partialP(iComp) = partialP(iComp)

                    Case Else

                        ' Example: total 100 with water plus MEG at 5 scales each remaining value
                        ' by 95/100 = 0.95.
                        MEGP(iComp) = MEGP(iComp) * (TotalPressure - mCharacteristicRate) / TotalPressure
                        partialP(iComp) = MEGP(iComp)

                End Select
            Next

            ' The N2 slot takes whatever pressure the other components leave. Its own value was
            ' set to zero above, so the sum excludes it.
            partialP(1) = TotalPressure - partialP.Sum  ' This is better than teting the error criteria, I think.
            ' Clamped at zero when the other components already exceed the total, so the N2 mole
            ' fraction is never negative.
            If partialP(1) < 0 Then
                partialP(1) = 0

            End If

            molarFrac = getMoleFraction(partialP)

            sumFPp = 0
            ' Mole-fraction-weighted sum of component viscosities. It loops over the 13 element
            ' entries, so the flash must return at least 13 vapour fractions.
            For iGas As Integer = 0 To VaporViscosityByElement.Length - 1
                sumFPp += VaporViscosityByElement(iGas) * molarFrac(iGas)
            Next

            VaporViscosity = sumFPp

            Return VaporViscosity
        End Function

        Public Function getFlashResult(ByVal tempKelvin As Double, ByVal flag As Integer) As flashCalculation.results
            ' Flags: 0 is a vapour flash with slots 4 to 11 removed, 1 is a flash with water and
            ' MEG removed, anything else returns the MEG flash itself. Each call first reruns the
            ' MEG flash.
            Dim pressure As Double = (MyBase.mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getValue()
            Dim tempCelsius As Double = MyBase.mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.KELVIN)
            ' The MEG flash uses the case temperature read just above in Kelvin. The later flashes
            ' use the tempKelvin argument.
            Dim flashMEG As flashCalculation.results = getFlashResultMEG(tempCelsius)
            Dim partialP() As Double = getPartialPressure(flashMEG, tempCelsius)
            ' Side effect: writes the MEG slot's partial pressure back to the case's
            ' MEG_GAS_CONTENT. Because getFlashResultMEG reads that parameter, repeated calls feed
            ' on the previous result.
            MyBase.mCorrosionCase.getParameter(NameList.MEG_GAS_CONTENT).setValue(partialP(12), True)

            Dim mFlash As New flashCalculation
            Dim result As flashCalculation.results
            ' zi refers to the same array as partialP, so the scaling below also changes partialP.
            Dim zi() As Double = partialP

            For ic As Integer = 0 To zi.Length - 1
                zi(ic) = zi(ic) / pressure
            Next

            If flag = 0 Then 'vapor result without MEG
                Dim MEGCh As Double = 0
                ' The water fraction is raised by half before the hydrocarbon slots 4 to 11 are
                ' removed.
                zi(3) = zi(3) * 1.5
                For ic As Integer = 4 To 11
                    MEGCh += zi(ic) 'MEG characteristic number
                    zi(ic) = 0
                Next

                ' Renormalizes by the removed share. For example, removing 0.4 divides the rest by
                ' 0.6. The water slot was scaled before MEGCh was summed, so the fractions need
                ' not add to exactly 1. A removed share of 1 divides by zero.
                For ic As Integer = 0 To zi.Length - 1

                    zi(ic) = zi(ic) / (1 - MEGCh)
                Next

                result = mFlash.flash(tempKelvin, pressure, zi)

            ElseIf flag = 1 Then 'MEG result
                Dim MEGCh As Double = 0
                ' Here the removed share is water plus MEG, and the other slots are rescaled in
                ' the same way.
                MEGCh = zi(3) + zi(12)


                zi(3) = 0
                zi(12) = 0

                For ic As Integer = 0 To zi.Length - 1

                    zi(ic) = zi(ic) / (1 - MEGCh)
                Next
                result = mFlash.flash(tempKelvin, pressure, zi)

            Else
                ' Any other flag, such as 3 from calcGasDensityAndViscosity, skips a second flash.
                result = flashMEG
            End If
            Return result
        End Function


        Public Function getFlashResultMEG(ByVal tempKelvin As Double) As flashCalculation.results
            ' Builds a feed of 13 overall fractions mixing gas and aqueous phases, weighted by
            ' molar rates, and passes it to the MEG flash.
            Dim pressure As Double = (MyBase.mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getValue()

            Dim megRate As Double = 0
            If Not mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION) Is Nothing Then
                ' MEG_DEG is read from the condensation model and scaled by 100, so it becomes a
                ' percentage. Without that model, megRate stays 0.
                megRate = (mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION).getParameter(NameList.MEG_DEG)).getDoubleValue * 100.0
            End If

            ' Same percentage-to-fraction conversion as h2oVaporPressure. With megRate 0, both xw
            ' and Xwater are 0.
            Dim xw As Double = megRate / 100 * 1132 / (1132 * megRate / 100 + (1 - megRate / 100) * 1000)
            Dim Xwater As Double = xw / 62.067 / (xw / 62.067 + (1 - xw) / 18.015)
            Dim MixedWeight As Double = getMixedMolecularWeight()

            Dim refDensity As Double = getReferenceDensity(MixedWeight)

            Dim GFrate As Double = (MyBase.mCorrosionCase.getParameter(NameList.GAS_FLOW_RATE)).getDoubleValue

            ' Gas molar rate: standard volumetric rate × reference density, divided by molar mass
            ' in kg/mol.
            Dim Mgas As Double = GFrate * refDensity / (MixedWeight / 1000)

            Dim rhoH2O As Double = (MyBase.mCorrosionCase.getParameter(NameList.WATER_DENSITY)).getDoubleValue
            ' Water molar rate from rate × density ÷ 0.018015, the water molar mass in kg/mol.
            Dim Mwater As Double = (MyBase.mCorrosionCase.getParameter(NameList.WATER_FLOW_RATE)).getDoubleValue * rhoH2O / 0.018015

            ' Total molar rate of gas plus water. It is the denominator of every fraction below,
            ' so zero gas and water rates divide by zero.
            Dim Mliq As Double = Mwater + Mgas

            Dim mFlash As New flashCalculation
            Dim h2oGas As Double = (MyBase.mCorrosionCase.getParameter(NameList.H2O_GAS_CONTENT)).getDoubleValue
            Dim megGas As Double = 0
            If megRate > 0 Then
                megGas = (MyBase.mCorrosionCase.getParameter(NameList.MEG_GAS_CONTENT)).getDoubleValue
            End If
            ' N2 and acetic acid share slot 1, which is why there are 13 entries here and 14 in
            ' getMixedMolecularWeight.
            Dim zi() As Double = {(MyBase.mCorrosionCase.getParameter(NameList.CO2_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.N2_GAS_CONTENT)).getDoubleValue + (MyBase.mCorrosionCase.getParameter(NameList.HAC_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT)).getDoubleValue, h2oGas, (MyBase.mCorrosionCase.getParameter(NameList.CH4_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C2H6_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C3H8_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C4H10_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C5H12_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C6H14_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C7H16_GAS_CONTENT)).getDoubleValue, (MyBase.mCorrosionCase.getParameter(NameList.C8H18_GAS_CONTENT)).getDoubleValue, megGas}


            ' Gas components are the partial-pressure fraction × gas share. For example, CO2 at 5
            ' of 100 with Mgas 90 and Mliq 100 gives 0.05·0.9 = 0.045.
            For ic As Integer = 0 To zi.Length - 1
                Select Case ic
                    Case 0, 1, 2
                        zi(ic) = zi(ic) / pressure * Mgas / Mliq

                    Case 3
                        ' Water combines the aqueous water not bound as MEG with the water carried
                        ' in the gas.
                        zi(ic) = (Mwater * (1 - Xwater) + zi(ic) / pressure * Mgas) / Mliq
                    Case 4 To 11
                        zi(ic) = zi(ic) / pressure * Mgas / Mliq
                    Case 12
                        ' zi.Length − 1 is index 12, so the MEG gas content set at creation is
                        ' replaced by the aqueous MEG share Mwater·Xwater/Mliq.
                        zi(zi.Length - 1) = Mwater * Xwater / Mliq
                End Select
            Next
            Dim result As flashCalculation.results = mFlash.flashMEG(tempKelvin, pressure, zi)

            Return result

        End Function

        Public Function getPartialPressure(ByVal flashResult As flashCalculation.results, ByVal tempKelvin As Double) As Double()
            Dim pressure As Double = (MyBase.mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getValue()
            ' One partial pressure per vapour fraction, using the raw TOTAL_PRESSURE value.
            Dim p(flashResult.Y.Length - 1) As Double
            For ic As Integer = 0 To p.Length - 1
                p(ic) = flashResult.Y(ic) * pressure
            Next
            Return p
        End Function

        Public Function getMoleFraction(ByVal PartialPressure() As Double) As Double()
            Dim pressure As Double = (MyBase.mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)).getValue()
            ' Inverse of getPartialPressure: dividing by the same total returns fractions that add
            ' up to the summed pressures over the total.
            Dim X(PartialPressure.Length - 1) As Double
            For ic As Integer = 0 To X.Length - 1
                X(ic) = (PartialPressure(ic) / pressure)
            Next
            Return X
        End Function

        ''' <summary>
        ''' Gets a collection of Flow Properties
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function getFlowCharacteristics() As FlowCharacteristics
            Return mFlowCharacteristics
        End Function

        ''' <summary>
        ''' Function returns the flux of Fe ions from the given corrosion rate.
        ''' </summary>
        ''' <return>Fe2+ ion flux [kg/m2-s]</return>
        ''' <param name="corrosionRate">corrosion rate in mm/y</param>
        ''' <remarks>ONLY VALID FOR A CO2 DOMINATED SYSTEM
        ''' 1 mm/y Fe = 4.55 kg/m2/y</remarks>
        Public Function calcFeRatefromFlux(ByVal corrosionRate As Double) As Double

            ' Example: 1 mm/y gives 4.55·10⁻⁶ per unit area, using the 4.55 factor stated above
            ' scaled by 10⁻⁶.
            Dim feFlux As Double = corrosionRate * 4.55 * 0.000001

            Dim currSection As PipeSection = mCorrosionCase.getCurrentSection()
            Dim wettingFactor As Double
            Dim FeRate As Double


            ' For oil/water flow model or liquid-liquid flow the continuous phase floods the pipe walls,
            ' the water phase if flow is stratified, and whole area of the pipe
            ' if it's partially stratified, phase inversion or disperse 
            If MyBase.ModelName = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_OIL_WATER_WW_FLOW Or _
                MyBase.ModelName = edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_LIQUID_LIQUID_MODEL Then
                ' Only the two named oil/water models use the flow-pattern string. Other models
                ' ask mFlowCharacteristics for the factor.
                Dim flowPatternString As String = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_PATTERN).getStringValue

                If flowPatternString = edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_PATTERN_STRATIFIED Then
                    ' acos(1 − 2h/D) is the half-angle subtended by a water layer of thickness h.
                    ' For example, h = D/2 gives π/2 and h = 0 gives 0. A layer thicker than D
                    ' makes the argument fall below −1 and the result NaN.
                    wettingFactor = Math.Acos(1 - 2 * getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_LAYER_THICKNESS).getDoubleValue / getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SECTION_DIAMETER).getDoubleValue)
                ElseIf flowPatternString = edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_PATTERN_WATER_IN_OIL_SEMI_DISPERSED Then
                    wettingFactor = Math.Acos(1 - 2 * getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_LAYER_THICKNESS).getDoubleValue / getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SECTION_DIAMETER).getDoubleValue)
                Else
                    ' Every other pattern uses π, so diameter × π is the full pipe perimeter.
                    wettingFactor = PI
                End If

            Else
                wettingFactor = mFlowCharacteristics.calcWettingFactor()
            End If

            ' Flux × step length × diameter × wetting factor. With full wetting (π), a 10 m step
            ' in a 0.1 m pipe gives 4.55·10⁻⁶·10·0.1·π ≈ 1.43·10⁻⁵ at 1 mm/y.
            FeRate = feFlux * currSection.getStepLength * currSection.getDiameter * wettingFactor

            Return FeRate

        End Function

        Public Function calcFePrecipFeCO3Flux(ByVal PrecipRate As Double) As Double

            Dim FeRate As Double = PrecipRate

            Dim currSection As PipeSection = mCorrosionCase.getCurrentSection()

            ' Same scaling as calcFeRatefromFlux, but with calcFeFluxFactor in place of the
            ' wetting factor, and the precipitation rate is taken as already a flux.
            FeRate = FeRate * currSection.getStepLength * currSection.getDiameter * calcFeFluxFactor()

            Return FeRate

        End Function

        Public Function getFeCO3Ksp() As Double
            ' Temperature is read as a raw value and offset by 273.15 in the formula, so it is
            ' treated as Celsius.
            Dim Temp As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue()

            'Keq as a function of ionic strength and temperature
            Return 10 ^ (-59.3498 - 0.041377 * (Temp + 273.15) - 2.1963 / (Temp + 273.15) + 24.5724 * Math.Log(Temp + 273.15) / Math.Log(10) + 2.518 * (mCorrosionCase.getParameter(NameList.IONIC_STRENGTH).getDoubleValue) ^ 0.5 - 0.657 * mCorrosionCase.getParameter(NameList.IONIC_STRENGTH).getDoubleValue)
        End Function

        ''' <summary>
        ''' Overridable, so subclasses can supply the factor that calcFePrecipFeCO3Flux multiplies
        ''' in.
        ''' </summary>
        Protected Overridable Function calcFeFluxFactor() As Double

            Dim wettingFactor As Double = mFlowCharacteristics.calcWettingFactor()

            Dim holdUp As Double

            Return holdUp
        End Function

        Protected Overridable Sub addFlowProperties(ByVal f As edu.obrelia.zalbemex.multicorp.basemodel.FlowProperties)
            ' The list is created on the first add.
            If mFlowProperties Is Nothing Then
                mFlowProperties = New List(Of edu.obrelia.zalbemex.multicorp.basemodel.FlowProperties)
            End If

            mFlowProperties.Add(f)
        End Sub

        Public Function getFlowPattern() As String
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_PATTERN).getStringValue
        End Function


        ''' <summary>
        ''' Gets a collection of Flow Properties
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getFlowProperties() As List(Of edu.obrelia.zalbemex.multicorp.basemodel.FlowProperties)

            Return mFlowProperties
        End Function

        ''' <summary>
        ''' The FLOW_TYPE option of the case.
        ''' </summary>
        Public Overridable Function getFlowType() As Integer
            Return mCorrosionCase.getParameter(NameList.FLOW_TYPE).getIntegerValue
        End Function

        Public Overridable Function IsLogScale() As Boolean
            Return False
        End Function

        ''' <summary>
        ''' The total pressure drop of the flow characteristics; NaN when there are none.
        ''' </summary>
        Public Overridable Function calcPressureDrop() As Double
            If mFlowCharacteristics Is Nothing Then Return Double.NaN
            Return mFlowCharacteristics.getTotalPressureDrop()
        End Function

        ''' <summary>
        ''' Plot hooks return Nothing by default. Only models that override them provide a plot.
        ''' </summary>
        Public Overridable Function getPlotSeries() As ArrayList
            Return Nothing
        End Function

        Public Overridable Function getPlotName() As String
            Return Nothing
        End Function

        Public Overridable Function getPlotXAxisName() As String
            Return Nothing
        End Function

        Public Overridable Function getPlotYAxisName() As String
            Return Nothing
        End Function

        Public Overridable Function getPlotXAxisParam() As AbstractParameter
            Return Nothing
        End Function

        Public Overridable Function getPlotYAxisParam() As AbstractParameter
            Return Nothing
        End Function

        ''' <summary>
        ''' Hook called by afterCalculation. The base does nothing.
        ''' </summary>
        Protected Overridable Sub collectOutputValues()
            'add the values to their respective containers
        End Sub

        Public Overrides Sub afterCalculation()

            ' Order: base work, then output collection, then the done flag and state, and only
            ' then listener notification. Listeners therefore see a finished model, and
            ' areSubProcsDone returns True.
            MyBase.afterCalculation()

            collectOutputValues()
            mIsCalculationDone = True

            mState = 2

            identifyState()

            notifyStateListeners()
        End Sub

        Public Function calcCpMixture() As Double


            ' Gas heat capacity as a mole-fraction-weighted sum of CH4, CO2, H2O and H2S values at
            ' the case temperature in Kelvin.
            Dim feedTemp As Parameter = mCorrosionCase.getParameter(NameList.TEMPERATURE)
            Dim TempKelvin As Double = feedTemp.getModelValue(Unit.KELVIN)
            Dim cpWater As Double = ChemCalc.getCpWater(TempKelvin)
            Dim cpCO2 As Double = ChemCalc.getCpCO2(TempKelvin)
            Dim cpCH4 As Double = ChemCalc.getCpCH4(TempKelvin)
            Dim cpH2S As Double = ChemCalc.getCpH2S(TempKelvin)
            Dim h2opressure As Double = ChemCalc.H2Opressure(TempKelvin)
            ' Water mole fraction is vapour pressure divided by total pressure.
            Dim h2oMolar As Double = h2opressure / mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
            Dim cm As ChemistryModel = mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION)
            ' H2S and CO2 come from the composition model in mol% and are converted to fractions.
            ' The composition model must exist.
            Dim h2sMolar As Double = cm.getParameter(NameList.H2S_GAS_CONTENT).getModelValue(Unit.MOL_PERCENTAGE)
            Dim co2Molar As Double = cm.getParameter(NameList.CO2_GAS_CONTENT).getModelValue(Unit.MOL_PERCENTAGE)
            h2sMolar = Unit.FRACTION.convertFrom(h2sMolar, Unit.MOL_PERCENTAGE)
            co2Molar = Unit.FRACTION.convertFrom(co2Molar, Unit.MOL_PERCENTAGE)
            ' CH4 takes the remainder. For example, water 0.02, H2S 0.01 and CO2 0.05 leave 0.92.
            ' When the others exceed 1, the CH4 weight becomes negative.
            Dim ch4Molar As Double = 1.0 - h2oMolar - h2sMolar - co2Molar
            Dim dCpGas1 As Double = (cpCH4 * ch4Molar + cpCO2 * co2Molar + cpWater * h2oMolar + cpH2S * h2sMolar)

            Return dCpGas1
        End Function

        ''' <summary>
        ''' Gets H2S content as needed by corrosion models. This method is overridden for free water flow
        ''' models
        ''' </summary>
        Public Overridable Function getH2SForCorrsim() As Double
            ' The base returns the case's H2S gas content as stored.
            Return mCorrosionCase.getParameter(NameList.H2S_GAS_CONTENT).getDoubleValue()
        End Function

        ''' <summary>
        ''' Gets water density
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getWaterDensity() As Double
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_DENSITY).getDoubleValue()
        End Function

        ''' <summary>
        ''' Gets oil density
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getOilDensity() As Double
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_DENSITY).getDoubleValue()
        End Function

        ''' <summary>
        ''' Gets watercut, if the flow model allows the watercut to be computed. By default it
        ''' returns NaN.
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getWaterCut() As Double
            Trace.WriteLine("GetWaterCut not implemented in " & mModelName)
            Return Double.NaN
        End Function

        ''' <summary>
        ''' Gets water layer velocity, if flow model has such a notion (typically for level-2
        ''' stratified flow models).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getWaterLayerVelocity() As Double
            ' By default the water layer velocity is the superficial water velocity, through
            ' getWaterLayerVelocityParam.
            Return getWaterLayerVelocityParam().getDoubleValue()
        End Function

        ''' <summary>
        ''' Unlike getWaterLayerVelocity(), this function returns the parameter object
        ''' itself (so that it can be connected to other values, etc.)
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getWaterLayerVelocityParam() As Parameter
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_WATER_VELOCITY)
        End Function


        ''' <summary>
        ''' Gets water layer thickness, if flow model has such a notion (typically for level-2
        ''' stratified flow models).
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function getWaterLayerThickness() As Double
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_LAYER_THICKNESS).getDoubleValue()
        End Function

        Public Function calcFrictionFactor(ByVal Re As Double) As Double 'Moody's friction factor diagram

            ' Diameter and roughness are read as raw values, so only their ratio ks/D matters in
            ' the rough-pipe formula.
            Dim D As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SECTION_DIAMETER).getDoubleValue
            Dim ks As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.PIPE_ROUGHNESS).getDoubleValue

            ' Laminar value 16/Re. For example, Re = 1000 gives 0.016.
            Dim num As Double = 16 / Re
            Dim den As Double

            Dim ffInterim As Double
            ' Zero roughness uses a power law. For example, Re = 10000 gives 0.046/6.31 ≈ 0.00729.
            ' Any other roughness uses the logarithmic formula below.
            If ks = 0 Then 'Smooth pipe
                ffInterim = 0.046 / (Re ^ 0.2)
            Else 'Rough pipe
                ffInterim = ((1 / (-2 * System.Math.Log10(ks / D / 3.7 - 4.518 / Re * System.Math.Log10(6.9 / Re + (ks / D / 3.7) ^ 1.11)))) ^ 2) / 4
            End If

            ' Below 1900 the flow is laminar, above 2200 turbulent, and the range in between is
            ' interpolated.
            If Re < 1900 Then
                den = num 'laminar flow
            ElseIf Re > 2200 Then
                den = ffInterim 'turbulent flow
            Else
                ' Linear blend over Re from 1900 to 2200. At 1900 it equals 16/Re, and at 2200 the
                ' turbulent value, both evaluated at the current Re.
                den = (ffInterim - num) / 300 * Re - ((ffInterim - num) / 300 * 1900 - num) 'transional regime
            End If
            Return den
        End Function

        Public Overridable Function calcTotalDensity() As Double
            ' Linear water-cut blend. Because the base getWaterCut returns NaN, this and
            ' calcTotalMul give NaN unless a subclass overrides getWaterCut.
            Dim wc As Double = getWaterCut()
            Return getWaterDensity() * wc + getOilDensity() * (1 - wc)
        End Function

        Public Function calcReynoldsNumber() As Double 'mixture Re number

            Dim currSection As PipeSection = mCorrosionCase.getCurrentSection()
            ' Re = D·Um·ρ/μ, using the current section's diameter and the mixture velocity,
            ' density and viscosity.
            Return currSection.getDiameter() * getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.MIXTURE_VELOCITY).getDoubleValue * calcTotalDensity() / calcTotalMul()

        End Function

        Public Function calcTotalMul() As Double
            Dim wc As Double = getWaterCut()

            ' Log-linear viscosity blend. For example, wc 0.5 with 0.001 and 0.01 Pa·s gives
            ' √(10⁻⁵) ≈ 0.00316.
            Return Math.Exp(wc * Math.Log(getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_VISCOSITY).getDoubleValue) + (1 - wc) * Math.Log(getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_VISCOSITY).getDoubleValue))

        End Function

        Public Function getKinematicViscosity() As Double
            Dim Tvisc As Double = getViscTemperatureKelvin()
            ' Water viscosity from a temperature correlation, divided by water density. At 293.15
            ' K the exponent is 0, so ρ = 1000 gives 1.002·10⁻⁶.
            Return 0.001002 / getWaterDensity() * Math.Pow(10, (1.3272 * (293.15 - Tvisc) - 0.001053 * (Tvisc - 293.15) ^ 2) / (Tvisc - 168.15))
        End Function

        Public Function getViscTemperatureKelvin() As Double
            Dim mModel As CorrosionModel = mCorrosionCase.getModel(NameList.MODEL_NAME_CORROSION_MODEL)
            ' A point corrosion model supplies its own temperature. Otherwise the case temperature
            ' is used in Kelvin.
            If Not mModel Is Nothing And TypeOf mModel Is PointModel Then
                Return DirectCast(mModel, PointModel).getTemperatureKelvin()
            Else
                Return mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.KELVIN)
            End If
        End Function

        Public Sub setPipeSection(ByRef section As PipeSection)
            ' Forwards the section to mFlowCharacteristics, which must already be set.
            mFlowCharacteristics.setPipeSection(section)
        End Sub

        ''' <summary>
        ''' FWVS Heat Loss model in Watts as of 07/2008
        ''' </summary>
        ''' <returns>heat loss in Watts</returns>
        Public Function heatLoss() As Double

            ' Delegates to mFlowCharacteristics, so a subclass must have assigned it first.
            Return mFlowCharacteristics.heatLoss()

        End Function

        Public Function calcWaterMassRate() As Double

            Dim Temp As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getDoubleValue
            Dim rate As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
            ' Volumetric rate in m³/s × water density at the case's raw temperature value gives a
            ' mass rate.
            Dim watermassRate As Double = rate * ChemCalc.calcWaterDensity(Temp)

            Return watermassRate
        End Function

        Public Overridable Function calcGasMassRate() As Double
            Dim gasRateStd As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_FLOW_RATE).getModelValue(Unit.STANDARD_METER_3_PER_SECOND)
            Dim TgK As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(edu.obrelia.zalbemex.util.units.Unit.KELVIN)
            Dim PgBar As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
            Dim Ug As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
            ' Standard gas rate × a standard density derived from temperature, pressure and the
            ' gas density.
            Dim gasMassRate As Double = gasRateStd * edu.obrelia.zalbemex.util.chemistry.ChemCalc.calStdDensity(TgK, PgBar, getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_DENSITY).getDoubleValue)

            Return gasMassRate
        End Function

        Public Overridable Function calcOilMassRate() As Double

            Dim volRate As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_FLOW_RATE).getModelValue(Unit.METER_3_PER_SECOND)
            Dim oilDensity As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_DENSITY).getDoubleValue

            ' Oil rate in m³/s × the oil density parameter.
            Dim oilMassRate As Double = volRate * oilDensity

            Return oilMassRate

        End Function

        ''' <summary>
        ''' Calculates the temperature in the next step
        ''' </summary>
        ''' <returns>temperature of the next segment in celsius</returns>
        ''' <remarks></remarks>
        Public Function calcNewTemperature(ByVal CurrentSection As PipeSection) As Double

            Dim TempParam As Parameter = mCorrosionCase.getParameter(NameList.TEMPERATURE)
            Dim TempKelvin As Double = TempParam.getModelValue(edu.obrelia.zalbemex.util.units.Unit.KELVIN)
            Dim PressureParam As Parameter = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE)
            Dim Pg As Double = PressureParam.getModelValue(edu.obrelia.zalbemex.util.units.Unit.BAR)
            Dim roG As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.GAS_DENSITY).getDoubleValue

            ' Energy balance over one step: the temperature drop is heat loss divided by the
            ' summed mass rate × heat capacity of gas, water and oil.
            Dim heatLossWatt As Double = heatLoss()
            Dim gasMassRate As Double = calcGasMassRate()
            Dim waterMassRate As Double = calcWaterMassRate()
            Dim oilMassRate As Double = calcOilMassRate()
            Dim waterCp As Double = ChemCalc.getCpWaterliq()
            Dim gasCp As Double = calcCpMixture()
            Dim oilCp As Double = getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OIL_HEAT_CAPACITY).getDoubleValue
            ' Acts as a heat-capacity flow rate. When all mass rates are zero, it is zero and the
            ' division below is not finite.
            Dim CpFluid As Double = (gasMassRate * gasCp + waterMassRate * waterCp + oilMassRate * oilCp)
            ' Example: 500 W lost with CpFluid 1000 W/K lowers the temperature by 0.5 K.
            Dim tempNext As Double = TempKelvin - heatLossWatt / CpFluid

            Dim tempOut As Double = mCorrosionCase.getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.OUTSIDE_TEMPERATURE).getModelValue(Unit.KELVIN)
            Dim stepLength As Double = mCorrosionCase.getParameter(NameList.STEP_LENGTH).getDoubleValue
            Dim rate As Double = 1.2

            ' Largest step for which a linear drop still leaves a margin of 1.2 toward the outside
            ' temperature. For example, CpFluid 1000, ΔT 50 K and 500 W over a 100 m step give
            ' 1000·50/5/1.2 ≈ 8333 m. Zero heat loss makes this infinite or NaN, so no exception
            ' is thrown.
            Dim maxStepSize As Double = CpFluid * Math.Abs(TempKelvin - tempOut) / (Math.Abs(heatLossWatt) / stepLength) / rate

            ' A step longer than the limit raises an error naming the section and the rounded
            ' maximum length in metres, instead of returning a temperature.
            If stepLength > maxStepSize Then

                Throw New MulticorpException(String.Format(edu.obrelia.zalbemex.modeling.globalresources.Messages.ERR_INVALID_CALCULATION_INTERVAL, CType(CurrentSection, AbstractModel).DisplayName, Math.Round(maxStepSize).ToString + " " + Unit.METER.getName))
            Else
                ' The next temperature is returned in Celsius, although it was computed in Kelvin.
                Return Unit.CELSIUS.convertFrom(tempNext, Unit.KELVIN)
            End If

        End Function


        Public Overrides Sub writeCaseFile(ByRef caseFileStream As System.IO.StreamWriter)

            ' Constant properties for provided flow model section

            Dim dataToWrite As String = nameList.CASE_FILE_COMMENTS_STARTER
            ' dataToWrite collects column headings after the comment starter, and commentsLine
            ' collects the matching values. Both must grow in the same order to stay aligned.
            Dim commentsLine As String = ""


            Dim p As AbstractParameter

            ' Columns in order: water layer thickness, water layer velocity, diameter, water
            ' density, kinematic viscosity.
            p = getParameter(nameList.WATER_LAYER_THICKNESS)
            dataToWrite += p.toCommentsString + ","
            commentsLine += p.toCaseFileString() + ","

            p = getWaterLayerVelocityParam()
            dataToWrite += p.toCommentsString + ","
            commentsLine += p.toCaseFileString() + ","

            p = getParameter(nameList.SECTION_DIAMETER)
            dataToWrite += p.toCommentsString + ","
            commentsLine += p.toCaseFileString() + ","

            dataToWrite += getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_DENSITY).toCommentsString + ","
            ' The density value comes from getWaterDensity, so a subclass override changes what is
            ' written.
            commentsLine += getWaterDensity.ToString(AbstractModel.caseFileNumberFormat) + ","
            dataToWrite += "Kinematic Viscosity(Pa.s)" + vbCrLf
            commentsLine += getKinematicViscosity.ToString(AbstractModel.caseFileNumberFormat) + vbCrLf

            ' Heading line, then value line, then a blank line.
            caseFileStream.Write(dataToWrite + commentsLine + vbCrLf)

        End Sub

        ''' <summary>
        ''' test if all preprocs are done for this model
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function arePreprocsDone() As Boolean

            ' Needs both the case and the composition model to be done. And evaluates both sides,
            ' so the composition model must be registered.
            Return MyBase.mCorrosionCase.IsDone And mCorrosionCase.getModel(nameList.MODEL_NAME_COMPOSITION).IsDone

        End Function

        ''' <summary>
        ''' Should return whether the flow is stratified or not
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overridable Function isStratified() As Boolean
            ' Substring match, so any flow pattern containing the stratified keyword counts.
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOW_PATTERN).getStringValue.Contains(edu.obrelia.zalbemex.modeling.globalresources.NameList.KEYWORD_STRATIFIED)
        End Function

        Public Overridable Function isWaterWetting() As Boolean
            ' Substring match on the wetting-phase string.
            Return getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.WETTING_PHASE).getStringValue.Contains(edu.obrelia.zalbemex.modeling.globalresources.NameList.KEYWORD_WATER)
        End Function

        ''' <summary>
        ''' Test if all subprocs are done in this model
        ''' </summary>
        ''' <returns>Boolean</returns>
        Public Overrides Function areSubProcsDone() As Boolean
            ' True only after afterCalculation has set the flag.
            Return mIsCalculationDone
        End Function

        ''' <summary>
        ''' if the input parameters of this model are modified call this funciton to 
        ''' reset the done state in this model.
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <remarks></remarks>
        Public Overrides Sub onModelStateChanged(ByVal sender As edu.obrelia.zalbemex.modeling.basemodel.AbstractModel)
            ' Adds nothing to the base handling of state changes.
            MyBase.onModelStateChanged(sender)
        End Sub

        ''' <summary>
        ''' Flow model is listening to all prerequisite models
        ''' </summary>
        ''' <remarks></remarks>
        Public Overrides Sub listenToPrerequisiteModels()

            ' Only the composition model is listened to, so changes in other models do not reach
            ' this one through this method.
            MyBase.listenToModel(mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION))

        End Sub

        ''' <summary>
        ''' Gets the phase conductivity
        ''' </summary>
        ''' <returns>Phase conductivity</returns>
        Public Overridable Function getKcPhase() As Double
            ' Fixed default conductivity. Subclasses may override it.
            Dim kc As Double = 0.58

            Return kc
        End Function

        Public Overridable Function getCpPhase() As Double
            Return ChemCalc.getCpWaterliq()
        End Function

        ''' <summary>
        ''' Both addSection overloads are empty, so adding a section to a flow model has no effect.
        ''' </summary>
        Public Overrides Sub addSection()
        End Sub

        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)

        End Sub


    End Class

End Namespace
