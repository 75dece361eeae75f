''' <summary>
''' Subclass of AbstractModelFactory that holds the chart-type codes in ThermocorpChartType;
''' getThermocorpFactory creates one shared instance on its first call and returns that same
''' instance afterwards.
''' </summary>
Public Class ThermocorpFactory
    Inherits edu.obrelia.zalbemex.multicorp.factory.AbstractModelFactory

    Public Enum ThermocorpChartType
        POURBAIX = 0
        SLICE = 1
    End Enum
#Region "Local Member"

    Public Shared thermocorpFactory As ThermocorpFactory = Nothing

#End Region
#Region "Region of Singleton"
    Public Shared Function getThermocorpFactory() As ThermocorpFactory
        If thermocorpFactory Is Nothing Then
            thermocorpFactory = New ThermocorpFactory
        End If
        Return thermocorpFactory
    End Function
#End Region

End Class
