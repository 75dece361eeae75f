Namespace Global.edu.obrelia.zalbemex.util.plot
    ''' <summary>
    ''' Only x can change after construction: setX exists, but y has no setter.
    ''' </summary>
    Public Class Point2D
        Private mX, mY As Double

        Public Sub New(ByVal x As Double, ByVal y As Double)
            ' Both coordinates are stored as given, with no range or NaN check.
            mX = x : mY = y
        End Sub

        Public Function getX() As Double
            Return mX
        End Function

        Public Sub setX(ByVal x As Double)
            mX = x
        End Sub

        Public Function getY() As Double
            Return mY
        End Function
    End Class
End Namespace
