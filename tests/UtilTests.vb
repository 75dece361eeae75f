Imports System.Reflection
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.chemistry
Imports Xunit

Public Class UtilTests

    ''' <summary>
    ''' xUnit creates a new instance for each Fact, so this unit setup runs again before every test.
    ''' </summary>
    Public Sub New()
        ' As DataController.setupUnitSystem does.
        UnitType.setFactorList()
        UnitType.populateBases()
    End Sub

    <Fact>
    Public Sub EveryListedUnitRoundTripsThroughItsBaseAndListsStartWithTheBase()
        ' Each public static Unit() field on Unit is treated as one unit list.
        For Each fi In GetType(Unit).GetFields(BindingFlags.Public Or BindingFlags.Static).Where(Function(f) f.FieldType Is GetType(Unit()))
            ' The field is static, so it is read with Nothing as the instance.
            Dim list As Unit() = Type.GetType(Unit.getAssemblyName).GetField(fi.Name).GetValue(Nothing)
            Dim b As Unit = list(0).getUnitType.getBaseUnit
            ' Assert.Same requires the first entry to be the base instance itself, not just an
            ' equal one.
            Assert.Same(b, list(0))
            MolPerLiter.molecular_weight = 18
            For Each u In list
                ' Converting 12.5 from the base to u and back must return 12.5 to 9 decimals.
                Assert.Equal(12.5, b.convertFrom(u.convertFrom(12.5, b, 200.0), u, 200.0), 9)
            Next
        Next
        Assert.Equal("", UnitType.NULLTYPE.getBaseUnit.getName)
        ' 1 m³/s is 86400 m³/day, the number of seconds in a day.
        Assert.Equal(86400, Unit.METER_3_PER_DAY.convertFrom(1, Unit.METER_3_PER_SECOND), 9)
        Assert.Equal(Math.PI, Unit.RADIAN.convertFrom(180, Unit.DEGREE), 12)
        Assert.Equal(100, Unit.MICROMETER.convertFrom(0.0001, Unit.METER, False), 9)
    End Sub

    <Fact>
    Public Sub TemperatureOffsetIsSkippedForIntervals()
        Assert.Equal(298.15, Unit.KELVIN.convertFrom(25, Unit.CELSIUS), 9)
        Assert.Equal(-173.15, Unit.CELSIUS.convertFrom(100, Unit.KELVIN), 9)
        ' Passing True drops the 273.15 offset, so a 10 °C interval is 10 K.
        Assert.Equal(10, Unit.KELVIN.convertFrom(10, Unit.CELSIUS, True), 9)
    End Sub

    <Fact>
    Public Sub PpmToMolPerLiterUsesTheSpeciesMolecularWeight()
        MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight("Fe2+")
        ' With the Fe2+ molecular weight of 55.845, 55.845 ppmw gives 55.845/(1000×55.845) = 0.001
        ' mol/L.
        Assert.Equal(0.001, Unit.MOL_PER_LITER.convertFrom(55.845, Unit.PPMW), 12)
        Assert.Equal(55.845, CType(Unit.MOL_PER_LITER, MolPerLiter).convertTo(0.001, Unit.PPMW), 9)
    End Sub

    <Fact>
    Public Sub PartialPressureAndMolPercentConvertThroughTotalPressure()
        ' A partial pressure of 10 bar at a total of 200 is 10/200×100 = 5 mol%.
        Assert.Equal(5, UnitType.PERCENT.convertFrom(10, Unit.BAR, Unit.MOL_PERCENTAGE, 200), 9)
        Assert.Equal(10, UnitType.PERCENT.convertTo(5, Unit.MOL_PERCENTAGE, Unit.BAR, 200), 9)
        Assert.Equal(10, Unit.BAR.convertFrom(5, Unit.MOL_PERCENTAGE, 200.0), 9)
        Assert.Equal(0.05, Unit.FRACTION.convertFrom(5, Unit.MOL_PERCENTAGE), 12)
        ' Without a total pressure, this conversion throws an ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() Unit.BAR.convertFrom(5, Unit.MOL_PERCENTAGE))
    End Sub

    <Fact>
    Public Sub WaterBoilsAtOneAtmosphere()
        ' The range brackets about 1.013 bar, one atmosphere, at 373.15 K.
        Assert.InRange(ChemCalc.H2Opressure(373.15), 1.008, 1.018)
    End Sub

End Class
