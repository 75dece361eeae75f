' Models one straight pipe segment in a 2-D line profile and supplies the per-segment physics used
' elsewhere: geometry, burial depth, insulation thickness and conduction, external heat-transfer
' constant and friction factor. calculating chains each section onto the previous one's end point,
' then derives whichever of end point or length/inclination is not the input, and finally the step
' length. setInputsAndOutputs must agree with the same input-type switch, because it decides which
' of those parameters the user edits. After calculation, a caller can walk the section in equal
' steps with currentPoint, moveToNext and isSimulated, reading positions through getCurrentX,
' getCurrentY and getCurrentLength.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.modeling.controller
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.util.units

Namespace linetopography
<Serializable()> _
Public Class PipeSection
    Inherits ParamRow

    ''' <summary>
    ''' Index of the current step point along the section; 0 is the start point and the step count
    ''' is the end point.
    ''' </summary>
    Private mCurrentPoint As Integer

    ''' <summary>
    ''' Stores the parent, sets the template and model names, forces the row to always show in
    ''' tables and starts with an empty parameter hashtable.
    ''' </summary>
    Public Sub New(ByRef parent As AbstractModel, ByVal displayName As String)
        MyBase.New(parent, displayName)
        mParent = parent

        mTemplateName = NameList.MODEL_TYPE_PIPESECTION
        mModelName = displayName
        MyBase.ShowInTable = ShowInTableOptions.ALWAYS_SHOW
        mParamHashTable = New Hashtable
    End Sub

    ''' <summary>
    ''' Requires earlier sections to be calculated first, since the start point is copied from the
    ''' preceding section's stored end point.
    ''' </summary>
    Public Overrides Sub calculating()
        Dim line As PipeLine = DataController.getCorrosionCase().getModel(NameList.MODEL_NAME_PIPELINE)
        Dim pipeArr() As ParamGroup = line.getAllSections()
        ' Locates this section by reference among the line's sections; the index decides whether
        ' it starts at the origin or where its predecessor ends.
        Dim ind As Integer = Array.IndexOf(pipeArr, Me)
        If ind = -1 Then
            Throw New MulticorpException("Line section " + MyBase.DisplayName + " not found for calculation!")
        End If

        If ind = 0 Then
            line.getSection(ind).getParameter("Start Point", NameList.START_X_PARAMETER).setValue(0, True, True)
            line.getSection(ind).getParameter("Start Point", NameList.START_Y_PARAMETER).setValue(0, True, True)
        Else
            line.getSection(ind).getParameter("Start Point", NameList.START_X_PARAMETER).setValue(line.getSection(ind - 1).getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue(), True, True)
            line.getSection(ind).getParameter("Start Point", NameList.START_Y_PARAMETER).setValue(line.getSection(ind - 1).getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue(), True, True)
        End If

        ' In length-and-inclination mode the end point is derived; in any other mode length and
        ' inclination are derived from the two points.
        If Me.getParameter(NameList.SECTION_INPUT_TYPE).getStringValue.Equals(NameList.LENGTH_AND_INCLINATION) Then
            calculateEndPoint()
        Else
            calculateLenAndIncl()
        End If

        ' This step reads the stored section length, which in the end-point input mode
        ' calculateLenAndIncl has just refreshed.
        calculateStepLength()

        setCalcDone()
    End Sub

    ''' <summary>
    ''' If the resulting step length breaks its hard limit, the step count is raised to the smallest
    ''' count that fits and the method retries once with it; e.g. length 105 with an upper limit of
    ''' 10 gives 11 steps and 9.545 per step.
    ''' </summary>
    Private Sub calculateStepLength()
        Dim len As Double = Me.getParameter(NameList.SECTION_LENGTH).getDoubleValue / Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue

        Try
            Me.getParameter(NameList.STEP_LENGTH).setValue(len, True, True)
        Catch ex As OutOfHardLimitsException
            Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).setValue(getMinStepPossible(), True, True)
            calculateStepLength()
        End Try
    End Sub

    ''' <summary>
    ''' Smallest whole step count keeping each step within the step-length hard upper limit; e.g.
    ''' 100/10 gives 10, 101/10 gives 11.
    ''' </summary>
    Private Function getMinStepPossible() As Integer
        Dim sectionLength As Double = Me.getParameter(NameList.SECTION_LENGTH).getDoubleValue
        Dim stepLentghUpperLimit As Double = DirectCast(Me.getParameter(NameList.STEP_LENGTH), Parameter).getHardUpperLimit

        Return Math.Ceiling(sectionLength / stepLentghUpperLimit)
    End Function

    ''' <summary>
    ''' Mirrors the branch in calculating: the pair the user supplies becomes input and the other
    ''' pair becomes calculated output, so both methods must test the same input-type value.
    ''' </summary>
    Public Overrides Sub setInputsAndOutputs()
        If Me.getParameter(NameList.SECTION_INPUT_TYPE).getStringValue.Equals(NameList.LENGTH_AND_INCLINATION) Then
            Me.getParameter(NameList.SECTION_LENGTH).setAsInput()
            Me.getParameter(NameList.SECTION_INCLINATION).setAsInput()
            Me.getParameter(NameList.END_X_PARAMETER).setAsOutput(True)
            Me.getParameter(NameList.END_Y_PARAMETER).setAsOutput(True)
        Else
            Me.getParameter(NameList.SECTION_LENGTH).setAsOutput(True)
            Me.getParameter(NameList.SECTION_INCLINATION).setAsOutput(True)
            Me.getParameter(NameList.END_X_PARAMETER).setAsInput()
            Me.getParameter(NameList.END_Y_PARAMETER).setAsInput()
        End If
        ' The start coordinates are always filled by calculating from the previous section, so
        ' they are flagged as results in both modes.
        Me.getParameter(NameList.START_X_PARAMETER).HasResult = True
        Me.getParameter(NameList.START_Y_PARAMETER).HasResult = True
    End Sub

    Protected Overrides Function getTagName() As String
        Return NameList.PARAMETER_ROW
    End Function

    Public Overrides Function getXMLId(ByVal docType As Integer) As String
        ' Document type 2 identifies the node by the section type name; every other type uses this
        ' section's own model name.
        If docType = 2 Then
            Return NameList.MODEL_TYPE_PIPESECTION
        Else
            Return mModelName
        End If
    End Function

    Public Overrides Function getXPathForNode(ByVal docType As Integer, ByVal nodeId As String) As String
        Return MyBase.getXPathForNode(docType, nodeId)

    End Function

    'With these 4 functions, PipeSection supports interface iterator
    Public Property currentPoint() As Double
        Get
            Return mCurrentPoint
        End Get
        Set(ByVal value As Double)
            mCurrentPoint = value
        End Set
    End Property

    Public Sub init()

    End Sub

    ''' <summary>
    ''' Advancing past the step count makes isSimulated return true, so a walk visits points 0
    ''' through N inclusive, which is N+1 points.
    ''' </summary>
    Public Sub moveToNext()
        mCurrentPoint += 1
    End Sub

    Public Function isSimulated() As Boolean
        If (mCurrentPoint > Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Distance from the start point to the current step point, e.g. point 3 of 10 on a 50-long
    ''' section gives 15.
    ''' </summary>
    Public Function getCurrentLength() As Double
        Return mCurrentPoint * getStepLength()
    End Function

    Public Sub setCalcDone()
        mIsCalculationDone = True
        mState = AbstractModel.ModelState.FINISHED
    End Sub

    ''' <summary>
    ''' Recomputes the step length from the actual start and end coordinates and writes it back to
    ''' the step-length parameter before returning the same value.
    ''' </summary>
    Public Function getStepLength() As Double
        Me.getParameter(NameList.STEP_LENGTH).setValue(calcLength() / Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue, True, True)
        Return calcLength() / Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue
    End Function

    ''' <summary>
    ''' Horizontal advance per step; at point N, getCurrentX lands exactly on the end X.
    ''' </summary>
    Public Function getStepX() As Double
        Dim startX As Double = Me.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Dim endX As Double = Me.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue

        Return (endX - startX) / Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue
    End Function

    Public Function getStepY() As Double
        Dim startY As Double = Me.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Dim endY As Double = Me.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue

        Return (endY - startY) / Me.getParameter(NameList.PIPESECTION_NUMBER_STEP).getDoubleValue
    End Function

    Public Function getLength() As Double
        Return Me.getParameter(NameList.SECTION_LENGTH).getDoubleValue
    End Function

    Public Function getInclination() As Double
        Return Me.getParameter(NameList.SECTION_INCLINATION).getDoubleValue
    End Function

    ''' <summary>
    ''' Straight-line distance between the start and end points, e.g. (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Function calcLength() As Double
        Dim x_start As Double = Me.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Dim y_start As Double = Me.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Dim x_end As Double = Me.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue
        Dim y_end As Double = Me.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue

        Dim len As Double = Math.Sqrt(Math.Pow(x_end - x_start, 2) + Math.Pow(y_end - y_start, 2))

        Return len
    End Function

    ''' <summary>
    ''' Axis-aligned cases are handled directly; otherwise the angle from the positive X axis comes
    ''' from acos, signed by the vertical direction. The result is then folded into -90..90 so it
    ''' measures slope regardless of horizontal direction: (0,0) to (-3,4) gives acos(-0.6) =
    ''' 126.87, returned as 53.13, and a section running straight left gives 0.
    ''' </summary>
    Public Function calcInclination() As Double
        Dim angle As Double
        Dim x_start As Double = Me.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Dim y_start As Double = Me.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Dim x_end As Double = Me.getParameter("End Point", NameList.END_X_PARAMETER).getDoubleValue
        Dim y_end As Double = Me.getParameter("End Point", NameList.END_Y_PARAMETER).getDoubleValue

        If y_end = y_start And x_end >= x_start Then
            angle = 0
        ElseIf y_end = y_start And x_end < x_start Then
            angle = 180
        ElseIf x_end = x_start And y_end < y_start Then
            angle = -90
        ElseIf x_end = x_start And y_end > y_start Then
            angle = 90
        Else
            If y_start < y_end Then
                angle = Math.Acos((x_end - x_start) / Math.Sqrt(Math.Pow(x_end - x_start, 2) + Math.Pow(y_end - y_start, 2))) * 180 / Math.PI
            Else
                angle = -Math.Acos((x_end - x_start) / Math.Sqrt(Math.Pow(x_end - x_start, 2) + Math.Pow(y_end - y_start, 2))) * 180 / Math.PI
            End If
        End If

        If angle > 90 Then
            Return 180 - angle
        ElseIf angle < -90 Then
            Return -(180 + angle)
        Else
            Return angle
        End If
    End Function

    ''' <summary>
    ''' Position of the current step point, interpolated linearly from the start point.
    ''' </summary>
    Public Function getCurrentX() As Double
        Dim startX As Double = Me.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue
        Return startX + currentPoint * getStepX()
    End Function

    Public Function getCurrentY() As Double
        Dim startY As Double = Me.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue
        Return startY + currentPoint * getStepY()
    End Function

    Public Sub calculateLenAndIncl()
        Me.getParameter(NameList.SECTION_LENGTH).setValue(calcLength(), True, True)
        Me.getParameter(NameList.SECTION_INCLINATION).setValue(calcInclination(), True, True)
    End Sub

    ''' <summary>
    ''' Reads the inclination converted to radians and projects the length onto the axes from the
    ''' start point, e.g. length 10 at 30 degrees from (0,0) ends at (8.66, 5).
    ''' </summary>
    Public Sub calculateEndPoint()
        Dim len As Double = Me.getParameter(NameList.SECTION_LENGTH).getDoubleValue
        Dim angle As Double = Me.getParameter(NameList.SECTION_INCLINATION).getModelValue(Unit.RADIAN, False)

        Dim endX As Double = Me.getParameter("Start Point", NameList.START_X_PARAMETER).getDoubleValue + len * Math.Cos(angle)
        Dim endY As Double = Me.getParameter("Start Point", NameList.START_Y_PARAMETER).getDoubleValue + len * Math.Sin(angle)

        Me.getParameter("End Point", NameList.END_X_PARAMETER).setValue(endX, True, True)
        Me.getParameter("End Point", NameList.END_Y_PARAMETER).setValue(endY, True, True)
    End Sub

    Public Function getBurialRatio() As Double
        Return Me.getParameter(NameList.BURIAL_RATIO).getDoubleValue
    End Function

    Public Overrides Function getDiameter() As Double
        Return Me.getParameter(NameList.SECTION_DIAMETER).getDoubleValue
    End Function

    Public Function getPipeRoughness() As Double
        Return Me.getParameter(NameList.PIPE_ROUGHNESS).getDoubleValue
    End Function

    Public Function calculateArea() As Double
        Return Math.Pow(getDiameter(), 2) * Math.PI / 4
    End Function

    ''' <summary>
    ''' Ratios below 1 map through a cosine profile onto 0..D: ratio 0 gives 0, 0.5 gives D/2 and
    ''' 0.75 gives about 0.854 D. A ratio of 1 or more uses the soil thickness parameter instead.
    ''' </summary>
    Public Function getBurialDepth() As Double
        Dim burRatio As Double = getBurialRatio()
        If burRatio < 1 Then
            If burRatio <= 0.5 Then
                Return getDiameter() / 2 * (1 - Math.Cos(Math.PI * burRatio))
            Else
                Return getDiameter() / 2 * (1 + Math.Cos(Math.PI * (1 - burRatio)))
            End If
        Else
            Return Me.getParameter(NameList.SOIL_THICKNESS).getDoubleValue
        End If
    End Function

    ''' <summary>
    ''' Adds every insulation layer's thickness, the soil thickness only when the burial ratio is
    ''' exactly 1, and always the pipe wall thickness.
    ''' </summary>
    Public Function equivalentThickness() As Double
        Dim sumThick As Double = 0
        Dim layers As ParamTable = Me.getParamGroup(NameList.INSULATION)

        For i As Integer = 0 To layers.getNumberOfRow() - 1
            sumThick += layers.getColumnAt(NameList.INSULATION_THICKNESS, i)
        Next
        'if pipe is buried, then add the thickness of soil
        If getBurialRatio() = 1 Then
            sumThick += Me.getParameter(NameList.SOIL_THICKNESS).getDoubleValue
        End If
        sumThick += Me.getParameter(NameList.PIPE_THICKNESS).getDoubleValue

        Return sumThick
    End Function

    ''' <summary>
    ''' Environment index 0 or 1 gives a fixed 0.58; index 2 is linear in the outside temperature in
    ''' Kelvin, e.g. 300 K gives 0.0455. Any other index throws.
    ''' </summary>
    Public Function calcKc() As Double
        Dim env As OptionParameter = Me.getParameter(NameList.ENVIRONMENT_TYPE)
        Dim envIndex As Integer = env.getIntegerValue
        Select Case envIndex
            Case 0, 1   'Sea, river
                Return 0.58
            Case 2  'Air
                Dim kew As Parameter = Me.getParameter(NameList.OUTSIDE_TEMPERATURE)
                Return 7.000000000000001E-05 * kew.getModelValue(Unit.KELVIN, False) + 0.0245
            Case Else
                Throw New Exception("Incorrect value for Environment Type")
        End Select
    End Function

    ''' <summary>
    ''' Sum of thickness divided by conductivity over the insulation layers, plus the soil layer
    ''' when fully buried; a zero conductivity makes this infinite.
    ''' </summary>
    Public Function temperatureCondTerm() As Double
        Dim sumCond As Double = 0
        Dim layers As ParamTable = Me.getParamGroup(NameList.INSULATION)

        For i As Integer = 0 To layers.getNumberOfRow() - 1
            sumCond += layers.getColumnAt(NameList.INSULATION_THICKNESS, i) / layers.getColumnAt(NameList.INSULATION_CONDUCTIVITY, i)
        Next

        'if pipe is buried, then add the thickness of soil and its conductivity
        If Me.getParameter(NameList.BURIAL_RATIO).getDoubleValue = 1 Then
            sumCond += Me.getParameter(NameList.SOIL_THICKNESS).getDoubleValue / Me.getParameter(NameList.SOIL_CONDUCTIVITY).getDoubleValue
        End If

        Return sumCond
    End Function

    ''' <summary>
    ''' Laminar value 16/Re up to Re 2000. Above that a turbulent value is used, from the roughness
    ''' formula when eps is positive or 0.046/Re^0.2 for a smooth pipe. Between 2000 and 2500 the
    ''' larger of the two is kept, so Re 2200 on a smooth pipe returns 0.00987 rather than 0.00727.
    ''' </summary>
    Public Function calcFrictionFactor(ByVal Re As Double, ByVal eps As Double) As Double
        Dim fturb, fadj As Double
        Dim diam As Double = getDiameter()

        fadj = 16 / Re
        If Re > 2000 Then
            If eps > 0 Then
                fturb = 1 / (4 * (-2 * Math.Log10(eps / diam / 3.7 - (4.518 / Re) * Math.Log10((eps / diam / 3.7) ^ 1.11 + 6.9 / Re))) ^ 2)
            Else
                fturb = 0.046 / Re ^ 0.2
            End If
            If Re < 2500 Then
                fadj = Math.Max(fadj, fturb)
            Else
                fadj = fturb
            End If
        End If
        Return fadj
    End Function

    Public Sub addInsulationLayer()
        Try
            ' New row ids come from the current row count, e.g. two existing rows give "Layer2".
            Dim lytID As String = "Layer" & DirectCast(Me.getParamGroup(NameList.INSULATION), ParamTable).getNumberOfRow
            DirectCast(Me.getParamGroup(NameList.INSULATION), ParamTable).addNewRow(lytID)
            Me.setModified(True)
            Trace.WriteLine("Pipe insulation layer was added.", TraceEventType.Information.ToString)

            notifyListenerOnInsulationLayerAdded()

            ' The model is marked modified and listeners are told before resetting, so any earlier
            ' results are discarded after a layer change. Failures are only traced, not rethrown.
            resetModel()
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to add a new insulation layer!", TraceEventType.Error.ToString)
        End Try
    End Sub

    Public Sub removeInsulationLayer()
        Try
            'just delete the last record.
            DirectCast(Me.getParamGroup(NameList.INSULATION), ParamTable).deleteLastRow()
            Me.setModified(True)
            Trace.WriteLine("Pipe insulation layer was removed.", TraceEventType.Information.ToString)

            notifyListenerOnInsulationLayerDeleted()

            resetModel()
        Catch ex As Exception
            Trace.WriteLine("ERROR: Failed to remove an insulation layer!", TraceEventType.Error.ToString)
        End Try
    End Sub

    Public Sub notifyListenerOnInsulationLayerAdded()
        If mModelListener Is Nothing Then
            Exit Sub
        End If

        ' Only listeners that implement the insulation-layer interface are notified; the others in
        ' the list are skipped.
        For Each lt As IListener In mModelListener
            If TypeOf lt Is InsulationLayerListener Then
                DirectCast(lt, InsulationLayerListener).onInsulationLayerAdded()
            End If
        Next
    End Sub

    Public Sub notifyListenerOnInsulationLayerDeleted()
        If mModelListener Is Nothing Then
            Exit Sub
        End If

        For Each lt As IListener In mModelListener
            If TypeOf lt Is InsulationLayerListener Then
                DirectCast(lt, InsulationLayerListener).onInsulationLayerDeleted()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a fresh section under the given parent with this section's model name, through the
    ''' normal constructor.
    ''' </summary>
    Public Overrides Function newClone(ByRef parent As AbstractModel) As AbstractModel
        Return New PipeSection(parent, Me.mModelName)
    End Function
End Class
End Namespace
