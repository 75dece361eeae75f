' Computes the aqueous water chemistry for a corrosion case. It starts from the input
' concentrations and the selected pH option, iterates species concentrations, pH and ionic
' strength, and writes the results back as parameters and case-file text. calculating drives a
' run: calculate loads the inputs through initCal, picks runPH or get_pure_pH by the pH option,
' and updateModelValue publishes the outputs, after which isModelValid fills N2 from the pressure
' gap. All intermediate work goes through the shared mTempSpeciesConcentration array (mol/L,
' indexed like WATER_SPECS_LIST), together with mPH and mIonicStrength. So initCal must run before
' any solver, and updateModelValue after it.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.reac
Imports edu.obrelia.zalbemex.modeling.param
Imports System.Math
Imports edu.obrelia.zalbemex.util.units
Imports System.IO
Imports edu.obrelia.zalbemex.multicorp.basemodel


''' <summary>
''' Chemistry model that also listens to its own parameters, so a checkbox change can show or hide
''' the disabled inputs.
''' </summary>
<System.Serializable()> _
Public Class CompositionModel
    Inherits ChemistryModel
    Implements ParameterValueChangeListener


    '''''''''''''''''''''''''''''''''''''
    ' VARIABLES & CONSTANTS Declaration
    '''''''''''''''''''''''''''''''''''''

    'Variables
    Private mPH As Double
    ''' <summary>
    ''' Held in mol/L, loaded in initCal. Each call to calculate_species_concentration_H2S_HAc
    ''' splits it into Ac and HAc.
    ''' </summary>
    Private mTotalHAcAc As Double           ' Concentration of total actetic acid (HAc)

    'Constants
    Public Const Minimum_Num_Species As Integer = 7

    '''''''''''''''''
    'CONSTRUCTOR
    '''''''''''''''''
    Public Sub New()
        MyBase.New()
        ' The model name is also used in the trace messages written by calculating.
        mModelName = NameList.MODEL_NAME_COMPOSITION
    End Sub

    ''' <summary>
    ''' Forces N2 to zero first, so the sum over CompoCol1 does not include a stale N2 value from an
    ''' earlier run.
    ''' </summary>
    Public Overrides Function isModelValid() As Boolean
        getParameter(NameList.N2_GAS_CONTENT).setValue(0, True, True)
        Dim sumOfPP As Double = 0.0
        For Each param As AbstractParameter In _
            DirectCast(getParamGroup("CompoCol1"), AbstractModel).getAllParameters
            sumOfPP += param.getDoubleValue
        Next

        ' Total pressure comes from the owning corrosion case, not from this model's parameters.
        Dim totalP As Double = DirectCast(mCorrosionCase, AbstractModel).getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
        ' N2 takes up the remaining pressure, e.g. total 10 and partial sum 7 give N2 = 3. A sum
        ' equal to or above the total is rejected.
        If sumOfPP < totalP Then
            getParameter(NameList.N2_GAS_CONTENT).setValue((totalP - sumOfPP), True, True)
            Return True
        Else
            Trace.WriteLine(String.Format("ERROR:Sum of Partial Pressures ({0}) exceeds total pressure ({1})", sumOfPP, totalP))
            ' On failure, only the output parameters of the group are logged, in their current
            ' display unit, to show which calculated pressures made the sum too large.
            For Each param As AbstractParameter In _
              DirectCast(getParamGroup("CompoCol1"), AbstractModel).getAllParameters
                If param.IsOutput Then
                    Trace.WriteLine(String.Format("ERROR:Calculated value of {0} is {1} {2})", param.ParamName, param.getModelValue(DirectCast(param, Parameter).getCurrentUnit, False), DirectCast(param, Parameter).getCurrentUnit))
                End If
            Next
            Return False
        End If


    End Function

#Region " Calculation Methods "
    ''''''''''''''''''''''''''''''''
    ' CALCULATION methods
    ''''''''''''''''''''''''''''''''
    ''' <summary>
    ''' Processes the input and gets the values of concentrations. Validates the model and notifies the listeners on success.
    ''' </summary>
    Public Overrides Sub calculating()
        ' The message template gets the model name as its single format argument.
        Trace.WriteLine(String.Format(Messages.getTranslatedMsgDesc(Messages.TRACE_MODEL_CALCULATION_STARTED), NameList.MODEL_NAME_COMPOSITION), TraceEventType.Start.ToString)
        'starting calculating engine to calculate the value
        'After a calculation that did not fail, if the values are valid, trigger the event;
        If calculate() AndAlso isModelValid() Then
            ' AndAlso means isModelValid, and its N2 write, runs only after calculate returned
            ' True. Completion flags and listener notification follow only when both pass.
            afterCalculation()
            mIsCalculationDone = True
            mState = ModelState.FINISHED
            notifyStateListeners()
            Dim msg As String = _
            String.Format(Messages.getTranslatedMsgDesc(Messages.TRACE_MODEL_CALCULATION_DONE), NameList.MODEL_NAME_COMPOSITION)
            Trace.WriteLine(msg, TraceEventType.Stop.ToString)
            Trace.WriteLine(msg, TraceEventType.Information.ToString)
        Else
            ' Any failure, from an exception in calculate or from the pressure check, resets the
            ' model instead of leaving partial results marked finished.
            resetModel()
            Trace.WriteLine(String.Format(Messages.getTranslatedMsgDesc(Messages.ERR_MODEL_INVALID), NameList.MODEL_NAME_COMPOSITION), TraceEventType.Error.ToString())
        End If
    End Sub

#Region "Aqueous Chemistry Calculation"
    'Sets current concentration
    Private Sub initCal()
        ' Every species is loaded from its parameter, converted to mol/L, and stored at the same
        ' index it has in WATER_SPECS_LIST. This is the index updateModelValue relies on when it
        ' writes results back.
        ReDim mTempSpeciesConcentration(WATER_SPECS_LIST.Length)
        For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
            mTempSpeciesConcentration(i) = getSpeciesConcentrationinMOLperL(WATER_SPECS_LIST(i), getParameter(WATER_SPECS_LIST(i)).getDoubleValue())
        Next
        ' The pH type parameter holds an index into PH_TYPE_OPTIONS. The option string chosen here
        ' must match the one calculate picks afterwards.
        Dim phTypeOpt As String = PH_TYPE_OPTIONS(getParameter(NameList.PH_TYPE).getIntegerValue)
        Select Case phTypeOpt
            ' With a measured pH, HCO3 is derived from pH by the solver, so any input value is
            ' cleared.
            Case OPT_PH_KNOWN
                'Set HCO3 = 0
                setTempConc(WATER_SPEC_HCO3, 0)

            Case OPT_BICARB_KNOWN
                'Intial pH = 0
                mPH = 0
            ' Condensed water starts from HCO3 and all listed ions at zero, leaving only the
            ' dissolved gases and acetic acid to set the pH.
            Case OPT_CONDENSED_WATER
                'Reset all values ...
                cleanWaterSpecsConcentration(New String() {WATER_SPEC_HCO3, WATER_SPEC_FE2, WATER_SPEC_NA, WATER_SPEC_CA2, _
                        WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, WATER_SPEC_SR, WATER_SPEC_Cl, WATER_SPEC_SO4})
                mPH = 0
            Case OPT_ALKALINITY_KNOWN
                'Initial pH = 0
                mPH = 0
        End Select
        ' Loaded after the switch because no option clears it. Every pH path uses it.
        mTotalHAcAc = getSpeciesConcentrationinMOLperL(WATER_SPEC_HAC_AC, getParameter(WATER_SPEC_HAC_AC).getDoubleValue)
    End Sub
    ''' <summary>
    ''' Looks up by species name, so an unknown name fails in WaterSpecs.getWaterSpecIndex or in the
    ''' array access.
    ''' </summary>
    Private Function getTempConc(ByVal specName As String) As Double
        Return mTempSpeciesConcentration(WaterSpecs.getWaterSpecIndex(specName))
    End Function
    ''' <summary>
    ''' The signed charge contribution, e.g. 0.002 mol/L of a species with charge 2 gives 0.004.
    ''' </summary>
    Private Function getTempChargeConc(ByVal specName As String) As Double
        Return getTempConc(specName) * WaterSpecs.getWaterSpecCharge(specName)
    End Function
    ''' <summary>
    ''' A Nothing or empty list contributes 0, so callers can pass any group without checks.
    ''' </summary>
    Private Function getSumOfChargeConc(ByVal specNames() As String) As Double
        If specNames Is Nothing Then
            Return 0
        ElseIf specNames.Count = 0 Then
            Return 0
        Else
            Dim sum As Double = 0
            For i As Integer = 0 To specNames.Count - 1
                sum += getTempChargeConc(specNames(i))
            Next
            Return sum
        End If
    End Function
    ''' <summary>
    ''' Writes only the working array. Parameters change only later in updateModelValue.
    ''' </summary>
    Private Sub setTempConc(ByVal specName As String, ByVal newConc As Double)
        mTempSpeciesConcentration(WaterSpecs.getWaterSpecIndex(specName)) = newConc
    End Sub
    Private Sub cleanWaterSpecsConcentration(ByVal specNames() As String)
        If specNames Is Nothing Then
            Return
        ElseIf specNames.Count = 0 Then
            Return
        End If
        For i As Integer = 0 To specNames.Count - 1
            setTempConc(specNames(i), 0)
        Next
    End Sub
    ''' <summary>
    ''' initCal reloads all working concentrations from the parameters, so every call starts from
    ''' the inputs and not from the previous result.
    ''' </summary>
    Public Function calculate() As Boolean
        Try
            initCal()
            Dim phOpt As String = PH_TYPE_OPTIONS(getParameter(NameList.PH_TYPE).getIntegerValue)
            Select Case phOpt
                Case OPT_PH_KNOWN
                    ' A known pH and a known bicarbonate share the ionic-strength iteration in
                    ' runPH and differ only in which species-step it calls.
                    runPH(True)
                Case OPT_CONDENSED_WATER
                    ' HCO3 is already cleared by initCal for this option, so this line restates
                    ' that start value before the pure-water pH solve.
                    setTempConc(WATER_SPEC_HCO3, 0)
                    mPH = get_pure_pH()
                Case OPT_BICARB_KNOWN
                    runPH(False)
                Case OPT_ALKALINITY_KNOWN
                    ' Passing False keeps the input ions and the ALKALINITY value, which the
                    ' bisection adds into its charge balance.
                    mPH = get_pure_pH(False)
            End Select
            updateModelValue()
            Return True
        Catch ex As Exception
            Trace.Write(edu.obrelia.zalbemex.modeling.globalresources.Messages.getTranslatedMsgDesc(edu.obrelia.zalbemex.modeling.globalresources.Messages.ERR_WATER_CHEMISTRY_CAL) & " " & ex.Message & " " & ex.StackTrace, TraceEventType.Error.ToString)
            Return False
        End Try
    End Function
    Public Overrides Sub autoCalculate()
        Trace.WriteLine("INFO: In composition autoCalculate")
        ' Only refreshes which parameters are inputs or outputs. No concentrations are recomputed
        ' here.
        setInputsAndOutputs()
    End Sub
    Public Sub TLCCalculate()
        Try
            ' TLC mode replaces the acetic acid input with get_Top_HAcAc_Concentration and forces
            ' the condensed-water option before initCal reads them.
            getParameter(WATER_SPEC_HAC_AC).setValue(get_Top_HAcAc_Concentration(), True, True)
            getParameter(NameList.PH_TYPE).setValue(Array.IndexOf(PH_TYPE_OPTIONS, OPT_CONDENSED_WATER), True, True)
            getParameter(ALKALINITY).setValue(0.0, True, False)
            ' initCal must follow the parameter writes above, because it reads the updated pH type
            ' and HAc value.
            initCal()
            mPH = get_pure_pH()
            updateModelValue()
            ' Marks completion directly, skipping isModelValid and the listener notification that
            ' calculating performs.
            mIsCalculationDone = True
            mState = ModelState.FINISHED
            ' The pH message is traced only when the case's corrosion type is not 1.
            If DirectCast(mCorrosionCase, AbstractModel).getParameter(NameList.CORROSION_TYPE).getIntegerValue <> 1 Then
                Trace.Write("TLC Chemistry pH is calculated at " & Round(mPH, 2).ToString, TraceEventType.Information.ToString)
            End If
        Catch ex As Exception
            Trace.Write(Messages.getTranslatedMsgDesc(Messages.ERR_TLC_WATER_CHEMISTRY_CAL) & ex.StackTrace, TraceEventType.Error.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Only parameters flagged as outputs are overwritten, converted from the working mol/L back to
    ''' ppm. Inputs keep the values the user entered.
    ''' </summary>
    Private Sub updateModelValue()
        For i As Integer = 0 To WATER_SPECS_LIST.Length - 1
            If getParameter(WATER_SPECS_LIST(i)).IsOutput Then
                getParameter(WATER_SPECS_LIST(i)).setValue(getSpeciesConcentrationinPPM(WATER_SPECS_LIST(i), mTempSpeciesConcentration(i)), True, True)
                getParameter(WATER_SPECS_LIST(i)).HasResult = True
            End If
        Next
        'ASSIGN H2o gas content.
        assignH2OGasContent()
        '----------
        Dim parH2S_HS_S As Double = _
            getParameter(WATER_SPEC_H2S).getDoubleValue + _
            getParameter(WATER_SPEC_HS).getDoubleValue + _
            getParameter(WATER_SPEC_S2).getDoubleValue
        getParameter(WATER_SPEC_H2S_HS_S).setValue(parH2S_HS_S, True, True)
        '-----------
        Dim parHAc As Double = getHAcPartialPressure(getTempConc(WATER_SPEC_HAC))
        getParameter(HAC_GAS_CONTENT).setValue(parHAc, True, True)
        getParameter(PH).setValue(mPH, True, True)
        getParameter(IONIC_STRENGTH).setValue(mIonicStrength, True, False)

        'Calculate corresponding saturation levels
        getParameter(FECO3_SATURATION_LEVEL).setValue(getFeCO3SaturationLevel(), True, True)
        getParameter(CACO3_SATURATION_LEVEL).setValue(getCaCO3SaturationLevel(), True, True)
        getParameter(CASO4_SATURATION_LEVEL).setValue(geCaSO4SaturationLevel(), True, True)
        getParameter(FES_SATURATION_LEVEL).setValue(getFeSSaturationLevel(), True, True)


        'identify the reactions and species
        identifyReactions()
        identifySpecies()

    End Sub

    ''' <summary>
    ''' Only checkbox senders matter. A value of 1 hides every disabled parameter and the
    ''' Hydrocarbon content group, and any other value shows them again. Enabled parameters are
    ''' never touched.
    ''' </summary>
    Public Sub onParamValueChanged(ByRef sender As AbstractParameter) Implements ParameterValueChangeListener.onParamValueChanged

        If TypeOf (sender) Is CheckBoxParameter Then
            Dim cbParam As CheckBoxParameter = sender
            'Only pH_input is disabled
            If cbParam.getValue = 1 Then
                For Each abstPar As AbstractParameter In getAllParameters()
                    If Not abstPar.IsEnabled Then
                        abstPar.IsVisible = False
                    End If
                Next
                getParamGroup("Hydrocarbon content").setVisibility(False)
            Else
                For Each abstPar As AbstractParameter In getAllParameters()
                    If Not abstPar.IsEnabled Then
                        abstPar.IsVisible = True
                    End If
                Next
                getParamGroup("Hydrocarbon content").setVisibility(True)
            End If
        End If
    End Sub

    Public Sub markOutOfSoftLimits(ByVal resultOfCheck As String) Implements ParameterValueChangeListener.markOutOfSoftLimits
    End Sub

    ' Calculates FeCO3 saturation level (Equation from thesis (Page21), Original Source: Plummer and Busenberg units: Ksp (M/L), temperature (K))
    Private Function getFeCO3SaturationLevel() As Double
        ' Adding 273.15 converts the case temperature to kelvin. The same conversion is used in
        ' every saturation-level method.
        Dim caseTemperature As Double = DirectCast(mCorrosionCase, AbstractModel).getParameter(TEMPERATURE).getDoubleValue
        Dim logksp As Double = 0.0
        Dim sc As Double = 0.0
        Dim cfe As Double = 0.0
        Dim fecoSL As Double = 0.0
        ' log10 is formed as Log(x)/Log(10). The two ionic-strength terms make Ksp depend on
        ' mIonicStrength as well as on temperature.
        logksp = -59.3498 - 0.041377 * (caseTemperature + 273.15) - 2.1963 / (caseTemperature + 273.15) + _
          24.5724 * Log(caseTemperature + 273.15) / Log(10) + 2.518 * mIonicStrength ^ 0.5 - 0.657 * mIonicStrength
        sc = 10 ^ logksp
        ' The level is the product Fe2·CO3 divided by Ksp. With no Fe2 it returns 0 without using
        ' CO3.
        If getTempConc(WATER_SPEC_FE2) <> 0 Then
            cfe = getTempConc(WATER_SPEC_FE2) * getTempConc(WATER_SPEC_CO3)
            fecoSL = cfe / sc
            Return fecoSL
        Else
            Return 0
        End If
    End Function
    ' Calculates FeS saturation level (Equation from thesis, Page21, Original Source: unknown. Units Ksp (M/L), temperature (K))
    Private Function getFeSSaturationLevel() As Double
        Dim caseTemperature As Double = DirectCast(mCorrosionCase, AbstractModel).getParameter(TEMPERATURE).getDoubleValue
        Dim ksp As Double = 0.0
        Dim sc As Double = 0.0
        Dim cfe As Double = 0.0
        ' This Ksp uses the natural exponent, not a power of ten like the other saturation levels.
        ksp = Exp(-81.369 + 12091.75 / (caseTemperature + 273.15))
        ' Returns 0 unless both Fe2 and S2 are non-zero. Otherwise the result is Fe2·S2 / Ksp.
        If getTempConc(WATER_SPEC_FE2) <> 0 Then
            If getTempConc(WATER_SPEC_S2) <> 0 Then
                cfe = getTempConc(WATER_SPEC_FE2) * getTempConc(WATER_SPEC_S2)
                sc = cfe / ksp
                Return sc
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function
    ' Calculates CaCO3 saturation level (Equation from thesis, Page20, Original Source: Plummer and Busenberg. Units: Ksp (M/L), temperature (K))
    Private Function getCaCO3SaturationLevel() As Double
        Dim caseTemperature As Double = DirectCast(mCorrosionCase, AbstractModel).getParameter(TEMPERATURE).getDoubleValue
        Dim ksp As Double = 0.0
        Dim sc As Double = 0.0
        Dim cfe As Double = 0.0
        ' With no Ca2 the level is 0 and the Ksp branches are skipped.
        If getTempConc(WATER_SPEC_CA2) <> 0 Then
            cfe = getTempConc(WATER_SPEC_CA2) * getTempConc(WATER_SPEC_CO3)
            ' The CO3/SO4 ratio picks one of four Ksp expressions. Zero SO4 is tested first, so
            ' the division is never by zero and that case uses the same expression as a ratio
            ' above 18. Example: CO3 0.009 and SO4 0.001 give ratio 9, which selects the second
            ' expression.
            If getTempConc(WATER_SPEC_SO4) = 0 Then
                ksp = 10 ^ (-14.058 + 1890 / (caseTemperature + 273.15))
            ElseIf getTempConc(WATER_SPEC_CO3) / getTempConc(WATER_SPEC_SO4) > 18 Then
                ksp = 10 ^ (-14.058 + 1890 / (caseTemperature + 273.15))
            ElseIf getTempConc(WATER_SPEC_CO3) / getTempConc(WATER_SPEC_SO4) > 8 Then
                ksp = 10 ^ (-8.725 + 341 / (caseTemperature + 273.15))
            ElseIf getTempConc(WATER_SPEC_CO3) / getTempConc(WATER_SPEC_SO4) > 2.5 Then
                ksp = 10 ^ (-8.838 + 519 / (caseTemperature + 273.15))
            Else
                ksp = 10 ^ (-8.977 + 544 / (caseTemperature + 273.15))
            End If
            sc = cfe / ksp
            Return sc
        Else
            Return 0
        End If
    End Function
    ' Calculates CaSO4 saturation level (Equation from thesis, Page 20, Original source: Plummer and Busenberg,units ksp (M/L), temperature (K))
    Private Function geCaSO4SaturationLevel() As Double
        Dim caseTemperature As Double = DirectCast(mCorrosionCase, AbstractModel).getParameter(TEMPERATURE).getDoubleValue
        Dim ksp As Double = 0.0
        Dim sc As Double = 0.0
        Dim cfe As Double = 0.0
        ksp = 10 ^ (-7.856 + 854 / (caseTemperature + 273.15))
        ' Returns 0 unless both Ca2 and SO4 are non-zero. Otherwise the result is Ca2·SO4 / Ksp.
        If getTempConc(WATER_SPEC_CA2) <> 0 Then
            If getTempConc(WATER_SPEC_SO4) <> 0 Then
                cfe = getTempConc(WATER_SPEC_CA2) * getTempConc(WATER_SPEC_SO4)
                sc = cfe / ksp
                Return sc
            Else
                Return 0
            End If
        Else
            Return 0
        End If
    End Function
    'Run PH calculation according to known PH or known Bicarbonate
    '<param name="isPHKnown">If it is true, pHType is Known value, 
    'if it is false, pHType is bicarbonate</param>
    Private Sub runPH(ByVal isPHKnown As Boolean)
        ' The starting values 1.0 and 0.1 differ by 900 % of 0.1, so the loop always runs at least
        ' once.
        Dim tempIonicStrength As Double = 1.0
        mIonicStrength = 0.1
        ' Stops when the ionic strength changes by less than 1 % of its new value between passes,
        ' e.g. 0.1000 to 0.1005 is about 0.5 % and ends the loop.
        While Not ((Abs(mIonicStrength - tempIonicStrength)) / mIonicStrength < 0.01)
            If isPHKnown Then
                calculate_species_concentration_known_pH()
            Else
                calculate_species_concentration_unknown_pH()
            End If
            tempIonicStrength = mIonicStrength
            ' Ionic strength is recomputed from the whole working array. Species derived later in
            ' each pass then use the updated value.
            mIonicStrength = getIonicStrength(mTempSpeciesConcentration)
            ' A NaN would never satisfy the exit test, so it is thrown and handled by calculate.
            If Double.IsNaN(mIonicStrength) Then
                Throw New Exception()
            End If
        End While
        ' Na and Cl are reloaded from the inputs after the loop, so the adjustments balance_charge
        ' made to them during the iteration are not kept.
        setTempConc(WATER_SPEC_NA, getSpeciesConcentrationinMOLperL(WATER_SPEC_NA, getParameter(WATER_SPEC_NA).getDoubleValue))
        setTempConc(WATER_SPEC_Cl, getSpeciesConcentrationinMOLperL(WATER_SPEC_Cl, getParameter(WATER_SPEC_Cl).getDoubleValue))
    End Sub

    ' Addition Method 1: Calculates species concentration when the pH type is bicarbonate, that is, when pH is unknown.
    ' Addition Method 2: Calculates species concentration when the pH type is mole fraction of CO2 gas.
    ' Addition Method 3: Calculates species concentration when the pH type is condensed water, in this case, the value of mole fraction of CO2 and pH are unknown, however, concentrations of all species are = 0 except for HCO3.
    Private Sub calculate_species_concentration_unknown_pH()
        ' CO2 is recomputed only for a non-zero CO2 gas content. Otherwise the value loaded by
        ' initCal stays.
        If Not getParameter(CO2_GAS_CONTENT).getDoubleValue = 0 Then
            setTempConc(WATER_SPEC_CO2, get_specs_CO2l())
        End If
        setTempConc(WATER_SPEC_H2CO3, get_specs_H2CO3(getTempConc(WATER_SPEC_CO2)))
        ' With bicarbonate known, H comes from H2CO3 and the input HCO3, and pH follows from H.
        setTempConc(WATER_SPEC_H, get_specs_H(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_HCO3)))
        mPH = get_pH(getTempConc(WATER_SPEC_H))
        setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))
        calculate_species_concentration_H2S_HAc()
        balance_charge()
    End Sub


    'Addition Method Calculates species concentration when the pH type is measured, that is, when pH is known.
    Private Sub calculate_species_concentration_known_pH()
        ' Example: pH 4 gives H = 10^-4 mol/L. Each later species depends on the ones set before
        ' it, so the order of these lines matters.
        mPH = getParameter(PH).getDoubleValue
        setTempConc(WATER_SPEC_H, 10 ^ (-mPH))
        setTempConc(WATER_SPEC_CO2, get_specs_CO2l())
        setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_H2CO3, get_specs_H2CO3(getTempConc(WATER_SPEC_CO2)))
        setTempConc(WATER_SPEC_HCO3, get_specs_HCO3(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))
        calculate_species_concentration_H2S_HAc()
        balance_charge()
    End Sub

    ''' <summary>
    ''' Ac is split from the total acetic acid using H, then HAc from Ac and H, so H must already be
    ''' set.
    ''' </summary>
    Private Sub calculate_species_concentration_H2S_HAc()
        setTempConc(WATER_SPEC_H2S, get_specs_H2Sl())
        setTempConc(WATER_SPEC_HS, get_specs_HS(getTempConc(WATER_SPEC_H2S), getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_S2, get_specs_S(getTempConc(WATER_SPEC_HS), getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_AC, get_specs_Ac_HAcl_HAcPressure(mTotalHAcAc, getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_HAC, get_specs_HAcl_Ac(getTempConc(WATER_SPEC_AC), getTempConc(WATER_SPEC_H)))
    End Sub
    Private Sub balance_charge()
        Dim sumOfChargeConc As Double
        Dim sumOfPositive, sumOfNegative As Double
        Dim alk As Double
        ' Both sums carry sign through each species' charge. Their total is the net charge left
        ' unbalanced in the working array.
        sumOfPositive = getSumOfChargeConc(New String() {WATER_SPEC_H, WATER_SPEC_FE2, WATER_SPEC_NA, _
                      WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, WATER_SPEC_SR})
        sumOfNegative = getSumOfChargeConc(New String() {WATER_SPEC_OH, WATER_SPEC_HCO3, WATER_SPEC_CO3, _
                            WATER_SPEC_HS, WATER_SPEC_S2, WATER_SPEC_AC, WATER_SPEC_Cl, WATER_SPEC_SO4})
        sumOfChargeConc = sumOfPositive + sumOfNegative
        ' The alkalinity written here is the signed charge sum of the listed cations plus Cl and
        ' SO4. It excludes H, Fe2 and the carbonate, sulfide and acetate species.
        Dim alkPre As Double = getSumOfChargeConc(New String() {WATER_SPEC_NA, _
                  WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, WATER_SPEC_SR}) + _
                  getSumOfChargeConc(New String() {WATER_SPEC_Cl, WATER_SPEC_SO4})
        alk = alkPre

        getParameter(ALKALINITY).setValue(alk, True, False)
        ' The imbalance is absorbed by one ion: a positive net charge is added to Cl, otherwise
        ' its magnitude is added to Na. E.g. 0.012 + (−0.010) = 0.002 raises Cl by 0.002 mol/L.
        If sumOfChargeConc > 0 Then
            setTempConc(WATER_SPEC_Cl, getTempConc(WATER_SPEC_Cl) + sumOfChargeConc)
        Else
            setTempConc(WATER_SPEC_NA, getTempConc(WATER_SPEC_NA) + Abs(sumOfChargeConc))
        End If
    End Sub

    'Calculate only pH
    Private Function get_pure_pH(Optional ByVal removeSpecies As Boolean = True) As Double
        Dim tempIonicStrength As Double
        Dim k As Integer
        Dim pHValue As Double
        ' The default (condensed water) clears the dissolved ions and alkalinity. The
        ' alkalinity-known option passes False to keep both.
        If removeSpecies Then
            cleanWaterSpecsConcentration(New String() {WATER_SPEC_FE2, WATER_SPEC_NA, _
                                                      WATER_SPEC_CA2, WATER_SPEC_BA, WATER_SPEC_K, WATER_SPEC_Mg, _
                                                      WATER_SPEC_SR, WATER_SPEC_Cl, WATER_SPEC_SO4})
            getParameter(ALKALINITY).setValue(0.0, True, False)
        End If
        mIonicStrength = 0.1
        tempIonicStrength = 1
        k = 0
        ' Here the relative change is measured against the previous value, so the first test is
        ' |0.1 − 1| / 1 = 0.9 and at least one pass is made.
        While Not ((Abs(mIonicStrength - tempIonicStrength)) / tempIonicStrength < 0.01)
            Trace.WriteLine("strength: " + mIonicStrength.ToString + ", temp: " + tempIonicStrength.ToString)
            ' CO2 and H2CO3 are fixed per pass before the bisection, which varies only H and the
            ' species derived from it.
            setTempConc(WATER_SPEC_CO2, get_specs_CO2l())
            setTempConc(WATER_SPEC_H2CO3, get_specs_H2CO3(getTempConc(WATER_SPEC_CO2)))

            solve_charge_balance_equation()

            tempIonicStrength = mIonicStrength
            mIonicStrength = getIonicStrength(mTempSpeciesConcentration)
            k += 1
        End While

        ' −log10 of H, e.g. H = 10^-5 mol/L gives pH 5.
        pHValue = -Log(getTempConc(WATER_SPEC_H)) / Log(10)
        Return pHValue
    End Function
    'Solve charge balance equation using bisection method - range of bisection is (1.0E-14, 0.1).
    Private Sub solve_charge_balance_equation()
        Dim value1, value2, value, low, high As Double
        Dim k As Integer
        ' H is searched between 1e-14 and 0.1 mol/L. The bracket halves each pass until it is
        ' narrower than 1e-14, which takes about 44 passes.
        low = 1.0E-14
        high = 0.1
        k = 0
        Do
            value1 = charge_balance_equation(low)
            value = (low + high) / 2
            value2 = charge_balance_equation(value)
            ' The residual adds ALKALINITY and the Fe2 charge to the anion/H balance, so the ions
            ' cleared or kept by get_pure_pH affect the root.
            value1 = value1 + getParameter(ALKALINITY).getDoubleValue + getTempChargeConc(WATER_SPEC_FE2)
            value2 = value2 + getParameter(ALKALINITY).getDoubleValue + getTempChargeConc(WATER_SPEC_FE2)
            ' A sign change between the low end and the midpoint means the root is in the lower
            ' half. Otherwise the search moves to the upper half.
            If value1 * value2 < 0 Then
                high = value
            Else
                low = value
            End If
            k = k + 1
        Loop While (Abs(high - low) >= 1 * 10 ^ (-14))

        ' The last midpoint is taken as H, and the dependent species are rebuilt from it so the
        ' working array matches that value.
        setTempConc(WATER_SPEC_H, value)
        setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_HCO3, get_specs_HCO3(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))
        calculate_species_concentration_H2S_HAc()


    End Sub
    ''' <summary>
    ''' Has side effects: it overwrites H, OH, HCO3, CO3 and the sulfide and acetate species in the
    ''' working array for the trial H value.
    ''' </summary>
    Private Function charge_balance_equation(ByVal cHPlus As Object) As Double
        Dim left1 As Double
        Dim left2 As Double

        setTempConc(WATER_SPEC_H, CDbl(cHPlus))
        setTempConc(WATER_SPEC_OH, get_specs_OH(getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_HCO3, get_specs_HCO3(getTempConc(WATER_SPEC_H2CO3), getTempConc(WATER_SPEC_H)))
        setTempConc(WATER_SPEC_CO3, get_specs_CO3(getTempConc(WATER_SPEC_HCO3), getTempConc(WATER_SPEC_H)))

        calculate_species_concentration_H2S_HAc()

        left1 = getTempChargeConc(WATER_SPEC_H)
        left2 = getSumOfChargeConc(New String() {WATER_SPEC_OH, WATER_SPEC_HCO3, WATER_SPEC_CO3, _
                      WATER_SPEC_HS, WATER_SPEC_S2, WATER_SPEC_AC})

        ' The net charge of H plus the listed anions. The caller adds the other terms before
        ' testing its sign.
        Return (left1 + left2)
    End Function

    ''' <summary>
    ''' Writes the listed parameters, then the reaction-rate block, then the species block, each
    ''' separated by a line break.
    ''' </summary>
    Public Overrides Sub writeCaseFile(ByRef caseFileStream As System.IO.StreamWriter)
        'Call base mehtod that will write sense and output variables
        writeParamsToCaseFile(caseFileStream, New String() {NameList.PH, NameList.CO2_GAS_CONTENT, _
                    NameList.H2S_GAS_CONTENT, NameList.HAC_GAS_CONTENT})
        'Write forward/backward reaction rate constants
        caseFileStream.Write(vbCrLf)

        caseFileStream.Write(generateDataStringForReactionRates)
        caseFileStream.Write(vbCrLf)
        caseFileStream.Write(generateDataStringForSpecs)
        caseFileStream.Write(vbCrLf)
    End Sub
    Private Function generateDataStringForSpecs() As String
        ' Both header lines begin with the case-file comment starter, so readers of the file can
        ' skip them.
        Dim dataToWrite As String = NameList.CASE_FILE_COMMENTS_STARTER & "Species, specification" & vbCrLf & _
                    NameList.CASE_FILE_COMMENTS_STARTER & "Species name, charge, concentration, diffusion coefficients, stoichiometric coefficients" & vbCrLf
        For j As Integer = 0 To mNameIndex.Length - 1
            ' Only species with a positive mNameIndex entry are candidates. A row then holds name,
            ' charge, concentration in mol/L, diffusion coefficient and one stoichiometric value
            ' per reaction.
            If mNameIndex(j) > 0 Then
                Dim specName As String = WATER_SPECS_LIST(j)
                'Here, either value of water chemsitry spec is non-zero, or this particular spec is FE2. Because FE2 may have zero concentration and hence would be excluded from the case file completely, when run in runautomatic mode. This would lead to FE2 conc being set to default value as mentioned in corrosionmodeldata.txt
                If specName.Equals(WATER_SPEC_FE2) Or getParameter(specName).getDoubleValue <> 0 Then
                    dataToWrite += WATER_SPECS_LIST(j) + "," + WaterSpecs.getWaterSpecCharge(WATER_SPECS_LIST(j)).ToString + _
                        "," + DirectCast(getParameter(WATER_SPECS_LIST(j)), Parameter).getViewValue(Unit.MOL_PER_LITER, False, caseFileNumberFormat)

                    'write diffusioncoefficient 
                    dataToWrite += "," & WaterSpecs.getWaterSpecDiffCoef(WATER_SPECS_LIST(j)).ToString(caseFileNumberFormat)

                    'write stoichiometric coefficient
                    For i As Integer = 0 To mReactions.Count - 1
                        ' Columns follow the order of mReactions, the same order
                        ' generateDataStringForReactionRates uses for its lines.
                        dataToWrite += "," + mReactions(i).getColInStoichMx(WATER_SPECS_LIST(j)).ToString(caseFileNumberFormat)
                    Next
                    dataToWrite += vbCrLf
                End If
            End If
        Next
        Return dataToWrite

    End Function
    Private Function generateDataStringForReactionRates() As String
        Dim dataToWrite As String = NameList.CASE_FILE_COMMENTS_STARTER & "forward and backward reaction rate constants" & vbCrLf
        ' One line per reaction, taken from its own equation description.
        For i As Integer = 0 To mReactions.Count - 1
            dataToWrite += mReactions(i).generateEquationDesc & vbCrLf
        Next
        Return dataToWrite
    End Function
#End Region
#End Region

    Public Overrides Sub resetModel()
        MyBase.resetModel()
    End Sub

    Public Overrides Function validateSpecies() As Boolean
        'Validate number of Species in the composition model (7)
        If mSpecSize < Minimum_Num_Species Then
            'Not enough species are found
            Trace.WriteLine(Messages.ERR_LESS_SPECIES)
            Return False
        End If
        Dim retVal As Boolean = True
        'Validate if all required species for Composition model are identified
        For k As Integer = 0 To 6
            If getParameter(WATER_SPECS_LIST(k)).getDoubleValue = 0 Then
                retVal = retVal And False
                'log missing specie
                Trace.WriteLine(String.Format(Messages.ERR_SPECIE_MISSING, WATER_SPECS_LIST(k)), TraceEventType.Error.ToString)
            End If
        Next
        Return retVal
    End Function

    Public Overrides Sub identifyState()
        MyBase.identifyState()
    End Sub

    ''' <summary>
    ''' Builds a new model and sets only the corrosion case link: the given case, or this model's
    ''' own case when Nothing is passed.
    ''' </summary>
    Public Overrides Function newClone(ByRef corrCase As AbstractModel) As AbstractModel
        Dim compoCase As New CompositionModel
        If corrCase Is Nothing Then
            compoCase.setCorrosionCase(getCorrosionCase)
        Else
            compoCase.setCorrosionCase(corrCase)
        End If

        Return compoCase
    End Function

    Public Overrides Function getDescId() As String
        Return NameList.COMPOSITION_DESC
    End Function
End Class
