Namespace Global.edu.obrelia.zalbemex.util.units
    ''' <summary>
    ''' A unit of one UnitType: a value v in this unit is v * factor + offset in the type's base unit.
    ''' </summary>
    Public Class Unit
        Private mName As String
        Private mType As UnitType
        Private mFactor As Double
        Private mOffset As Double

        ' Units and unit lists are public shared fields, so Parameter finds them by name (GetField).
        Public Shared NONE As New Unit("", UnitType.NULLTYPE, 1)
        Public Shared CELSIUS As New Unit("°C", UnitType.TEMPERATURE, 1)
        Public Shared KELVIN As New Unit("K", UnitType.TEMPERATURE, 1, -273.15)
        Public Shared BAR As New Unit("bar", UnitType.PRESSURE, 1)
        Public Shared MOL_PERCENTAGE As New Unit("mol%", UnitType.PERCENT, 1)
        Public Shared FRACTION As New Unit("mol/mol", UnitType.PERCENT, 100)
        Public Shared METER As New Unit("m", UnitType.LENGTH, 1)
        Public Shared MILLIMETER As New Unit("mm", UnitType.LENGTH, 0.001)
        Public Shared MICROMETER As New Unit("µm", UnitType.LENGTH, 0.000001)
        Public Shared METER_PER_SECOND As New Unit("m/s", UnitType.VELOCITY, 1)
        Public Shared METER_3_PER_DAY As New Unit("m³/d", UnitType.FLOW_RATE, 1)
        Public Shared METER_3_PER_SECOND As New Unit("m³/s", UnitType.FLOW_RATE, 86400)
        Public Shared STANDARD_METER_3_PER_DAY As New Unit("Sm³/d", UnitType.GAS_FLOW_RATE, 1)
        Public Shared STANDARD_METER_3_PER_SECOND As New Unit("Sm³/s", UnitType.GAS_FLOW_RATE, 86400)
        Public Shared HOUR As New Unit("h", UnitType.TIME, 1)
        Public Shared MINUTE As New Unit("min", UnitType.TIME, 1 / 60)
        Public Shared DAY As New Unit("d", UnitType.TIME, 24)
        Public Shared DEGREE As New Unit("°", UnitType.ANGLE, 1)
        Public Shared RADIAN As New Unit("rad", UnitType.ANGLE, 180 / Math.PI)
        Public Shared PPMW As New Unit("ppm", UnitType.CONCENTRATION, 1)
        Public Shared MOL_PER_LITER As Unit = New MolPerLiter("mol/L", UnitType.CONCENTRATION)
        Public Shared MM_PER_YEAR As New Unit("mm/y", UnitType.CORROSION_RATE, 1)
        Public Shared G_PER_M2_S As New Unit("g/(m²·s)", UnitType.CONDENSATION_RATE, 1)
        Public Shared KMOL_M2_S As New Unit("kmol/(m²·s)", UnitType.FLUX, 1)

        ' Element 0 of each list is the base unit of its quantity.
        Public Shared ph_units As Unit() = {NONE}
        Public Shared temperature_units As Unit() = {CELSIUS, KELVIN}
        Public Shared pressure_units As Unit() = {BAR}
        Public Shared gas_content_units As Unit() = {BAR, MOL_PERCENTAGE}
        Public Shared length_units As Unit() = {METER, MILLIMETER, MICROMETER}
        Public Shared velocity_units As Unit() = {METER_PER_SECOND}
        Public Shared flow_rate_units As Unit() = {METER_3_PER_DAY, METER_3_PER_SECOND}
        Public Shared gas_flow_rate_units As Unit() = {STANDARD_METER_3_PER_DAY, STANDARD_METER_3_PER_SECOND}
        Public Shared time_units As Unit() = {HOUR, MINUTE, DAY}
        Public Shared angle_units As Unit() = {DEGREE, RADIAN}
        Public Shared concentration_units As Unit() = {PPMW, MOL_PER_LITER}
        Public Shared corrosion_rate_units As Unit() = {MM_PER_YEAR}
        Public Shared condensation_rate_units As Unit() = {G_PER_M2_S}

        Protected Friend Sub New(ByVal name As String, ByVal type As UnitType, ByVal factor As Double, Optional ByVal offset As Double = 0)
            mName = name
            mType = type
            mFactor = factor
            mOffset = offset
        End Sub

        Public Shared Function getAssemblyName() As String
            Return GetType(Unit).AssemblyQualifiedName
        End Function

        Public Function getName() As String
            Return mName
        End Function

        Public Overrides Function ToString() As String
            Return mName
        End Function

        Public Function getUnitType() As UnitType
            Return mType
        End Function

        ' Factor to the base unit; MolPerLiter's depends on the molecular weight.
        Protected Overridable Function getFactor() As Double
            Return mFactor
        End Function

        Friend Function toBase(ByVal value As Double, ByVal isIntervalValue As Boolean) As Double
            Return value * getFactor() + If(isIntervalValue, 0, mOffset)
        End Function

        Friend Function fromBase(ByVal value As Double, ByVal isIntervalValue As Boolean) As Double
            Return (value - If(isIntervalValue, 0, mOffset)) / getFactor()
        End Function

        ''' <summary>
        ''' Converts value, given in fromUnit, into this unit. An interval (a difference) skips the offset.
        ''' </summary>
        Public Overridable Function convertFrom(ByVal value As Double, ByVal fromUnit As Unit, ByVal isIntervalValue As Boolean) As Double
            If fromUnit.getUnitType IsNot mType Then
                Throw New ArgumentException("Cannot convert " & fromUnit.ToString & " to " & mName)
            End If
            Return fromBase(fromUnit.toBase(value, isIntervalValue), isIntervalValue)
        End Function

        Public Function convertFrom(ByVal value As Double, ByVal fromUnit As Unit) As Double
            Return convertFrom(value, fromUnit, False)
        End Function

        ''' <summary>
        ''' dependValue is the depending parameter's value (the total pressure of a partial pressure);
        ''' it is needed only when the two units are of different types.
        ''' </summary>
        Public Function convertFrom(ByVal value As Double, ByVal fromUnit As Unit, ByVal dependValue As Double, ByVal isIntervalValue As Boolean) As Double
            If fromUnit.getUnitType Is mType Then Return convertFrom(value, fromUnit, isIntervalValue)
            Return mType.convertFrom(value, fromUnit, Me, dependValue)
        End Function

        Public Function convertFrom(ByVal value As Double, ByVal fromUnit As Unit, ByVal dependValue As Double) As Double
            Return convertFrom(value, fromUnit, dependValue, False)
        End Function
    End Class

    ''' <summary>
    ''' mol/L of a dissolved species; ppm (mg/L) = mol/L * 1000 * molecular weight (g/mol).
    ''' </summary>
    Public Class MolPerLiter
        Inherits Unit

        ' Shared: callers set it to the species' weight right before each conversion.
        Public Shared molecular_weight As Double

        Friend Sub New(ByVal name As String, ByVal type As UnitType)
            MyBase.New(name, type, 1)
        End Sub

        Protected Overrides Function getFactor() As Double
            Return 1000 * molecular_weight
        End Function

        Public Function convertTo(ByVal value As Double, ByVal toUnit As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
            Return toUnit.convertFrom(value, Me, isIntervalValue)
        End Function
    End Class
End Namespace
