' Shared hub that holds the program's paths, user settings, saved parameter configuration and open
' corrosion cases, all in shared fields. The shared constructor fixes the paths from the
' executable folder, the roaming AppData folder and NameList. initialize then sets up units,
' registers the language resources without applying them, and loads settings, in that order.
' Settings reads need loadSettings to have run first, since mSettings stays Nothing until then.
' Parameters registered by name are written to the configuration file and later give back their
' unit index. Cases live in a hashtable keyed by generated ID, each with its own temp folder, and
' currentCaseID picks the active one.
Imports System.Xml.Linq
Imports edu.obrelia.zalbemex.modeling.globalization
Imports system.IO
Imports System.Globalization
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.globalresources.settings
Imports System.Resources
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports System.Diagnostics
Imports System.Windows.Forms

Namespace controller
Public Class DataController

    '===================================================================================================================
    '---------- ASSIGN CONSTANTS/ INITIALIZATION
    Shared Sub New()
        ' Runs once, before the first use of any shared member; the initializers of caseList,
        ' configurationTable and mDefaultInputXDoc have already run by then.
        AbstractModel.writeInFile("SettingsManager: Assigning values")

        ' Folder holding the executing assembly, so the default input and default settings files
        ' are looked up next to the program.
        PROJ_DIR = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        AbstractModel.writeInFile("SettingsManager: Assigned PROJ_DIR: " + PROJ_DIR)

        ' Per-user roaming application data folder with a Multicorp subfolder appended.
        USER_DIR = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + "\Multicorp"
        AbstractModel.writeInFile("SettingsManager: Assigned USER_DIR: " + USER_DIR)

        mSettingsFilePath = USER_DIR & "\Settings\MulticorpProperties.xml"
        AbstractModel.writeInFile("SettingsManager: Assigned mSettingsFilePath")

        mDefaultInputFilePath = PROJ_DIR & "\multicorp_default_input.xml"
        AbstractModel.writeInFile("SettingsManager: Assigned mDefaultInputFilePath")

        ' Relative path, so it resolves against the process's current working directory, not
        ' against PROJ_DIR.
        CASE_FILE_DIR = ".\"
        AbstractModel.writeInFile("SettingsManager: Assigned mDefaultInputFilePath")

        DEFAULT_CULTURE = New CultureInfo("en-US")
        AbstractModel.writeInFile("SettingsManager: Assigned mDefaultInputFilePath")

        AbstractModel.writeInFile("SettingsManager: Assigned MULTICORP_PROPERTY_FILE_PATH")

        ' Default settings shipped beside the program; createSettingsFile copies this file to
        ' USER_SETTINGS_PATH when the user has none.
        DEFAULT_SETTINGS_PATH = PROJ_DIR + "\MulticorpProperties.xml"
        AbstractModel.writeInFile("SettingsManager: Assigned USER_PROPERTY_FILE_PATH")

        ' NameList.APP_SETTINGS_FOLDER_PATH is joined by plain concatenation, so it must end with
        ' a separator.
        USER_SETTINGS_PATH = NameList.APP_SETTINGS_FOLDER_PATH + "MulticorpProperties.xml"
        USER_CONFIGURATION_PATH = NameList.APP_SETTINGS_FOLDER_PATH + "MulticorpConfiguration.mcinput"

        TAG_NAME_MULTICORP_PROPERTIES = "MulticorpProperties"

        Doc_Type_Input = 1
        Doc_Type_Default = 2

        AbstractModel.writeInFile("SettingsManager: Assigning values complete")
    End Sub
    '---------- END ASSIGN CONSTANTS/INITIALIZATION


    '---------- GET DEPENDENT CONSTANTS
    Public Shared ReadOnly Property DefaultInputFile() As String
        Get
            Return mDefaultInputFilePath
        End Get
    End Property

    ''' <summary>
    ''' Nothing until loadSettings has run; Translator.onApplySettings checks for that before
    ''' reading the language.
    ''' </summary>
    Public Shared ReadOnly Property AllSettings As AbstractSetting
        Get
            Return mSettings
        End Get
    End Property

    '---------- GET INDEPENDENT CONSTANTS
    Public Shared Property SettingsXDoc As XDocument
        Get
            Return mSettingsFileXDoc
        End Get
        Set(value As XDocument)
            mSettingsFileXDoc = value
        End Set
    End Property

    '---------- OTHER VARIABLES
    Private Shared caseList As New Hashtable
    ''' <summary>
    ''' Key into caseList of the active case; it is Nothing until the first setCorrosionCase, and
    ''' while it is Nothing getCorrosionCase() returns Nothing.
    ''' </summary>
    Public Shared currentCaseID As String
    Private Shared mDefaultInputXDoc As XDocument = Nothing
    ' Settings data
    Private Shared mSettingsFileXDoc As XDocument
    Private Shared mSettings As AbstractSetting
    Private Shared mSettingsFilePath As String

    Private Shared mSettingUpdatables As List(Of ISettingUpdatable)
    Public Shared settingsManager As SettingsProvider
    ' END Settings data

    Public Shared CASE_FILE_DIR As String

    Public Shared USER_SETTINGS_PATH As String
    Public Shared USER_CONFIGURATION_PATH As String
    Public Shared DEFAULT_CULTURE As CultureInfo
    Public Shared DEFAULT_SETTINGS_PATH As String
    Public Shared PROJ_DIR As Object
    Public Shared USER_DIR As Object
    Private Shared mDefaultInputFilePath As String
    Public Shared TAG_NAME_MULTICORP_PROPERTIES As String
    Public Shared Doc_Type_Input, Doc_Type_Default As Integer

    Public Shared TraceManager As TraceManager


    ' Configuration related
    Private Shared configDocument As XDocument
    ''' <summary>
    ''' Returns the live dictionary, so changes made by callers go straight into what
    ''' createConfiguration writes.
    ''' </summary>
    Public Shared ReadOnly Property Configuration As Dictionary(Of String, AbstractParameter)
        Get
            Return configurationTable
        End Get
    End Property
    Private Shared configurationTable As New Dictionary(Of String, AbstractParameter)
    Private Shared fileClickedToOpen As String
    Public Shared Property FileOpened As String
        Get
            Return fileClickedToOpen
        End Get
        Set(value As String)
            fileClickedToOpen = value
        End Set
    End Property
    '---------- END OTHER VARIABLES

    '===================================================================================================================


    '=========================================================================================================================================================
    '========================================================== MANAGER =====================================================================================
    '=========================================================================================================================================================
    '---------- BEGIN INITIALIZATION
    Public Shared Sub initialize()
        '---------- 1- SETUP UNIT SYSTEM
        setupUnitSystem()

        '---------- 2- SETUP LANGUAGE SYSTEM
        loadLanguageResources(New System.Resources.ResourceManager("edu.obrelia.zalbemex.multicorpWindowShell", System.Reflection.Assembly.GetExecutingAssembly()), False)

        ''---------- 3- LOAD SETTINGS
        loadSettings()
    End Sub

    Public Shared Sub setupUnitSystem()
        ' initialize the factors for unit and basic factor list
        Call UnitType.setFactorList()
        ' init the basic units in basic factor lists
        Call UnitType.populateBases()
    End Sub

    ''' <summary>
    ''' Calling this again builds a new SettingsProvider and a new AbstractSetting, so listeners
    ''' added through addUpdatables to the old settings object are not carried over.
    ''' </summary>
    Public Shared Sub loadSettings(Optional ByVal connection As IDataConnect = Nothing)
        ' Ensures the settings folder exists and the user settings file has been copied from the
        ' default before the provider is built.
        createSettingsFolder()

        If (connection Is Nothing) Then
            ' Without a caller-supplied connection, settings go through XML files.
            connection = New XmlDataConnect()
        End If
        settingsManager = New SettingsProvider(connection)

        mSettings = New AbstractSetting(NameList.SETTINGS)
        mSettings.readDefaultValue_Settings(settingsManager.Data)

        Dim optionParam As OptionParameter = mSettings.getParameter(NameList.LANGUAGE)
        ' Selects the language option whose name equals the current culture's name; FindIndex
        ' gives -1 when no option matches, and that -1 is what setOption receives.
        optionParam.setOption(Array.FindIndex(NameList.LANGUAGE_OPTIONS, Function(s) s = CultureInfo.CurrentCulture.Name))
    End Sub

    ''' <summary>
    ''' Loads the file fresh on every call, unlike applyConfiguration's cached document, and throws
    ''' if the file is missing.
    ''' </summary>
    Public Shared Function loadConfiguration() As XDocument
        Return XDocument.Load(USER_CONFIGURATION_PATH)
    End Function

    Public Shared Sub addParamToConfig(param As AbstractParameter)
        ' Remove then Add lets a later parameter with the same name replace the earlier one;
        ' Dictionary.Add alone would throw on the duplicate key.
        If configurationTable.ContainsKey(param.ParamName) Then
            configurationTable.Remove(param.ParamName)
        End If
        configurationTable.Add(param.ParamName, param)
    End Sub

    Public Shared Sub createConfiguration(root As XElement)
        ' Each registered parameter becomes one child element of root, in the dictionary's
        ' enumeration order.
        For Each param As AbstractParameter In Configuration.Values
            root.Add(param.createXElement)
        Next
    End Sub

    Public Shared Sub saveConfiguration(configDoc As XDocument)
        configDoc.Save(USER_CONFIGURATION_PATH)
        ' Without this reset, applyConfiguration would keep matching against the document loaded
        ' before this save.
        configDocument = Nothing
    End Sub
    Public Shared Sub applyConfiguration(ByRef param As AbstractParameter)
        ' With no configuration file saved yet, the parameter keeps its current unit index.
        If Not File.Exists(USER_CONFIGURATION_PATH) Then
            Return
        End If

        ' The file is read on the first call and after each save, and other calls reuse that document.
        If (configDocument Is Nothing) Then
            configDocument = XDocument.Load(USER_CONFIGURATION_PATH)
        End If

        Dim currentParamName = param.ParamName
        ' Searches Parameter elements at any depth; if several share the name, the first in
        ' document order wins.
        Dim paramElement = (From s3 In configDocument...<Parameter> Where s3.@name = currentParamName).FirstOrDefault
        If paramElement IsNot Nothing Then
            If TypeOf param Is Parameter Then
                ' Only Parameter instances carry a unit index. A missing unitIndex attribute
                ' throws at Value and a non-numeric one throws in Integer.Parse, and neither
                ' exception is caught here.
                Dim uIndex = paramElement.Attribute("unitIndex").Value
                CType(param, Parameter).CurrentUnitIndex = Integer.Parse(uIndex)
            End If
        End If
    End Sub

    Public Shared Sub addUpdatables(ByVal i As ISettingUpdatable)
        ' Needs loadSettings first; before that mSettings is Nothing and this call throws.
        mSettings.registerListener(i)
    End Sub
    Public Shared Function getAllSettings() As AbstractSetting
        Return mSettings
    End Function
    '=========================================================================================================================================================
    '========================================================== END MANAGER =================================================================================
    '=========================================================================================================================================================


    '=========================================================================================================================================================
    '========================================================== SETTINGS ====================================================================================
    '=========================================================================================================================================================
    Public Shared Function getSettingValueByName(name As String) As Object
        ' Any exception from the lookup or from getValue, including one raised because settings
        ' are not loaded yet, is traced and turned into Nothing, so callers must handle a Nothing
        ' result.
        Dim value As Object
        Try
            value = mSettings.getParameter(name).getValue
        Catch ex As Exception
            Trace.WriteLine("ERROR: exception in settings" + ex.StackTrace, TraceEventType.Error.ToString)
            value = Nothing
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Same as the one-argument form, but looks the name up inside the given parameter group.
    ''' </summary>
    Public Shared Function getSettingValueByName(paramGroup As String, name As String) As Object
        Dim value As Object
        Try
            value = mSettings.getParameter(paramGroup, name).getValue
        Catch ex As Exception
            Trace.WriteLine("ERROR: exception in settings" + ex.StackTrace, TraceEventType.Error.ToString)
            value = Nothing
        End Try
        Return value
    End Function

    Public Shared Function getCultureInfo() As CultureInfo
        ' Assigning the Object result to an Integer turns Nothing into 0, so a failed lookup
        ' selects the first entry of LANGUAGE_OPTIONS.
        Dim languageOptionIndex As Integer = getSettingValueByName(NameList.LANGUAGE)
        ' An index outside LANGUAGE_OPTIONS, such as -1, throws IndexOutOfRangeException here, and
        ' that exception is not caught.
        Dim langOption As String = NameList.LANGUAGE_OPTIONS(languageOptionIndex)
        Dim newCultureInfo As CultureInfo = Nothing

        ' A name that .NET does not recognize throws CultureNotFoundException to the caller.
        newCultureInfo = New CultureInfo(langOption)
        Return newCultureInfo
    End Function

    ''' <summary>
    ''' Registers the resource manager with Translator and refreshes the culture from settings only
    ''' when isApplySetting is True. initialize passes False because it runs before loadSettings.
    ''' Every failure, including a Nothing manager, ends in a message box rather than reaching the
    ''' caller.
    ''' </summary>
    Public Shared Sub loadLanguageResources(ByVal locRm As System.Resources.ResourceManager, ByVal isApplySetting As Boolean)
        Try
            If Not locRm Is Nothing Then
                Translator.TranslationResourceManager = locRm
                If isApplySetting Then
                    Translator.onApplySettings()
                End If
            Else
                Throw New Exception("WARNING: No language resources were found!")
            End If
        Catch ex As Exception
            MessageBox.Show("Message: " + ex.Message + " StackTrace: " + ex.StackTrace, TraceEventType.Error.ToString)
        End Try
    End Sub
    '=========================================================================================================================================================
    '========================================================== END SETTINGS ================================================================================
    '=========================================================================================================================================================


    '=========================================================================================================================================================
    '========================================================== CASE CONTROL ================================================================================
    '=========================================================================================================================================================
    Public Shared Function getDefaultXDoc() As XDocument
        ' Loads the default input file once and hands every later caller the same cached
        ' XDocument, so edits to it are seen by all of them.
        If mDefaultInputXDoc Is Nothing Then
            mDefaultInputXDoc = New XDocument
            mDefaultInputXDoc = XDocument.Load(DefaultInputFile)
        End If
        Return mDefaultInputXDoc
    End Function

    ''' <summary>
    ''' Registers the case under a fresh ID and a new temp folder, and makes it the current case; a
    ''' case registered already (an opened case reads its file in its temp folder) only becomes current.
    ''' </summary>
    Public Shared Sub setCorrosionCase(ByVal cc As AggregateModel)
        ' Hashtable returns Nothing for a missing key, and Is compares references, so a different
        ' model carrying the same ID is still registered anew under a fresh ID.
        If cc.fileManager.CaseID IsNot Nothing AndAlso caseList(cc.fileManager.CaseID) Is cc Then setCurrentCaseID(cc.fileManager.CaseID) : Return
        Dim caseID = generateCaseID(cc.fileManager.CaseName)
        ' Hashtable.Add throws on a duplicate key; the GUID in each generated ID makes a clash
        ' unlikely.
        caseList.Add(caseID, cc)
        ' The folder is named after the ID, and its path is stored on the model so that
        ' DeleteTempFolder can later find it.
        cc.fileManager.mtempFolderPath = createTempFolder(caseID)
        cc.fileManager.CaseID = caseID
        setCurrentCaseID(caseID)
    End Sub
    Public Shared Sub setCurrentCaseID(ByVal caseID As String)
        currentCaseID = caseID
    End Sub
    Private Shared Function generateCaseID(ByVal caseName As String) As String
        ' The ID is the local time as month, day, two-digit year, 12-hour hour, minute and second,
        ' then an underscore and a new GUID.
        Dim caseId As String = Now.ToString("MMddyy_hhmmss") + "_" + Guid.NewGuid().ToString()
        Return caseId
    End Function
    Public Shared Function getCorrosionCase() As AggregateModel
        ' Checked here because Hashtable.ContainsKey in the overload below throws
        ' ArgumentNullException for a Nothing key.
        If Not currentCaseID Is Nothing Then
            Return getCorrosionCase(currentCaseID)
        Else : Return Nothing
        End If
    End Function
    Public Shared Function getCorrosionCase(ByVal caseId As String) As AggregateModel
        If caseList.ContainsKey(caseId) Then
            Return CType(caseList.Item(caseId), AggregateModel)
        Else
            Return Nothing
        End If
    End Function
    ' No way to modify the corrosion case of the UI model as user can run undo too many times that the original data goes out of model
    Public Shared Sub changeCaseEntry(ByVal caseID As String)
        Dim cc As AggregateModel = getCorrosionCase(caseID)
        If Not cc Is Nothing Then
            ' Remove the tempory directory for the this case
            Call DeleteTempFolder(caseID)
            ' Remove this entry from the case list
            caseList.Remove(caseID)
            ' Re-enter with the new copy of the corrosion case
            setCorrosionCase(cc)
        End If
    End Sub
    Private Shared Function createTempFolder(ByVal caseID As String) As String
        ' create this directory for the case post-simulation outputs if it doesn't exist
        If (Not Directory.Exists(NameList.APP_TEMP_FOLDER_PATH)) Then
            Directory.CreateDirectory(NameList.APP_TEMP_FOLDER_PATH)
        End If

        ' APP_TEMP_FOLDER_PATH must end with a separator; the returned path also ends with one, so
        ' callers can append file names directly.
        Dim caseFolderPath As String = NameList.APP_TEMP_FOLDER_PATH & caseID & "\"
        If Not Directory.Exists(caseFolderPath) Then
            Directory.CreateDirectory(caseFolderPath)
        End If
        Return caseFolderPath
    End Function

    Private Shared Sub createSettingsFolder()
        If (Not Directory.Exists(NameList.APP_SETTINGS_FOLDER_PATH)) Then
            Directory.CreateDirectory(NameList.APP_SETTINGS_FOLDER_PATH)
        End If
        ' Runs after the folder exists, since File.Copy into a missing folder would fail.
        createSettingsFile()
    End Sub

    Public Shared Sub createFlotoolsFolder()
        If (Not Directory.Exists(NameList.APP_FLOTOOLS_WORKSPACE)) Then
            Directory.CreateDirectory(NameList.APP_FLOTOOLS_WORKSPACE)
        End If
    End Sub
    Public Shared Sub createSettingsFile()
        ' An existing user file is never overwritten; if the default is also missing, the failure
        ' is only traced and no file is created.
        If Not File.Exists(USER_SETTINGS_PATH) Then

            If (File.Exists(DEFAULT_SETTINGS_PATH)) Then
                File.Copy(DEFAULT_SETTINGS_PATH, USER_SETTINGS_PATH)
            Else
                Trace.WriteLine("Failed to find default application settings!", TraceEventType.Error.ToString)
            End If

        Else
        End If
    End Sub
    ''' <summary>
    ''' After this, the next createSettingsFile, for example through loadSettings, copies the
    ''' default back and so restores the default settings.
    ''' </summary>
    Public Shared Sub DeleteSettingsFile()
        If File.Exists(USER_SETTINGS_PATH) Then
            File.Delete(USER_SETTINGS_PATH)
        End If
    End Sub
    Public Shared Sub DeleteTempFolder(ByVal caseID As String)
        ' Throws NullReferenceException for an ID not in caseList, since getCorrosionCase returns
        ' Nothing for it.
        Dim TempFolderPath As String = getCorrosionCase(caseID).fileManager.mtempFolderPath
        If Directory.Exists(TempFolderPath) Then
            DeleteDirectory(TempFolderPath)
        End If
    End Sub
    ''' <summary>
    ''' Files are deleted first, then subfolders by recursion, because Directory.Delete without its
    ''' recursive flag throws on a non-empty folder.
    ''' </summary>
    Private Shared Sub DeleteDirectory(ByVal path As String)
        If Directory.Exists(path) Then
            'Delete all files from the Directory
            For Each filename As String In Directory.GetFiles(path)
                File.Delete(filename)
            Next
            'Delete all child Directories
            For Each directoryname As String In Directory.GetDirectories(path)
                DeleteDirectory(directoryname)
            Next
            'Delete a Directory
            Directory.Delete(path)
        End If
    End Sub
    '=========================================================================================================================================================
    '========================================================== END CASE CONTROL ============================================================================
    '=========================================================================================================================================================
    Public Shared Function getParameter(paramName As String) As AbstractParameter
        Return Nothing
    End Function
End Class
End Namespace
