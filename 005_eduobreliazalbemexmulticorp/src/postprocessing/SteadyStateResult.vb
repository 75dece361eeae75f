Imports System.Windows.Forms

Namespace postprocessing
''' <summary>
''' Plain public fields, one record per steady-state result. LoopTime is the only integer field and
''' all others are doubles.
''' </summary>
Public Class SteadyStateResult
    'It's good practice to declare the result properties as public so that you
    'are able to send and retrieve data in any format, but encapsulate access at the controls
    Public CorrosionRate As Double
    Public LoopTime As Integer
    Public YValue As Double
    Public IronDissolution As Double
    Public HPlusReduction As Double
    Public H2OReduction As Double
    Public H2CO3Reduction As Double
    Public HAcReduction As Double
    Public NetAnodicCurve As Double
    Public NetCathodicCurve As Double
    Public SweepCurve As Double
    Public O2Reduction As Double
    Public H2SReduction As Double

End Class
End Namespace
