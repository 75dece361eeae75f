Namespace Global.edu.obrelia.zalbemex.util.plot
    ''' <summary>
    ''' A curve of Point2D. It keeps the caller's list, so points added to it later belong to the series.
    ''' </summary>
    Public Class Series
        Private mPoints As ArrayList
        Private mTitle As String
        Public LineThickness As Integer = 1
        Public LineColor As System.Drawing.Color = System.Drawing.Color.Black

        Public Sub New(ByVal points As ArrayList, ByVal title As String)
            mPoints = points
            mTitle = title
        End Sub

        Public Function getNofPoints() As Integer
            Return mPoints.Count
        End Function

        Public Function getXValues() As List(Of Double)
            Return (From p As Point2D In mPoints Select p.getX()).ToList()
        End Function

        Public Function getYValues() As List(Of Double)
            Return (From p As Point2D In mPoints Select p.getY()).ToList()
        End Function
    End Class
End Namespace
