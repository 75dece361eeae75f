Imports System.IO
Imports Ionic.Zip
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.tracer
Imports Xunit

''' <summary>
''' Follows a trace message into a saved case archive and runs a settings file through save and
''' reload, using files under the temp path.
''' </summary>
Public Class CoreTests

    ' The smallest case: the archive needs only its file manager.
    Private Class TraceCase
        Inherits AggregateModel
        Public Sub New()
            ' CaseName "traced" becomes the archive's file name, as the test opens it below; the
            ' other overrides do nothing or return Nothing, 0 or False.
            mFileManager = New InputFileManager() With {.CaseName = "traced"}
        End Sub
        Public Overrides Sub setModel(ByVal modelName As String, ByVal model As AbstractModel) : End Sub
        Public Overrides Function getModel(ByVal modelName As String) As AbstractModel : End Function
        Public Overrides Function getCurrentSection() As ParamRow : End Function
        Public Overrides Function getCurrentPoint() As Integer : End Function
        Public Overrides Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean) : End Sub
        Public Overrides Sub setCurrentSection(ByRef section As ParamRow) : End Sub
        Public Overrides Sub setCurrentPoint(ByRef point As Integer) : End Sub
        Public Overrides Function readyForLineModel() As Boolean : End Function
    End Class

    <Fact>
    Public Sub ATraceReachesTheLogInTheCaseArchive()
        AbstractModel.isLicenseValid = True
        Dim cc As New TraceCase()
        DataController.setCorrosionCase(cc)
        cc.fileManager.saveXMLTemp(New XDocument(New XElement("MulticorpInput")))
        ' The trailing "/" is needed because the archive path below is built by plain string
        ' concatenation. The trace manager is set only after the case is registered and its folder
        ' is set.
        Dim dir As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()) & "/"
        Directory.CreateDirectory(dir)
        cc.fileManager.CaseDir = dir
        DataController.TraceManager = New TraceManager()

        ' Trace.WriteLine with a category writes "category: message", which gives the "Warning:
        ' pipe trace 42" looked for in the archive.
        Trace.WriteLine("pipe trace 42", TraceEventType.Warning.ToString())

        Assert.True(cc.fileManager.saveMCORP())
        Using zip As ZipFile = ZipFile.Read(dir & "traced" & NameList.MULTICORP_ARCHIVE_FILE_EXT)
            ' Single requires exactly one archive entry with the trace extension.
            Dim log As ZipEntry = zip.Entries.Single(Function(e) e.FileName.EndsWith(NameList.MULTICORP_TRACE_FILE_EXT))
            Using r As New StreamReader(log.OpenReader())
                Assert.Contains("Warning: pipe trace 42", r.ReadToEnd())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ASavedSettingLoadsAgain()
        AbstractModel.isLicenseValid = True
        DataController.setupUnitSystem()
        ' A fresh file name for each run, set before loadSettings so that this file is the one
        ' read and then saved.
        DataController.USER_SETTINGS_PATH = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString() & ".xml")
        File.WriteAllText(DataController.USER_SETTINGS_PATH, "<MulticorpProperties><ParamGroup name='Settings'>" &
            "<Parameter className='edu.obrelia.zalbemex.modeling.param.OptionParameter' name='Language' options='LANGUAGE_OPTIONS' currentSelection='0'/>" &
            "<Parameter className='edu.obrelia.zalbemex.modeling.param.Parameter' name='Data Retrive Interval' unitType='TIME' units='time_units' defaultValue='10' currentValue='25'/>" &
            "</ParamGroup></MulticorpProperties>")

        DataController.loadSettings()
        Assert.Equal(25.0, CDbl(DataController.getSettingValueByName("Data Retrive Interval")))
        DataController.getAllSettings().getParameter("Data Retrive Interval").setValue(40.0)
        DataController.getAllSettings().saveSettings()
        DataController.loadSettings()

        ' Reading 40 after the save and reload shows that saveSettings writes the file that
        ' loadSettings reads.
        Assert.Equal(40.0, CDbl(DataController.getSettingValueByName("Data Retrive Interval")))
    End Sub

End Class
