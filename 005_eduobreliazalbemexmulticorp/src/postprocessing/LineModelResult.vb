' Holds the post-processing results of a pipeline line model. It loads a delimited output file
' into PointResult rows, turns those rows into plot series, flow-pattern lists and an Excel table,
' and writes a comma-separated report built from the pipeline sections and from per-point results.
' doLoadData fills allLineRunData, which feeds hasData, getSeries, getFlowPatterns and
' writeInExcel. The report reads pointResults instead, which callers must fill through
' clearPointResult and addPointResult before calling generateFlotoolsReport. Load, selection and
' display states come from flags read through CorrosionResult, not from this object's lists.
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.Results
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.multicorp.basemodel
Imports System.IO

Namespace postprocessing
<Serializable()> Public Class LineModelResult
    Inherits MultiplexModelResult

    ''' <summary>
    ''' Per-point results used only by generateFlotoolsReport; the report reads element 0 for the
    ''' parameter and species lists, so at least one entry must be added first.
    ''' </summary>
    Private pointResults As List(Of SinglePointModelResult)
    ''' <summary>
    ''' Parsed output rows in file order, cleared at the start of each doLoadData.
    ''' </summary>
    Private allLineRunData As ArrayList

    Public Sub New(ByVal cc As AggregateModel)
        MyBase.New(cc)
        pointResults = New List(Of SinglePointModelResult)
        allLineRunData = New ArrayList
    End Sub

    ''' <summary>
    ''' Returns the live list rather than a copy, so a caller's changes show up in every method that
    ''' reads it.
    ''' </summary>
    Public Function getLineRunData() As ArrayList
        Return allLineRunData
    End Function

    ''' <summary>
    ''' Reports COMPLETE once any successful doLoadData has set the shared flag, whether or not this
    ''' instance holds rows.
    ''' </summary>
    Public Overrides Function getLoadState() As AbstractModel.ModelState
        If CorrosionResult.mHasData Then
            Return AbstractModel.ModelState.COMPLETE
        End If
        Return AbstractModel.ModelState.READY
    End Function

    ''' <summary>
    ''' Counts parsed rows, so an empty but readable file leaves this False even though the load
    ''' state is COMPLETE.
    ''' </summary>
    Public Overrides Function hasData() As Boolean
        If allLineRunData.Count > 0 Then
            Return True
        End If
        Return False
    End Function

    Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
        If CorrosionResult.mIsDataSet Then
            Return AbstractModel.ModelState.COMPLETE
        Else
            Return AbstractModel.ModelState.READY
        End If
    End Function

    Public Overrides Function getDisplayState() As AbstractModel.ModelState
        If CorrosionResult.mIsDisplayed Then
            Return AbstractModel.ModelState.COMPLETE
        Else
            Return AbstractModel.ModelState.READY
        End If
    End Function

    Public Overrides Function getDescId() As String
        Return NameList.POST_PROCESSING_LINE_MODEL_DESC
    End Function

    ''' <summary>
    ''' Affects only the report list; the parsed rows are left alone.
    ''' </summary>
    Public Function clearPointResult()
        Me.pointResults.Clear()
    End Function

    Public Function addPointResult(ByVal pointResult As SinglePointModelResult)
        Me.pointResults.Add(pointResult)
    End Function

    ''' <summary>
    ''' Reads the file line by line: blank lines are skipped, a "#Culture" line means the next line
    ''' names the culture, any other "#" line means the next line is the column header, and every
    ''' other line is a data row paired with the latest header.
    ''' </summary>
    Public Overrides Sub doLoadData(ByVal newPath As String)
        ' Parsing uses the current culture until the file names another one.
        Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
        Dim cultureName As String = culture.Name
        Try
            outputFileReader = New StreamReader(newPath)
            If (allLineRunData Is Nothing) Then
                allLineRunData = New ArrayList
            Else
                allLineRunData.Clear()
            End If
            Dim nextObject As PointResult
            Dim line As String = Nothing
            Dim paramName() As String = Nothing
            Dim allData As String() = Nothing

            While outputFileReader.Peek() >= 0
                line = outputFileReader.ReadLine()
                If (line = "") Then

                ElseIf (line.StartsWith("#Culture")) Then
                    cultureName = outputFileReader.ReadLine()
                    ' An unknown culture name is ignored, so the previous culture stays in use.
                    Try
                        culture = New System.Globalization.CultureInfo(cultureName)
                    Catch ex As Exception

                    End Try

                Else
                    ' The header is the line after the marker, not the marker itself, with any
                    ' remaining "#" characters removed.
                    If (line.StartsWith("#")) Then
                        line = outputFileReader.ReadLine()
                        line = line.Replace("#", "")
                        ' Fields are split on the culture's list separator, for example "," for
                        ' en-US or ";" for de-DE, so header and rows must use the culture the file
                        ' declares.
                        paramName = line.Split(culture.TextInfo.ListSeparator)
                    Else

                        allData = line.Split(culture.TextInfo.ListSeparator)
                        ' A data row that appears before any header is given a Nothing header.
                        nextObject = New PointResult(paramName, allData, culture)
                        allLineRunData.Add(nextObject)
                    End If
                End If
            End While
            outputFileReader.Close()
            ' The flags are set only after the whole file has been read; graph and selection flags
            ' are cleared so that earlier choices do not carry over to the new data.
            CorrosionResult.mHasData = True
            CorrosionResultManager.getInstance.IsGraphDisplayed = False
            CorrosionResultManager.getInstance.IsDataSelected = False
            Me.notifyDataListener()
            Me.identifyState()
            Trace.WriteLine("Finished loading output data.", TraceEventType.Information.ToString())
        Catch e2 As Exception
            Trace.WriteLine("Failed to load data for current line model.", TraceEventType.Error.ToString())
        Finally
            If outputFileReader IsNot Nothing Then outputFileReader.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one point per row, in file order, and names the series after the y column.
    ''' </summary>
    Public Function getSeries(ByVal xName As String, ByVal yName As String) As Series
        Dim newData As ArrayList = New ArrayList
        For Each pointResult As PointResult In Me.allLineRunData
            newData.Add(pointResult.getPoint(xName, yName))
        Next
        Dim series As Series = New Series(newData, yName)
        Return series
    End Function

    ''' <summary>
    ''' The result is parallel to the rows, one flow pattern per row in the same order.
    ''' </summary>
    Public Function getFlowPatterns() As ArrayList
        Dim patterns As ArrayList = New ArrayList
        For Each pointResult As PointResult In Me.allLineRunData
            patterns.Add(pointResult.getFlowPattern)
        Next
        Return patterns
    End Function

    ''' <summary>
    ''' Writes a header row, a units row under it, then one row per parsed result. The returned
    ''' array is the start row plus one and the start column; for row 5, column 1 it returns {6, 1}.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim startingRowColumn(1) As Integer
        startingRowColumn(0) = row
        startingRowColumn(1) = column
        Dim allLength As Integer = 0
        Dim extraColCounter As Integer

        ' With no rows nothing is written, and the given position comes back unchanged.
        If Me.hasData Then

            sheet.Cells(startingRowColumn(0), startingRowColumn(1)).Value = NameList.SECTION_NAME
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 1).Value = NameList.SECTION_POINT
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 2).Value = NameList.SECTION_LENGTH
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 3).Value = NameList.CORROSION_RATE
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 4).Value = NameList.PH
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 5).Value = NameList.TEMPERATURE
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 6).Value = NameList.TOTAL_PRESSURE
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 7).Value = NameList.FLOW_PATTERN
            extraColCounter = 0
            ' The condensation column is added only for the TLC corrosion type; extraColCounter
            ' stays 0, so it always lands at offset 8.
            If Me.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION) Then
                sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 8 + extraColCounter).Value = NameList.CONDENSATION_RATE
            End If
            ' The heading style covers offsets 0 to 10, whichever columns are actually filled.
            sheet.Range(sheet.Cells(startingRowColumn(0), startingRowColumn(1)), sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 10)).Style = "Heading 3"

            'Write units 
            startingRowColumn(0) += 1
            ' Only columns with physical units get an entry, each taken from the first element of
            ' its unit table; the name, point, pH and flow-pattern cells stay blank.
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 2).Value = Unit.length_units(0).ToString
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 3).Value = Unit.corrosion_rate_units(0).ToString
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 5).Value = Unit.temperature_units(0).ToString
            sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 6).Value = Unit.pressure_units(0).ToString
            If Me.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION) Then
                sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 8 + extraColCounter).Value = Unit.condensation_rate_units(0).ToString
            End If
            sheet.Range(sheet.Cells(startingRowColumn(0), startingRowColumn(1)), sheet.Cells(startingRowColumn(0), startingRowColumn(1) + 10)).Style = "Heading 4"

            ' Data starts two rows below the given row: with row 5, the header is on 5, units on 6
            ' and the first result on 7.
            For Each responseData As PointResult In Me.allLineRunData
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1)).Value = responseData.getNonGraphvalue(NameList.SECTION_NAME)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 1).Value = responseData.getNonGraphvalue(NameList.SECTION_POINT)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 2).Value = responseData.getValue(NameList.SECTION_LENGTH)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 3).Value = responseData.getValue(NameList.CORROSION_RATE)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 4).Value = responseData.getValue(NameList.PH)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 5).Value = responseData.getValue(NameList.TEMPERATURE)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 6).Value = responseData.getValue(NameList.TOTAL_PRESSURE)
                sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 7).Value = responseData.getNonGraphvalue(NameList.FLOW_PATTERN)
                extraColCounter = 0
                If Me.getCorrosionCase.getParameter(NameList.CORROSION_TYPE).getStringValue.Equals(NameList.TLC_CORROSION) Then
                    sheet.Cells(startingRowColumn(0) + allLength + 1, startingRowColumn(1) + 8 + extraColCounter).Value = responseData.getValue(NameList.CONDENSATION_RATE)
                End If
                allLength = allLength + 1
            Next
            ' AutoFit always targets columns A to K, whatever start column was passed.
            sheet.Range("A1:K1").EntireColumn.AutoFit()
        End If
        Return startingRowColumn
    End Function

    ''' <summary>
    ''' Writes METADATA, NETWORK geometry, a CATALOG, PROFILES and TIMEPROFILES in that order, then
    ''' closes both writers and launches the external executable on the report. The catalog entries
    ''' and the blocks after PROFILES and TIMEPROFILES must stay in the same order and count,
    ''' because a reader matches them by position.
    ''' </summary>
    Public Overrides Sub generateFlotoolsReport(ByVal path As String)
        Dim fptools As IO.StreamWriter = New IO.StreamWriter(path)
        ' The diagnostic log goes in the report's folder.
        Dim flotools As IO.StreamWriter = New IO.StreamWriter(IO.Path.Combine(IO.Path.GetDirectoryName(path), "flotoolsreport.log"))

        ' The version line comes from the executing assembly.
        fptools.WriteLine("MULTICORP " + System.Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString())
        fptools.WriteLine("METADATA")
        fptools.WriteLine("INPUT FILE," + Me.getCorrosionCase.fileManager.CaseName)
        ' Date and time are formatted with the current culture.
        fptools.WriteLine("DATE," & Today & " " & TimeOfDay())
        fptools.WriteLine("PROJECT,")
        fptools.WriteLine("TITLE,Pipe 1")
        fptools.WriteLine("AUTHOR," + Environment.UserName)

        fptools.WriteLine("NETWORK")
        fptools.WriteLine("1")
        fptools.WriteLine("BRANCH,Pipe 1")

        ' The cast throws if the pipeline model is not an AbstractPipeline.
        Dim allSections() As edu.obrelia.zalbemex.modeling.basemodel.ParamGroup = CType(Me.getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_PIPELINE), AbstractPipeline).getAllSections
        Dim totalLength As Double
        Dim totalSecNodeNum As Integer = 0
        Dim secInclination As Double
        Dim sectionNodeNum As Integer
        Dim y_start As Double
        Dim y_end As Double
        Dim secNodeCounter As Integer
        Dim xinc As String = ""
        Dim yinc As String = ""
        Dim xtemp As Double = 0
        Dim ytemp As Double

        ' Each section adds one node per step: x accumulates step lengths and y is interpolated
        ' linearly from the section's start to its end. Two sections of 2 steps, with lengths 10
        ' and 5 and y going 0 to 4 then 4 to 6, give x 0,10,20,25,30 and y 0,2,4,5,6.
        For sectionCounter = 0 To allSections.Length - 1
            ' Reset so the first node of each section sits exactly where the previous section
            ' ended.
            totalLength = 0
            secInclination = allSections(sectionCounter).getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.SECTION_INCLINATION).getDoubleValue()
            sectionNodeNum = CInt(allSections(sectionCounter).getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.PIPESECTION_NUMBER_STEP).getDoubleValue())
            y_end = allSections(sectionCounter).getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.END_Y_PARAMETER).getDoubleValue()
            y_start = CDbl(allSections(sectionCounter).getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.START_Y_PARAMETER).getDoubleValue().ToString)
            secNodeCounter = 0

            ' A section with zero steps adds no nodes and leaves x unchanged, and its
            ' interpolation division is never reached.
            While secNodeCounter < sectionNodeNum
                xtemp = xtemp + totalLength
                ytemp = y_start + secNodeCounter * ((y_end - y_start) / sectionNodeNum)
                xinc = xinc + xtemp.ToString() & ","
                yinc = yinc + ytemp.ToString() & ","
                totalLength = allSections(sectionCounter).getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.STEP_LENGTH).getDoubleValue()
                secNodeCounter = secNodeCounter + 1
                totalSecNodeNum = totalSecNodeNum + 1
            End While

            xtemp = xtemp + totalLength
            totalLength = 0
            ' Only the last section adds a closing node at its end, so the node count is the total
            ' number of steps plus one.
            If sectionCounter = allSections.Length - 1 Then
                xinc = xinc & xtemp & ","
                yinc = yinc & allSections(sectionCounter).getParameter(edu.obrelia.zalbemex.modeling.globalresources.NameList.END_Y_PARAMETER).getDoubleValue().ToString & ","
                totalSecNodeNum = totalSecNodeNum + 1
            End If
        Next

        fptools.WriteLine(totalSecNodeNum.ToString())
        fptools.WriteLine(xinc.TrimEnd(","))
        fptools.WriteLine(yinc.TrimEnd(","))
        fptools.WriteLine("CATALOG")

        Dim parameter As Object
        Dim paramString As ArrayList = New ArrayList
        Dim allParams As ArrayList = New ArrayList
        ' Every parameter list comes from the first point's case, and this order sets the order of
        ' the PROFILES lines below.
        allParams.AddRange(pointResults(0).getCorrosionCase.getAllParameters())
        allParams.AddRange(pointResults(0).getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_COMPOSITION).getAllParameters())
        allParams.AddRange(pointResults(0).getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_FLOW_MODEL).getAllParameters())
        ' A case without top-of-line corrosion has no condensation model.
        If pointResults(0).getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_CONDENSATION) IsNot Nothing Then allParams.AddRange(pointResults(0).getCorrosionCase.getModel(edu.obrelia.zalbemex.modeling.globalresources.NameList.MODEL_NAME_CONDENSATION).getAllParameters())

        For Each parameter In allParams
            ' parameter is declared As Object, so these members bind at run time; the same filter
            ' is repeated in the PROFILES loop to keep both sections aligned.
            If parameter.IsVisible And parameter.FlotoolsReport Then
                paramString.Add(Me.generateProfileParamString(parameter))
            End If
        Next

        ' These fixed entries match, in order, the writeTimeProfileValues calls for corrosion
        ' rate, pH and porosity further down.
        paramString.Add(Me.generateTimeProfileParamString(NameList.CORROSION_RATE, Unit.MM_PER_YEAR.getName))
        paramString.Add(Me.generateTimeProfileParamString(NameList.PH, ""))
        paramString.Add(Me.generateTimeProfileParamString(NameList.POROSITY, ""))
        For Each profile In pointResults(0).getSpeciesNames
            ' Catalog names are trimmed of spaces, while the concentration and flux lookups later
            ' use the untrimmed species names.
            paramString.Add(Me.generateTimeProfileParamString(profile.Trim(" "), Unit.PPMW.getName))
        Next

        For Each profile In pointResults(0).getSpeciesNames
            paramString.Add(Me.generateTimeProfileParamString("Flux of " + profile.Trim(" "), Unit.KMOL_M2_S.getName))
        Next

        ' The count line tells the reader how many catalog lines follow.
        fptools.WriteLine(paramString.Count.ToString)
        For Each params In paramString
            fptools.WriteLine(params)
        Next

        ' param profile writing
        fptools.WriteLine("PROFILES")
        Dim nodeValues As String = ""
        ' Writes one line per catalogued parameter, holding its value at each point in point
        ' order; string values are quoted. "NA" is written when no point yields a Parameter or
        ' StringParameter.
        For Each param In allParams
            If param.IsVisible And param.FlotoolsReport() Then
                For Each pointResult In pointResults
                    ' Replaces the loop variable with the same-named parameter from this point's
                    ' case; the visibility filter was already evaluated on the first case's
                    ' parameter.
                    param = pointResult.getCorrosionCase.getParameter(param.ParamName)
                    If TypeOf param Is Parameter Then
                        nodeValues = nodeValues + (CType(param, Parameter).getDoubleValue()).ToString() & ","
                    ElseIf TypeOf param Is StringParameter Then
                        nodeValues = nodeValues + """" + CType(param, StringParameter).getStringValue() + """" & ","
                    End If

                Next
                If nodeValues.TrimEnd(",").Length > 0 Then
                    fptools.WriteLine(nodeValues.TrimEnd(","))
                Else
                    fptools.WriteLine("NA")
                End If
                nodeValues = ""

            End If
        Next

        ' Writes one line per point listing the x values, the time steps, of its corrosion-rate
        ' series.
        fptools.WriteLine("TIMEPROFILES")
        Dim i As Integer = 0
        For Each pointResult In pointResults
            nodeValues = ""
            Dim plotResult As Series = pointResult.getCorrosionRate()
            ' The log file records step counts only for diagnostics; it is not part of the report.
            flotools.WriteLine("Number of timesteps in point" + i.ToString + " is " & pointResult.getCorrosionRate().getXValues().Count)
            For Each data In plotResult.getXValues
                nodeValues = nodeValues + data.ToString + ","
            Next
            fptools.WriteLine(nodeValues.TrimEnd(","))
            i = i + 1
        Next

        ' One reused list holds a single series per point for each block and is cleared between
        ' blocks.
        Dim nodeSeries As New List(Of Series)
        i = 0
        For Each pointResult In pointResults
            flotools.WriteLine("Number of timesteps in corrosion rate series" + i.ToString + " is " & pointResult.getCorrosionRate().getNofPoints())
            nodeSeries.Add(pointResult.getCorrosionRate())
            i = i + 1
        Next

        Me.writeTimeProfileValues(fptools, nodeSeries)
        nodeSeries.Clear()

        For Each pointResult In pointResults
            ' Every profile here is read from layer 0.
            nodeSeries.Add(pointResult.getPHOnLayer(0))
        Next
        Me.writeTimeProfileValues(fptools, nodeSeries)
        nodeSeries.Clear()

        For Each pointResult In pointResults
            nodeSeries.Add(pointResult.getPorosityOnLayer(0))
        Next
        Me.writeTimeProfileValues(fptools, nodeSeries)
        nodeSeries.Clear()

        ' Each species gets its own block, first for concentrations and then, in the next loop,
        ' for fluxes, in the same species order as the catalog.
        For Each comp In pointResults(0).getSpeciesNames
            For Each pointResult In pointResults
                nodeSeries.Add(pointResult.getConcentrationOnLayer(0, comp))
            Next
            Me.writeTimeProfileValues(fptools, nodeSeries)
            nodeSeries.Clear()
        Next

        For Each comp In pointResults(0).getSpeciesNames
            For Each pointResult In pointResults
                nodeSeries.Add(pointResult.getFluxOnLayer(0, comp))
            Next
            Me.writeTimeProfileValues(fptools, nodeSeries)
            nodeSeries.Clear()
        Next

        ' Both files are closed before the launch so that the executable reads the complete
        ' report.
        fptools.Close()
        flotools.Close()

        ' Process.Start runs the named executable with the report path as its argument.
        System.Diagnostics.Process.Start(edu.obrelia.zalbemex.modeling.globalresources.NameList.FLOTOOLS_EXECUTABLE, path)


    End Sub

    ''' <summary>
    ''' Builds a catalog line of the form name,PROFILE,unit,name; non-Parameter types get an empty
    ''' unit, as in "X,PROFILE,,X".
    ''' </summary>
    Private Function generateProfileParamString(ByVal param As AbstractParameter)
        Dim paramString As String = ""
        paramString = paramString + param.ParamName + ","
        paramString = paramString + "PROFILE" & ","
        If (TypeOf (param) Is Parameter) Then
            paramString = paramString + CType(param, Parameter).getBaseUnitName() & ","
        Else
            paramString = paramString + ","
        End If
        paramString = paramString + param.ParamName
        Return paramString
    End Function

    ''' <summary>
    ''' Builds a catalog line of the form name,TIMEPROFILE,unit,name; for pH with an empty unit this
    ''' gives "pH,TIMEPROFILE,,pH".
    ''' </summary>
    Private Function generateTimeProfileParamString(ByVal name As String, ByVal unit As String)
        Dim paramString As String = ""

        paramString = paramString + name + ","
        paramString = paramString + "TIMEPROFILE" & ","
        paramString = paramString + unit & ","

        paramString = paramString + name
        Return paramString
    End Function

    ''' <summary>
    ''' Turns the series into rows: one output line per time index and one column per series, with
    ''' shorter series padded with "0". For series of 3 and 2 points, the third line reads "y3,0".
    ''' Exceptions are only traced and are not rethrown.
    ''' </summary>
    Private Sub writeTimeProfileValues(ByRef op As IO.StreamWriter, ByVal seriesList As List(Of Series))
        Try
            Dim valuesStringList As New List(Of String)
            Dim i As Integer = 0
            Dim maxPoint As Integer = 0
            ' The longest series sets the number of lines.
            For Each series In seriesList
                If series.getNofPoints() > maxPoint Then
                    maxPoint = series.getNofPoints()
                End If
            Next

            While i < maxPoint
                valuesStringList.Add(New String(""))
                i = i + 1
            End While

            i = 0
            While i < maxPoint
                For Each series In seriesList
                    If i < series.getNofPoints Then
                        valuesStringList(i) += series.getYValues()(i).ToString() & ","
                    Else
                        valuesStringList(i) += "0" + ","
                    End If
                Next
                i = i + 1
            End While

            ' The trailing comma is removed from each line before it is written.
            For Each values In valuesStringList
                op.WriteLine(values.TrimEnd(","))
            Next
        Catch e As Exception
            Trace.WriteLine("Exception " + e.Message())
        End Try

    End Sub

End Class
End Namespace
