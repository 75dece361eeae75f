Imports System.IO
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports edu.obrelia.zalbemex.multicorp.linetopography
Imports edu.obrelia.zalbemex.multicorp.postprocessing

Namespace corrosion
    ''' <summary>
    ''' The run along the pipeline (Simulation Type "Line Run").
    ''' </summary>
    <Serializable()> _
    Public Class LineModel
        Inherits MultiPlexModel

        ''' <summary>
        ''' Named after its Model element, so the default document's parameters are found.
        ''' </summary>
        Public Sub New()
            MyBase.New()
            mModelName = NameList.MODEL_NAME_LINE_MODEL
        End Sub

        ''' <summary>
        ''' The case's models (when it has a flow) and the pipeline are calculated first, then checked.
        ''' </summary>
        Public Overrides Function isReadyForSimulation(Optional ByVal showMessage As Boolean = True) As Boolean
            Dim cc As AbstractCase = getCorrosionCase()
            If cc.getModel(NameList.MODEL_NAME_FLOW_MODEL) IsNot Nothing Then cc.preCalculate()
            cc.getModel(NameList.MODEL_NAME_PIPELINE).doCalculation()
            Dim ready As Boolean = cc.readyForLineModel()
            If showMessage AndAlso Not ready Then Trace.WriteLine("A line run needs the water chemistry, the flow (or condensation) and the pipeline calculated.", TraceEventType.Warning.ToString)
            Return ready
        End Function

        ''' <summary>
        ''' The columns LineModelResult reads.
        ''' </summary>
        Protected Overrides Sub createHeaderForOutputFile(ByVal fs As StreamWriter)
            fs.WriteLine("#")
            fs.WriteLine(joinRow(NameList.SECTION_NAME, NameList.SECTION_POINT, NameList.SECTION_LENGTH, NameList.CORROSION_RATE, NameList.PH,
                                 NameList.TEMPERATURE, NameList.TOTAL_PRESSURE, NameList.FLOW_PATTERN, NameList.CONDENSATION_RATE))
        End Sub

        Public Overrides Sub simulate()
            runSweep(AddressOf rows)
        End Sub

        ''' <summary>
        ''' One point run per step of each section, its pipe properties made the case's; a section's start is
        ''' the previous one's end, so it is run once.
        ''' </summary>
        Private Iterator Function rows() As IEnumerable(Of String)
            Dim cc As AbstractCase = getCorrosionCase()
            Dim line As PipeLine = cc.getModel(NameList.MODEL_NAME_PIPELINE)
            line.resetPipeLine()
            getParameter(NameList.SIMU_COUNT_TOTAL).setValue(line.getTotalPointCount(), True, True)
            Dim section As PipeSection = line.getSection(0)
            ' Each point's own result, in line order, for the line result's Flotools report.
            Dim result As LineModelResult = cc.getModel(NameList.MODEL_TYPE_CORROSION_RESULT)
            result.clearPointResult()
            Do
                cc.setCurrentSection(section)
                cc.updateSection()
                Dim rate As Double = runPointModel()
                Dim pointResult As New SinglePointModelResult()
                pointResult.setCorrosionCase(cc)
                cc.setModel(NameList.MODEL_TYPE_CORROSION_RESULT, result)
                pointResult.loadSelectData(cc.fileManager.mtempFolderPath & cc.fileManager.currentOutputFilename & "." & getParameter(NameList.SIMU_COUNT_CURRENT).getIntegerValue)
                result.addPointResult(pointResult)
                Dim condensation As AbstractModel = cc.getModel(NameList.MODEL_NAME_CONDENSATION)
                Yield joinRow(section.DisplayName, section.currentPoint, line.getCurrentLength(), rate,
                              mCurSinglePModel.collectCompositionModel().getParameter(NameList.PH).getDoubleValue,
                              cc.getParameter(NameList.TEMPERATURE).getDoubleValue, cc.getParameter(NameList.TOTAL_PRESSURE).getDoubleValue,
                              cc.getModel(NameList.MODEL_NAME_FLOW_MODEL).getParameter(NameList.FLOW_PATTERN).getStringValue,
                              If(condensation Is Nothing, Double.NaN, condensation.getParameter(NameList.CONDENSATION_RATE).getDoubleValue))
                section.moveToNext()
                If section.isSimulated() Then
                    If line.isLastSection(section) Then Exit Do
                    section = line.getNextSection(section)
                    section.moveToNext()
                End If
            Loop
        End Function

    End Class
End Namespace
