' Defines an abstract water-chemistry model that registers itself with its aggregate model,
' decides which composition parameters are inputs or outputs for each pH option, and computes
' temperature- and pressure-dependent equilibrium constants and the species concentrations that
' follow from them. Gas-content parameters are tied to total pressure, so updatePartialPressure
' can rescale them together. Subclasses fill mTempSpeciesConcentration; identifySpecies then turns
' it into a compact solver numbering held in mNameIndex and mSpecSize, and identifyReactions
' builds mReactions. The generate* methods read both of these shared structures to produce the
' diffusion, rate, stoichiometry, charge and concentration arrays, so those two calls must come
' first.
Imports System.Math
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.multicorp.chemistry
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace basemodel
<Serializable()> _
Public MustInherit Class ChemistryModel

    Inherits AbstractModel

    ''' <summary>
    ''' Has one slot per position in WATER_SPECS_LIST (20 slots, 0 to 19). After identifySpecies,
    ''' each slot holds the species' 1-based position in the solver arrays, or 0 when that species
    ''' is not solved.
    ''' </summary>
    Protected mNameIndex() As Integer = New Integer(19) {}
    ''' <summary>
    ''' Number of solved species, which is the largest value written into mNameIndex. It sets the
    ''' length of every compact array built by the generate* methods.
    ''' </summary>
    Protected mSpecSize As Integer = 0
    ''' <summary>
    ''' getIonicStrength returns its result without storing it here. This field changes only through
    ''' the IonicStrength property.
    ''' </summary>
    Protected mIonicStrength As Double

    ''' <summary>
    ''' Stays Nothing until identifyReactions runs. getNumberOfReactions and the rate and
    ''' stoichiometry builders read .Count, so calling them earlier raises a NullReferenceException.
    ''' </summary>
    Protected mReactions As List(Of Reaction)
    ''' <summary>
    ''' Indexed like WATER_SPECS_LIST and needs at least 20 entries. Nothing in this class allocates
    ''' or fills it, so a subclass must set it before identifySpecies or identifyReactions is
    ''' called.
    ''' </summary>
    Protected mTempSpeciesConcentration() As Double

    ''' <summary>
    ''' These three values and the flag below are only exposed through the read-only properties that
    ''' follow. No code in this class assigns them.
    ''' </summary>
    Protected mMFDensity As Double
    Protected mMFViscosity As Double
    Protected mMFSurfaceTension As Double
    Protected mUseMultiflashSolubility As Boolean


    Public ReadOnly Property mfDensity() As Double
        Get
            Return mMFDensity
        End Get
    End Property


    Public ReadOnly Property mfViscosity() As Double
        Get
            Return mMFViscosity
        End Get
    End Property


    Public ReadOnly Property mfSurfaceTension() As Double
        Get
            Return mMFSurfaceTension
        End Get
    End Property


    Public ReadOnly Property useMultiflash() As Boolean
        Get
            Return mUseMultiflashSolubility
        End Get
    End Property


    ''' <summary>
    ''' Parameterless construction sets up the base model without an aggregate, so it never
    ''' registers under the composition name.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Trace.WriteLine(Me.ToString())
    End Sub


    ''' <summary>
    ''' Forwards to the named constructor with an empty name.
    ''' </summary>
    Public Sub New(ByRef cc As AggregateModel)
        Me.New(cc, "")
    End Sub
    ''' <summary>
    ''' Registers this instance in the aggregate under MODEL_NAME_COMPOSITION, which is the key
    ''' other models use to find the chemistry. When cc is Nothing the instance stays unregistered.
    ''' </summary>
    Public Sub New(ByRef cc As AggregateModel, ByVal name As String)
        MyBase.New(cc, name)
        If Not cc Is Nothing Then
            cc.setModel(MODEL_NAME_COMPOSITION, Me)
        End If
    End Sub


    ''' <summary>
    ''' Each gas-content parameter names TOTAL_PRESSURE as its depending parameter.
    ''' updatePartialPressure rescales exactly the parameters carrying that link, so a gas left out
    ''' here keeps its value when the pressure changes.
    ''' </summary>
    Public Overrides Sub setupParamsDependency()
        getParameter(CO2_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(H2S_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(N2_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(H2O_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(HAC_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(CH4_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C2H6_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C3H8_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C4H10_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C5H12_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C6H14_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C7H16_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
        getParameter(C8H18_GAS_CONTENT).setDependingParam(TOTAL_PRESSURE)
    End Sub


    ''' <summary>
    ''' The first block always applies: both acetic-acid inputs, plus gas contents, the remaining
    ''' dissolved species, ionic strength and saturation levels as outputs. The Select then decides
    ''' which of pH, bicarbonate and alkalinity is given and which is computed. Any exception is
    ''' only traced, so the calls made before the failure stay applied.
    ''' </summary>
    Public Overloads Sub setInputsAndOutputs(ByVal phType As String, ByVal hasResult As Boolean)
        Try
            getParameter(WATER_SPEC_HAC).setAsInput()
            getParameter(WATER_SPEC_HAC_AC).setAsInput()
            getParameter(HAC_GAS_CONTENT).setAsOutput(hasResult)
            getParameter(H2O_GAS_CONTENT).setAsOutput(hasResult)
            getParameter(N2_GAS_CONTENT).setAsOutput(hasResult)
            getParameter(WATER_SPEC_CO2).setAsOutput(hasResult)
            getParameter(WATER_SPEC_H2CO3).setAsOutput(hasResult)
            getParameter(WATER_SPEC_CO3).setAsOutput(hasResult)
            getParameter(WATER_SPEC_H).setAsOutput(hasResult)
            getParameter(WATER_SPEC_OH).setAsOutput(hasResult)
            getParameter(WATER_SPEC_H2S).setAsOutput(hasResult)
            getParameter(WATER_SPEC_S2).setAsOutput(hasResult)
            getParameter(WATER_SPEC_AC).setAsOutput(hasResult)
            getParameter(WATER_SPEC_HS).setAsOutput(hasResult)
            getParameter(WATER_SPEC_H2S_HS_S).setAsOutput(hasResult)
            getParameter(WATER_SPEC_HAC).setAsOutput(hasResult)
            getParameter(IONIC_STRENGTH).setAsOutput(hasResult)
            getParameter(FECO3_SATURATION_LEVEL).setAsOutput(hasResult)
            getParameter(FES_SATURATION_LEVEL).setAsOutput(hasResult)
            getParameter(CACO3_SATURATION_LEVEL).setAsOutput(hasResult)
            getParameter(CASO4_SATURATION_LEVEL).setAsOutput(hasResult)

            ' A phType matching none of the four options leaves pH, bicarbonate, alkalinity and
            ' the metal and anion parameters as they were.
            Select Case phType
                ' With pH known, the cations and anions are entered while alkalinity and
                ' bicarbonate are derived.
                Case OPT_PH_KNOWN
                    getParameter(PH).setAsInput()
                    getParameter(WATER_SPEC_FE2).setAsInput()
                    getParameter(WATER_SPEC_NA).setAsInput()
                    getParameter(WATER_SPEC_CA2).setAsInput()
                    getParameter(WATER_SPEC_BA).setAsInput()
                    getParameter(WATER_SPEC_K).setAsInput()
                    getParameter(WATER_SPEC_Mg).setAsInput()
                    getParameter(WATER_SPEC_SR).setAsInput()
                    getParameter(WATER_SPEC_Cl).setAsInput()
                    getParameter(WATER_SPEC_SO4).setAsInput()
                    getParameter(ALKALINITY).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_HCO3).setAsOutput(hasResult)

                ' With bicarbonate known, pH joins alkalinity as a derived value.
                Case OPT_BICARB_KNOWN
                    getParameter(WATER_SPEC_HCO3).setAsInput()
                    getParameter(WATER_SPEC_FE2).setAsInput()
                    getParameter(WATER_SPEC_NA).setAsInput()
                    getParameter(WATER_SPEC_CA2).setAsInput()
                    getParameter(WATER_SPEC_BA).setAsInput()
                    getParameter(WATER_SPEC_K).setAsInput()
                    getParameter(WATER_SPEC_Mg).setAsInput()
                    getParameter(WATER_SPEC_SR).setAsInput()
                    getParameter(WATER_SPEC_Cl).setAsInput()
                    getParameter(WATER_SPEC_SO4).setAsInput()
                    getParameter(ALKALINITY).setAsOutput(hasResult)
                    getParameter(PH).setAsOutput(hasResult)

                ' In pure water nothing but the first block is entered, so every ion, alkalinity
                ' and pH become outputs.
                Case OPT_PH_PURE_WATER
                    getParameter(WATER_SPEC_HCO3).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_FE2).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_NA).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_CA2).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_BA).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_K).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_Mg).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_SR).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_Cl).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_SO4).setAsOutput(hasResult)
                    getParameter(ALKALINITY).setAsOutput(hasResult)
                    getParameter(PH).setAsOutput(hasResult)

                ' With alkalinity entered, bicarbonate and pH are the derived quantities.
                Case OPT_ALKALINITY_KNOWN
                    getParameter(WATER_SPEC_HCO3).setAsOutput(hasResult)
                    getParameter(WATER_SPEC_FE2).setAsInput()
                    getParameter(WATER_SPEC_NA).setAsInput()
                    getParameter(WATER_SPEC_CA2).setAsInput()
                    getParameter(WATER_SPEC_BA).setAsInput()
                    getParameter(WATER_SPEC_K).setAsInput()
                    getParameter(WATER_SPEC_Mg).setAsInput()
                    getParameter(WATER_SPEC_SR).setAsInput()
                    getParameter(WATER_SPEC_Cl).setAsInput()
                    getParameter(WATER_SPEC_SO4).setAsInput()
                    getParameter(ALKALINITY).setAsInput()
                    getParameter(PH).setAsOutput(hasResult)

            End Select
        Catch ex As Exception
            Trace.WriteLine("Failed to set input and output fields for composition model because of " & vbNewLine & ex.Message, TraceEventType.Error.ToString())
        End Try
    End Sub

    Public Overrides Sub setInputsAndOutputs()

        ' The same PH_TYPE parameter is read here as a string, but getIonicStrength reads it as an
        ' integer index into PH_TYPE_OPTIONS. hasResult is False on this path.
        Dim phType As String = getParameter(PH_TYPE).getStringValue()
        setInputsAndOutputs(phType, False)
    End Sub


    Public Overrides Sub listenToPrerequisiteModels()
        ' The corrosion case is the only model this one waits on.
        MyBase.listenToModel(mCorrosionCase)
    End Sub


    Public Overrides Function arePreprocsDone() As Boolean
        ' Preprocessing counts as finished exactly when the corrosion case reports done.
        Return mCorrosionCase.IsDone
    End Function


    Public Overrides Function areSubProcsDone() As Boolean
        Return mIsCalculationDone
    End Function


    Protected Overrides Sub notifyDependent()
        ' After this model changes, the flow model is asked to re-identify its state. If no flow
        ' model is registered, the step is skipped.
        Dim flowModel As AbstractModel = mCorrosionCase.getModel(MODEL_NAME_FLOW_MODEL)
        If Not flowModel Is Nothing Then
            flowModel.identifyState()
        End If
    End Sub


    Public Overrides Function getModelType() As String
        Return MODEL_TYPE_CHEMISTRY_MODEL
    End Function


    Public Property IonicStrength() As Double
        Get
            Return mIonicStrength
        End Get
        Set(ByVal Value As Double)
            mIonicStrength = Value
        End Set
    End Property


#Region "Partial pressure values of gases"


    Public Overridable Sub assignH2OGasContent()
        ' Stores the vapour pressure computed from the case temperature into H2O_GAS_CONTENT. The
        ' True flag is passed as in the other setValue calls here.
        Me.getParameter(H2O_GAS_CONTENT).setValue(Me.getH2OGasContent(), True)
    End Sub


    ''' <summary>
    ''' Uses the case temperature in kelvin. Worked example at 298.15 K: the exponent is 73.649 −
    ''' 24.344 − 41.614 + 0.370 ≈ 8.061, exp gives about 3169, and dividing by 100000 returns about
    ''' 0.0317. Callers add this result to CO2 pressures read in bar.
    ''' </summary>
    Protected Overridable Function getH2OGasContent() As Double

        '* Water vapor partial pressure model suggested by  Tsonopoulos 2001 (AIChE journal). Valid upto 100c
        Dim intTemp As Double = mCorrosionCase.getParameter(TEMPERATURE).getModelValue(Unit.KELVIN)
        Return Exp(73.649 - 7258.2 / intTemp - 7.3037 * Log(intTemp) + 4.1653 * (10 ^ (-6)) * intTemp ^ 2) / 100000

    End Function

#End Region


#Region "Conversion between concentration in PPM and M/L"


    ''' <summary>
    ''' mol/L = ppm / (1000 × molecular weight). For example, 100 ppm of a species weighing 40 gives
    ''' 100 / 40000 = 0.0025. A species missing from WaterSpecs depends on what molecular_weight
    ''' returns.
    ''' </summary>
    Protected Function getSpeciesConcentrationinMOLperL(ByVal speciesName As String, ByVal valueinPPM As Double) As Double
        Dim molar_W As Double = WaterSpecs.molecular_weight(speciesName)
        Return valueinPPM / (1000 * molar_W)
    End Function

    ''' <summary>
    ''' Exact inverse of the conversion above. 0.0025 mol/L at weight 40 returns 100 ppm.
    ''' </summary>
    Protected Function getSpeciesConcentrationinPPM(ByVal speciesName As String, ByVal valueInM As Double) As Double
        Dim molar_W As Double = WaterSpecs.molecular_weight(speciesName)
        Return valueInM * (1000 * molar_W)
    End Function

#End Region


#Region "Updating the partial pressures"


    ''' <summary>
    ''' Multiplies every parameter whose depending name is TOTAL_PRESSURE by newPressure /
    ''' oldPressure. For example, 0.5 at an old pressure of 10 and a new pressure of 20 becomes 1.0.
    ''' An oldPressure of zero makes the Double ratio Infinity or NaN. Entries that are not
    ''' Parameter objects are skipped.
    ''' </summary>
    Public Sub updatePartialPressure(ByVal oldPressure As Double, ByVal newPressure As Double)
        Dim params As ArrayList = getAllParameters()
        For Each obj As Object In params
            If TypeOf obj Is Parameter Then
                Dim param As Parameter = CType(obj, Parameter)
                If param.getDependingParamName.Equals(TOTAL_PRESSURE) Then
                    param.setValue(param.getDoubleValue() * newPressure / oldPressure, True)
                End If
            End If
        Next
    End Sub

#End Region


    ''' <summary>
    ''' specsCon must follow WATER_SPECS_LIST order and cover its full length. The sum is 0.5·Σ
    ''' z²·c; for example, 0.1 M Na+ and 0.1 M Cl− give 0.5 × (0.1 + 0.1) = 0.1.
    ''' </summary>
    Protected Function getIonicStrength(ByVal specsCon As Double()) As Double
        Dim IonicStrength As Double = 0
        Dim i As Integer
        Dim charge, conc As Double
        For i = 0 To WATER_SPECS_LIST.Length - 1
            charge = CType(WaterSpecs.Water_Species_Table(NameList.WATER_SPECS_LIST(i)), WaterSpeciesElement).Charge
            conc = specsCon(i)

            IonicStrength += 0.5 * (Abs(charge) ^ 2 * conc)
        Next
        '-------------------------------
        'adding the Alkalinity accounts for OH- and H+ cancellation
        '-------------------------------
        Dim isPure As Boolean = (PH_TYPE_OPTIONS(getParameter(PH_TYPE).getIntegerValue) = OPT_PH_PURE_WATER)
        ' Only the pure-water option adds half the absolute alkalinity on top of the species sum.
        If (isPure) Then
            IonicStrength = IonicStrength + 0.5 * Math.Abs(Me.getParameter(ALKALINITY).getDoubleValue)
        End If
        Return IonicStrength
    End Function


#Region "Dissociation constants of 'Kc' for water species"
    ''' <summary>
    ''' Computes log10 Kw as a polynomial in 1/T plus a density term. At 298.15 K and a density of
    ''' 1000: −4.098 − 10.884 + 2.516 − 1.503 ≈ −13.97, so the result is about 1.07e-14.
    ''' </summary>
    Public Function getK_water() As Double

        Dim Temp As Double = mCorrosionCase.getParameter(TEMPERATURE).getModelValue(Unit.KELVIN)
        Dim lo_const As Double
        Dim li_const As Double
        Dim l2_const As Double
        Dim l3_const As Double
        Dim l4_const As Double
        Dim O_const As Double
        Dim O2_const As Double
        Dim log_K0_water As Double

        ' page 35 in the Modeling CO2 and H2S corrosion appendix
        lo_const = -4.098
        li_const = -3245.2
        l2_const = 223620
        l3_const = -39840000
        l4_const = 13.957
        O_const = -1262.3
        O2_const = 856410
        ' The density comes from the corrosion case. It must be positive, because Log10 of zero or
        ' a negative number gives −Infinity or NaN.
        Dim rho As Double = mCorrosionCase.getParameter(WATER_DENSITY).getDoubleValue

        ' Log10 is the base-10 log. At a density of 1000 the density term vanishes because Log10(1) =
        ' 0.
        log_K0_water = lo_const + li_const / Temp + l2_const / Temp ^ 2 + l3_const / Temp ^ 3 + (l4_const + O_const / Temp + O2_const / (Temp ^ 2)) * Log10(rho / 1000)

        Return 10 ^ log_K0_water
    End Function


    ''' <summary>
    ''' Returns the exponential of a natural-log fit in temperature, with linear and quadratic terms
    ''' in an effective pressure. Subclasses may override it. get_specs_HCO3 and get_specs_H both
    ''' use it.
    ''' </summary>
    Public Overridable Function getK_CO2_ca() As Double

        Dim l0_const As Double
        Dim l1_const As Double
        Dim l2_const As Double
        Dim l3_const As Double
        Dim l4_const As Double
        Dim l5_const As Double
        Dim l6_const As Double
        Dim l7_const As Double
        Dim l8_const As Double
        Dim l9_const As Double
        Dim l10_const As Double

        'paper: history match: 19

        l0_const = 233.5159304
        l1_const = 0
        l2_const = -11974.38348
        l3_const = 0
        l4_const = -36.50633536
        l5_const = -45.08004597
        l6_const = 2131.318848
        l7_const = 6.714256299
        l8_const = 0.008393915212
        l9_const = -0.4015441404
        l10_const = -0.00124018735



        '*********************************
        'End of CO2 consctants
        '*********************************


        Dim Temp As Double = mCorrosionCase.getParameter(TEMPERATURE).getModelValue(Unit.KELVIN)

        ' The CO2 content is taken from the corrosion case and converted to bar. getK_CO2_bi reads
        ' this model's own parameter without conversion.
        Dim CO2_conc As Double = mCorrosionCase.getParameter(CO2_GAS_CONTENT).getModelValue(Unit.BAR)

        Dim H2O_conc As Double = getH2OGasContent()

        Dim Lambda_H2O_concentration As Double
        ' Below 373.15 K the reference is 1, so the pressure term becomes P_CO2 + P_H2O − 1. From
        ' 373.15 K up it equals the vapour pressure, so the term reduces to P_CO2 alone.
        If Temp < 373.15 Then
            Lambda_H2O_concentration = 1
        Else
            Lambda_H2O_concentration = H2O_conc
        End If

        Dim K_calue_log As Double = l0_const + l1_const * Temp + l2_const / Temp + l3_const / Temp ^ 2 + l4_const * Log(Temp) + _
                                        (l5_const / Temp + l6_const / Temp ^ 2 + l7_const / Temp * Log(Temp)) * (CO2_conc + H2O_conc - Lambda_H2O_concentration) + _
                                        (l8_const / Temp + l9_const / Temp ^ 2 + l10_const / Temp * Log(Temp)) * (CO2_conc + H2O_conc - Lambda_H2O_concentration) ^ 2

        ' 0.00258 is the same number getK_CO2_hy returns, so this result is the fitted constant
        ' divided by the hydration constant.
        Return Exp(K_calue_log) / 0.00258

    End Function


    ''' <summary>
    ''' Builds the CO2 solubility constant from two fitted log terms and a gas fraction. One of
    ''' three coefficient sets is chosen by temperature and total gas pressure, and the result is
    ''' expressed per unit CO2 pressure.
    ''' </summary>
    Protected Function getK_CO2_sol() As Double
        '*****************************************************************
        '  PAPER:
        '            Model development for water chemistry of CO2 corrosion
        '*****************************************************************
        Dim temp As Double
        Dim gasPre_CO2 As Double '- partial pressure of carbon dioxide
        Dim gasPre_H2O As Double '- partial pressure of water vapor


        temp = mCorrosionCase.getParameter(TEMPERATURE).getModelValue(Unit.KELVIN)
        gasPre_CO2 = mCorrosionCase.getParameter(CO2_GAS_CONTENT).getModelValue(Unit.BAR)

        gasPre_H2O = getH2OGasContent()
        Dim phi As Double

        ' The H2O terms cancel in the numerator, so phi is P_CO2 / (P_CO2 + P_H2O). For 1 bar of
        ' CO2 with 0.0317 of vapour, phi ≈ 0.969.
        phi = (gasPre_CO2 + gasPre_H2O - gasPre_H2O) / (gasPre_CO2 + gasPre_H2O)

        Dim sat_P_CO2 As Double
        '-------------------------------------------------------------
        'Vapor pressure of CO2 in bar * 100, not 100000
        '-------------------------------------------------------------
        Dim lN10_P_CO2 As Double = 7.8101 - 987.44 / (290.9 + temp - 273.15)
        sat_P_CO2 = 10 ^ lN10_P_CO2 * 101.325 / 760 / 100


        Dim B_CO2_Log10 As Double
        Dim C_CO2_Log10 As Double

        '---------------------------------------------------------
        '  Equations for calculating B and C CO2_log10
        '  Constants are taken from Table 2 of the paper
        '---------------------------------------------------------


        Dim A() As Double = {1, 0.0047586835, -0.0000033569963, 0, _
                                -1.3179396, -0.0000038389101, 0, _
                                0.0022815104, 0, 0, _
                                0, 0, 0, 0, 0}

        Dim B() As Double = {-0.71734882, 0.00015985379, -0.00000049286471, 0, _
                                  0, -0.00000027855285, 0.0000000011877015, 0, _
                                  0, 0, 0, -96.539512, _
                                  0.44774938, 101.81078, 0.0000053783879}

        Dim C() As Double = {5.0383896, -0.0044257744, 0, 1.9572733 _
                            , 0, 0.0000024223436, 0, _
                            -0.00093796135, -1.502603, 0.003027224, -31.377342, -12.847063 _
                            , 0, 0, -0.000015056648}


        '---------------------------------------------------------
        '  Parameters are chosen from Table 2 of the paper
        '---------------------------------------------------------
        Dim ThirdPara() As Double
        ' gasCon is the total of CO2 and vapour pressure. It decides the coefficient set and also
        ' feeds every pressure term of the fit below.
        Dim gasCon As Double = gasPre_CO2 + gasPre_H2O
        Dim Tempcrit1 As Double

        ' A is the default. The Ifs that follow are independent, so the last matching band wins.
        ' Values exactly on a boundary (for example temp = 305 or gasCon = 1000) match none of the
        ' strict inequalities and keep A.
        ThirdPara = A
        ' The band edge rises by 1.25 per kelvin above 305 K. At 320 K it is 75 + 15 × 1.25 =
        ' 93.75, so a gasCon of 100 at 320 K lands in the 305–340 band and selects B.
        Tempcrit1 = 75 + (temp - 305) * 1.25
        'Condition number 1 and number 5 in paper
        If (temp > 273 AndAlso temp < 305 AndAlso gasCon < sat_P_CO2) Then
            ThirdPara = A
        End If

        'Condition number 2 in paper
        If (temp > 305 AndAlso temp < 405 AndAlso gasCon < Tempcrit1) Then
            ThirdPara = A
        End If

        'Condition number 2 in paper
        If (temp > 405 AndAlso gasCon < 200) Then
            ThirdPara = A
        End If

        'Condition number 3 in paper
        If (temp > 273 AndAlso temp < 305 AndAlso gasCon > sat_P_CO2 AndAlso gasCon < 1000) Then
            ThirdPara = B
        End If

        'Condition number 4 in paper
        If (temp > 305 AndAlso temp < 340 AndAlso gasCon > Tempcrit1 AndAlso gasCon < 1000) Then
            ThirdPara = B
        End If

        'Condition number 4 in paper
        If (temp > 340 AndAlso temp < 405 AndAlso gasCon > Tempcrit1 AndAlso gasCon < 1000) Then
            ThirdPara = C
        End If


        If (temp > 405 AndAlso temp < 435 AndAlso gasCon > 200 AndAlso gasCon < 1000) Then
            ThirdPara = C
        End If

        ' Every set has 15 coefficients in the same positions. Log(gas sum) requires a positive
        ' CO2 plus vapour pressure.
        C_CO2_Log10 = ThirdPara(0) + (ThirdPara(1) + _
             ThirdPara(2) * temp + ThirdPara(3) / temp + ThirdPara(4) / _
                                       (temp - 150)) * (gasPre_CO2 + gasPre_H2O) + (ThirdPara(5) + _
        ThirdPara(6) * temp + ThirdPara(7) / temp) * (gasPre_CO2 + gasPre_H2O) ^ 2 + (ThirdPara(8) + _
             ThirdPara(9) * temp + ThirdPara(10) / temp) * Log(gasPre_CO2 + gasPre_H2O) + (ThirdPara(11) + _
            ThirdPara(12) * temp) / (gasPre_CO2 + gasPre_H2O) + ThirdPara(13) / temp + ThirdPara(14) * temp ^ 2

        ' Uses fixed coefficients that do not depend on the selected set. The (630 − temp) terms
        ' become singular at 630 K.
        B_CO2_Log10 = 28.9447706 - 0.0354581768 * temp - 4770.67077 / temp + _
                                    0.0000102782768 * temp ^ 2 + 33.8126098 / (630 - temp) + 0.0090403714 * (gasPre_CO2 + gasPre_H2O) + _
                                    ((-0.00114934031) * (gasPre_CO2 + gasPre_H2O) * Log(temp)) + (-0.307405726) * (gasPre_CO2 + gasPre_H2O) / _
                                              temp + (-0.0907301486) * (gasPre_CO2 + gasPre_H2O) / (630 - temp) + (0.000932713393 * (gasPre_CO2 + gasPre_H2O) ^ 2 / (630 - temp) ^ 2)

        Dim Val As Double
        ' exp(Log(x) − B) equals phi × C × P × e^(−B). The product must be positive, otherwise Log
        ' yields NaN and the constant follows.
        Val = Math.Exp(Log(phi * C_CO2_Log10 * (gasPre_CO2 + gasPre_H2O)) - B_CO2_Log10)

        Dim K0 As Double

        ' Dividing by density/1000 and by P_CO2 gives a constant per unit CO2 pressure. At zero
        ' CO2 pressure, phi is already 0/0 and this division is by zero, so the result is NaN.
        K0 = Val / (mCorrosionCase.getParameter(WATER_DENSITY).getDoubleValue / 1000) / gasPre_CO2

        Dim kc As Double
        kc = K0
        Return K0

    End Function


    Protected Function getK_CO2_hy() As Double
        ' A fixed hydration constant with no temperature dependence. getK_CO2_ca divides by the
        ' same number.
        Return 0.0025800000000000003

    End Function


    ''' <summary>
    ''' Same functional form and the same 373.15 K switch as getK_CO2_ca, but with its own constants
    ''' and no final divisor. get_specs_CO3 uses it.
    ''' </summary>
    Public Function getK_CO2_bi() As Double

        '*****************************************************************
        '  PAPER:
        '            Model development for water chemistry of CO2 corrosion
        '*****************************************************************
        Dim temp As Double
        Dim gasPre_CO2 As Double '- partial pressure of carbon dioxide 
        Dim gasPre_H2O As Double '- partial pressure of water vapor

        temp = mCorrosionCase.getParameter(TEMPERATURE).getModelValue(Unit.KELVIN)
        ' This model's own CO2 parameter is used raw, unlike the unit-converted case parameter
        ' read in getK_CO2_ca.
        gasPre_CO2 = Me.getParameter(CO2_GAS_CONTENT).getDoubleValue()

        gasPre_H2O = getH2OGasContent()

        Dim l0_const As Double
        Dim l1_const As Double
        Dim l2_const As Double
        Dim l3_const As Double
        Dim l4_const As Double
        Dim l5_const As Double
        Dim l6_const As Double
        Dim l7_const As Double
        Dim l8_const As Double
        Dim l9_const As Double
        Dim l10_const As Double

        '    Paper: New with improved NIST values regression with custom scaling newer version

        l0_const = -151.1815202
        l1_const = -0.088695577
        l2_const = -1362.259146
        l3_const = 0
        l4_const = 27.79798156
        l5_const = -29.51448102
        l6_const = 1389.015354
        l7_const = 4.419625804
        l8_const = 0.003219993525
        l9_const = -0.1644471261
        l10_const = -0.0004736672395

        '*********************************
        'End of CO2 constants
        '*********************************

        Dim Lambda_gas_temperature As Double
        If temp < 373.15 Then
            Lambda_gas_temperature = 1
        Else
            Lambda_gas_temperature = gasPre_H2O
        End If

        Dim logK_24 As Double = l0_const + l1_const * temp + l2_const / temp + l3_const / temp ^ 2 + l4_const * Log(temp) + _
                                        (l5_const / temp + l6_const / temp ^ 2 + l7_const / temp * Log(temp)) * (gasPre_CO2 + gasPre_H2O - Lambda_gas_temperature) + _
                                        (l8_const / temp + l9_const / temp ^ 2 + l10_const / temp * Log(temp)) * (gasPre_CO2 + gasPre_H2O - Lambda_gas_temperature) ^ 2

        Return Exp(logK_24)

    End Function


    Protected Function getK_H2S_sol() As Double
        Dim temp As Double
        ' The raw temperature value goes straight into the cubic, with no conversion. The next two
        ' H2S constants and both acetic-acid constants add 273.15 to the same raw value.
        temp = mCorrosionCase.getParameter(TEMPERATURE).getDoubleValue()
        Return 10 ^ (-0.71742672 - 0.012145427 * temp + 0.000056659982 * temp ^ 2 - 0.000000081902716 * temp ^ 3)
    End Function

    Protected Function getK_H2S_hs() As Double
        Dim temp, Temp_K As Double
        temp = mCorrosionCase.getParameter(TEMPERATURE).getDoubleValue
        Temp_K = temp + 273.15
        ' log10 of the constant is quadratic in the temperature after adding 273.15.
        Return 10 ^ (-15.345 + 0.045676 * Temp_K - 0.000059666 * Temp_K ^ 2)
    End Function

    Protected Function getK_H2S_hsa() As Double
        Dim temp, Temp_K As Double
        temp = mCorrosionCase.getParameter(TEMPERATURE).getDoubleValue
        Temp_K = temp + 273.15
        Return 10 ^ (-23.93 + 0.030446 * Temp_K - 0.000024831 * Temp_K ^ 2)
    End Function

    Protected Function getK_HAc_sol() As Double

        Dim temp, Temp_K As Double

        temp = mCorrosionCase.getParameter(TEMPERATURE).getDoubleValue
        Temp_K = temp + 273.15
        ' The constant is 4046 × 10^(2716.3 / T − 9.1105), and it falls as the temperature rises.
        ' getHAcPartialPressure divides by it to go back from concentration to pressure.
        Return 4046 * 10 ^ (2716.3 / Temp_K - 9.1105)

    End Function


    Protected Function getK_HAc_ha() As Double

        Dim temp, Temp_K As Double

        temp = mCorrosionCase.getParameter(TEMPERATURE).getDoubleValue
        Temp_K = temp + 273.15
        Return 10 ^ (-6.66104 + 0.0134916 * Temp_K - 0.0000237856 * Temp_K ^ 2)

    End Function

#End Region


#Region "The calculations of species concentration in water "

    ''' <summary>
    ''' Water equilibrium gives [OH−] = Kw / [H+]. A zero [H+] produces Infinity.
    ''' </summary>
    Protected Function get_specs_OH(ByVal specs_con_H As Double) As Double
        Dim specs_con_OH As Double
        specs_con_OH = Me.getK_water() / specs_con_H
        Return specs_con_OH
    End Function

    ''' <summary>
    ''' Dissolved CO2 = solubility constant × this model's CO2 gas content. Because getK_CO2_sol
    ''' divides by a CO2 pressure, this multiplication puts the pressure back in.
    ''' </summary>
    Protected Overridable Function get_specs_CO2l() As Double
        Dim K_specs_CO2l, specs_con_CO2l, P_CO2 As Double
        P_CO2 = Me.getParameter(CO2_GAS_CONTENT).getDoubleValue()
        K_specs_CO2l = Me.getK_CO2_sol()
        specs_con_CO2l = K_specs_CO2l * P_CO2
        Return specs_con_CO2l
    End Function


    ''' <summary>
    ''' H2CO3 is the dissolved CO2 scaled by the fixed hydration constant.
    ''' </summary>
    Protected Function get_specs_H2CO3(ByVal specs_con_CO2 As Double) As Double
        Dim K_specs_H2CO3, specs_con_H2CO3 As Double
        K_specs_H2CO3 = Me.getK_CO2_hy()
        specs_con_H2CO3 = K_specs_H2CO3 * specs_con_CO2
        Return specs_con_H2CO3
    End Function


    ''' <summary>
    ''' [HCO3−] = K × [H2CO3] / [H+]. get_specs_H is the same relation solved for [H+], so the two
    ''' are exact inverses for a given K.
    ''' </summary>
    Protected Function get_specs_HCO3(ByVal specs_con_H2CO3 As Double, ByVal specs_con_H As Double) As Double
        Dim K_specs_HCO3, specs_con_HCO3 As Double
        K_specs_HCO3 = Me.getK_CO2_ca()
        specs_con_HCO3 = K_specs_HCO3 * specs_con_H2CO3 / specs_con_H
        Return specs_con_HCO3
    End Function


    ''' <summary>
    ''' Used when bicarbonate is known and pH must be derived: [H+] = K × [H2CO3] / [HCO3−].
    ''' </summary>
    Protected Function get_specs_H(ByVal specs_con_H2CO3 As Double, ByVal specs_con_HCO3 As Double) As Double
        Dim K_specs_H, specs_con_H As Double
        K_specs_H = Me.getK_CO2_ca()
        specs_con_H = K_specs_H * specs_con_H2CO3 / specs_con_HCO3
        Return specs_con_H
    End Function


    Protected Function get_pH(ByVal specs_con_H As Double) As Double
        ' 0.4343 turns ln into log10, giving pH = −log10[H+]. For [H+] = 1e-4, ln = −9.2103 and
        ' the result is 4.000.
        Return -0.4343 * Log(specs_con_H)

    End Function


    ''' <summary>
    ''' [CO3²−] = K_bi × [HCO3−] / [H+].
    ''' </summary>
    Protected Function get_specs_CO3(ByVal specs_con_HCO3 As Double, ByVal specs_con_H As Double) As Double
        Dim K_specs_CO3, specs_con_CO3 As Double
        K_specs_CO3 = Me.getK_CO2_bi()
        specs_con_CO3 = K_specs_CO3 * specs_con_HCO3 / specs_con_H
        Return specs_con_CO3
    End Function


    ''' <summary>
    ''' Dissolved H2S is the H2S gas content times its temperature-only solubility constant.
    ''' </summary>
    Protected Overridable Function get_specs_H2Sl() As Double
        Dim K_specs_H2Sl, specs_con_H2Sl, P_H2S As Double
        P_H2S = Me.getParameter(H2S_GAS_CONTENT).getDoubleValue()
        K_specs_H2Sl = Me.getK_H2S_sol()
        specs_con_H2Sl = K_specs_H2Sl * P_H2S
        Return specs_con_H2Sl
    End Function

    ''' <summary>
    ''' [HS−] = K_hs × [H2S] / [H+].
    ''' </summary>
    Protected Function get_specs_HS(ByVal specs_con_H2S As Double, ByVal specs_con_H As Double) As Double
        Dim K_specs_HS, specs_con_HS As Double
        K_specs_HS = Me.getK_H2S_hs()
        specs_con_HS = K_specs_HS * specs_con_H2S / specs_con_H
        Return specs_con_HS
    End Function


    ''' <summary>
    ''' [S²−] = K_hsa × [HS−] / [H+]. The function has no declared return type, so callers receive
    ''' the value typed as Object.
    ''' </summary>
    Protected Function get_specs_S(ByVal specs_con_HS As Double, ByVal specs_con_H As Double)
        Dim K_specs_S, specs_con_S As Double
        K_specs_S = Me.getK_H2S_hsa()
        specs_con_S = K_specs_S * specs_con_HS / specs_con_H
        Return specs_con_S
    End Function


    ''' <summary>
    ''' Dissolved HAc is proportional to HAc pressure. getHAcPartialPressure reverses the step with
    ''' the same constant.
    ''' </summary>
    Protected Function get_specs_HAcl(ByVal HAcPressure As Double) As Double
        Dim K_specs_HAcl = Me.getK_HAc_sol()
        Dim specs_con_HAcl = K_specs_HAcl * HAcPressure
        Return specs_con_HAcl
    End Function


    Protected Function getHAcPartialPressure(ByVal specs_con_HAC As Double) As Double
        Dim K_specs_HAcl = Me.getK_HAc_sol
        Return specs_con_HAC / K_specs_HAcl
    End Function


    ''' <summary>
    ''' Undissociated HAc = [Ac−] × [H+] / Ka. It is the inverse of get_specs_Ac.
    ''' </summary>
    Protected Function get_specs_HAcl_Ac(ByVal specs_con_AC As Double, ByVal specs_con_H As Double)
        Dim K_specs_HAc_ha, specs_con_HAcl_Ac As Double
        K_specs_HAc_ha = Me.getK_HAc_ha()
        specs_con_HAcl_Ac = specs_con_AC * specs_con_H / K_specs_HAc_ha
        Return specs_con_HAcl_Ac
    End Function


    Protected Function get_specs_Ac(ByVal specs_con_HAC As Double, ByVal specs_con_H As Double) As Double
        Dim K_specs_HAc_ha = Me.getK_HAc_ha
        Return K_specs_HAc_ha * specs_con_HAC / specs_con_H
    End Function


    ''' <summary>
    ''' Splits a total of HAc plus Ac− into the acetate part: total / (1 + [H+]/Ka). When [H+]
    ''' equals Ka, exactly half of the total is returned.
    ''' </summary>
    Protected Function get_specs_Ac_HAcl_HAcPressure(ByVal specs_con_HAC_AC As Double, ByVal specs_con_H As Double)
        Dim K_specs_HAc_ha = Me.getK_HAc_ha
        Dim specs_con_Ac_HAcl_HAcPressure = specs_con_HAC_AC / (1 + specs_con_H / K_specs_HAc_ha)

        Return specs_con_Ac_HAcl_HAcPressure
    End Function


    ''' <summary>
    ''' Estimates the HAc+Ac concentration at the top of the line. It gathers the bulk and interface
    ''' temperatures, pressures, pipe diameter, gas velocity and condensation rate from the
    ''' condensation and flow models, then builds gas-mixture properties, a heat-transfer
    ''' coefficient and a mass-transfer coefficient from them. Any failure, including a missing
    ''' model, is caught and the bulk HAc value is returned unchanged.
    ''' </summary>
    Protected Function get_Top_HAcAc_Concentration()


        Try

            Dim specs_con_HAC As Double = Me.getParameter(NameList.WATER_SPEC_HAC).getDoubleValue

            Dim t As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN, False)
            ' The interface temperature is stored in Celsius in the condensation model and is
            ' converted to kelvin here.
            Dim intTwrTK As Double = Unit.KELVIN.convertFrom(mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION).getParameter(NameList.INTERFACE_TEMPERATURE).getDoubleValue, Unit.CELSIUS, False)
            Dim p As Double = mCorrosionCase.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue
            Dim Pco2 As Double = Me.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue
            Dim D As Double = mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL).getParameter(NameList.SECTION_DIAMETER).getDoubleValue
            Dim U_sup As Double = mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL).getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue
            Dim Rcond As Double = mCorrosionCase.getModel(NameList.MODEL_NAME_CONDENSATION).getParameter(NameList.CONDENSATION_RATE).getDoubleValue

            'Henry constants of acetic acid in the bulk and at the interface
            Dim H_HAc_bulk As Double = 4100 * Exp(6300 * (1 / t - 0.003355704697986577)) / 1.01325
            Dim H_HAc_if As Double = 4100 * Exp(6300 * (1 / intTwrTK - 0.003355704697986577)) / 1.01325
            ' Gas-phase HAc pressure is backed out of the bulk ppm concentration through the bulk
            ' Henry constant.
            Dim P_HAc As Double = specs_con_HAC / 6000 / H_HAc_bulk
            Dim Tav As Double = (intTwrTK + t) / 2

            'saturation pressure of water (Pa) in the bulk and at the interface
            Dim Pw_bulk As Double = Exp(23.35013 - 3916.01 / (t - 42))
            ' The same correlation is evaluated at the interface. At 298 K the exponent is 23.350
            ' − 15.297 ≈ 8.053, which gives about 3143 Pa.
            Dim Pw_if As Double = Exp(23.35013 - 3916.01 / (intTwrTK - 42))
            'non-condensable gas partial pressure
            Dim Pvg As Double = p - Pco2 - Pw_bulk

            'mole fractions in the gas phase
            Dim y_CO2 As Double = Pco2 / p
            ' The Pa vapour pressure is divided by 100000 before dividing by p, while CO2 is
            ' divided by p directly, so p and Pco2 are treated in bar.
            Dim y_H2O As Double = Pw_bulk / 100000 / p
            ' Whatever is neither CO2 nor water is counted as methane.
            Dim y_CH4 As Double = 1 - y_CO2 - y_H2O

            'molar masses in kg/mol
            Dim M_CH4 As Double = 0.016
            Dim M_HAc As Double = 0.06
            Dim M_CO2 As Double = 0.044
            Dim M_H2O As Double = 0.018
            Dim M_mix As Double = M_CH4 * y_CH4 + M_CO2 * y_CO2 + M_H2O * y_H2O

            'gas densities in the bulk, at average temperature and at the interface
            Dim rho_bulk As Double = M_mix * p * 100000 / 8.3145 / t
            Dim rho_av As Double = M_mix * p * 100000 / 8.3145 / Tav
            Dim rho_if As Double = M_mix * p * 100000 / 8.3145 / intTwrTK

            'density of the condensed water
            Dim rho_water As Double = 0.00002 * (intTwrTK - 273.15) * (intTwrTK - 273.15) * (intTwrTK - 273.15) - 0.006 * (intTwrTK - 273.15) * (intTwrTK - 273.15) + 0.0209 * (intTwrTK - 273.15) + 1000.1

            'mass fractions of water vapor
            Dim w_H2O_bulk As Double = Pw_bulk * M_H2O / 8.3145 / t / rho_bulk
            Dim w_H2O_if As Double = Pw_if * M_H2O / 8.3145 / intTwrTK / rho_if

            'heat capacities of the gas components and mixture
            Dim Cp_CH4 As Double = (33300 + 79930 * (2086.9 / Tav / ((Exp(2086.9 / Tav) - Exp(-2086.9 / Tav)) / 2)) ^ 2 + 41600 * (991.96 / Tav / ((Exp(991.96 / Tav) + Exp(-991.96 / Tav)) / 2)) ^ 2) / (M_CH4 * 1000)
            ' The molar fits are divided by molar mass in kg/mol and multiplied by 4.18, giving
            ' per-kilogram values. The mixture uses mole-fraction weighting.
            Dim Cp_CO2 As Double = (10.34 + 0.00274 * Tav - 195500 / Tav / Tav) / M_CO2 * 4.18
            Dim Cp_H2O As Double = (8.22 + 0.00015 * Tav + 0.00000134 * Tav * Tav) / M_H2O * 4.18
            Dim Cp_mix As Double = Cp_CH4 * y_CH4 + Cp_CO2 * y_CO2 + Cp_H2O * y_H2O

            'critical temperatures and pressures
            Dim Tc_HAc As Double = 591.95
            Dim Pc_HAc As Double = 57.4
            Dim Pc_CH4 As Double = 45.29
            Dim Tc_CH4 As Double = 190.56
            Dim Tc_CO2 As Double = 304.2
            Dim Pc_CO2 As Double = 72.8
            Dim Tc_H2O As Double = 647.13
            Dim Pc_H2O As Double = 217.228

            'Lennard-Jones potential parameters
            Dim sigma_CH4 As Double = 3.82
            Dim eps_CH4 As Double = 137
            Dim sigma_CO2 As Double = 3.996
            Dim eps_CO2 As Double = 190

            ' Reduced temperatures feed the collision-integral fit. That integral then divides the
            ' kinetic viscosity expression below.
            Dim Tstar_CH4 As Double = Tav / eps_CH4
            Dim Tstar_CO2 As Double = Tav / eps_CO2
            Dim Omega_CH4 As Double = 1.16145 / Tstar_CH4 ^ 0.14874 + 0.52487 / Exp(0.7732 * Tstar_CH4) + 2.16178 / Exp(2.43787 * Tstar_CH4)
            Dim Omega_CO2 As Double = 1.16145 / Tstar_CO2 ^ 0.14874 + 0.52487 / Exp(0.7732 * Tstar_CO2) + 2.16178 / Exp(2.43787 * Tstar_CO2)

            'viscosities of the gas components and mixture
            Dim mu_CH4 As Double = 0.0000026693 * (M_CH4 * 1000 * Tav) ^ 0.5 / Omega_CH4 / sigma_CH4 / sigma_CH4
            Dim mu_CO2 As Double = 0.0000026693 * (M_CO2 * 1000 * Tav) ^ 0.5 / Omega_CO2 / sigma_CO2 / sigma_CO2
            Dim mu_H2O As Double = 0.0000113
            ' Water-vapour viscosity is a constant. The mixture value is a plain mole-fraction
            ' average.
            Dim mu_mix As Double = y_CH4 * mu_CH4 + y_CO2 * mu_CO2 + y_H2O * mu_H2O

            'thermal conductivities of the gas components and mixture
            Dim k_CH4 As Double = (Cp_CH4 + 10.393125000000001 / M_CH4 / 1000) * mu_CH4
            Dim k_CO2 As Double = (Cp_CO2 + 10.393125000000001 / M_CO2 / 1000) * mu_CO2
            Dim k_H2O As Double = (Cp_H2O + 10.393125000000001 / M_H2O / 1000) * mu_H2O
            Dim k_mix As Double = y_CH4 * k_CH4 + y_CO2 * k_CO2 + y_H2O * k_H2O

            'binary diffusion coefficients
            Dim D_CH4_H2O As Double = 0.000364 * (Tav / (Tc_CH4 * Tc_H2O) ^ 0.5) ^ 2.334 * (Pc_CH4 * Pc_H2O) ^ 0.333 * (Tc_CH4 * Tc_H2O) ^ 0.4166666666666667 * (1 / M_CH4 / 1000 + 1 / M_H2O / 1000) ^ 0.5 / p * 0.0001
            Dim D_CO2_H2O As Double = 0.000364 * (Tav / (Tc_CO2 * Tc_H2O) ^ 0.5) ^ 2.334 * (Pc_CO2 * Pc_H2O) ^ 0.333 * (Tc_CO2 * Tc_H2O) ^ 0.4166666666666667 * (1 / M_CO2 / 1000 + 1 / M_H2O / 1000) ^ 0.5 / p * 0.0001
            Dim D_CO2_CH4 As Double = 0.000364 * (Tav / (Tc_CO2 * Tc_CH4) ^ 0.5) ^ 2.334 * (Pc_CO2 * Pc_CH4) ^ 0.333 * (Tc_CO2 * Tc_CH4) ^ 0.4166666666666667 * (1 / M_CO2 / 1000 + 1 / M_CH4 / 1000) ^ 0.5 / p * 0.0001
            Dim D_HAc_H2O As Double = 0.000364 * (Tav / (Tc_HAc * Tc_H2O) ^ 0.5) ^ 2.334 * (Pc_HAc * Pc_H2O) ^ 0.333 * (Tc_HAc * Tc_H2O) ^ 0.4166666666666667 * (1 / M_HAc / 1000 + 1 / M_H2O / 1000) ^ 0.5 / p * 0.0001
            Dim D_HAc_CH4 As Double = 0.000364 * (Tav / (Tc_HAc * Tc_CH4) ^ 0.5) ^ 2.334 * (Pc_HAc * Pc_CH4) ^ 0.333 * (Tc_HAc * Tc_CH4) ^ 0.4166666666666667 * (1 / M_HAc / 1000 + 1 / M_CH4 / 1000) ^ 0.5 / p * 0.0001
            Dim D_HAc_CO2 As Double = 0.000364 * (Tav / (Tc_HAc * Tc_CO2) ^ 0.5) ^ 2.334 * (Pc_HAc * Pc_CO2) ^ 0.333 * (Tc_HAc * Tc_CO2) ^ 0.4166666666666667 * (1 / M_HAc / 1000 + 1 / M_CO2 / 1000) ^ 0.5 / p * 0.0001

            'diffusion coefficient of acetic acid in the gas mixture
            Dim D_HAc_mix As Double = (1 - P_HAc / p) / (y_CO2 / D_HAc_CO2 + y_CH4 / D_HAc_CH4 + y_H2O / D_HAc_H2O)

            'dimensionless numbers
            Dim Re As Double = D * rho_av * U_sup / mu_mix
            Dim Pr As Double = mu_mix * Cp_mix / k_mix
            Dim Sc As Double = mu_mix / D_HAc_mix / rho_av

            'heat and mass transfer coefficients
            Dim h_gas As Double = k_mix / D * 0.023 * Re ^ 0.8 * Pr ^ 0.4
            Dim k_mass As Double = h_gas / Cp_mix / rho_av * (D_HAc_mix * rho_av * Cp_mix / k_mix) ^ 0.667
            Dim kg As Double = k_mass

            Dim TLC_HAc, TLC_HAc_calculated As Double

            For iter As Integer = 1 To 1000
                TLC_HAc = specs_con_HAC
                ' The returned value is the gas-side transfer term applied to bulk HAc, divided by
                ' the sum of a condensation-dilution term (rate × water density) and the same
                ' transfer term over the interface Henry constant. Higher condensation rates
                ' therefore lower the result.
                TLC_HAc_calculated = kg * 100000 * 60 * 1000 * rho_av / 498840000.0 * (specs_con_HAC / (H_HAc_bulk * t * rho_bulk)) / (0.000001 * Rcond * rho_water / 1000 + kg * 100000 * 60 * 1000 * rho_av / 498840000.0 * (1 / (H_HAc_if * intTwrTK * rho_if)))

                If Math.Abs(TLC_HAc - TLC_HAc_calculated) > 0.0000000001 Then
                    Exit For
                End If
                TLC_HAc = TLC_HAc_calculated
            Next
            TLC_HAc = TLC_HAc_calculated

            Trace.Write("Top of the line HAc+Ac concentration was calculated at " & TLC_HAc & " ppm")
            Return TLC_HAc

        Catch ex As Exception
            ' On any exception the bulk HAc value of this model is returned, so callers always get
            ' a number.
            Trace.Write("ERROR: TLC chemistry failed when calculating Top-of-the-Line HAc concentration!", TraceEventType.Error.ToString())
            Return Me.getParameter(WATER_SPEC_HAC).getDoubleValue()
        End Try

    End Function


#End Region


#Region "Methods related to species and reactions which are general and not model-specific"

    ''' <summary>
    ''' Rebuilds the reaction list from scratch on each call. Four CO2/water reactions are always
    ''' present, the two H2S reactions are added only when H2S is above zero, and the HAc reaction
    ''' only when HAc is above zero. List order sets the column order in generateRectionRatesMx and
    ''' the row order in generateStoichMx.
    ''' </summary>
    Public Sub identifyReactions()
        If Me.mReactions Is Nothing = False Then
            mReactions.Clear()
        Else
            mReactions = New List(Of Reaction)
        End If


        Me.mReactions.Add(New H2ODecomposition(Me))

        Me.mReactions.Add(New H2CO3Hy(Me))

        Me.mReactions.Add(New C02Ca(Me))

        Me.mReactions.Add(New C02Bi(Me))

        ' Array.IndexOf returns −1 for a name absent from the list, which would index outside
        ' mTempSpeciesConcentration.
        If (Me.mTempSpeciesConcentration(Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_H2S)) > 0) Then
            Me.mReactions.Add(New H2S_hsa(Me))
            Me.mReactions.Add(New H2S_hs(Me))
        End If

        If (Me.mTempSpeciesConcentration(Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_HAC)) > 0) Then
            Me.mReactions.Add(New HAC_ha(Me))
        End If

        Dim i As Integer
        ' Rates are computed right after the list is built, so the matrix builders read current
        ' values.
        For i = 0 To mReactions.Count - 1
            mReactions(i).calculateReactionRates()
        Next
    End Sub


    ''' <summary>
    ''' The property exposes mSpecSize as Object, and identifySpecies overwrites the value it holds.
    ''' </summary>
    Public Property NumOfSpecies() As Object
        Get
            Return mSpecSize
        End Get
        Set(ByVal Value As Object)
            mSpecSize = Value
        End Set
    End Property


    ''' <summary>
    ''' Returns the same array that identifySpecies rewrites in place, so callers see later updates.
    ''' </summary>
    Public ReadOnly Property SpecNameIndex() As Integer()
        Get
            Return mNameIndex
        End Get
    End Property


    Public Function getNumberOfReactions() As Integer
        Return mReactions.Count
    End Function


    Public Overridable Sub makeOutputOptionList()
        ' Requires a corrosion model with an OUTPUT_OPTIONS list parameter in the case.
        Dim opList As ListParameter = mCorrosionCase.getModel(MODEL_NAME_CORROSION_MODEL).getParameter(OUTPUT_OPTIONS)

        ' Options change only when mState is 2. In any other state the list keeps its current
        ' flags.
        If Me.mState = 2 Then

            For Each specs_name As String In WATER_SPECS_LIST

                Dim spec_value As Double = Me.getParameter(specs_name).getDoubleValue()
                ' A species is offered as an output when its value is nonzero and not NaN. Fe2+ is
                ' re-enabled right after, regardless of its value.
                If spec_value <> 0 And Double.IsNaN(spec_value) = False Then
                    opList.Enabled(specs_name, True)
                Else
                    opList.Enabled(specs_name, False)
                End If
                If specs_name.Equals(WATER_SPEC_FE2) Then
                    opList.Enabled(specs_name, True)
                End If

            Next

        End If
    End Sub

    ''' <summary>
    ''' Calcium, barium, potassium, sulphate, magnesium and strontium are never numbered. Every
    ''' other slot gets the next 1-based number when its concentration is positive; Fe2+ is numbered
    ''' even at zero. Negative or NaN values stay at 0. For example, if only slots 0, 3 and 5
    ''' qualify, they get 1, 2 and 3 and mSpecSize becomes 3.
    ''' </summary>
    Public Function identifySpecies() As Integer()
        'a breif description of identifying different Species implemented in this function: 
        'the foundation of this function is to classify the specs into 2 different groups - (Species need to be solved and species do not need to be solved ).
        'the calculation of number of Species is followed by updated table of name index.
        'the strategy here is to create an hash table for Species name, and an index number is assigned to each Species which is positive integer(eg, 1 or 2 or 3 etc).
        'For those Species whose value does not need to be solved,they are assigned index number "0" and their concentration are stored in an array temporarily.
        Try
            Dim sizeVar As Integer = 0 'sizeVar means size Variant, it is just a temporay name, it is size of solved Species
            Dim FE2_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_FE2)
            Dim Ca2_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_CA2)
            Dim Ba_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_BA)
            Dim K_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_K)
            Dim SO4_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_SO4)
            Dim MG_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_Mg)
            Dim SR_INDEX As Integer = Array.IndexOf(NameList.WATER_SPECS_LIST, NameList.WATER_SPEC_SR)

            Dim i As Integer
            ' The fixed bound 19 matches the 20-slot mNameIndex, so mTempSpeciesConcentration
            ' needs at least 20 entries.
            For i = 0 To 19
                mNameIndex(i) = 0
                If i = CA2_INDEX Or i = BA_INDEX Or i = K_INDEX Or i = SO4_INDEX Or i = MG_INDEX Or i = SR_INDEX Then
                    'These species do not participate in corrosion model (e.g. no reactions for electrochemical scales), they shadd be ignored unless they can pose effects on corrosion
                Else
                    'FE2 with charge concentration is solved, but with zero concentration is set to constant zero  
                    If mTempSpeciesConcentration(i) > 0 Or ((mTempSpeciesConcentration(i) = 0) And (i = FE2_INDEX)) Then
                        sizeVar = sizeVar + 1
                        mNameIndex(i) = sizeVar
                    End If
                End If
            Next i
            Me.mSpecSize = sizeVar
            Trace.WriteLine("The species' index was created successfully.")
            Return mNameIndex
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Compacts the per-species diffusion coefficients into solver order. The coefficient for list
    ''' position i lands at mNameIndex(i) − 1. With mSpecSize 0 the array is empty.
    ''' </summary>
    Public Function generateDiffCoefMx() As Double()
        'In this function, an array of square mean random speed of species is generated
        Try
            Dim diffWeight(mSpecSize - 1) As Double

            Dim i As Integer
            For i = 0 To mNameIndex.Length - 1
                If mNameIndex(i) > 0 Then
                    diffWeight(mNameIndex(i) - 1) = WaterSpecs.species_diff_coef(i)
                End If
            Next
            Trace.WriteLine("The Diffusion-Coeffcient matrix was created successfully.")
            Return diffWeight
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    Public Function generateRectionRatesMx() As Double(,)
        'two dimensional array which is called B  stores forward reaction and backward reaction rates in each reaction. first row is forward reaction rate; and second row is backward reaction rate
        Try
            ' Row 0 holds forward rates and row 1 backward rates, one column per reaction in list
            ' order.
            Dim frwBkwReaRt(1, mReactions.Count - 1) As Double
            Dim i As Integer
            For i = 0 To mReactions.Count - 1
                frwBkwReaRt(0, i) = mReactions(i).getForwardReactionRate
                frwBkwReaRt(1, i) = mReactions(i).getBackwardRectionRate
            Next
            Trace.WriteLine("The matrix of reaction-rate was created successfully.")
            Return frwBkwReaRt
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to create the matrix of reaction-rate!", TraceEventType.Error.ToString())
            Throw ex
        End Try
    End Function


    Public Function generateStoichMx() As Integer(,)
        'two dimensional array which is called A stores stoich coefficient of each Species in each reaction
        Try
            ' One row per reaction and one column per solved species. Each entry is looked up by
            ' species name through getSpecStoichPos, so unsolved species never appear.
            Dim stoich(mReactions.Count - 1, mSpecSize - 1) As Integer

            Dim i, j As Integer
            For i = 0 To mReactions.Count - 1
                For j = 0 To mNameIndex.Length - 1
                    If mNameIndex(j) > 0 Then
                        stoich(i, mNameIndex(j) - 1) = mReactions(i).getSpecStoichPos(WATER_SPECS_LIST(j))
                    End If
                Next
            Next
            Trace.WriteLine("The reaction stoich matrix was created successfully.")
            Return stoich
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to create the reaction stoich matrix!", TraceEventType.Error.ToString())
            Throw ex
        End Try
    End Function


    Public Function generateChargesMx() As Integer()
        'an array stores charge of each Species
        Try
            ' Charges are compacted the same way as the diffusion coefficients, using
            ' list-position indexing into species_charge.
            Dim charges(mSpecSize - 1) As Integer
            Dim i As Integer
            For i = 0 To mNameIndex.Length - 1
                If mNameIndex(i) > 0 Then
                    charges(mNameIndex(i) - 1) = WaterSpecs.species_charge(i)
                End If
            Next
            Trace.WriteLine("The matrix of species charge was created successfully.")
            Return charges
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to create matrix of species charges!", TraceEventType.Error.ToString())
            Throw ex
        End Try
    End Function


    Public Function generateConcentrationMx() As Double()
        'an array stores Concentration of each Species
        Try
            ' Takes concentrations from mTempSpeciesConcentration. A species at list position 7
            ' numbered 2 ends up in slot 1.
            Dim Concentrations(mSpecSize - 1) As Double
            Dim i As Integer
            For i = 0 To mNameIndex.Length - 1
                If mNameIndex(i) > 0 Then
                    Concentrations(mNameIndex(i) - 1) = mTempSpeciesConcentration(i)
                End If
            Next
            Trace.WriteLine("The species' concentrations were collected successfully.")
            Return Concentrations
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to collect concentrations of water species!", TraceEventType.Error.ToString())
            Throw ex
        End Try
    End Function

#End Region


#Region "methods to be implemented by subclasses"

    ''' <summary>
    ''' The base version reports the species as not valid, and subclasses supply the real check.
    ''' </summary>
    Public Overridable Function validateSpecies() As Boolean
        Return False
    End Function
    Public Overridable Sub adjustSpecies()

    End Sub

    Public Overridable Sub adjustReactions()
        'default method does nothing
    End Sub
    ''' <summary>
    ''' With no Return statement these give 0.0, the default for Double, unless a subclass overrides
    ''' them.
    ''' </summary>
    Public Overridable Function getKcMainPhase() As Double
    End Function
    Public Overridable Function getCpMainPhase() As Double
    End Function

#End Region


    ''' <summary>
    ''' Sections are not supported here, so both overloads do nothing.
    ''' </summary>
    Public Overrides Sub addSection()

    End Sub


    Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)

    End Sub


#Region "test methods"

    ''' <summary>
    ''' Collects every equilibrium constant, then each reaction's forward and backward rates keyed
    ''' by its ToString with the namespace prefix removed, then the flow model's water viscosity and
    ''' density. Dictionary.Add throws if two reactions give the same key.
    ''' </summary>
    Public Function getTestValues() As Dictionary(Of String, Double)
        Dim res As New Dictionary(Of String, Double)
        res.Add("getK_water", getK_water())
        res.Add("getK_CO2_ca", getK_CO2_ca())
        res.Add("getK_CO2_sol", getK_CO2_sol())
        res.Add("getK_CO2_bi", getK_CO2_bi())

        res.Add("getK_H2S_sol", getK_H2S_sol())
        res.Add("getK_H2S_hs", getK_H2S_hs())
        res.Add("getK_H2S_hsa", getK_H2S_hsa())

        res.Add("getK_HAc_sol", getK_HAc_sol())
        res.Add("getK_HAc_ha", getK_HAc_ha())

        ' Rates are included only after identifyReactions has created the list.
        If mReactions Is Nothing = False Then
            For i As Integer = 0 To mReactions.Count - 1
                Dim keyName As String = mReactions(i).ToString().Replace("edu.obrelia.zalbemex.multicorp.chemistry.", "")

                res.Add("fwrate_" & keyName, mReactions(i).getForwardReactionRate())
                res.Add("bwrate_" & keyName, mReactions(i).getBackwardRectionRate())

            Next i
        End If

        res.Add(NameList.WATER_VISCOSITY, mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL).getParameter(NameList.WATER_VISCOSITY).getDoubleValue())
        res.Add(NameList.WATER_DENSITY, mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL).getParameter(NameList.WATER_DENSITY).getDoubleValue())

        Return res
    End Function

#End Region


End Class
End Namespace
