Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Globalization
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports Microsoft.Office.Interop
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.util.plot
Imports System.Math
Imports System.Windows.Forms
Imports edu.obrelia.zalbemex.util.preferences

Namespace postprocessing

    <Serializable()> Public Class MultiplexModelResult
        Inherits CorrosionResult
        Private _outputData As CultureInfo
        Private valsTable As Hashtable 'hash table, key=Parameter name, value=value array
        Private varyParamNames() As String 'it is a set of parameter names, which represent the keys of valsHash
        Private varyValsSelections() As Integer 'set of selection in GUI.
        Private corrosionRateTable As Hashtable



        'Notes
        'The corRateTable key = params.varyparams, the full combination of varyparams line(desired column to put in varyparams)+ the value
        'The CorRateTable1 key = varyparams value only (the single varying parameter's full value array of the selected line(desired column to read the line))


        Dim CorrosionRatetable1 As Hashtable
        Public curSecondarySelection As Integer = 0, curPrimarySelection As Integer = 0
        Private Shared mInstance As MultiplexModelResult

        Public Sub New()
            MyBase.New()
            mCorrosionResultName = NameList.MODEL_NAME_MULTIPLEX_MODEL_RESULT
            valsTable = New Hashtable()
            corrosionRateTable = New Hashtable()
            CorrosionRatetable1 = New Hashtable()
        End Sub

        Public Sub New(ByVal cc As AggregateModel)
            MyBase.New(cc)
            mCorrosionResultName = NameList.MODEL_NAME_MULTIPLEX_MODEL_RESULT
            valsTable = New Hashtable()
            corrosionRateTable = New Hashtable()

            CorrosionRatetable1 = New Hashtable()
        End Sub

        Public Shared Function getInstance() As MultiplexModelResult
            If mInstance Is Nothing Then
                ' The first call binds to the case current at that moment. Later calls return the
                ' same object even if the case changes.
                mInstance = New MultiplexModelResult(DataController.getCorrosionCase())
            End If
            Return mInstance
        End Function

        Public Overrides Function getLoadState() As AbstractModel.ModelState
            ' The flag is read through the class, so it is shared by every CorrosionResult, not
            ' held per instance.
            If CorrosionResult.mHasData Then
                Return AbstractModel.ModelState.Finished
            Else
                Return AbstractModel.ModelState.NotStarted
            End If
        End Function

        Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
            If CorrosionResult.mIsDataSet Then
                Return AbstractModel.ModelState.Finished
            Else
                Return AbstractModel.ModelState.NotStarted
            End If
        End Function
        Public Overrides Function getDisplayState() As AbstractModel.ModelState
            If CorrosionResult.mIsDisplayed Then
                Return AbstractModel.ModelState.Finished
            Else
                Return AbstractModel.ModelState.NotStarted
            End If
        End Function

        Public Function getDataNames() As String()
            Return varyParamNames
        End Function

        Public Function isVaryParamContained(ByVal key As String) As Boolean
            Return valsTable.Contains(key)
        End Function

        Public Overrides Function hasData() As Boolean
            ' This is true only after a header with at least one parameter has been read, whatever
            ' mHasData says.
            If valsTable.Count > 0 Then Return True Else Return False
        End Function

        Public Overrides Sub doLoadData(ByVal newPath As String)
            ' Numbers and the list separator are read with the current culture until a "#Culture"
            ' block appears. That block only affects the lines after it, so it must come before
            ' the header.
            Dim _inputCultureInfo As CultureInfo = CultureInfo.CurrentCulture
            Dim _inputCultureName As String = _inputCultureInfo.Name
            Try

                outputFileReader = New StreamReader(newPath)
                Dim line As String = Nothing
                Dim tokens As String()
                Dim strline As String = ""

                While outputFileReader.Peek >= 0
                    line = outputFileReader.ReadLine
                    line = line.Trim()
                    If line = "" Then
                        Continue While
                    End If
                    Dim i As Integer
                    ' This check must come before the general "#" branch, because a "#Culture"
                    ' line also starts with "#".
                    If line.StartsWith("#Culture") Then
                        ' The culture name is the line after the marker. A name that fails to
                        ' parse leaves the earlier culture in place. That culture is the current
                        ' one unless an earlier "#Culture" block set another.
                        _inputCultureName = outputFileReader.ReadLine

                        Try
                            _inputCultureInfo = New CultureInfo(_inputCultureName)
                        Catch ex As Exception
                        End Try

                    ElseIf line.StartsWith("#") Then
                        ' The header is the line after the "#" marker. The marker line's own text
                        ' is ignored.
                        line = outputFileReader.ReadLine()
                        line = line.Replace("#", "")

                        'parse headers' varying parameter names
                        tokens = line.Split(_inputCultureInfo.TextInfo.ListSeparator)
                        ' The last header token is the rate column, so it is dropped. For example,
                        ' "Temp{20/40};Pres{1/2};Rate" gives two names.
                        ReDim varyParamNames(tokens.Length - 2)
                        Array.Copy(tokens, varyParamNames, tokens.Length - 1)
                        ' Every selection starts at 0, so each parameter not being plotted uses
                        ' its first value until selectData changes it.
                        ReDim varyValsSelections(varyParamNames.Length - 1)

                        If Me.valsTable IsNot Nothing Then
                            Me.valsTable.Clear()
                        Else
                            Me.valsTable = New Hashtable()
                        End If

                        ' Each header block clears the rows read so far, so only rows after the
                        ' last header are kept.
                        Me.corrosionRateTable.Clear()

                        Me.CorrosionRatetable1.Clear()

                        For v = 0 To Me.varyParamNames.Length - 1

                            ' Each header token must look like name{v1/v2/...}. For example,
                            ' "Temp{20/40/60}" gives key "Temp" and values 20, 40, 60. Without a
                            ' brace, Substring throws and the whole load ends in the catch below.
                            Dim key As String = Me.varyParamNames(v).Substring(0, Me.varyParamNames(v).IndexOf("{"))
                            Dim start As Integer = Me.varyParamNames(v).IndexOf("{")
                            Dim final As Integer = Me.varyParamNames(v).IndexOf("}")
                            Dim subtok() As String = Me.varyParamNames(v).Substring(start + 1, final - start - 1).Split("/"c)
                            Dim dval As Double() = New Double(subtok.Length - 1) {}
                            For d = 0 To dval.Length - 1
                                dval(d) = Double.Parse(subtok(d), _inputCultureInfo.NumberFormat)
                            Next d
                            Me.varyParamNames(v) = key
                            ' A repeated parameter name makes Add throw, and the load fails.
                            Me.valsTable.Add(key, dval)
                        Next v

                    Else
                        'last token is the rate of the line, if more than one value in line
                        'if one value file, then the array only contains the corr rate.

                        tokens = line.Split(_inputCultureInfo.TextInfo.ListSeparator)

                        ' The key joins the parsed value of every token except the last, each
                        ' followed by "|", in column order. buildIds must join values the same way
                        ' to find the row.
                        For i = 0 To tokens.Length - 2
                            strline = strline & Double.Parse(tokens(i), _inputCultureInfo.NumberFormat).ToString() & "|"
                        Next

                        Dim indexedline(Me.varyParamNames.Count - 1) As String

                        Array.Copy(tokens, indexedline, Me.varyParamNames.Length)

                        If Me.corrosionRateTable Is Nothing Then
                            Me.corrosionRateTable = New Hashtable()
                        End If

                        ' After the loop, i is tokens.Length - 1, which is the rate token. A line
                        ' with one token gives i = 0. A repeated key makes Add throw and ends the
                        ' load.
                        Me.corrosionRateTable.Add(strline, Double.Parse(tokens(i), _inputCultureInfo.NumberFormat))
                        ' Array keys compare by reference, so rows never collide here. The
                        ' separate tokens are kept for the spreadsheet export.
                        Me.CorrosionRatetable1.Add(indexedline, Double.Parse(tokens(i), _inputCultureInfo.NumberFormat))
                        strline = ""

                    End If

                End While

                outputFileReader.Close()
                mHasData = True
                ' A reload makes any earlier selection and graph stale.
                CorrosionResultManager.getInstance().IsGraphDisplayed = False
                CorrosionResultManager.getInstance().IsDataSelected = False
                identifyState()
                Me.notifyDataListener()
                System.Diagnostics.Trace.WriteLine("Finished loading output data.", TraceEventType.Information.ToString)

            Catch ex As Exception
                ' Nothing is rethrown. The caller sees this trace message, and the swept values read
                ' so far are dropped and the data marked as not loaded.
                If valsTable IsNot Nothing Then valsTable.Clear()
                mHasData = False
                System.Diagnostics.Trace.WriteLine("Failed to load data for current multiplex model.", TraceEventType.Error.ToString)
            Finally
                If outputFileReader IsNot Nothing Then outputFileReader.Close()
            End Try

        End Sub

        Private Function parseValues(ByVal value As String) As Double()

        End Function

        Public Function getValues(ByVal dataName As String) As Double()
            If valsTable Is Nothing Then
                ' This plain Exception is thrown when nothing has been loaded or when dataName is
                ' not a varying parameter.
                Throw New Exception
            End If
            Dim retVal As Double() = valsTable(dataName)
            If retVal Is Nothing Then
                Throw New Exception
            End If
            Return retVal
        End Function

        Public Function getCorrosionRates() As Double()
            Dim crates(corrosionRateTable.Values.Count - 1) As Double
            ' Hashtable order is unspecified, so these rates are not in file order.
            corrosionRateTable.Values.CopyTo(crates, 0)
            Return crates
        End Function

        'Function builds the actual data lines to key into the corrosion rate table
        Public Function buildIds(ByVal dataNames() As String) As ArrayList

            'Outer arraylist corresponds to different lines in the hash table
            'inner arraylist is for parameter section labels when there are more than one parameter (one param gives empty string)
            Dim ids As New ArrayList()

            'Identify indexes in varyParamNames for dataNames
            Dim i_index As Integer = Array.IndexOf(Me.varyParamNames, dataNames(0))
            ' dataNames needs two entries. Pass "" as the second to plot one parameter.
            Dim j_index As Integer = Array.IndexOf(Me.varyParamNames, dataNames(1))

            'Get arrays of varying parameters from hashtable
            Dim i_arr() As Double = Me.valsTable(dataNames(0))
            Dim j_arr() As Double = New Double(-1) {}

            'Check for second variable and assign its array if necessary
            If (dataNames(1) IsNot "") Then
                j_arr = Me.valsTable(dataNames(1))
            End If


            '(In GUI), if the 1st varying parameter is selected, and user choose do not want to plot the 2nd varying pram,
            ' then the user only left the 1st varying parameter (or other back-ground parameter not selected)in the List, here is when in multiplex,the

            Dim portion As String = ""

            ' If both parameters vary, there is one section per secondary value, each with one key
            ' per primary value. If only the primary varies, there is one section. If only the
            ' secondary varies, there is one single-key section per secondary value. If neither
            ' varies, there is one key from the current selections.
            If i_index <> -1 And j_index <> -1 Then
                For j = 0 To j_arr.Length - 1
                    Dim section As New ArrayList()
                    For i = 0 To i_arr.Length - 1
                        'Initialize String
                        portion = ""

                        'Loop through corresponding values for each parameter
                        For k = 0 To Me.varyParamNames.Length - 1

                            'Check for matching index of parameter
                            If (k = i_index) Then
                                ' Row keys are built from parsed values, so the file's number
                                ' text and culture do not affect matching. Each value is
                                ' followed by "|".
                                portion = portion + (i_arr(i).ToString()) + "|"
                            ElseIf (k = j_index) Then
                                portion = portion + (j_arr(j).ToString()) + "|"
                            Else
                                ' Parameters not being plotted use the value picked in the GUI.
                                ' Each selection must be a valid index into that parameter's
                                ' array.
                                portion = portion + Me.valsTable(Me.varyParamNames(k))(Me.varyValsSelections(k)).ToString() + "|"
                            End If
                        Next
                        section.Add(portion)
                    Next
                    ids.Add(section)
                Next

            ElseIf i_index <> -1 And j_index = -1 Then
                Dim section As New ArrayList()
                For i = 0 To i_arr.Length - 1
                    portion = ""
                    For k = 0 To Me.varyParamNames.Length - 1
                        If (k = i_index) Then
                            portion = portion + (i_arr(i).ToString()) + "|"
                        Else
                            portion = portion + Me.valsTable(Me.varyParamNames(k))(Me.varyValsSelections(k)).ToString() + "|"
                        End If
                    Next
                    section.Add(portion)
                Next

                ids.Add(section)
            ElseIf i_index = -1 And j_index <> -1 Then
                For j = 0 To j_arr.Length - 1
                    Dim section As New ArrayList()
                    portion = ""
                    For k = 0 To Me.varyParamNames.Length - 1
                        If (k = j_index) Then
                            portion = portion + (j_arr(j).ToString()) + "|"
                        Else
                            portion = portion + Me.valsTable(Me.varyParamNames(k))(Me.varyValsSelections(k)).ToString() + "|"
                        End If
                    Next
                    section.Add(portion)
                    ids.Add(section)
                Next
            Else  'one-value
                Dim section As New ArrayList
                For k = 0 To Me.varyParamNames.Length - 1
                    portion = portion + Me.valsTable(Me.varyParamNames(k))(Me.varyValsSelections(k)).ToString() + "|"
                Next
                section.Add(portion)
                ids.Add(section)
            End If

            Return ids
        End Function

        Public Function getDataSet(ByVal dataNames() As String) As Series()
            'Build lines to pick from corroision rate table
            Dim ids As ArrayList = buildIds(dataNames)
            Dim set_(ids.Count - 1) As Series

            ' Outer List contains all sections of data for each secondary varying parameter
            Dim sec_label As Parameter
            Dim sec_array() As Double = New Double(-1) {}

            If (dataNames(1) IsNot "") Then
                sec_array = Me.valsTable(dataNames(1))
            End If

            ' select data 2D/3D
            Dim prim_array() As Double = Me.valsTable(dataNames(0))

            ' if no data, just return
            If prim_array Is Nothing Then
                ' When the primary parameter is fixed, the single x value comes from the case.
                ' This pairs with the single key in each section.
                prim_array = New Double() {(DirectCast(DataController.getCorrosionCase(), AbstractModel).getParameter(dataNames(0)).getValue())}
            End If

            ' put series together
            ' these are points (x,y) in each series
            For i = 0 To ids.Count - 1
                Dim pArray As New ArrayList()

                ' one line, 1 point in each line
                For j = 0 To CType(ids(i), ArrayList).Count - 1

                    ' Point j pairs primary value j with key j, because buildIds generated keys in
                    ' primary-array order.
                    pArray.Add(New Point2D(prim_array(j), Me.corrosionRateTable((CType(ids(i), ArrayList))(j))))
                Next

                If (dataNames(1) IsNot "") Then
                    sec_label = getCorrosionCase().getParameter(dataNames(1))
                    ' Section i belongs to secondary value i, matching the outer loop in buildIds.
                    set_(i) = New Series(pArray, sec_label.toGraphString(" = " & sec_array(i).ToString() & " ", AbstractParameter.TextLocation.LeadOnly))
                Else
                    set_(i) = New Series(pArray, dataNames(0))
                End If
            Next

            Return set_

        End Function

        Public Sub selectData(ByVal dataName As String, ByVal curSel As Integer)
            Dim dataNameIndex As Integer = Array.IndexOf(varyParamNames, dataName)

            If ((dataNameIndex = -1)) Then
                Return
            End If

            ' curSel is not range-checked here. An out-of-range index fails later in buildIds. An
            ' unknown name is ignored.
            varyValsSelections(dataNameIndex) = curSel
        End Sub

        Public Overrides Function getDescId() As String
            Return NameList.POST_PROCESSING_PARAMETRIC_MODEL_DESC
        End Function


        Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
            'Dim retArray reset to the 'old' row in the excel file.
            Dim retArray() As Integer = New Integer() {row, column}

            If hasData() Then
                Dim varyInd As Integer
                Dim VaryIndLast As Integer


                'This loops run through the varyParamNames array and Write column headers on excel for the current use
                'The varying parameter title are all is the first row of the multiplex curve data dump.
                VaryIndLast = 0

                ' The first row holds the parameter names followed by the rate title. The next row
                ' holds the rate unit under the rate column. Data rows follow.
                For varyInd = 0 To varyParamNames.Count - 1

                    sheet.Cells(retArray(0), retArray(1) + varyInd).Value = varyParamNames(varyInd)
                    sheet.Cells(retArray(0), retArray(1) + varyInd).Style = "Heading 3"
                    VaryIndLast = varyInd
                Next
                'Write the first part of the corr rate title
                sheet.Cells(retArray(0), retArray(1) + VaryIndLast + 1).Value = NameList.CORROSION_RATE
                sheet.Cells(retArray(0), retArray(1) + VaryIndLast + 1).Style = "Heading 3"
                'Go to next line
                retArray(0) += 1

                'Write corrosionrate unit
                sheet.Cells(retArray(0), retArray(1) + VaryIndLast + 1).Value = (Unit.corrosion_rate_units(0)).ToString()
                sheet.Cells(retArray(0), retArray(1) + VaryIndLast + 1).Style = "Heading 4"

                'Dump the multiplex curve

                'Objects to set multi-dimension array.========================================
                Dim varyArray As String()
                VaryIndLast = 0
                Dim VaryIndi As Integer

                'add one more row at the end of the title rows
                retArray(0) += 1
                ' iterate through our hash of values starting with array keys and proceeding
                ' Setting up enumeration of our hash and adding it so our Excel Worksheet
                For Each varyArray In Me.CorrosionRatetable1.Keys

                    ' Cells get the file's original text, not parsed numbers. The rate goes in the
                    ' column after the parameters.
                    For VaryIndi = 0 To varyArray.Count - 1
                        sheet.Cells(retArray(0), retArray(1) + VaryIndi).Value = varyArray(VaryIndi)
                        VaryIndLast = VaryIndi

                    Next

                    sheet.Cells(retArray(0), retArray(1) + VaryIndLast + 1).Value = CorrosionRatetable1(varyArray)
                    ' Rows follow Hashtable order, not file order. The returned row is the one
                    ' after the last data row.
                    retArray(0) += 1
                Next

                'End of Duo-dimension array. All the column wide stuff is included here.================
                'This part of the program will change the column width to fit 
                'and change the font style so that the Excel Worksheet will be correctly displayed.
                CType(sheet, Excel._Worksheet)("A1:M1").EntireColumn.AutoFit()

            End If
            Return retArray
        End Function

        Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
            Dim _temp As New MultiplexModelResult()
            _temp.setCorrosionCase(getCorrosionCase())
            ' The clone shares the same reader object.
            _temp.outputFileReader = Me.outputFileReader
            _temp.mCorrosionResultName = CType(Me.mCorrosionResultName.Clone, String)
            ' varyValsSelections is Nothing until a header has been loaded, so it is copied only
            ' when set.
            If varyValsSelections IsNot Nothing Then _temp.varyValsSelections = CType(varyValsSelections.Clone(), Integer())
            ' Hashtable.Clone is shallow, so the value arrays and key arrays are shared with the
            ' copy.
            _temp.valsTable = CType(valsTable.Clone(), Hashtable)
            _temp.corrosionRateTable = CType(corrosionRateTable.Clone, Hashtable)
            _temp.CorrosionRatetable1 = CType(CorrosionRatetable1.Clone, Hashtable)

            _temp.curSecondarySelection = curSecondarySelection
            _temp.curPrimarySelection = curPrimarySelection

            If varyValsSelections IsNot Nothing Then _temp.varyValsSelections = CType(varyValsSelections.Clone, Integer())
            _temp.curSecondarySelection = curSecondarySelection
            _temp.curPrimarySelection = curPrimarySelection

            Return _temp
        End Function

        Public Overrides Sub generateFlotoolsReport(ByVal path As String)
            ' Batch results cannot produce this report, so only a trace message is written.
            Trace.WriteLine("Flotools report is not available for batch model, only available for line run", TraceEventType.Error.ToString)
        End Sub
    End Class


End Namespace
