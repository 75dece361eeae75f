' A process tree node bound to one parameter. It turns DONE once the parameter has user input and
' stays IN_PROGRESS before that. Once input exists, its text shows the parameter's value; before
' that, it shows the prefix text it was created with. User-input notifications re-run both steps.
Imports System.Windows.Forms

Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.observer

Namespace process

Public Class ParamNode
    Inherits ProcessNode
    Implements ParamInputListener

    Protected mParam As AbstractParameter

    Public Sub New(ByVal txt As String)
        MyBase.New(txt)
    End Sub

    Public Sub New(ByRef p As AbstractParameter, ByVal txt As String, ByVal preProcs As List(Of ProcessNode))
        ' The text-only constructor leaves mParam Nothing, and identifyNodeState and the String
        ' overload of setNodeValue need it set, as this constructor does.
        Me.New(txt)

        mParam = p
        mParam.registerListener(Me)
        setNodeValue()

        Trace.WriteLine("Create process node for " & Text)

    End Sub

    Public Overrides Sub identifyNodeState()

        If mParam.HasUseInput Then
            setState(ProcessState.DONE)
        Else
            setState(ProcessState.IN_PROGRESS)
        End If

    End Sub

    Public Overrides Sub setNodeValue()
        If mParam IsNot Nothing Then setNodeValue(mParam.getStringValue)
    End Sub

    Public Overloads Sub setNodeValue(ByVal stateValue As String)
        If mParam.HasUseInput Then
            Text = mParam.getStringValue
        Else
            Text = mPrefix
        End If
    End Sub

    Public Sub onGetUserInput(ByVal didUserInput As Boolean) Implements ParamInputListener.onGetUserInput
        identifyNodeState()
        setNodeValue()
    End Sub

End Class

End Namespace
