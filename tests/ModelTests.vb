Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.globalresources.settings
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports Xunit

''' <summary>
''' Checks the parameter model through a prototype AbstractSetting that is read from a small default
''' XML document. Clones must be independent of the prototype, notify their listeners and track
''' modification, and a model written to XML must read back into a fresh clone. The settings test
''' passes DataController.loadSettings an in-memory document through IDataConnect and reads a value
''' back by group and name. The constructor sets the global licence flag first, and xUnit builds a
''' new instance for each test, so every test starts from an unmodified prototype.
''' </summary>
Public Class ModelTests

    Private Class ValueRecorder
        Implements ParameterValueChangeListener
        Public ReadOnly Values As New List(Of String)
        Public Sub onParamValueChanged(ByRef sender As AbstractParameter) Implements ParameterValueChangeListener.onParamValueChanged
            ' Records each new value as text, in the order the listener is called.
            Values.Add(sender.getStringValue())
        End Sub
        Public Sub markOutOfSoftLimits(ByVal resultOfCheck As String) Implements ParameterValueChangeListener.markOutOfSoftLimits
        End Sub
    End Class

    ''' <summary>Hands loadSettings a small settings document instead of the user's file.</summary>
    Private Class SettingsText
        Implements IDataConnect
        ''' <summary>
        ''' Ignores the path and returns the same document every time: an option parameter at the
        ''' top of the Settings group and a string parameter inside its Colors subgroup.
        ''' </summary>
        Public Function Read(ByVal path As String) As Object Implements IDataConnect.Read
            Return XDocument.Parse("<MulticorpProperties><ParamGroup name='Settings'><Parameter className='edu.obrelia.zalbemex.modeling.param.OptionParameter' name='Language' options='LANGUAGE_OPTIONS' currentSelection='0'/>" &
                "<ParamGroup name='Colors'><Parameter " & StringParam & " name='Trace BG Color' currentValue='red'/></ParamGroup></ParamGroup></MulticorpProperties>")
        End Function
        ''' <summary>
        ''' Writes are discarded, so no test changes a settings file on disk.
        ''' </summary>
        Public Sub Write(ByVal data As Object, ByVal path As String) Implements IDataConnect.Write
        End Sub
    End Class

    Private Const StringParam As String = "className='edu.obrelia.zalbemex.modeling.param.StringParameter'"
    Private ReadOnly proto As New AbstractSetting("Site")

    Public Sub New()
        ' Set before the prototype is built, because with the flag False model construction can be
        ' refused.
        AbstractModel.isLicenseValid = True
        ' A prototype read from a small default document: one own parameter and one in a group.
        proto.readDefaultValue(XDocument.Parse("<Defaults><ParamGroup name='Site'><Parameter " & StringParam & " name='Owner' defaultValue='North'/>" &
            "<ParamGroup name='Pipe'><Parameter " & StringParam & " name='Steel' defaultValue='X65'/></ParamGroup></ParamGroup></Defaults>"), True)
    End Sub

    <Fact>
    Public Sub AChangeInACloneReachesItsListenersAndMarksItButNotThePrototype()
        Dim copy As AbstractModel = proto.Clone()
        Dim heard As New ValueRecorder
        ' The listener is registered on the nested parameter looked up by group and name, while
        ' the change below uses the name alone, so both lookups must reach the same parameter.
        copy.getParameter("Pipe", "Steel").registerListener(heard)

        copy.getParameter("Steel").setValue("13Cr")

        Assert.Equal({"13Cr"}, heard.Values)
        Assert.True(copy.isModified())
        ' An unmodified prototype that keeps X65 shows that Clone copies the parameters rather
        ' than sharing them.
        Assert.False(proto.isModified())
        Assert.Equal("X65", proto.getParameter("Steel").getStringValue())
        Assert.Equal("North", copy.getParameter("Owner").getStringValue())
    End Sub

    <Fact>
    Public Sub AWrittenModelReadsBackIntoAFreshClone()
        Dim edited As AbstractModel = proto.Clone()
        edited.getParameter("Steel").setValue("13Cr")
        edited.getParameter("Owner").setValue("South")
        ' The model's element is wrapped in a MulticorpInput root, which readInputValue then reads
        ' back.
        Dim saved As New XDocument(New XElement("MulticorpInput", edited.createXElement()))

        Dim opened As AbstractModel = proto.Clone()
        opened.readInputValue(saved)

        Assert.Equal("13Cr", opened.getParameter("Pipe", "Steel").getStringValue())
        Assert.Equal("South", opened.getParameter("Owner").getStringValue())
    End Sub

    <Fact>
    Public Sub SettingsAreBuiltFromTheSettingsDataAndTheLanguageFollowsTheCulture()
        DataController.setupUnitSystem()
        DataController.loadSettings(New SettingsText)
        Assert.Equal("red", DataController.getSettingValueByName("Colors", "Trace BG Color"))
        ' The Language option in the document has selection 0, yet the returned culture must equal
        ' the current culture.
        Assert.Equal(Globalization.CultureInfo.CurrentCulture.Name, DataController.getCultureInfo().Name)
    End Sub

End Class
