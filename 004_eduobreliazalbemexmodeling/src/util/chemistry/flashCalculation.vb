Namespace Global.edu.obrelia.zalbemex.util.chemistry
    ''' <summary>
    ''' Isothermal two-phase flash of the 13-slot feed (ChemCalc's order) at T in K and P in bar.
    ''' </summary>
    Public Class flashCalculation
        Public Class results
            ' Vapour mole fractions, V the vapour share of the feed.
            Public Y As Double()
            Public V As Double
        End Class

        ' Wilson (1968) K-values, then Rachford-Rice.
        Public Function flash(ByVal T_K As Double, ByVal pressure As Double, ByVal zi As Double()) As results
            Return rachfordRice(zi, wilsonK(T_K, pressure, zi.Length))
        End Function

        Private Function wilsonK(ByVal T_K As Double, ByVal pressure As Double, ByVal n As Integer) As Double()
            Return Enumerable.Range(0, n).Select(Function(i) ChemCalc.PC(i) / pressure * Math.Exp(5.373 * (1 + ChemCalc.OMEGA(i)) * (1 - ChemCalc.TC(i) / T_K))).ToArray()
        End Function

        ' As flash, but water (slot 3) follows Raoult's law with its saturation pressure (Wagner-Pruss).
        Public Function flashMEG(ByVal T_K As Double, ByVal pressure As Double, ByVal zi As Double()) As results
            Dim K As Double() = wilsonK(T_K, pressure, zi.Length)
            K(3) = ChemCalc.H2Opressure(T_K) / pressure
            Return rachfordRice(zi, K)
        End Function

        ' Solves sum z(K-1)/(1+V(K-1)) = 0 for V in [0,1] by bisection; y = K z / (1 + V(K-1)), normalised.
        Private Function rachfordRice(ByVal z As Double(), ByVal K As Double()) As results
            Dim f = Function(w As Double) Enumerable.Range(0, z.Length).Sum(Function(i) z(i) * (K(i) - 1) / (1 + w * (K(i) - 1)))
            Dim lo As Double = 0, hi As Double = 1, V As Double
            If f(0) <= 0 Then
                V = 0
            ElseIf f(1) >= 0 Then
                V = 1
            Else
                For n As Integer = 1 To 100
                    V = (lo + hi) / 2
                    If f(V) > 0 Then lo = V Else hi = V
                Next
            End If
            Dim y As Double() = Enumerable.Range(0, z.Length).Select(Function(i) K(i) * z(i) / (1 + V * (K(i) - 1))).ToArray()
            Dim s As Double = y.Sum()
            Return New results With {.Y = y.Select(Function(x) x / s).ToArray(), .V = V}
        End Function
    End Class
End Namespace
