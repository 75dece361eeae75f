' Abstract base for a parameter that is varied over a set of values, linked to the Parameter it
' varies. Subclasses supply the values through getValues, which returns Nothing here, and define
' ValidateRange. The class itself keeps a current value and tells listeners when it is set.
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller

Namespace param

<Serializable()>
Public MustInherit Class VaryingParameter
    Inherits AbstractParameter

    '////////////////////////////////////////////////////////////////////
    ' This is a parameter which has an array of values. This
    ' parameter object is used by Parametric Study.

    Protected mParam As Parameter ' The Original parameter it comes from

    Protected mCurrentUnitIndex As Integer
    Private mValid As Boolean
    Public Property Vaild() As Boolean
        Get
            Return mValid
        End Get
        Set(ByVal valid As Boolean)
            mValid = valid
        End Set
    End Property
    Protected mCurrentValue As Double
    Public MustOverride Sub ValidateRange()
    Protected Shared postfix As String = "(V)"

    Public Sub New(ByRef user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
    End Sub

    Public Sub New(ByRef user As AbstractModel, ByVal para As Parameter)
        ' The name is derived from the base name: base "Temperature" gives "Temperature(V)".
        MyBase.New(user, para.ParamName & postfix)
        mParam = para
    End Sub

    Public Overrides Function getTagName() As String
        Return "VaryingParameter"
    End Function

    ReadOnly Property BaseParam() As Parameter
        Get
            Return Me.mParam
        End Get
    End Property

    ''' <summary>
    ''' This always flags the owner as modified and notifies listeners, even if current is
    ''' unchanged. mUser must not be Nothing, or a NullReferenceException is raised.
    ''' </summary>
    Public Sub setCurrent(ByVal current As Double)
        mCurrentValue = current
        mUser.setModified(True)
        Me.notifyListeners("")

    End Sub

    Public Function getCurrentValue() As Double
        Return mCurrentValue
    End Function

    Public Function getParameter() As Parameter
        Return mParam
    End Function

    Public Sub setParameter(ByVal base As Parameter)
        mParam = base
    End Sub

    Public Overridable Function getValues() As Double()
        Return Nothing
    End Function

End Class

End Namespace
