Imports System.IO
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel

Namespace corrosion
    ''' <summary>
    ''' The parametric run (Simulation Type "Parametric Run").
    ''' </summary>
    <Serializable()> _
    Public Class BatchModel
        Inherits MultiPlexModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_BATCH_MODEL
        End Sub

        ''' <summary>
        ''' A sweep needs at least one varying parameter.
        ''' </summary>
        Public Overrides Function isReadyForSimulation(Optional ByVal showMessage As Boolean = True) As Boolean
            If showMessage AndAlso mVaryingParams.Count = 0 Then Trace.WriteLine("Select a parameter to vary first.", TraceEventType.Warning.ToString)
            Return mVaryingParams.Count > 0
        End Function

        ''' <summary>
        ''' The header MultiplexModelResult reads: each varying parameter with its values, then the rate.
        ''' </summary>
        Protected Overrides Sub createHeaderForOutputFile(ByVal fs As StreamWriter)
            fs.WriteLine("#")
            fs.WriteLine(joinRow(mVaryingParams.Select(Function(v) v.BaseParam.ParamName & "{" & String.Join("/", v.getValues()) & "}").Concat({NameList.CORROSION_RATE}).ToArray()))
        End Sub

        Public Overrides Sub simulate()
            runSweep(AddressOf rows)
        End Sub

        ''' <summary>
        ''' One point run per combination, written as its values and the rate; the case gets its own values
        ''' back at the end.
        ''' </summary>
        Private Iterator Function rows() As IEnumerable(Of String)
            Dim saved As Double() = mVaryingParams.Select(Function(v) v.BaseParam.getDoubleValue()).ToArray()
            Dim combinations As List(Of ACombination) = genCombinations(genValuesMatrix())
            getParameter(NameList.SIMU_COUNT_TOTAL).setValue(combinations.Count, True, True)
            For Each c As ACombination In combinations
                Dim row As New List(Of Object)(c.getCombination().Cast(Of Object)())
                c.updatePointModel(getCorrosionCase())
                row.Add(runPointModel())
                Yield joinRow(row.ToArray())
            Next
            For i As Integer = 0 To saved.Length - 1
                mVaryingParams(i).BaseParam.setValue(saved(i))
            Next
        End Function

    End Class
End Namespace
