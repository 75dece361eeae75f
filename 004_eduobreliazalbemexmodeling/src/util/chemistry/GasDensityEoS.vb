Namespace Global.edu.obrelia.zalbemex.util.chemistry
    Public Class GasDensityEoS
        ''' <summary>
        ''' Gas density in kg/m³ at T in K and P in bar for mole fractions in ChemCalc's 13 slots:
        ''' Peng-Robinson (1976), van der Waals mixing without interaction terms, vapour root.
        ''' </summary>
        Public Function CalcGasDensity(ByVal T_K As Double, ByVal P As Double, ByVal molarFrac As Double()) As Double
            Dim R As Double = ChemCalc.R, Pa As Double = P * 100000.0
            Dim n As Integer = molarFrac.Length
            Dim a(n - 1), b(n - 1) As Double
            Dim am, bm, mw As Double
            For i As Integer = 0 To n - 1
                Dim kappa As Double = 0.37464 + 1.54226 * ChemCalc.OMEGA(i) - 0.26992 * ChemCalc.OMEGA(i) ^ 2
                Dim alpha As Double = (1 + kappa * (1 - Math.Sqrt(T_K / ChemCalc.TC(i)))) ^ 2
                a(i) = 0.45724 * (R * ChemCalc.TC(i)) ^ 2 / (ChemCalc.PC(i) * 100000.0) * alpha
                b(i) = 0.0778 * R * ChemCalc.TC(i) / (ChemCalc.PC(i) * 100000.0)
                bm += molarFrac(i) * b(i)
                mw += molarFrac(i) * ChemCalc.MW(i) / 1000
            Next
            For i As Integer = 0 To n - 1
                For j As Integer = 0 To n - 1
                    am += molarFrac(i) * molarFrac(j) * Math.Sqrt(a(i) * a(j))
                Next
            Next
            Dim A_ As Double = am * Pa / (R * T_K) ^ 2, B_ As Double = bm * Pa / (R * T_K)
            Dim c2 As Double = -(1 - B_), c1 As Double = A_ - 3 * B_ ^ 2 - 2 * B_, c0 As Double = -(A_ * B_ - B_ ^ 2 - B_ ^ 3)
            ' Newton from above every root (Cauchy bound) falls monotonically to the largest root.
            Dim Z As Double = 1 + Math.Max(Math.Abs(c2), Math.Max(Math.Abs(c1), Math.Abs(c0)))
            For k As Integer = 1 To 100
                Z -= (((Z + c2) * Z + c1) * Z + c0) / ((3 * Z + 2 * c2) * Z + c1)
            Next
            Return Pa * mw / (Z * R * T_K)
        End Function
    End Class
End Namespace
