Imports System.Drawing

Namespace Global.edu.obrelia.zalbemex.util.plot
    Public Class ScatterPlot
        Private mSeries As Series()
        Private mBox As RectangleF
        Public XAxisName As String
        Public YAxisName As String

        Public Sub New(ByVal series As Series(), ByVal xAxisName As String, ByVal yAxisName As String, ByVal box As RectangleF)
            mSeries = series
            Me.XAxisName = xAxisName
            Me.YAxisName = yAxisName
            mBox = box
        End Sub

        Public Function getSeries() As Series()
            Return mSeries
        End Function

        ''' <summary>
        ''' The x range from Left to Right, the y range from Top to Bottom.
        ''' </summary>
        Public Function getBoundingBox() As RectangleF
            Return mBox
        End Function

        Public Sub setBoundingBox(ByVal box As RectangleF)
            mBox = box
        End Sub

        Public Sub changeBoundingSize(ByVal newW As Double, ByVal newH As Double)
            mBox.Width = CSng(newW)
            mBox.Height = CSng(newH)
        End Sub

        ' Gives each series its own colour from a fixed palette, in order.
        Public Sub createSeriesColors()
            Dim palette As Color() = {Color.Blue, Color.Red, Color.Green, Color.Orange, Color.Purple, Color.Brown}
            For i As Integer = 0 To mSeries.Length - 1
                mSeries(i).LineColor = palette(i Mod palette.Length)
            Next
        End Sub
    End Class
End Namespace
