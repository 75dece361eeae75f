Namespace Global.edu.obrelia.zalbemex.util.io
    ''' <summary>
    ''' One "#Loop" record of a simulation output file. Species arrays are (species)(layer).
    ''' </summary>
    Public Class LoopResult
        Public Simulation_Time, Corrosion_Rate, Super_Saturation, Time_Step, Scaling_Tendency As Double
        Public Corrosion_Allowance, Overall_CorrosionRate As Double
        Public Porosity, PHValue As Double()
        Public Species_Concentration, Species_Flux As Double()()
    End Class
End Namespace
