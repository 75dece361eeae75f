Namespace Global.edu.obrelia.zalbemex.util.chemistry
    ''' <summary>
    ''' Property correlations. Heat capacities are J/(kg·K), pressures bar, temperatures K unless named.
    ''' </summary>
    Public Class ChemCalc
        Public Const R As Double = 8.314462618 ' J/(mol·K)

        ' The 13 flash slots: CO2, N2, H2S, H2O, CH4, C2H6, C3H8, C4H10, C5H12, C6H14, C7H16, C8H18, MEG.
        ' Critical temperature K, critical pressure bar, acentric factor, molar mass g/mol (Poling et al.).
        Friend Shared ReadOnly TC As Double() = {304.13, 126.2, 373.1, 647.1, 190.56, 305.32, 369.83, 425.12, 469.7, 507.6, 540.2, 568.7, 720.0}
        Friend Shared ReadOnly PC As Double() = {73.77, 33.98, 89.63, 220.64, 45.99, 48.72, 42.48, 37.96, 33.7, 30.25, 27.4, 24.9, 82.0}
        Friend Shared ReadOnly OMEGA As Double() = {0.225, 0.037, 0.09, 0.344, 0.011, 0.099, 0.152, 0.2, 0.252, 0.301, 0.35, 0.399, 0.487}
        Friend Shared ReadOnly MW As Double() = {44.01, 28.014, 34.081, 18.015, 16.043, 30.07, 44.097, 58.123, 72.15, 86.177, 100.204, 114.231, 62.068}

        ' Shomate equation (NIST WebBook), molar Cp turned into J/(kg·K) with molar mass mw in g/mol.
        Private Shared Function shomate(ByVal T_K As Double, ByVal a As Double, ByVal b As Double, ByVal c As Double, ByVal d As Double, ByVal e As Double, ByVal mw As Double) As Double
            Dim t As Double = T_K / 1000
            Return (a + b * t + c * t * t + d * t ^ 3 + e / (t * t)) / mw * 1000
        End Function

        Public Shared Function getCpWater(ByVal T_K As Double) As Double
            Return shomate(T_K, 30.092, 6.832514, 6.793435, -2.53448, 0.082139, 18.015)
        End Function

        Public Shared Function getCpCO2(ByVal T_K As Double) As Double
            Return shomate(T_K, 24.99735, 55.18696, -33.69137, 7.948387, -0.136638, 44.01)
        End Function

        Public Shared Function getCpCH4(ByVal T_K As Double) As Double
            Return shomate(T_K, -0.703029, 108.4773, -42.52157, 5.862788, 0.678565, 16.043)
        End Function

        Public Shared Function getCpH2S(ByVal T_K As Double) As Double
            Return shomate(T_K, 26.88412, 18.67809, 3.434203, -3.378702, 0.135882, 34.081)
        End Function

        ' Liquid water at 25 °C, J/(kg·K).
        Public Shared Function getCpWaterliq() As Double
            Return 4181.3
        End Function

        ' Water saturation pressure in bar, Wagner and Pruss (1993), 273.16 K to 647.096 K.
        Public Shared Function H2Opressure(ByVal T_K As Double) As Double
            Dim tau As Double = 1 - T_K / 647.096
            Return 220.64 * Math.Exp(647.096 / T_K * (-7.85951783 * tau + 1.84408259 * tau ^ 1.5 - 11.7866497 * tau ^ 3 +
                22.6807411 * tau ^ 3.5 - 15.9618719 * tau ^ 4 + 1.80122502 * tau ^ 7.5))
        End Function

        ' Liquid water density in kg/m³ at T_C in °C, Kell (1975), 0 to 150 °C.
        Public Shared Function calcWaterDensity(ByVal T_C As Double) As Double
            Return (999.83952 + 16.945176 * T_C - 0.0079870401 * T_C ^ 2 - 0.000046170461 * T_C ^ 3 +
                0.00000010556302 * T_C ^ 4 - 0.00000000028054253 * T_C ^ 5) / (1 + 0.01687985 * T_C)
        End Function

        ' Gas density at standard conditions (15 °C, 1.01325 bar) from its density at TgK, PgBar (ideal gas law).
        Public Shared Function calStdDensity(ByVal TgK As Double, ByVal PgBar As Double, ByVal gasDensity As Double) As Double
            Return gasDensity * (1.01325 / PgBar) * (TgK / 288.15)
        End Function
    End Class
End Namespace
