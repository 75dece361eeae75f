Namespace Global.edu.obrelia.zalbemex.modeling.Results
    ''' <summary>
    ''' One row of a line-run output file: the values keyed by the column names of the header line.
    ''' </summary>
    <Serializable()> Public Class PointResult
        Private mValues As New Dictionary(Of String, String)
        Private mCulture As System.Globalization.CultureInfo

        Public Sub New(ByVal names() As String, ByVal values() As String, ByVal culture As System.Globalization.CultureInfo)
            mCulture = culture
            For i As Integer = 0 To Math.Min(names.Length, values.Length) - 1
                mValues(names(i).Trim()) = values(i).Trim()
            Next
        End Sub

        ''' <summary>
        ''' The text of a column, Nothing when the row has no such column.
        ''' </summary>
        Public Function getNonGraphvalue(ByVal name As String) As String
            Dim v As String = Nothing
            mValues.TryGetValue(name.Trim(), v)
            Return v
        End Function

        Public Function getValue(ByVal name As String) As Double
            Dim v As String = getNonGraphvalue(name)
            If v Is Nothing Then Return Double.NaN
            Return Double.Parse(v, mCulture.NumberFormat)
        End Function

        Public Function getFlowPattern() As String
            Return getNonGraphvalue(globalresources.NameList.FLOW_PATTERN)
        End Function

        Public Function getPoint(ByVal xName As String, ByVal yName As String) As util.plot.Point2D
            Return New util.plot.Point2D(getValue(xName), getValue(yName))
        End Function
    End Class
End Namespace
