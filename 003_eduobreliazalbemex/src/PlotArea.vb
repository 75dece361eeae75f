Imports edu.obrelia.zalbemex.util.plot

''' <summary>
''' Draws a ScatterPlot: each series as a line in its colour and thickness, the axis names, and the
''' x and y range, which is the plot's box widened to hold every point (an empty box: the points').
''' </summary>
Public Class PlotArea
    Inherits Control

    Private mPlot As ScatterPlot

    Public Sub New()
        DoubleBuffered = True
        ResizeRedraw = True
        BackColor = Color.White
    End Sub

    ''' <summary>
    ''' Setting it, also to the same plot with more points, redraws it.
    ''' </summary>
    Public Property Plot As ScatterPlot
        Get
            Return mPlot
        End Get
        Set(ByVal value As ScatterPlot)
            mPlot = value
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        If mPlot Is Nothing Then Return
        Try
            Dim series = mPlot.getSeries().Where(Function(s) s IsNot Nothing AndAlso s.getNofPoints() > 0).ToList()
            Dim box = mPlot.getBoundingBox()
            Dim xs = series.SelectMany(Function(s) s.getXValues()).ToList()
            Dim ys = series.SelectMany(Function(s) s.getYValues()).ToList()
            If Not box.IsEmpty Then
                xs.AddRange({box.Left, box.Right})
                ys.AddRange({box.Top, box.Bottom})
            End If
            If xs.Count = 0 Then Return
            Dim x0 = xs.Min(), x1 = Math.Max(xs.Max(), x0 + 0.000001), y0 = ys.Min(), y1 = Math.Max(ys.Max(), y0 + 0.000001)
            Dim area As New Rectangle(60, 20, Width - 80, Height - 60)
            Dim g = e.Graphics
            g.DrawRectangle(Pens.Black, area)
            g.DrawString(mPlot.YAxisName, Font, Brushes.Black, 2, 2)
            g.DrawString(y1.ToString("G4"), Font, Brushes.Black, 2, area.Top)
            g.DrawString(y0.ToString("G4"), Font, Brushes.Black, 2, area.Bottom - Font.Height)
            g.DrawString(x0.ToString("G4"), Font, Brushes.Black, area.Left, area.Bottom + 2)
            g.DrawString(x1.ToString("G4"), Font, Brushes.Black, area.Right - 40, area.Bottom + 2)
            g.DrawString(mPlot.XAxisName, Font, Brushes.Black, area.Left + area.Width \ 2 - 40, area.Bottom + 4 + Font.Height)
            For Each s In series
                Dim points = s.getXValues().Zip(s.getYValues(), Function(x, y) New PointF(CSng(area.Left + (x - x0) / (x1 - x0) * area.Width), CSng(area.Bottom - (y - y0) / (y1 - y0) * area.Height))).ToArray()
                Using pen As New Pen(s.LineColor, s.LineThickness)
                    If points.Length > 1 Then g.DrawLines(pen, points) Else g.DrawEllipse(pen, points(0).X - 2, points(0).Y - 2, 4, 4)
                End Using
            Next
        Catch ex As InvalidOperationException
            ' A running model added a point while it was read: the next refresh draws it.
        End Try
    End Sub

End Class
