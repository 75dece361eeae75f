' Base for a case-level model that aggregates named sub-models and tracks a current section and
' point, which subclasses supply through the abstract members. The case language lives in two
' places: the CASE_LANGUAGE parameter and the language field. readLanguage fills the field from
' the input element's attribute, and makeLanguageXMLAttribute copies it back from the parameter.
' getCultureInfo builds a culture from that field, so one of those two must run first.
Namespace basemodel
    Public MustInherit Class AggregateModel
        Inherits AbstractModel

        ''' <summary>
        ''' CREATE and OPEN are aliases of New and Existing with the same values; Unknown (-1) is
        ''' the initial value of CASE_ACTION.
        ''' </summary>
        Public Enum CaseAction
            Unknown = -1
            [New] = 1
            Existing = 2
            CREATE = [New]
            OPEN = Existing
        End Enum

        Protected language As String
        Protected isSaved As Boolean = False
        Public CASE_ACTION As CaseAction = CaseAction.Unknown
        Protected mFileManager As globalresources.InputFileManager

        Public Property fileManager() As globalresources.InputFileManager
            Get
                Return Me.mFileManager
            End Get
            Set(ByVal value As globalresources.InputFileManager)
                Me.mFileManager = value
            End Set
        End Property


        ''' <summary>
        ''' Throws if language is still Nothing or is not a recognized culture name, because the
        ''' CultureInfo constructor rejects both.
        ''' </summary>
        Public Function getCultureInfo() As System.Globalization.CultureInfo
            Dim lc As System.Globalization.CultureInfo = Nothing
            lc = New System.Globalization.CultureInfo(language)
            Return lc
        End Function
        ''' <summary>
        ''' Only the parameter changes here; the language field and the XML attribute follow it once
        ''' makeLanguageXMLAttribute runs.
        ''' </summary>
        Public Sub setLanguage(ByRef name As String)
            getParameter(globalresources.NameList.CASE_LANGUAGE).setValue(name, True, True)
        End Sub

        Protected Overrides Sub readLanguage()
            ' Throws a NullReferenceException when the input element has no language attribute.
            language = Me.mInputXmlNode.Attribute("language").Value
        End Sub

        ''' <summary>
        ''' The counterpart of readLanguage: the language field and the attribute of the case element
        ''' read follow CASE_LANGUAGE.
        ''' </summary>
        Protected Sub makeLanguageXMLAttribute()
            language = getParameter(globalresources.NameList.CASE_LANGUAGE).getStringValue
            If mInputXmlNode IsNot Nothing Then mInputXmlNode.SetAttributeValue("language", language)
        End Sub
        Public Overrides Function getModelType() As String
        End Function

        Public Overridable Sub selectCorrosionType(ByVal corrosionType As Integer)

        End Sub


        Public MustOverride Sub setModel(ByVal modelName As String, ByVal model As AbstractModel)

        Public MustOverride Function getModel(ByVal modelName As String) As AbstractModel

        Public MustOverride Function getCurrentSection() As ParamRow

        Public MustOverride Function getCurrentPoint() As Integer

        Public MustOverride Sub selectFlowType(ByVal flowType As Integer, ByVal useEmptyModel As Boolean)

        Public MustOverride Sub setCurrentSection(ByRef section As ParamRow)

        Public MustOverride Sub setCurrentPoint(ByRef point As Integer)

        Public Overridable Sub clearModel(ByVal modelName As String)

        End Sub

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel

        End Function

        Public Overridable Sub generateCaseFile()

        End Sub

        Public MustOverride Function readyForLineModel() As Boolean

        Public Overrides Sub addSection()
            ' nothing to be done here
        End Sub

        Public Overrides Sub addSection(ByVal modelName As String, Optional ByVal displayName As String = Nothing)
            ' nothing to be done here
        End Sub

    End Class
End Namespace
