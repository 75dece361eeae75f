' Holds the program's message templates as shared strings, grouped into errors, traces, warnings
' and prompts, most of them starting with a code such as "ERROR-0004" followed by " : ". Many
' templates carry composite-format placeholders ({0}, {1}, …), which callers fill before use.
' getTranslatedMsgDesc uses the leading code as a key into Translator.lookupDict. When a
' translation comes back, it swaps the text after the code for that translation.
Imports edu.obrelia.zalbemex.modeling.globalization
Imports System.Windows.Forms
Imports System.IO

Namespace globalresources
Public Class Messages

    ' errors
    Public Shared ERR_CREATING_PARAM_XNODE As String = "ERROR-0001 : Error occurs when creating node for parameter {0}."
    Public Shared ERR_CREATE_INPUT_FILE As String = "ERROR-0002 : Error occurs when creating input file for new case."
    Public Shared ERR_READING_PARAM_XNODE As String = "ERROR-0003 : Error occurs when reading parameter {0} from the input file."

    Public Shared ERR_FAILED_TO_CREATE_CORROSIONCASE As String = "ERROR-0004 : Failed to create corrosion case"

    ''' <summary>
    ''' Takes six format arguments: {0} and {1} are the item and its value, and {2} {3} and {4} {5}
    ''' are the two pairs printed on either side of "~".
    ''' </summary>
    Public Shared ERR_OUT_OF_HARD_LIMITS As String = "ERROR-0005 : The value of {0} ({1}) is out of hard limits ( {2} {3} ~ {4} {5}) and will not be taken."

    Public Shared ERR_MODIFYING_PARAM_XNODE As String = "ERROR-0006 : Error occurs when modifying node for parameter {0}."
    Public Shared ERR_CHANGE_FLOW_TYPE As String = "ERROR-0007 : Failed to change flow type to {0}."

    Public Shared ERR_WATER_CHEMISTRY_CAL As String = "ERROR-0008 : Failed to calculate water chemistry."
    Public Shared ERR_TLC_WATER_CHEMISTRY_CAL As String = "ERROR-0009 : Failed to calculate top of the line water chemistry."

    Public Shared ERR_LESS_SPECIES As String = "ERROR-0010 : The number of species is less than 7."
    Public Shared ERR_SPECIE_MISSING As String = "ERROR-0011 : The [{0}] doesn't exist. "
    Public Shared ERR_SPECIE_INVALID As String = "ERROR-0012 : Water species is invalid for simulation. "

    Public Shared ERR_FAILED_TO_COLLECT_DATA As String = "ERROR-0013 : Failed to collect data of pre-calculation."
    Public Shared ERR_FAILED_TO_START_SIMULATION As String = "ERROR-0014 : Failed to start simulation."

    Public Shared ERR_CREATING_VARYING_PARAM_XNODE As String = "ERROR-0015 : Error occurs when creating node for varying parameter {0}."

    ''' <summary>
    ''' There is no space before the colon here, so the key that getTranslatedMsgDesc splits off is
    ''' "ERROR-0016:", colon included.
    ''' </summary>
    Public Shared ERR_MODEL_INVALID As String = "ERROR-0016: {0} calculation is invalid"

    Public Shared ERR_METHOD_SHOULD_BE_IN_SUBCLASS As String = "ERROR-0017 : Error occurs in model {0}, the method should be implemented in subclasses."

    ''' <summary>
    ''' Doubled quotes put literal quotes around the section name. Because this template has no code
    ''' prefix, the lookup key becomes its first word, "Calculation".
    ''' </summary>
    Public Shared ERR_INVALID_CALCULATION_INTERVAL As String = "Calculation interval is too large for heat loss calculation. " _
                        + "Reduce the calculation interval in section ""{0}"" to less than {1}"
    ''' <summary>
    ''' Placeholder {0} appears twice, so a single argument fills both the quoted section name and
    ''' the possessive.
    ''' </summary>
    Public Shared ERR_INVALID_PRESSURE_DROP As String = "The line pressure has dropped below 1 bar " _
                        & "in section ""{0}"", therefore the flow has ceased. Please increase total " _
                        & "pressure or reduce section {0}'s length."

    ' trace
    Public Shared TRACE_PARAM_CREATED As String = "TRACE-0001 : Parameter {0} was created."
    Public Shared TRACE_PARAM_CHANGED As String = "TRACE-0002 : Parameter {0} was changed to {1}."
    Public Shared TRACE_CREATED_MODEL As String = "TRACE-0003 : Model {0} was created."
    ''' <summary>
    ''' Also has no code prefix, so translation lookup uses "Current" as the key. The same holds for
    ''' the two uncoded templates below.
    ''' </summary>
    Public Shared TRACE_CULTURE_INFO As String = "Current language is {0}."

    Public Shared TRACE_MODEL_CALCULATION_STARTED As String = "{0} started calculation."
    Public Shared TRACE_MODEL_CALCULATION_DONE As String = "{0} calculation is done."

    Public Shared TRACE_TRY_TO_SHOW_COMPONENTS As String = "TRACE-0007 : To build show corrosion related tabs and panels."
    Public Shared TRACE_BLD_TAB As String = "TRACE-0008 : To build tab for {0}."
    Public Shared TRACE_BLD_PANEL As String = "TRACE-0009 : To build panel for {0}."

    ' warning
    Public Shared WARNING_OUT_OF_SOFT_LIMITS As String = "WARNING-0001 : the value of {0} ({1}) is out of soft limits ( {2} {3} ~ {4} {5})"
    ''' <summary>
    ''' Takes seven arguments. {2} names the related parameter whose soft limits apply, which moves
    ''' the range pairs to {3}–{6}.
    ''' </summary>
    Public Shared WARNING_OUT_OF_SOFT_LIMITS_RELATED_PARAMS As String = "WARNING-0002 : the value of {0} ({1}) is out of soft limits for {2} ( {3} {4} ~ {5} {6})"

    ' info
    Public Shared LIMIT_CHECK_SUPPRESSED As String = "WARNING-0003 : The value of {0} ({1}) is out of hard limits ( {2} {3} ~ {4} {5}) but ignored to proceed in calculation"
    ''' <summary>
    ''' Two vbCrLf pairs leave a blank line between the notice and the question when shown in a
    ''' dialog.
    ''' </summary>
    Public Shared LEAVE_MESSAGE As String = "INFO-0001 : Your current case has been modified. " & vbCrLf & vbCrLf & "Would you like to save your current case before exiting?"

    ' tabs
    Public Shared CLEAR_TRACE As String = "INFO-0002 : Clear trace information"
    Public Shared SAVE_TRACE As String = "INFO-0003 : Save trace information to file"

    Public Shared WARNING_ON_SIMULATION As String = "Application cannot be closed while simulation is running!" & vbCrLf & vbCrLf & "Please either stop the simulation or wait till it is finished."

    Public Shared Sub init()

    End Sub

    Public Shared msgTables As Hashtable = New Hashtable()

    Public Sub New()
    End Sub

    Public Function getDescription(ByVal msgName As String) As String
        Return Nothing
    End Function

    ''' <summary>
    ''' Example: "ERROR-0004 : Failed to create corrosion case" gives the key "ERROR-0004", and a
    ''' found translation T yields "ERROR-0004 : T". Any values already formatted into the message
    ''' are then replaced along with the rest of the text.
    ''' </summary>
    Public Shared Function getTranslatedMsgDesc(mesg As String) As String

        ' Splits on single spaces and keeps the first token. An empty message gives an empty key,
        ' and a null message raises NullReferenceException here.
        Dim keyMsg As String = mesg.Split(CChar(" "))(0)

        Dim translatedMsg As String = modeling.globalization.Translator.lookupDict(keyMsg)

        ' A result equal to the key is taken to mean no translation exists, so the message is
        ' returned untouched.
        If Not translatedMsg.Equals(keyMsg) Then
            Return keyMsg + " : " + translatedMsg
        Else
            Return mesg
        End If

    End Function

End Class

End Namespace
