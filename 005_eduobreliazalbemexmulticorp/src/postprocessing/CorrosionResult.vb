' Abstract base for loading and showing corrosion simulation output, registered in the corrosion
' case under a fixed model name. Loading goes through doLoadData, fed either from the case's
' latest output file, a given path, or a file dialog for the dynamic analysis type. Readiness
' depends on the corrosion model's simulation having finished; the model counts as done only when
' subclasses report the load, parameter-selection and display stages as finished. The loaded,
' selected and displayed flags are Shared, so every instance reads and writes the same three
' values.
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.modeling.controller

Namespace postprocessing
<Serializable()> Public MustInherit Class CorrosionResult
    Inherits AbstractModel

#Region "Data members"
    ''' <summary>
    ''' Shared flags: setting one through any instance's property changes it for all instances.
    ''' </summary>
    Protected Shared mHasData As Boolean = False
    Protected Shared mIsDisplayed As Boolean = False
    Protected Shared mIsDataSet As Boolean = False
    Protected mCorrosionResultName As String
    ''' <summary>
    ''' Excluded from serialization, so after deserialization it starts as Nothing.
    ''' </summary>
    <NonSerialized()> Protected outputFileReader As System.IO.StreamReader

    Public Enum ANALYSIS_TYPE
        Initial
        Final
        Dynamic
        History
        Profile
    End Enum

    Private currAnalysisType As ANALYSIS_TYPE

#End Region

#Region "Constructor"
    Public Sub New()
        mModelName = NameList.MODEL_NAME_CORROSION_RESULT
        mModelType = NameList.MODEL_TYPE_CORROSION_RESULT
    End Sub

    ''' <summary>
    ''' Registers itself in the given aggregate when one is passed, then evaluates its state.
    ''' </summary>
    Public Sub New(ByRef cc As AggregateModel)
        MyBase.New(cc, NameList.MODEL_NAME_CORROSION_RESULT)

        If cc IsNot Nothing Then
            cc.setModel(NameList.MODEL_NAME_CORROSION_RESULT, Me)
        End If

        mModelType = NameList.MODEL_TYPE_CORROSION_RESULT

        identifyState()

    End Sub
#End Region


    Public Overridable Function hasData() As Boolean

    End Function

    Public MustOverride Sub doLoadData(ByVal newPath As String)
    Public MustOverride Function getLoadState() As ModelState
    Public MustOverride Function getParameterSelectionState() As ModelState
    Public MustOverride Function getDisplayState() As ModelState

    ''' <summary>
    ''' Only the line run writes a flow-viewer report.
    ''' </summary>
    Public Overridable Sub generateFlotoolsReport(ByVal path As String)
        Trace.WriteLine("No flow-viewer report for " & ModelName, TraceEventType.Error.ToString)
    End Sub

    ''' <summary>
    ''' Results are only usable once the corrosion model's simulation state is Finished.
    ''' </summary>
    Public Overrides Function arePreprocsDone() As Boolean
        Dim corrMod As CorrosionModel = mCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL)

        If corrMod.SimulationState <> CorrosionModel.SIMULATION_STATE.Finished Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Stages are checked in order load, parameter selection, display; the first unfinished one
    ''' makes this false.
    ''' </summary>
    Public Overrides Function areSubProcsDone() As Boolean

        If getLoadState() <> ModelState.FINISHED Then
            Return False
        End If

        If getParameterSelectionState() <> ModelState.FINISHED Then
            Return False
        End If

        If getDisplayState() <> ModelState.FINISHED Then
            Return False
        End If

        Return True
    End Function

    Public Overrides Sub listenToPrerequisiteModels()
        listenToModel(mCorrosionCase.getModel(NameList.MODEL_TYPE_CORROSION_MODEL))
    End Sub


    ''' <summary>
    ''' Shared reset that hands Nothing to the result manager.
    ''' </summary>
    Public Shared Sub clear()
        CorrosionResultManager.setCorrosionResult(Nothing)
    End Sub

#Region "Loading data from file(s)."
    ''' <summary>
    ''' Loads the case file manager's latest output file, or only traces an error when there is
    ''' none.
    ''' </summary>
    Public Sub loadCurrentData()
        If DataController.getCorrosionCase().fileManager.getLatestOutputFile() IsNot Nothing Then
            doLoadData(DataController.getCorrosionCase().fileManager.getLatestOutputFile())
        Else
            Trace.WriteLine("Failed to find simulation output file!", TraceEventType.Error.ToString())
        End If
    End Sub

    Public Sub loadSelectData(ByVal filePath As String)
        doLoadData(filePath)
    End Sub

    Public Overrides Function getModelType() As String
        Return MyBase.ModelType
    End Function

    Protected Function parseDoublesFromString(ByVal str As String) As Double()
        Return parseDoublesFromString(str, System.Globalization.CultureInfo.CurrentCulture())
    End Function

    'Will split string using local system list separator
    Protected Function parseDoublesFromString(ByVal str As String, ByRef culture As System.Globalization.CultureInfo) As Double()
        If str Is Nothing Then
            Return Nothing
        End If

        Dim numberStrings() As String = str.Split(culture.TextInfo.ListSeparator)
        Dim numbers(numberStrings.Length - 1) As Double

        For i As Integer = 0 To numberStrings.Length - 1
            Try
                numbers(i) = Double.Parse(numberStrings(i), culture.NumberFormat)
            Catch ex As Exception
                Trace.WriteLine("ERROR: String " + numberStrings(i) + " can not be parsed into double." + vbCrLf + "It is part of " + str, TraceEventType.Error.ToString)
                numbers(i) = Double.NaN
                Throw ex
            End Try
        Next

        Return numbers
    End Function

    Public Sub notifyDataListener()
        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each lt As IListener In mModelListener
            If TypeOf lt Is OutputResultListener Then
                DirectCast(lt, OutputResultListener).onOutputDataLoaded()
            End If
        Next
    End Sub

    Public Sub notifyAnalysisTypeListener()
        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each lt As IListener In mModelListener
            If TypeOf lt Is AnalysisTypeListener Then
                DirectCast(lt, AnalysisTypeListener).onAnalysisTypeChanged()
            End If
        Next
    End Sub
#End Region

    Public Property IsDataLoaded() As Boolean
        Get
            Return mHasData
        End Get
        Set(ByVal value As Boolean)
            mHasData = value
        End Set
    End Property

    Public Property IsDataSelected() As Boolean
        Get
            Return mIsDataSet
        End Get
        Set(ByVal value As Boolean)
            mIsDataSet = value
        End Set
    End Property

    Public Property IsGraphDisplayed() As Boolean
        Get
            Return mIsDisplayed
        End Get
        Set(ByVal value As Boolean)
            mIsDisplayed = value
        End Set
    End Property

    Public Overrides Sub addSection()
        ' There is no sections to add
    End Sub
    Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
        ' There is no section to add
    End Sub

    ''' <summary>
    ''' Dynamic analysis asks for an output file and loads it without changing the stored analysis
    ''' type. Other types just set CurrentAnalysisType. Listeners are notified in both cases, even
    ''' when the dialog is cancelled.
    ''' </summary>
    Public Sub selectAnalysisType(ByVal at As ANALYSIS_TYPE)
        ' This is the method that selects current analysis

        If at = ANALYSIS_TYPE.Dynamic Then
            Using diaOpenFile As New OpenFileDialog()
            diaOpenFile.Title = "Select Output File"
            diaOpenFile.Filter = NameList.FILTER_MULTICORP_OUTPUT
            diaOpenFile.ShowDialog()

            ' A cancelled dialog leaves FileName empty, so nothing is loaded.
            If Not String.IsNullOrEmpty(diaOpenFile.FileName) Then
                doLoadData(diaOpenFile.FileName)
            End If
            End Using
        Else
            ' Must change analysis type here
            CurrentAnalysisType = at
        End If

        notifyAnalysisTypeListener()
    End Sub

    Public Property CurrentAnalysisType() As ANALYSIS_TYPE
        Get
            Return currAnalysisType
        End Get
        Set(ByVal value As ANALYSIS_TYPE)
            currAnalysisType = value
        End Set
    End Property

End Class
End Namespace
