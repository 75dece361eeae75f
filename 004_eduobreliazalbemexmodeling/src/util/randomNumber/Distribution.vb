Namespace Global.edu.obrelia.zalbemex.util.randomNumber
    ' The distribution a RandomParameter draws from; callers only store it.
    Public Class Distribution
    End Class
End Namespace
