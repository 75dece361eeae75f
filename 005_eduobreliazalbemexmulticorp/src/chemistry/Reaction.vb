' Models elementary aqueous reactions as a table of species coefficients plus a forward and a
' backward rate. The base constructor creates the table and then calls the subclass buildStoich,
' so stoichiometry exists as soon as an object does. The rates stay zero until
' calculateReactionRates runs. Each subclass picks a forward rate and divides it by an equilibrium
' constant, taken either from its own temperature fit or from the chemistry model, so forward over
' backward equals that constant. generateEquationDesc renders the table and the current rates as
' text.
Imports Microsoft.VisualBasic

Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources


Namespace chemistry
    ''' <summary>
    ''' Represents a specific chemical reaction. It provides methods
    ''' to calculate Forward and Backward reaction rate k1 and k2
    ''' </summary>
    <Serializable()> _
    Public MustInherit Class Reaction

        '<chemistrymodel>
        Protected mChemModel As ChemistryModel

        ''' <summary>
        ''' Keys are species names; values are coefficients, -1 for a consumed species and 1 for a
        ''' produced one.
        ''' </summary>
        Protected mSpecStoich As Hashtable

        '<keep track of the reaction name and its index>
        Private rxnName As String
        Private rxnIndx As Integer

        ''' <summary>
        ''' Zero until calculateReactionRates sets them. The getters and generateEquationDesc report
        ''' whatever was computed last.
        ''' </summary>
        Protected fwRate As Double
        Protected bwRate As Double

        Public MustOverride Sub buildStoich()
        Public MustOverride Sub calculateReactionRates()

        '
        ' constructor: initializes pointers to model and stoich matrix
        '
        Public Sub New(ByRef model As ChemistryModel)
            mChemModel = model
            ' Must be created before buildStoich, which adds straight into it; buildStoich runs
            ' before any subclass constructor body.
            mSpecStoich = New Hashtable()

            Call buildStoich()
        End Sub

        ''' <summary>
        ''' Returns the species' coefficient, or 0 when the species takes no part in this reaction.
        ''' </summary>
        Public Function getSpecStoichPos(ByVal specName As String) As Integer
            If mSpecStoich.Contains(specName) Then
                Return mSpecStoich(specName)
            Else : Return 0
            End If
        End Function

        Public Overridable Function getColInStoichMx(ByVal paramName As Object) As Integer
            ' Indexes the Hashtable directly; an absent key yields Nothing, which converts to 0 as
            ' an Integer.
            Return mSpecStoich(paramName)
        End Function

        Public Function getTemperature() As Object
            ' Reads the case temperature; the fits below treat it as degrees Celsius and add
            ' 273.15 where they need Kelvin.
            Return mChemModel.getCorrosionCase().getParameter(NameList.TEMPERATURE).getDoubleValue
        End Function

        Public Overridable Function getForwardReactionRate() As Double
            Return fwRate
        End Function

        Public Overridable Function getBackwardRectionRate() As Double
            Return bwRate
        End Function

        '
        ' generates a formulaic description of this reaction
        '
        Public Function generateEquationDesc() As String
            Dim result As String
            result = "="

            Dim Spec As String
            Dim i As IEnumerator

            Spec = ""

            If mSpecStoich.Count > 0 Then
                ' Hashtable key order is not defined, so the order of species within each side of
                ' the text may vary.
                i = mSpecStoich.Keys.GetEnumerator
                While i.MoveNext()

                    ' Charged species names are wrapped in parentheses so their sign is not read
                    ' as a plus between terms.
                    If i.Current.ToString.Contains("+") Or i.Current.ToString.Contains("-") Then
                        Spec = "(" & i.Current & ")"
                    Else : Spec = i.Current.ToString
                    End If

                    If mSpecStoich(i.Current).ToString.Equals("-1") Then
                        ' An '=' at position 0 means the left side is still empty; otherwise a
                        ' plus joins the new reactant.
                        If result.IndexOf("=") = 0 Then
                            result = Spec & result
                        Else
                            result = Spec & "+" & result
                        End If
                    Else
                        ' An '=' as the last character means nothing is on the right yet. For a
                        ' table with A at -1 and B, C at 1, the text becomes A=B+C or A=C+B.
                        If result.IndexOf("=") = result.Length - 1 Then
                            result &= Spec
                        Else
                            result &= "+" & Spec
                        End If
                    End If
                End While
            End If

            '<append the forward rate and backward rate>

            result &= ", " & fwRate.ToString(AbstractModel.caseFileNumberFormat) & "," & bwRate.ToString(AbstractModel.caseFileNumberFormat)

            Return result
        End Function

        '* reaction name index
        Public Enum RXN_INDEX
            RXN_H2O_DECOM = 1
            RXN_H2CO3_COM = 2
            RXN_H2CO3_DECOM = 3
            RXN_HCO3_DECOM = 4
            RXN_HAC_DECOM = 5
            RXN_H2S_DECOM = 6
            RXN_HS_DECOM = 7
        End Enum

    End Class

    '' <summary>
    '' water decomposition into OH and H
    '' </summary>
    Public Class H2ODecomposition
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        ''' <summary>
        ''' Hashtable.Add throws on a repeated key, so each species may appear only once per
        ''' reaction.
        ''' </summary>
        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_H2O, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H, 1)
            mSpecStoich.Add(NameList.WATER_SPEC_OH, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim T As Double
            T = getTemperature()

            ' With bwRate fixed, multiplying by the ionization constant makes fwRate / bwRate
            ' equal that constant.
            bwRate = 78500000000.0
            fwRate = K_water(T) * bwRate
        End Sub

        ''' <summary>
        ''' Ignores its temperature argument; the constant comes from the chemistry model.
        ''' </summary>
        Function K_water(ByVal Temperature As Double) As Double
            Return mChemModel.getK_water()
        End Function
    End Class


    '' <summary>
    '' CO2 in gas and in water: CO2(g) <-> CO2(aq) 
    '' </summary>
    Public Class H2CO3Hy
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_CO2, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H2O, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H2CO3, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim T As Double
            T = getTemperature()

            ' Math.Log is natural, and 0.4343 converts it to base 10. At 25 °C, T + 273.15 =
            ' 298.15 and the exponent is about 195.3 - 157.35 - 39.29 = -1.34, so fwRate is about
            ' 0.045.
            fwRate = 10 ^ (195.3 - 63.59 * Math.Log(T + 273.15) * 0.4343 - 11715 / (T + 273.15))

            Dim Kco2_gas_h2co3 As Double
            Kco2_gas_h2co3 = 0.00258

            ' Dividing by the fixed constant 0.00258 gives about 0.045 / 0.00258 ≈ 17.6 at 25 °C.
            bwRate = fwRate / Kco2_gas_h2co3

        End Sub
    End Class

    Public Class C02Ca
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_H2CO3, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H, 1)
            mSpecStoich.Add(NameList.WATER_SPEC_HCO3, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim T As Double
            Dim I As Double
            T = getTemperature()
            I = mChemModel.IonicStrength

            ' Cubic in Celsius temperature. At 25 °C the exponent is 5.71 + 1.315 - 0.184 + 0.012
            ' ≈ 6.85, so fwRate ≈ 7.1e6.
            fwRate = 10 ^ (5.71 + 0.0526 * T - 0.000294 * T ^ 2 + 0.000000791 * T ^ 3)

            bwRate = fwRate / K_CO2_ca(T, I)
        End Sub

        ''' <summary>
        ''' Returns first dissociation constant of H2CO3.
        ''' </summary>
        Function K_CO2_ca(ByVal Temperature As Double, ByVal line_ionic As Double) As Double
            ' Temperature and ionic strength are passed but not used; the dissociation constant is
            ' taken from the chemistry model.
            Return mChemModel.getK_CO2_ca()
        End Function

    End Class

    Public Class C02Bi
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_HCO3, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H, 1)
            mSpecStoich.Add(NameList.WATER_SPEC_CO3, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim T As Double
            Dim P As Double
            Dim I As Double
            T = getTemperature()
            ' The CO2 gas content is read and passed along, but K_CO2_bi returns the model's
            ' constant without using it.
            P = mChemModel.getParameter(NameList.CO2_GAS_CONTENT).getDoubleValue
            I = mChemModel.IonicStrength

            fwRate = 1000000000

            bwRate = fwRate / K_CO2_bi(T, P, I)
        End Sub

        Private Function K_CO2_bi(ByVal Temperature As Double, ByVal CO2_Pressure As Double, ByVal line_ionic As Double) As Double
            Return mChemModel.getK_CO2_bi()
        End Function

    End Class
    ' end of class 


    '' <summary>
    '' CH3COOH -> CHCOO- + H+
    '' </summary>
    Public Class HAC_ha
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_HAC, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H, 1)
            mSpecStoich.Add(NameList.WATER_SPEC_AC, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim T As Double

            T = getTemperature()

            fwRate = 320000

            bwRate = fwRate / K_HAc_ha(T)
        End Sub

        ''' <summary>
        ''' Shared, so it can be evaluated without a model instance.
        ''' </summary>
        Shared Function K_HAc_ha(ByVal Temperature As Double) As Double
            ' Quadratic in Kelvin. At 25 °C the exponent is -6.661 + 4.023 - 2.114 ≈ -4.75, so K ≈
            ' 1.77e-5, and the backward rate is about 320000 / 1.77e-5 ≈ 1.8e10.
            Return 10 ^ (-6.66104 + 0.0134916 * (Temperature + 273.15) - 0.0000237856 * (Temperature + 273.15) ^ 2)
        End Function

    End Class
    ' end of class

    Public Class H2S_hs
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_H2S, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H, 1)
            mSpecStoich.Add(NameList.WATER_SPEC_HS, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()

            Dim T As Double
            T = getTemperature()

            fwRate = 10000

            bwRate = fwRate / K_H2S_hs(T)
        End Sub

        Function K_H2S_hs(ByVal Temperature As Double) As Double
            ' At 25 °C the exponent is -15.345 + 13.618 - 5.304 ≈ -7.03, so K ≈ 9.3e-8 and bwRate
            ' ≈ 10000 / 9.3e-8 ≈ 1.1e11.
            Return 10 ^ (-15.345 + 0.045676 * (Temperature + 273.15) - 0.0000596660 * (Temperature + 273.15) ^ 2)
        End Function

    End Class
    ' end of class

    Public Class H2S_hsa
        Inherits Reaction

        '
        ' constructor; passes input to parent
        '
        Sub New(ByRef model As ChemistryModel)
            MyBase.New(model)
        End Sub

        Public Overrides Sub buildStoich()
            mSpecStoich.Add(NameList.WATER_SPEC_HS, -1)
            mSpecStoich.Add(NameList.WATER_SPEC_H, 1)
            mSpecStoich.Add(NameList.WATER_SPEC_S2, 1)
        End Sub

        Public Overrides Sub calculateReactionRates()
            Dim T As Double
            T = getTemperature()

            ' A unit forward rate makes bwRate simply 1 / K.
            fwRate = 1
            bwRate = fwRate / K_H2S_hsa(T)
        End Sub

        Function K_H2S_hsa(ByVal Temperature As Double) As Double

            ' At 25 °C the exponent is -23.93 + 9.078 - 2.207 ≈ -17.06, so K ≈ 8.7e-18 and bwRate
            ' ≈ 1.1e17.
            Return 10 ^ (-23.93 + 0.030446 * (Temperature + 273.15) - 0.000024831 * (Temperature + 273.15) ^ 2)
        End Function

    End Class
    ' end of class

End Namespace
