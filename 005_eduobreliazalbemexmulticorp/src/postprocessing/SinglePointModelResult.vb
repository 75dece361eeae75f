' Loads the text output of a single-point corrosion simulation into a list of per-loop results and
' serves slices of it as plot series. doLoadData reads tagged blocks: a species-name row, a
' layer-position row, and one block per loop holding scalar values and per-layer rows. After
' parsing it sets the loaded flag, resets the result manager's display and selection flags, and
' notifies listeners. getDataset routes each request either to a history series (one layer across
' all loops, with simulation time on x) or to a profile series (one loop across layers, with
' converted layer position on x). The loop list, speciesNames, mLayer and NFL are shared state
' that every getter reads, so a load must succeed before series are requested; a failed load
' empties them.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports System.IO
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.util.io
Imports edu.obrelia.zalbemex.util.plot
Imports edu.obrelia.zalbemex.util.units
Imports System.Globalization


Namespace postprocessing
<Serializable()> Public Class SinglePointModelResult
    Inherits CorrosionResult

    ''' <summary>
    ''' Each of the three state getters maps one flag to COMPLETED when it is set and to INITIALIZED
    ''' otherwise. mHasData is set true only at the end of a successful doLoadData, and its catch
    ''' sets it false.
    ''' </summary>
    Public Overrides Function getLoadState() As ModelState
        If CorrosionResult.mHasData Then
            Return ModelState.COMPLETED
        Else
            Return ModelState.INITIALIZED
        End If
    End Function

    Public Overrides Function getParameterSelectionState() As ModelState
        If CorrosionResult.mIsDataSet Then
            Return ModelState.COMPLETED
        Else
            Return ModelState.INITIALIZED
        End If
    End Function

    Public Overrides Function getDisplayState() As ModelState
        If CorrosionResult.mIsDisplayed Then
            Return ModelState.COMPLETED
        Else
            Return ModelState.INITIALIZED
        End If
    End Function

    ''' <summary>
    ''' NY holds the length of the #Layers row. NFL is set at the end of doLoadData and bounds every
    ''' profile loop.
    ''' </summary>
    Protected NY As Integer = 0
    Protected NFL As Integer = 0
    Protected data() As LoopResult
    ''' <summary>
    ''' Species names in file order. A name's position here is the row index into each loop's
    ''' concentration and flux arrays, and the getters match names exactly, including any spaces
    ''' kept by the split.
    ''' </summary>
    Protected speciesNames() As String
    Protected mLayer() As Double
    Public Property Layer() As Double()
        Get
            Return mLayer
        End Get

        Set(ByVal value() As Double)
            mLayer = value
        End Set
    End Property
    ''' <summary>
    ''' Holds one LoopResult per #Loop block, in file order. History series walk this list by
    ''' position, and the simTime lookups assume times rise along it.
    ''' </summary>
    Protected dataOfLoops As ArrayList
    Private scaleFactorForFlux As Integer = 1000000
    Private scaleFactorForPorosity As Integer = 10000 'm2
    ''' <summary>
    ''' Neither constructor loads data, so the getters see an empty loop list until doLoadData runs.
    ''' This parameterless form is the one newClone uses.
    ''' </summary>
    Public Sub New()
        mCorrosionResultName = NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT
        dataOfLoops = New ArrayList
    End Sub

    Public Sub New(ByVal cc As AggregateModel)
        MyBase.New(cc)
        mCorrosionResultName = NameList.MODEL_NAME_SINGLE_POINT_MODEL_RESULT
        dataOfLoops = New ArrayList
    End Sub

    ''' <summary>
    ''' Reads this instance's loop list, whereas getLoadState reads the mHasData flag instead.
    ''' </summary>
    Public Overrides Function hasData() As Boolean
        If dataOfLoops.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Public Overrides Sub doLoadData(ByVal newPath As String)


        ' The fixed en-US culture makes the list separator a comma and the decimal mark a point,
        ' whatever the machine's regional settings.
        Dim culture As New System.Globalization.CultureInfo("en-US")
        ' Stays 0 if no species row comes before a #Loop block; such a loop then reads no
        ' concentration or flux rows.
        Dim numOfSpecs As Integer
        Try
            ' Only the loop list is cleared here. An exception partway through is handled in the
            ' catch below, which empties the loops, speciesNames and mLayer and clears mHasData.
            dataOfLoops.Clear()
            outputFileReader = New StreamReader(newPath)
            Do While (outputFileReader.Peek() >= 0)
                Dim currentString As String = outputFileReader.ReadLine
                ' Each recognised header is followed by its data on the next line. Lines that
                ' start with none of the three headers are skipped.
                If currentString.StartsWith("#Species Names") Then       'the first thing under "Species Names is the string of the species names
                    speciesNames = outputFileReader.ReadLine.Split(culture.TextInfo.ListSeparator)

                    numOfSpecs = speciesNames.Length

                ElseIf currentString.StartsWith("#Layers") Then     ' #Layers is usually the second thing (if no species output) under the Species Names
                    mLayer = parseDoublesFromString(outputFileReader.ReadLine(), culture)
                    NY = mLayer.Length
                ElseIf currentString.StartsWith("#Loop") Then
                    Dim newLoopData As New LoopResult
                    Dim values() As String = outputFileReader.ReadLine.Split(culture.TextInfo.ListSeparator)
                    ' Four values mean the short format: time, corrosion rate, super saturation
                    ' and time step, followed only by a porosity row. Since no pH row is read,
                    ' PHValue keeps whatever LoopResult starts with. Any other count is read as
                    ' the five-value format, which adds a scaling tendency and a pH row; fewer
                    ' than five values throws and aborts the whole load.
                    If values.Count() = 4 Then
                        newLoopData.Simulation_Time = Double.Parse(values(0), culture.NumberFormat)
                        newLoopData.Corrosion_Rate = Double.Parse(values(1), culture.NumberFormat)
                        newLoopData.Super_Saturation = Double.Parse(values(2), culture.NumberFormat)
                        newLoopData.Time_Step = Double.Parse(values(3), culture.NumberFormat)
                        newLoopData.Porosity = parseDoublesFromString(outputFileReader.ReadLine(), culture)
                    Else
                        newLoopData.Simulation_Time = Double.Parse(values(0), culture.NumberFormat)
                        newLoopData.Corrosion_Rate = Double.Parse(values(1), culture.NumberFormat)
                        newLoopData.Scaling_Tendency = Double.Parse(values(2), culture.NumberFormat)
                        newLoopData.Super_Saturation = Double.Parse(values(3), culture.NumberFormat)
                        newLoopData.Time_Step = Double.Parse(values(4), culture.NumberFormat)
                        newLoopData.Porosity = parseDoublesFromString(outputFileReader.ReadLine(), culture)
                        newLoopData.PHValue = parseDoublesFromString(outputFileReader.ReadLine(), culture)
                    End If


                    ' Concentration and flux rows alternate per species, in speciesNames order.
                    ' For species A and B the rows run A concentration, A flux, B concentration, B
                    ' flux. With numOfSpecs at 0 these arrays are empty.
                    Dim species_Concentration(numOfSpecs - 1)() As Double
                    Dim species_Flux(numOfSpecs - 1)() As Double
                    For i As Integer = 0 To numOfSpecs - 1
                        species_Concentration(i) = parseDoublesFromString(outputFileReader.ReadLine(), culture)
                        species_Flux(i) = parseDoublesFromString(outputFileReader.ReadLine(), culture)
                    Next
                    newLoopData.Species_Concentration = species_Concentration
                    newLoopData.Species_Flux = species_Flux
                    dataOfLoops.Add(newLoopData)
                End If

            Loop
            ' NFL, the layer count used by every profile getter and getNumOfLayers, comes from the
            ' length of the first loop's first concentration row, not from the #Layers row (NY).
            ' With no #Loop block or no species this throws, the catch below runs, and mHasData is
            ' cleared.
            NFL = CType(dataOfLoops(0), LoopResult).Species_Concentration(0).Length

            outputFileReader.Close()
            ' These steps run only after the whole file has parsed. The manager's graph and
            ' selection flags are reset before listeners are notified and identifyState runs.
            CorrosionResult.mHasData = True
            CorrosionResultManager.getInstance().IsGraphDisplayed = False
            CorrosionResultManager.getInstance().IsDataSelected = False
            notifyDataListener()

            identifyState()
            Trace.WriteLine("Successfully loaded output data", TraceEventType.Information.ToString)

        Catch ex As Exception
            If outputFileReader IsNot Nothing Then outputFileReader.Close()
            dataOfLoops.Clear()
            speciesNames = Nothing
            mLayer = Nothing
            NFL = 0
            CorrosionResult.mHasData = False
            Trace.WriteLine("Failed to load output data", TraceEventType.Error.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Dynamic opens a file picker and loads the chosen file, but leaves CurrentAnalysisType
    ''' unchanged. Any other type is stored. Listeners are notified in both branches, even when the
    ''' dialog is cancelled or the load fails.
    ''' </summary>
    Public Overloads Sub selectAnalysisType(ByVal a As CorrosionResult.ANALYSIS_TYPE)

        If a = CorrosionResult.ANALYSIS_TYPE.Dynamic Then
            Using openFile As New Windows.Forms.OpenFileDialog
            openFile.Title = "Select Output File"


            openFile.Filter = NameList.FILTER_MULTICORP_OUTPUT
            If openFile.ShowDialog() = Windows.Forms.DialogResult.OK AndAlso openFile.FileName <> "" Then
                doLoadData(openFile.FileName)
            End If
            End Using

        Else
            CurrentAnalysisType = a
        End If
        notifyAnalysisTypeListener()

    End Sub

    ''' <summary>
    ''' Has no bounds check: an index outside 0 to getNumOfLoops() - 1 raises
    ''' ArgumentOutOfRangeException from the ArrayList.
    ''' </summary>
    Function getLoopResult(ByVal loopIndex As Integer) As LoopResult
        Return CType(dataOfLoops(loopIndex), LoopResult)
    End Function

    Function getNumOfLoops() As Integer
        If dataOfLoops Is Nothing Then
            Return 0
        Else
            Return dataOfLoops.Count
        End If
    End Function
    ''' <summary>
    ''' Returns NFL, not the #Layers length. It gives 0 only while mLayer is Nothing.
    ''' </summary>
    Function getNumOfLayers() As Integer
        If mLayer Is Nothing Then
            Return 0
        Else
            Return NFL
        End If
    End Function

    ''' <summary>
    ''' indx is the layer index for History and the loop index for Profile. Corrosion rate,
    ''' allowance and overall rate exist only as history series and ignore indx. A name not listed
    ''' under the given type, or any other type, returns Nothing.
    ''' </summary>
    Overloads Function getDataset(ByVal dataName As String, ByVal indx As Integer, ByVal type As CorrosionResult.ANALYSIS_TYPE, Optional ByVal specName As String = Nothing) As Series

        Dim sers As Series = Nothing
        Select Case type
            Case CorrosionResult.ANALYSIS_TYPE.History
                Select Case dataName
                    Case NameList.CORROSION_RATE
                        Return getCorrosionRate()
                    Case NameList.PH_FROM_SIMULATION
                        Return getPHOnLayer(indx)
                    Case NameList.POROSITY
                        Return getPorosityOnLayer(indx)
                    Case NameList.CONCENTRATION
                        Return getConcentrationOnLayer(indx, specName)
                    Case NameList.FLUX
                        Return getFluxOnLayer(indx, specName)
                    Case NameList.CORROSION_ALLOWANCE
                        Return getCorrosionAllowance()
                    Case NameList.OVERALL_CORROSION_RATE
                        Return getOverallCR()
                End Select
            Case CorrosionResult.ANALYSIS_TYPE.Profile
                Select Case dataName
                    Case NameList.PH_FROM_SIMULATION
                        Return getPHOnLoop(indx)
                    Case NameList.POROSITY
                        Return getPorosityOnLoop(indx)
                    Case NameList.CONCENTRATION
                        Return getConcentrationOnLoop(indx, specName)
                    Case NameList.FLUX
                        Return getFluxOnLoop(indx, specName)
                End Select
            Case Else
                Return Nothing
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Distance is recorded in meters and shown in micrometers. Time is recorded and shown in
    ''' minutes, so its unit does not change. Any other dataName leaves both units Nothing and
    ''' returns the value as given.
    ''' </summary>
    Private Function converttoPostProcessingUnit(ByVal value As Double, ByVal dataName As String) As Double
        Dim recordedUnit As Unit = Nothing
        Dim displayUnit As Unit = Nothing
        Select Case dataName
            Case NameList.DISTANCE
                recordedUnit = Unit.METER
                displayUnit = Unit.MICROMETER
            Case NameList.TIME
                recordedUnit = Unit.MINUTE
                displayUnit = Unit.MINUTE
        End Select

        If recordedUnit IsNot Nothing Or displayUnit IsNot Nothing Then
            Return displayUnit.convertFrom(value, recordedUnit, False)
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Returns -1 when there is no loop list or the index is out of range. The time comes back as
    ''' stored, without the TIME conversion the series getters apply.
    ''' </summary>
    Function getSimulationTime(ByVal index As Integer) As Double
        If dataOfLoops Is Nothing Then
            Return -1
        ElseIf index < 0 Or index >= dataOfLoops.Count Then
            Return -1
        End If

        Dim currLoopResult As LoopResult = dataOfLoops(index)

        Dim ret As Double = currLoopResult.Simulation_Time

        Return ret

    End Function
    ''' <summary>
    ''' Uses the same -1 rule, checked against the Layer array, but converts the position to the
    ''' display distance unit.
    ''' </summary>
    Function getDistance(ByVal index As Integer) As Double
        If Layer Is Nothing Then
            Return -1
        ElseIf index < 0 Or index >= Layer.Length Then
            Return -1
        End If

        Return converttoPostProcessingUnit(Layer(index), NameList.DISTANCE)

    End Function

    ''' <summary>
    ''' Builds a time series of Super_Saturation, shaped like the corrosion-rate history.
    ''' </summary>
    Private Function getSuperSaturation() As Series
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If

        Dim numOfLoop As Integer = dataOfLoops.Count
        Dim ds As New ArrayList

        For i As Integer = 0 To numOfLoop - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.Super_Saturation)

            ds.Add(pt)
        Next

        Dim sers As Series = New Series(ds, NameList.PH_FROM_SIMULATION)

        Return sers

    End Function
    ''' <summary>
    ''' Adds one point per loop in file order: x is the converted simulation time and y the stored
    ''' corrosion rate. Returns Nothing when no loop is loaded.
    ''' </summary>
    Function getCorrosionRate() As Series
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If

        Dim numOfLoop As Integer = dataOfLoops.Count
        Dim ds As New ArrayList

        For i As Integer = 0 To numOfLoop - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.Corrosion_Rate)

            ds.Add(pt)
        Next

        Dim sers As Series = New Series(ds, NameList.CORROSION_RATE)

        Return sers
    End Function
    ''' <summary>
    ''' layerIndex is not checked, so an index past any loop's porosity row throws to the caller.
    ''' The profile getters instead catch and return Nothing.
    ''' </summary>
    Function getPorosityOnLayer(ByVal layerIndex As Integer) As Series
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If

        Dim ds As New ArrayList
        For i As Integer = 0 To dataOfLoops.Count - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.Porosity(layerIndex))

            ds.Add(pt)
        Next

        Dim sers As Series = New Series(ds, NameList.POROSITY)

        Return sers
    End Function
    ''' <summary>
    ''' Pairs Layer(j) with Porosity(j) for j below NFL, so both rows need at least NFL entries. A
    ''' bad loopIndex or a short row is caught and gives Nothing rather than a partial series.
    ''' </summary>
    Function getPorosityOnLoop(ByVal loopIndex As Integer) As Series
        Try
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            End If
            Dim ds As New ArrayList

            Dim currLoopResult As LoopResult = dataOfLoops(loopIndex)
            For j As Integer = 0 To NFL - 1
                Dim pt As New Point2D(converttoPostProcessingUnit(Layer(j), NameList.DISTANCE), currLoopResult.Porosity(j))
                ds.Add(pt)
            Next
            Dim sers As Series = New Series(ds, NameList.POROSITY)

            Return sers
        Catch ex As Exception
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Needs a PHValue row in every loop, and only the five-value loop format reads one. Exceptions
    ''' are not caught here.
    ''' </summary>
    Function getPHOnLayer(ByVal layerIndex As Integer) As Series
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If

        Dim ds As New ArrayList

        For i As Integer = 0 To dataOfLoops.Count - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.PHValue(layerIndex))
            ds.Add(pt)
        Next

        Dim sers As Series = New Series(ds, NameList.PH_FROM_SIMULATION)

        Return sers
    End Function
    ''' <summary>
    ''' Profile counterpart of getPHOnLayer. Any exception, including a loop read without a pH row,
    ''' returns Nothing.
    ''' </summary>
    Function getPHOnLoop(ByVal loopIndex As Integer) As Series
        Try
            If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
                Return Nothing
            End If
            Dim ds As New ArrayList

            Dim currLoopResult As LoopResult = dataOfLoops(loopIndex)
            For j As Integer = 0 To NFL - 1
                Dim pt As New Point2D(converttoPostProcessingUnit(Layer(j), NameList.DISTANCE), currLoopResult.PHValue(j))
                ds.Add(pt)
            Next
            Dim sers As Series = New Series(ds, NameList.PH_FROM_SIMULATION)

            Return sers
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' y is concentration × molecular weight × 1000; for example, 0.002 with molecular weight 18
    ''' gives 36. The species index comes from an exact match, while the weight lookup uses the
    ''' trimmed name. layerIndex is unchecked.
    ''' </summary>
    Function getConcentrationOnLayer(ByVal layerIndex As Integer, ByVal specName As String) As Series
        Dim Indx As Integer = Array.IndexOf(speciesNames, specName)
        If Indx = -1 Then
            Return Nothing
        End If
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If


        Dim ds As New ArrayList

        For i As Integer = 0 To dataOfLoops.Count - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim contInUG As Double = currLoopResult.Species_Concentration(Indx)(layerIndex) * WaterSpecs.get_molecular_weight(Trim(specName)) * 1000
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), contInUG)
            ds.Add(pt)
        Next

        Dim sers As Series = New Series(ds, NameList.CONCENTRATION & ": " & specName)

        Return sers
    End Function
    ''' <summary>
    ''' With no declared return type this returns Object, which getDataset hands back as a Series.
    ''' There is no try block, so a bad loopIndex or a row shorter than NFL throws. The weight
    ''' conversion is the same as in getConcentrationOnLayer.
    ''' </summary>
    Function getConcentrationOnLoop(ByVal loopIndex As Integer, ByVal specName As String)
        Dim Indx As Integer = Array.IndexOf(speciesNames, specName)
        If Indx = -1 Then
            Return Nothing
        End If
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If
        Dim ds As New ArrayList

        Dim currLoopResult As LoopResult = dataOfLoops(loopIndex)

        For j As Integer = 0 To NFL - 1
            Dim contInUg As Double = currLoopResult.Species_Concentration(Indx)(j) * WaterSpecs.get_molecular_weight(Trim(specName)) * 1000
            Dim pt As New Point2D(converttoPostProcessingUnit(Layer(j), NameList.DISTANCE), contInUg)
            ds.Add(pt)
        Next
        Dim sers As Series = New Series(ds, NameList.CONCENTRATION & ": " & specName)

        Return sers
    End Function
    ''' <summary>
    ''' Flux is plotted as stored, with no molecular-weight factor, unlike concentration.
    ''' </summary>
    Function getFluxOnLayer(ByVal layerIndex As Integer, ByVal specName As String) As Series
        Dim Indx As Integer = Array.IndexOf(speciesNames, specName)
        If Indx = -1 Then
            Return Nothing
        End If
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If


        Dim ds As New ArrayList

        For i As Integer = 0 To dataOfLoops.Count - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.Species_Flux(Indx)(layerIndex))
            ds.Add(pt)
        Next

        Dim sers As Series = New Series(ds, NameList.FLUX & ": " & specName)

        Return sers
    End Function
    ''' <summary>
    ''' Profile of one species' flux across NFL layers of one loop. A bad loopIndex throws to the
    ''' caller.
    ''' </summary>
    Function getFluxOnLoop(ByVal loopIndex As Integer, ByVal specName As String)
        Dim Indx As Integer = Array.IndexOf(speciesNames, specName)
        If Indx = -1 Then
            Return Nothing
        End If
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If
        Dim ds As New ArrayList
        Dim currLoopResult As LoopResult = dataOfLoops(loopIndex)
        For j As Integer = 0 To NFL - 1
            Dim pt As New Point2D(converttoPostProcessingUnit(Layer(j), NameList.DISTANCE), currLoopResult.Species_Flux(Indx)(j))
            ds.Add(pt)
        Next
        Dim sers As Series = New Series(ds, NameList.FLUX & ": " & specName)
        Return sers
    End Function


    ''' <summary>
    ''' Time series of each loop's Corrosion_Allowance, read as held in its LoopResult.
    ''' </summary>
    Function getCorrosionAllowance() As Series
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If

        Dim numOfLoop As Integer = dataOfLoops.Count


        Dim ds As New ArrayList

        For i As Integer = 0 To numOfLoop - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.Corrosion_Allowance)

            ds.Add(pt)

        Next

        Dim sers As Series = New Series(ds, NameList.CORROSION_ALLOWANCE)

        Return sers

    End Function
    ''' <summary>
    ''' Time series of each loop's Overall_CorrosionRate, built the same way.
    ''' </summary>
    Function getOverallCR() As Series
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return Nothing
        End If

        Dim numOfLoop As Integer = dataOfLoops.Count


        Dim ds As New ArrayList

        For i As Integer = 0 To numOfLoop - 1
            Dim currLoopResult As LoopResult = dataOfLoops(i)
            Dim pt As New Point2D(converttoPostProcessingUnit(currLoopResult.Simulation_Time, NameList.TIME), currLoopResult.Overall_CorrosionRate)

            ds.Add(pt)

        Next

        Dim sers As Series = New Series(ds, NameList.OVERALL_CORROSION_RATE)

        Return sers
    End Function
    ''' <summary>
    ''' Returns the scaling tendency of the first loop whose time is strictly greater than simTime.
    ''' With times 10, 20 and 30, simTime 20 yields the loop at 30. At or beyond the last time, no
    ''' Return runs and the Double default 0 comes back. Four-value loops never read
    ''' Scaling_Tendency.
    ''' </summary>
    Function getScalingTendency(ByVal simTime As Double) As Double
        Dim num As Integer = dataOfLoops.Count
        For index As Integer = 0 To num - 1
            Dim currLR As LoopResult
            currLR = dataOfLoops(index)
            If currLR.Simulation_Time > simTime Then
                Return currLR.Scaling_Tendency
            End If
        Next

    End Function

    ''' <summary>
    ''' Applies the same first-later-loop rule as getScalingTendency but returns the corrosion rate.
    ''' It overloads the series getter by its parameter.
    ''' </summary>
    Function getCorrosionRate(ByVal simTime As Double) As Double
        Dim num As Integer = dataOfLoops.Count
        For index As Integer = 0 To num - 1
            Dim currLR As LoopResult
            currLR = dataOfLoops(index)
            If currLR.Simulation_Time > simTime Then
                Return currLR.Corrosion_Rate
            End If
        Next

    End Function
    ''' <summary>
    ''' Returns the field itself, so a caller's changes to the array change the names the species
    ''' getters match against. It is Nothing before a load or after a failed one.
    ''' </summary>
    Function getSpeciesNames() As String()
        Return speciesNames

    End Function


    Public Overrides Function getDescId() As String
        Return NameList.SINGLE_POINT_MODEL_RESULT_DESC
    End Function


    ''' <summary>
    ''' Writes a title row, then a unit row, then one row per loop. For row 1 and column 1: titles
    ''' go on row 1, units on row 2, the first loop on row 3, and {2, 1} is returned.
    ''' </summary>
    Public Overrides Function writeInExcel(ByVal sheet As Microsoft.Office.Interop.Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()
        Dim rowColumn() As Integer = {row, column}
        If dataOfLoops Is Nothing Or dataOfLoops.Count = 0 Then
            Return rowColumn
        End If
        sheet.Cells(rowColumn(0), rowColumn(1)).Value = NameList.SIMU_TIME
        sheet.Cells(rowColumn(0), rowColumn(1) + 1).Value = NameList.CORROSION_RATE
        sheet.Cells(rowColumn(0), rowColumn(1) + 2).Value = NameList.PH
        sheet.Cells(rowColumn(0), rowColumn(1) + 3).Value = NameList.POROSITY
        sheet.Range(sheet.Cells(rowColumn(0), rowColumn(1)), sheet.Cells(rowColumn(0), rowColumn(1) + 5)).Style = "Heading 3"
        rowColumn(0) = rowColumn(0) + 1
        ' Only the time and corrosion-rate columns get a unit label.
        sheet.Cells(rowColumn(0), rowColumn(1)).Value = Unit.MINUTE.getName
        sheet.Cells(rowColumn(0), rowColumn(1) + 1).Value = Unit.MM_PER_YEAR.getName
        sheet.Range(sheet.Cells(rowColumn(0), rowColumn(1)), sheet.Cells(rowColumn(0), rowColumn(1) + 5)).Style = "Heading 4"
        For i As Integer = 0 To dataOfLoops.Count - 1
            Dim c As LoopResult = dataOfLoops(i)

            sheet.Cells(rowColumn(0) + i + 1, rowColumn(1)).Value = c.Simulation_Time
            sheet.Cells(rowColumn(0) + i + 1, rowColumn(1) + 1).Value = c.Corrosion_Rate
            ' PHValue and Porosity are whole per-layer arrays, each assigned to a single cell.
            sheet.Cells(rowColumn(0) + i + 1, rowColumn(1) + 2).Value = c.PHValue
            sheet.Cells(rowColumn(0) + i + 1, rowColumn(1) + 3).Value = c.Porosity
        Next

        'Format Columns
        sheet.Range("A1:F1").EntireColumn.AutoFit()
        Return rowColumn
    End Function

    ''' <summary>
    ''' Corrosion rate of the last loop in file order. With no loops, index -1 makes the ArrayList
    ''' throw.
    ''' </summary>
    Function getFinalCR() As Double
        Dim ld As LoopResult = CType(dataOfLoops(dataOfLoops.Count - 1), LoopResult)
        Return ld.Corrosion_Rate
    End Function

    ''' <summary>
    ''' The copy shares the corrosion case and the same reader object; the name and arrays are
    ''' cloned.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Dim sp As SinglePointModelResult = New SinglePointModelResult()

        sp.setCorrosionCase(getCorrosionCase())
        sp.outputFileReader = Me.outputFileReader
        sp.mCorrosionResultName = mCorrosionResultName.Clone()
        sp.NFL = Me.NFL
        If data IsNot Nothing Then sp.data = data.Clone()
        If speciesNames IsNot Nothing Then sp.speciesNames = speciesNames.Clone()
        If mLayer IsNot Nothing Then sp.mLayer = mLayer.Clone()
        ' ArrayList.Clone is shallow: the clone gets its own list but shares the LoopResult
        ' objects, so editing a loop's fields shows in both.
        sp.dataOfLoops = dataOfLoops.Clone()
        sp.CurrentAnalysisType = Me.CurrentAnalysisType

        Return sp

    End Function
    ''' <summary>
    ''' Produces no report; it only writes an error trace.
    ''' </summary>
    Public Overrides Sub generateFlotoolsReport(ByVal path As String)
        Trace.WriteLine("Flotools report is not available for point model, only available for line run", TraceEventType.Error.ToString())
    End Sub

End Class
End Namespace
