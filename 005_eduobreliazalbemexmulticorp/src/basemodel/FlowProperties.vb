' Defines a serializable parameter group that adds nothing to ParamGroup; it only passes its
' parent model and name to the base constructor.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param

Namespace basemodel
    <[Serializable]> _
    Public Class FlowProperties
        Inherits ParamGroup

        Public Sub New(ByRef parent As AbstractModel, ByVal name As String)
            MyBase.New(parent, name)

        End Sub

    End Class
End Namespace
