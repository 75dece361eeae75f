' Base tree node for a process step. It holds display text with a default and a prefix, a process
' state whose value doubles as the node's image index, and listeners that are told about that
' state. Subclasses decide the state in identifyNodeState, which updateStateSafely runs on the
' TreeView's thread. Shared counters are raised by every constructor along the class chain.
Imports System.Drawing
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.modeling.observer

Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller

Namespace process

Public Class ProcessNode
    Inherits TreeNode
    Implements INotifier
    Private isInstanceDisposed As Boolean = False
    ' Process level indicated by
    ' color and character in the Node,
    ' the preceeding number indicates the Instance(Index in the collection) index of the Process Step Item in the collection
    ' e.g. "1 [*] "Step1""
    ' this prefix can be "#" which shows potential future prefix
    Protected Shared mInstancesCurrentCount As Integer = 0
    ''' <summary>
    ''' Both shared counters only go up here, once for each constructor that runs, so a node built
    ''' through ModelNode adds two.
    ''' </summary>
    Protected Shared mInstancesAbsoluteCount As Integer = 0


    ''' <summary>
    ''' Reports ProcessNode's own private index, fixed when its constructor ran. Same-named fields
    ''' in subclasses are separate and are not returned.
    ''' </summary>
    Public ReadOnly Property InstanceIndex As Integer
        Get
            Return mInstanceIndex
        End Get
    End Property
    Public Shared ReadOnly Property InstancesCurrentCount As Integer
        Get
            Return mInstancesCurrentCount
        End Get
    End Property

    Public Shared ReadOnly Property InstancesAbsoluteCount As Integer
        Get
            Return mInstancesAbsoluteCount
        End Get
    End Property

    Private mName As String ' Node name

    ''' <summary>
    ''' A node starts as LOCKED. markState puts the state value straight into ImageIndex, so the
    ''' tree's ImageList must hold an image for each ProcessState value at that position.
    ''' </summary>
    Private mProcessState As Integer = ProcessState.LOCKED
    Protected mNodeImages As ImageList
    Protected mListener As List(Of IListener)
    Protected mPrefix As String = Nothing
    Protected mPreProcNames() As String
    Protected mDefaultText As String

    Private mInstanceIndex As Integer = 0

    Private Property setInstancesCurrentCount As Integer
        Get
            Return mInstancesCurrentCount
        End Get
        Set(value As Integer)
            mInstancesCurrentCount = value
        End Set
    End Property

    ''' <summary>
    ''' This constructor sets no text, so mDefaultText and mPrefix stay Nothing.
    ''' </summary>
    Public Sub New()
        ForeColor = Color.Blue

        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub

    Public Sub New(ByVal txt As String)
        Text = txt
        mDefaultText = txt
        ' The original text is kept as the default for resetTextToDefault and as the prefix
        ' ParamNode shows before user input.
        mPrefix = txt
        Trace.WriteLine("Create process node for " & Text)


        mInstancesAbsoluteCount += 1
        mInstanceIndex = mInstancesAbsoluteCount
        setInstancesCurrentCount += 1
    End Sub

    Public Overridable Sub buildSubProcs()

    End Sub

    Public Overridable Sub checkInitState()

    End Sub

    Public Sub setText(ByVal nodTxt As String)
        Text = nodTxt
    End Sub

    Public Sub resetTextToDefault()
        Text = mDefaultText
    End Sub

    Public Function getName() As String
        Return mName
    End Function

    Public Sub setState(ByVal state As Integer)
        ' A repeated call with the same state skips markState, so the icon changes only on a real
        ' state change.
        If mProcessState = state Then
            Exit Sub
        End If
        mProcessState = state
        markState(state)
    End Sub

    Public Function getState() As Integer
        Return mProcessState
    End Function

    ''' <summary>
    ''' Example: Text "Mesh" in state DONE gives "Mesh is done". A state outside the four cases
    ''' leaves the bare name.
    ''' </summary>
    Public Sub setToolTipText(Optional ByVal NodeName As String = Nothing)
        If NodeName Is Nothing Then
            ToolTipText = Text
        Else
            ToolTipText = NodeName
        End If
        ' Add additional status information for tooltip 
        Select Case getState()
            Case ProcessState.DONE
                ToolTipText = ToolTipText + " is done"
            Case ProcessState.IN_PROGRESS
                ToolTipText = ToolTipText + " is in progress"
            Case ProcessState.LOCKED
                ToolTipText = ToolTipText + " is locked"
            Case ProcessState.NOT_REQUIRED
                ToolTipText = ToolTipText + " is not required"
        End Select
    End Sub

    Private Delegate Sub changeNodeIconSafely()
    Protected Sub updateStateSafely()
        ' A node not yet placed in a TreeView is left unchanged.
        If TreeView Is Nothing Then
            Return
        End If

        ' Off the UI thread, the method re-enters itself through Invoke, which blocks until the UI
        ' thread has run identifyNodeState.
        If TreeView.InvokeRequired Then
            Dim d As New changeNodeIconSafely(AddressOf Me.updateStateSafely)
            TreeView.Invoke(d, Nothing)
        Else
            identifyNodeState()
        End If
    End Sub

    Public Overridable Sub identifyNodeState()

    End Sub

    Public Overridable Function areAllSubProcsDone() As Boolean
        Return True
    End Function

    Public Overridable Function areAllPreProcsDone() As Boolean
        Return True
    End Function

    Public Overridable Sub setNodeValue()

    End Sub

    Public Sub markState(ByVal stateIndx As Integer)
        Me.ImageIndex = stateIndx
        Me.SelectedImageIndex = stateIndx
    End Sub


    Public Sub clearListener()

    End Sub

    ''' <summary>
    ''' The msg argument is not used. Only listeners implementing ProcessStateListener receive the
    ''' current state; other listeners are skipped.
    ''' </summary>
    Public Sub notifyListeners(ByVal msg As String) Implements INotifier.notifyListeners
        If mListener Is Nothing Then Exit Sub
        For Each vlist As IListener In mListener
            If TypeOf vlist Is ProcessStateListener Then
                CType(vlist, ProcessStateListener).onPreProcStateChange(mProcessState)
            End If
        Next
    End Sub

    Public Sub registerListener(ByVal vl As IListener) Implements INotifier.registerListener
        If mListener Is Nothing Then
            ' The list is created on first registration. Duplicates are not rejected, so a
            ' listener added twice is called twice.
            mListener = New List(Of IListener)
        End If

        mListener.Add(vl)
    End Sub

    Public Sub removeListener(ByVal vl As IListener) Implements INotifier.removeListener
        If mListener Is Nothing Then Exit Sub
        ' List.Remove drops only the first matching entry.
        mListener.Remove(vl)
    End Sub


    Public Sub listenToPreprocs()

    End Sub

    Public Sub removeFromTreeView()

    End Sub

End Class
End Namespace
