Namespace Global.edu.obrelia.zalbemex.util.units
    ''' <summary>
    ''' One row of the species table. WaterSpecs files it under Name, so Name must match the strings
    ''' in NameList.WATER_SPECS_LIST exactly, or lookups by those names fail.
    ''' </summary>
    Public Class WaterSpeciesElement
        Public Name As String
        Public MolecularWeight As Double ' g/mol
        Public Charge As Integer
        Public DiffCoef As Double ' m²/s in water at 25 °C

        Public Sub New(ByVal n As String, ByVal mw As Double, ByVal z As Integer, ByVal d As Double)
            Name = n : MolecularWeight = mw : Charge = z : DiffCoef = d
        End Sub
    End Class

    ''' <summary>
    ''' Data of the dissolved species, indexed like NameList.WATER_SPECS_LIST. Diffusion coefficients
    ''' at infinite dilution, 25 °C (CRC Handbook); S2- and H2CO3 are estimates. The totals Total HAc+Ac and
    ''' H2S+HS+S count as the neutral acid.
    ''' </summary>
    Public Class WaterSpecs
        ''' <summary>
        ''' Keys are the species names and values are WaterSpeciesElement objects. Because the table
        ''' is public and shared, every caller sees the same entries.
        ''' </summary>
        Public Shared Water_Species_Table As New Hashtable
        Public Shared species_diff_coef As Double()
        Public Shared species_charge As Integer()
        ''' <summary>
        ''' Shared field initializers run before the body of Shared Sub New, so mNames is already
        ''' set when the constructor builds the index-aligned arrays from it.
        ''' </summary>
        Private Shared mNames As String() = edu.obrelia.zalbemex.modeling.globalresources.NameList.WATER_SPECS_LIST

        ''' <summary>
        ''' Any name in mNames that is not in the literal list below makes element throw here.
        ''' Thrown inside a shared constructor, that surfaces as a TypeInitializationException, and
        ''' the whole type is unusable afterwards.
        ''' </summary>
        Shared Sub New()
            For Each e As WaterSpeciesElement In {
                New WaterSpeciesElement("H+", 1.008, 1, 0.00000000931), New WaterSpeciesElement("OH-", 17.007, -1, 0.00000000527),
                New WaterSpeciesElement("CO2", 44.01, 0, 0.00000000191), New WaterSpeciesElement("H2CO3", 62.025, 0, 0.0000000019),
                New WaterSpeciesElement("HCO3-", 61.017, -1, 0.00000000118), New WaterSpeciesElement("CO32-", 60.009, -2, 0.000000000923),
                New WaterSpeciesElement("Fe2+", 55.845, 2, 0.000000000719), New WaterSpeciesElement("HAc", 60.052, 0, 0.00000000121),
                New WaterSpeciesElement("Ac-", 59.044, -1, 0.00000000109), New WaterSpeciesElement("H2S", 34.081, 0, 0.00000000161),
                New WaterSpeciesElement("HS-", 33.073, -1, 0.00000000173), New WaterSpeciesElement("S2-", 32.06, -2, 0.0000000007),
                New WaterSpeciesElement("Na+", 22.99, 1, 0.00000000133), New WaterSpeciesElement("Cl-", 35.45, -1, 0.00000000203),
                New WaterSpeciesElement("Ca2+", 40.078, 2, 0.000000000792), New WaterSpeciesElement("Ba2+", 137.327, 2, 0.000000000847),
                New WaterSpeciesElement("K+", 39.098, 1, 0.00000000196), New WaterSpeciesElement("SO42-", 96.06, -2, 0.00000000107),
                New WaterSpeciesElement("Mg2+", 24.305, 2, 0.000000000706), New WaterSpeciesElement("Sr2+", 87.62, 2, 0.000000000791),
                New WaterSpeciesElement("Total HAc+Ac", 60.052, 0, 0.00000000121), New WaterSpeciesElement("H2S+HS+S", 34.081, 0, 0.00000000161)}
                ' Assigning through the indexer, rather than calling Add, means a repeated name
                ' overwrites the earlier entry instead of throwing.
                Water_Species_Table(e.Name) = e
            Next
            ' Entry i of both arrays belongs to mNames(i). For example, if mNames(2) were "CO2",
            ' species_diff_coef(2) would be 0.00000000191 and species_charge(2) would be 0.
            species_diff_coef = Array.ConvertAll(mNames, Function(n) getWaterSpecDiffCoef(n))
            species_charge = Array.ConvertAll(mNames, Function(n) getWaterSpecCharge(n))
        End Sub

        ''' <summary>
        ''' A Hashtable returns Nothing for a missing key, so without this check an unknown name
        ''' would fail later with a NullReferenceException. Matching uses the table's default
        ''' comparer, so it is case-sensitive.
        ''' </summary>
        Private Shared Function element(ByVal name As String) As WaterSpeciesElement
            Dim e As WaterSpeciesElement = Water_Species_Table(name)
            If e Is Nothing Then Throw New ArgumentException("Unknown water species: " & name)
            Return e
        End Function

        ''' <summary>
        ''' Gives the same result as molecular_weight. Both go through element, so an unknown name
        ''' throws instead of returning 0.
        ''' </summary>
        Public Shared Function get_molecular_weight(ByVal name As String) As Double
            Return element(name).MolecularWeight
        End Function

        Public Shared Function molecular_weight(ByVal name As String) As Double
            Return element(name).MolecularWeight
        End Function

        ''' <summary>
        ''' Unlike the getters around it, this returns -1 for an unknown name rather than throwing,
        ''' so callers must check for -1 before using the result as an index.
        ''' </summary>
        Public Shared Function getWaterSpecIndex(ByVal name As String) As Integer
            Return Array.IndexOf(mNames, name)
        End Function

        Public Shared Function getWaterSpecCharge(ByVal name As String) As Integer
            Return element(name).Charge
        End Function

        ''' <summary>
        ''' The value is in m²/s and comes from the literal table, not from the shared
        ''' species_diff_coef array.
        ''' </summary>
        Public Shared Function getWaterSpecDiffCoef(ByVal name As String) As Double
            Return element(name).DiffCoef
        End Function
    End Class
End Namespace
