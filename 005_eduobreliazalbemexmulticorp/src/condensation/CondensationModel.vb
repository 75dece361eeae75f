Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.util.chemistry
Imports edu.obrelia.zalbemex.util.units

Namespace condensation
    ''' <summary>
    ''' Water condensation at the top of the line. The saturated gas gives heat to the wall, sensible and
    ''' latent with the water it condenses, and the wall passes it to the outside; the interface
    ''' temperature balances the two. Gas side: Dittus-Boelter (Pr 0.7), mass transfer by the
    ''' Chilton-Colburn analogy with a Lewis number of 1.
    ''' </summary>
    <Serializable()> _
    Public Class CondensationModel
        Inherits AbstractCondensationModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New(Nothing, NameList.MODEL_NAME_CONDENSATION)
        End Sub

        Public Overrides Sub calculating()
            getParameter(NameList.CONDENSATION_RATE).setValue(calcCondensationAmount(), True)
            mIsCalculationDone = True
        End Sub

        ''' <summary>
        ''' Sets the interface temperature and returns the water condensation rate in g/(m²·s).
        ''' </summary>
        Public Overrides Function calcCondensationAmount() As Double
            Dim flow As FlowModel = mCorrosionCase.getModel(NameList.MODEL_NAME_FLOW_MODEL)
            Dim tb As Double = mCorrosionCase.getParameter(NameList.TEMPERATURE).getModelValue(Unit.KELVIN)
            Dim tOut As Double = mCorrosionCase.getParameter(NameList.OUTSIDE_TEMPERATURE).getModelValue(Unit.KELVIN)
            Dim d As Double = flow.getParameter(NameList.SECTION_DIAMETER).getModelValue(Unit.METER)
            Dim rho As Double = flow.getParameter(NameList.GAS_DENSITY).getDoubleValue
            Dim mu As Double = flow.getParameter(NameList.GAS_VISCOSITY).getDoubleValue
            Dim cp As Double = flow.calcCpMixture()
            Dim re As Double = rho * flow.getParameter(NameList.SUPERFICIAL_GAS_VELOCITY).getDoubleValue * d / mu
            ' Heat transfer coefficients of the gas and of the wall, W/(m²·K); mass transfer, m/s.
            Dim h As Double = mu * cp / 0.7 / d * 0.023 * re ^ 0.8 * 0.7 ^ 0.4
            Dim u As Double = mCorrosionCase.getParameter(NameList.PIPE_CONDUCTIVITY).getDoubleValue / mCorrosionCase.getParameter(NameList.PIPE_THICKNESS).getModelValue(Unit.METER)
            Dim kg As Double = h / (rho * cp)
            ' Bisection on the interface temperature: the heat from the gas falls and the heat through
            ' the wall rises with it.
            Dim lo As Double = Math.Min(tb, tOut), hi As Double = Math.Max(tb, tOut), ti As Double
            For i As Integer = 1 To 60
                ti = (lo + hi) / 2
                If h * (tb - ti) + latentHeat(ti) * kg * (vapourDensity(tb) - vapourDensity(ti)) > u * (ti - tOut) Then lo = ti Else hi = ti
            Next
            getParameter(NameList.INTERFACE_TEMPERATURE).setValue(Unit.CELSIUS.convertFrom(ti, Unit.KELVIN), True)
            Return Math.Max(0, kg * (vapourDensity(tb) - vapourDensity(ti))) * 1000
        End Function

        ''' <summary>
        ''' The water condensing at the wall: a copy of the case's chemistry, calculated as condensed water
        ''' by the composition model's TLCCalculate (called late-bound: its part builds on this one).
        ''' </summary>
        Public Overrides Function getComposition() As ChemistryModel
            Dim bulk As ChemistryModel = mCorrosionCase.getModel(NameList.MODEL_NAME_COMPOSITION)
            mTLCCompositionModel = bulk.Clone()
            ' The copy registered itself as the case's chemistry; the case keeps its own.
            mCorrosionCase.setModel(NameList.MODEL_NAME_COMPOSITION, bulk)
            CObj(mTLCCompositionModel).TLCCalculate()
            Return mTLCCompositionModel
        End Function

        ''' <summary>Saturated water vapour in kg/m³ at tK kelvin (ideal gas).</summary>
        Private Shared Function vapourDensity(ByVal tK As Double) As Double
            Return ChemCalc.H2Opressure(tK) * 100000.0 * 0.018015 / (ChemCalc.R * tK)
        End Function

        ''' <summary>Latent heat of condensation of water in J/kg at tK kelvin.</summary>
        Private Shared Function latentHeat(ByVal tK As Double) As Double
            Return 2501000.0 - 2370.0 * (tK - 273.15)
        End Function

    End Class
End Namespace
