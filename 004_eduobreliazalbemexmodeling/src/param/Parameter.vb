' Models a numeric parameter whose value is held in a base unit and converted to and from display
' units on the way in and out. Values arrive through the setValue overloads. They check the hard
' limits, which either throw or only trace a warning, then store the value, optionally ask the
' owning model to recalculate, and notify listeners. Soft limits never block a value; they only
' produce warning text, which is forwarded to listeners. Settings are read from XML attributes,
' settings DataRows or saved input nodes, and unit types and unit arrays are looked up by
' reflection from field names. A parameter can depend on another one: that parameter's current
' value feeds the unit conversions, and its changes arrive through onParamValueChanged.
Imports Ionic.Zip
Imports edu.obrelia.zalbemex.linker
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.util
Imports edu.obrelia.zalbemex.util.units
Imports System.IO
Imports System.Reflection
Imports System.Globalization
Imports edu.obrelia.zalbemex.modeling.observer
Imports edu.obrelia.zalbemex.modeling.controller
Imports System.Data
Imports excel = Microsoft.Office.Interop.Excel
Imports System.Xml.Linq
Imports System.Linq
Imports edu.obrelia.zalbemex.modeling.dataFactory

Namespace param
''' <summary>
''' Serializable parameter that also listens to other parameters, so it can follow the changes of
''' the parameter it depends on.
''' </summary>
<Serializable()>
Public Class Parameter
    Inherits AbstractParameter
    Implements ParameterValueChangeListener

    Dim mParameterDisplayName As String 'display name
    ''' <summary>
    ''' Current value, kept in mParameterBaseUnit; every conversion for display or input starts or
    ''' ends here.
    ''' </summary>
    Dim mParamValue As Double
    ''' <summary>
    ''' Value held before the last accepted input change. It is restored when recalculation raises
    ''' OutOfHardLimitsException, and dependents read it through OldValue in onParamValueChanged.
    ''' </summary>
    Dim mOldValue As Double
    ''' <summary>
    ''' Unit of mParamValue and of all four bounds, so limit comparisons need no conversion.
    ''' </summary>
    Dim mParameterBaseUnit As Unit
    ''' <summary>
    ''' Units offered for display; mCurrentUnitIndex selects one, and element 0 is used for
    ''' soft-limit messages.
    ''' </summary>
    Dim mParameterUnits As Unit()
    ''' <summary>
    ''' Soft bounds in base units; crossing them only produces a warning, and the defaults cover the
    ''' whole Double range.
    ''' </summary>
    Dim mUpperBound As Double = Double.MaxValue
    Dim mLowerBound As Double = Double.MinValue
    ''' <summary>
    ''' Hard bounds in base units; values outside them are rejected when limit checking is on.
    ''' </summary>
    Dim mHardUpperBound As Double = Double.MaxValue
    Dim mHardLowerBound As Double = Double.MinValue
    ''' <summary>
    ''' Precision for the "G" format in getViewValue, so the default "4" gives four significant
    ''' digits.
    ''' </summary>
    Dim mSigDigits As String = "4"
    ''' <summary>
    ''' Index into mParameterUnits with no range check; getCurrentUnit fails if it is out of range.
    ''' </summary>
    Dim mCurrentUnitIndex As Integer = 0
    Dim mToolTips As String = ""
    ''' <summary>
    ''' Names of other parameters whose soft limits are re-checked whenever this one is checked;
    ''' they are resolved through the case in getSoftLimitCheckParams.
    ''' </summary>
    Dim mSoftLimitCheckParams As New List(Of String)
    'varying params
    Protected mIsVarying As Boolean = False
    Protected mVaryingParam As VaryingParameter
    'depending params
    Private mDependingParamName As String = ""
    Protected isOutofSoftLimit As Boolean = False
    Public Property OutofSoftLimit As Boolean
        Get
            Return isOutofSoftLimit
        End Get
        Set(ByVal value As Boolean)
            isOutofSoftLimit = value
        End Set
    End Property

    Public ReadOnly Property SoftLimitCheckParams As List(Of String)
        Get
            Return mSoftLimitCheckParams
        End Get
    End Property

    ''' <summary>
    ''' Wraps the inherited checkLimit flag. When it is False, both setValue overloads turn off
    ''' hard-limit rejection even if the caller asks for it.
    ''' </summary>
    Public Property CheckHardLimit As Boolean
        Set(ByVal value As Boolean)
            Me.checkLimit = value
        End Set

        Get
            Return Me.checkLimit
        End Get
    End Property

    ''' <summary>
    ''' Base constructor; when a model is given, the parameter registers itself with that model
    ''' through addParameter.
    ''' </summary>
    Sub New(ByRef user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
        If user IsNot Nothing Then
            mUser = user
            mUser.addParameter(Me)
        End If
    End Sub

    ''' <summary>
    ''' Every richer constructor chains through this one, so each of them registers with the model
    ''' and writes the creation trace.
    ''' </summary>
    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit)
        Me.New(model, name)
        Me.mParameterBaseUnit = baseUnit
        Me.mLowerBound = Double.MinValue
        Me.mUpperBound = Double.MaxValue

        Trace.WriteLine(" ---- Parameter " + name + " is created")
    End Sub

    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, ByVal units As Unit())
        Me.New(model, name, baseUnit)
        Me.mParameterUnits = units
    End Sub

    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, _
            ByVal low As Double, ByVal up As Double)
        Me.New(model, name, baseUnit)
        Me.mLowerBound = low
        Me.mUpperBound = up
    End Sub

    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, _
            ByVal low As Double, ByVal up As Double, ByVal defualt_value As Double)
        Me.New(model, name, baseUnit, low, up)
        Me.mParamValue = defualt_value
    End Sub

    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, _
            ByVal low As Double, ByVal up As Double, ByVal value As Double, ByVal units As Unit(), ByVal fm As String)
        Me.New(model, name, baseUnit, low, up, value)
        Me.mParameterUnits = units
        Me.mSigDigits = fm
    End Sub

    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, _
            ByVal low As Double, ByVal up As Double, ByVal value As Double, ByVal units As Unit())
        Me.New(model, name, baseUnit, low, up, value)
        Me.mParameterUnits = units
    End Sub

    ''' <summary>
    ''' Stores the related parameter's name and subscribes to it, so its value changes reach
    ''' onParamValueChanged. Later conversions look the parameter up by name in the case, not
    ''' through this reference.
    ''' </summary>
    Sub New(ByRef model As AbstractModel, ByVal name As String, ByVal baseUnit As Unit, _
            ByVal low As Double, ByVal up As Double, ByVal value As Double, ByVal units As Unit(), ByVal related_para As Parameter)
        Me.New(model, name, baseUnit, low, up, value, units)
        Me.mDependingParamName = related_para.ParamName
        related_para.registerListener(Me)
    End Sub

    Public Property CurrentUnitIndex() As Integer
        Get
            Return Me.mCurrentUnitIndex
        End Get
        Set(ByVal value As Integer)
            Me.mCurrentUnitIndex = value
        End Set
    End Property

    ' Getter Setter for Tooltips
    Public Property ParamToolTips() As String
        Get
            Return Me.mToolTips
        End Get
        Set(ByVal value As String)
            Me.mToolTips = value
        End Set
    End Property

    Public ReadOnly Property OldValue As Double
        Get
            Return mOldValue
        End Get
    End Property

    'varying parameter
    Public Property IsForVarying() As Boolean
        Get
            Return Me.mIsVarying
        End Get
        Set(ByVal value As Boolean)
            Me.mIsVarying = value
        End Set
    End Property

    Public Property VaryingParameter() As VaryingParameter
        Get
            Return Me.mVaryingParam
        End Get
        Set(ByVal value As VaryingParameter)
            Me.mVaryingParam = value
        End Set
    End Property

    Public Property value() As Double
        Get
            Return Me.mParamValue
        End Get
        Set(ByVal value As Double)
            Me.mParamValue = value
        End Set
    End Property

    ''' <summary>
    ''' True when the base unit has a non-empty name; the base unit must not be Nothing.
    ''' </summary>
    Public ReadOnly Property hasUnit() As Boolean
        Get
            Return Not Me.getParameterBaseUnit.getName.Equals("")
        End Get
    End Property

    Public Overrides Function getDoubleValue() As Double
        Return mParamValue
    End Function

    ''' <summary>
    ''' Math.Round rounds halves to even, so 2.5 gives 2 and 3.5 gives 4.
    ''' </summary>
    Public Overrides Function getIntegerValue() As Integer
        Return Math.Round(Math.Round(mParamValue))
    End Function

    Public Function getHardUpperLimit() As Double
        Return mHardUpperBound
    End Function

    ''' <summary>
    ''' Takes a value that is already in base units. The hard check runs first, so with hard limits
    ''' 0 to 370 and checking on, a value of 400 throws before anything is stored; with
    ''' CheckHardLimit False it is only traced and then stored. An output value is always stored and
    ''' listeners are notified. An input value is stored only if it differs from the current one.
    ''' The soft-limit check runs last in both cases.
    ''' </summary>
    Public Overrides Sub setValue(ByVal value As Object, Optional ByVal calculate As Boolean = True, Optional ByVal checkLimit As Boolean = True)
        If CheckHardLimit = False Then checkLimit = False

        ' The message is built with the base unit as the current unit, so the limits it reports
        ' are in base units.
        getValidityAgainstHardLimits(value, mParameterBaseUnit, checkLimit)
        Dim valueTemp As Double = CDbl(value)

        If Me.IsOutput Then
            Me.mParamValue = valueTemp
            Me.notifyListeners("")
            If Me.IsOutput Then
                HasResult = True
            End If
        Else
            If valueTemp <> mParamValue Then
                Try
                    ' The old value is saved before the assignment so that the catch block and
                    ' dependent listeners can see the previous value.
                    mOldValue = mParamValue
                    mParamValue = valueTemp
                    If calculate Then
                        ' Recalculation can raise OutOfHardLimitsException; the value is then put
                        ' back and listeners are told again, so the views show the restored value.
                        mUser.autoCalculate()
                    End If
                    Me.User.setModified(True)
                    notifyListeners("")

                Catch ex As OutOfHardLimitsException
                    Trace.WriteLine("ERROR: Can not change value of " + mParamName + " to " + valueTemp.ToString + " because: " + vbCrLf + ex.Message, TraceEventType.Error.ToString)
                    mParamValue = mOldValue
                    notifyListeners("")
                End Try
            End If
        End If

        ' The comparison is made in base units; only the message text is converted to the first
        ' display unit.
        getValidityAgainstSoftLimits(value, mParameterUnits(0))

    End Sub

    ''' <summary>
    ''' Takes a value in currentUnit. The hard check uses the value converted to base units, so it
    ''' throws before any state changes. The conversion is the same as in convertToPramaValue.
    ''' Unlike the Object overload, a failed recalculation returns without notifying listeners, and
    ''' no soft-limit check runs here.
    ''' </summary>
    Public Overloads Sub setValue(ByVal value As Double, ByVal currentUnit As Unit, Optional ByVal calculate As Boolean = True, Optional ByVal checkLimit As Boolean = True)
        If CheckHardLimit = False Then checkLimit = False

        getValidityAgainstHardLimits(convertToPramaValue(value, currentUnit), currentUnit, checkLimit)
        Dim tempValue As Double
        If Me.getDependingParam Is Nothing Then
            ' molecular_weight is shared state of MolPerLiter, so it must be set from this
            ' parameter's name right before each conversion. Otherwise a value set earlier for
            ' another parameter would be used.
            If TypeOf currentUnit Is MolPerLiter Then
                MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                tempValue = CType(currentUnit, MolPerLiter).convertTo(value, mParameterBaseUnit)
            Else
                tempValue = mParameterBaseUnit.convertFrom(value, currentUnit)
            End If
        Else
            ' A dependent conversion uses the depending parameter's current value, read at the
            ' time of the call.
            tempValue = mParameterBaseUnit.convertFrom(value, currentUnit, getDependingParam().getDoubleValue())
        End If
        If tempValue <> mParamValue Then
            Try
                mOldValue = mParamValue
                mParamValue = tempValue
                If calculate Then
                    mUser.autoCalculate()
                End If
                mUser.setModified(True)
                notifyListeners("")

            Catch ex As OutOfHardLimitsException
                Trace.WriteLine(ex.Message, TraceEventType.Error.ToString)
                mParamValue = mOldValue
                Return
            End Try

            ' Runs only when the value changed and no exception came up.
            If IsOutput Then
                HasResult = True
            Else
                If mUser IsNot Nothing Then mUser.setModified(True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts a value given in currentUnit into this parameter's base unit. With a depending
    ''' parameter, that parameter's current value is passed to the conversion. With a MolPerLiter
    ''' input, the shared molecular weight is set first.
    ''' </summary>
    Public Function convertToPramaValue(ByVal value As Double, ByVal currentUnit As Unit) As Double
        If Me.getDependingParam Is Nothing Then
            If TypeOf currentUnit Is MolPerLiter Then
                MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                Return CType(currentUnit, MolPerLiter).convertTo(value, mParameterBaseUnit)
            Else
                Return mParameterBaseUnit.convertFrom(value, currentUnit)
            End If
        Else
            Return mParameterBaseUnit.convertFrom(value, currentUnit, getDependingParam().getDoubleValue())
        End If
    End Function

    ''' <summary>
    ''' Returns the hard-limit message text instead of throwing, or an empty string when value lies
    ''' within the hard bounds.
    ''' </summary>
    Public Function getValidityAgainstHardLimitsOld(ByVal value As Double, ByVal currentUnit As Unit) As String
        If value < mHardLowerBound Or value > mHardUpperBound Then
            Dim convertedLowerbound As Double
            Dim convertedUpperBound As Double
            Dim convertedValue As Double
            If Me.getDependingParam Is Nothing Or currentUnit.getUnitType.Equals(mParameterBaseUnit.getUnitType) Then
                convertedLowerbound = currentUnit.convertFrom(mHardLowerBound, mParameterBaseUnit)
                convertedUpperBound = currentUnit.convertFrom(mHardUpperBound, mParameterBaseUnit)
                convertedValue = currentUnit.convertFrom(value, mParameterBaseUnit)
            Else
                convertedLowerbound = currentUnit.getUnitType.convertFrom(mHardLowerBound, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                convertedUpperBound = currentUnit.getUnitType.convertFrom(mHardUpperBound, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                convertedValue = currentUnit.getUnitType.convertFrom(value, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
            End If
            Return String.Format(Messages.getTranslatedMsgDesc(Messages.ERR_OUT_OF_HARD_LIMITS), _
                    Me.ParamName, convertedValue.ToString, convertedLowerbound.ToString, currentUnit.ToString, convertedUpperBound.ToString, currentUnit.ToString)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' value must be in base units, and the bounds are inclusive, so a value equal to a bound
    ''' passes. The bounds and the value are converted into currentUnit only to build the message.
    ''' With checkLimit it throws OutOfHardLimitsException; without it, it writes a trace warning.
    ''' It returns True in every case that does not throw.
    ''' </summary>
    Public Function getValidityAgainstHardLimits(ByVal value As Double, ByVal currentUnit As Unit, Optional ByVal checkLimit As Boolean = True) As Boolean
        If value < mHardLowerBound Or value > mHardUpperBound Then
            Dim convertedLowerbound As Double
            Dim convertedUpperBound As Double
            Dim convertedValue As Double
            ' VB's Or evaluates both operands, so currentUnit must not be Nothing even when there
            ' is no depending parameter.
            If Me.getDependingParam Is Nothing Or currentUnit.getUnitType.Equals(mParameterBaseUnit.getUnitType) Then
                convertedLowerbound = currentUnit.convertFrom(mHardLowerBound, mParameterBaseUnit)
                convertedUpperBound = currentUnit.convertFrom(mHardUpperBound, mParameterBaseUnit)
                convertedValue = currentUnit.convertFrom(value, mParameterBaseUnit)
            Else
                convertedLowerbound = currentUnit.getUnitType.convertFrom(mHardLowerBound, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                convertedUpperBound = currentUnit.getUnitType.convertFrom(mHardUpperBound, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                convertedValue = currentUnit.getUnitType.convertFrom(value, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
            End If
            If checkLimit Then
                Throw New OutOfHardLimitsException(
                    String.Format(Messages.getTranslatedMsgDesc(Messages.ERR_OUT_OF_HARD_LIMITS), _
                        Me.ParamName, convertedValue.ToString, convertedLowerbound.ToString, currentUnit.ToString, _
                        convertedUpperBound.ToString, currentUnit.ToString))
            Else
                Trace.WriteLine(
                    String.Format(Messages.getTranslatedMsgDesc(Messages.LIMIT_CHECK_SUPPRESSED), _
                        Me.ParamName, convertedValue.ToString, convertedLowerbound.ToString, currentUnit.ToString, _
                        convertedUpperBound.ToString, currentUnit.ToString), TraceEventType.Warning.ToString)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Builds the soft-limit warning text for value, which is in base units, and updates
    ''' OutofSoftLimit from it. For input parameters the text is forwarded to listeners, where an
    ''' empty string clears an earlier mark. Any exception inside the checks is swallowed, and
    ''' whatever text was built up to that point is kept.
    ''' </summary>
    Public Function getValidityAgainstSoftLimits(ByVal value As Double, ByVal currentUnit As Unit) As String
        Dim me_of_soft_limits = ""
        Try
            Dim manipulated_vars As List(Of Parameter) = getSoftLimitCheckParams()
            If value < Me.getLowerBound Or value > Me.getUpperBound Then
                Dim convertedLowerbound As Double
                Dim convertedUpperBound As Double
                Dim convertedValue As Double
                If Me.getDependingParam Is Nothing Or currentUnit.getUnitType.Equals(mParameterBaseUnit.getUnitType) Then
                    convertedLowerbound = currentUnit.convertFrom(Me.getLowerBound, mParameterBaseUnit)
                    convertedUpperBound = currentUnit.convertFrom(Me.getUpperBound, mParameterBaseUnit)
                    convertedValue = currentUnit.convertFrom(value, mParameterBaseUnit)
                Else
                    convertedLowerbound = currentUnit.getUnitType.convertFrom(Me.getLowerBound, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                    convertedUpperBound = currentUnit.getUnitType.convertFrom(Me.getUpperBound, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                    convertedValue = currentUnit.getUnitType.convertFrom(value, mParameterBaseUnit, currentUnit, getDependingParam().getDoubleValue())
                End If
                me_of_soft_limits = String.Format(Messages.getTranslatedMsgDesc(Messages.WARNING_OUT_OF_SOFT_LIMITS), _
                        Me.ParamName, convertedValue.ToString, convertedLowerbound.ToString, currentUnit.ToString, convertedUpperBound.ToString, currentUnit.ToString)
            End If
            ' With exactly one related parameter, that parameter is checked recursively, which
            ' also updates its own flag and listeners. A warning from it adds a second line naming
            ' this value and the related parameter's bounds in that parameter's current unit.
            If manipulated_vars.Count() = 1 Then
                If manipulated_vars(0).getValidityAgainstSoftLimits(manipulated_vars(0).getDoubleValue, manipulated_vars(0).getParameterUnits(0)).Length > 0 Then
                    Dim convertedLowerbound As Double
                    Dim convertedUpperBound As Double
                    Dim convertedValue As Double
                    convertedLowerbound = manipulated_vars(0).getCurrentUnit.convertFrom(manipulated_vars(0).getLowerBound, manipulated_vars(0).getParameterBaseUnit)
                    convertedUpperBound = manipulated_vars(0).getCurrentUnit.convertFrom(manipulated_vars(0).getUpperBound, manipulated_vars(0).getParameterBaseUnit)
                    convertedValue = currentUnit.convertFrom(value, mParameterBaseUnit)

                    If me_of_soft_limits.Length > 0 Then
                        me_of_soft_limits = me_of_soft_limits + vbCrLf
                    End If
                    me_of_soft_limits = me_of_soft_limits + String.Format(Messages.getTranslatedMsgDesc(Messages.WARNING_OUT_OF_SOFT_LIMITS_RELATED_PARAMS), _
                       Me.ParamName, convertedValue.ToString, manipulated_vars(0).ParamName, convertedLowerbound.ToString, manipulated_vars(0).getCurrentUnit.ToString, convertedUpperBound.ToString, manipulated_vars(0).getCurrentUnit.ToString)
                End If
            ElseIf manipulated_vars.Count() > 1 Then
                For Each var As Parameter In manipulated_vars
                    If var.IsOutput Or var.IsVisible = False Then
                    Else
                        var.getValidityAgainstSoftLimits(var.getDoubleValue, var.getParameterUnits(0))
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        ' The flag is derived from the text, so any non-empty message marks this parameter as out
        ' of soft limits.
        If me_of_soft_limits.Length > 0 Then
            Me.OutofSoftLimit = True
        Else
            Me.OutofSoftLimit = False
        End If
        If Not Me.IsOutput Then
            markOutOfSoftLimits(me_of_soft_limits)
        End If

        Return me_of_soft_limits
    End Function




    ''' <summary>
    ''' Converts the stored base value into currentUnit. When MolPerLiter is on either side, the
    ''' shared molecular weight is set first, and a MolPerLiter base unit converts with its own
    ''' convertTo. isIntervalValue is passed through to every conversion.
    ''' </summary>
    Public Overloads Overrides Function getModelValue(ByRef currentUnit As Unit, Optional ByVal isIntervalValue As Boolean = False) As Double
        Dim returnValue As Double = 0

        If Me.getDependingParam Is Nothing Then
            If TypeOf currentUnit Is MolPerLiter Then
                MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                returnValue = currentUnit.convertFrom(mParamValue, mParameterBaseUnit, isIntervalValue)
            ElseIf TypeOf mParameterBaseUnit Is MolPerLiter Then
                MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                returnValue = CType(mParameterBaseUnit, MolPerLiter).convertTo(mParamValue, currentUnit, isIntervalValue)
            Else
                returnValue = currentUnit.convertFrom(mParamValue, mParameterBaseUnit, isIntervalValue)
            End If
        Else
            returnValue = currentUnit.convertFrom(mParamValue, mParameterBaseUnit, getDependingParam().getDoubleValue(), isIntervalValue)
        End If
        Return returnValue
    End Function

    Public Overloads Function getViewValue(ByVal u As Unit, Optional ByVal isIntervalValue As Boolean = False, Optional ByVal displayFormat As String = Nothing) As String
        Return getViewValue(mParamValue, u, mParameterBaseUnit, isIntervalValue, displayFormat)
    End Function

    Public Overloads Function getViewValue(ByVal value As Double, ByVal u As Unit, Optional ByVal isIntervalValue As Boolean = False, Optional ByVal displayFormat As String = Nothing) As String
        Return getViewValue(value, u, mParameterBaseUnit, isIntervalValue, displayFormat)
    End Function

    ''' <summary>
    ''' Converts value from oldUnit into currentUnit the same way getModelValue does, then formats
    ''' it. With the default mSigDigits "4", 123.456 becomes "123.5" and 0.000012345 becomes
    ''' "1.235E-05". The format uses the current culture.
    ''' </summary>
    Public Overloads Function getViewValue(ByVal value As Double, ByVal currentUnit As Unit, ByVal oldUnit As Unit, ByVal isIntervalValue As Boolean, ByVal displayFormat As String) As String
        Dim returnValue As Double = 0
        If Me.getDependingParam Is Nothing Then
            If TypeOf currentUnit Is MolPerLiter Then
                MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                returnValue = currentUnit.convertFrom(value, oldUnit, isIntervalValue)
            ElseIf TypeOf oldUnit Is MolPerLiter Then
                MolPerLiter.molecular_weight = WaterSpecs.get_molecular_weight(Me.ParamName)
                returnValue = CType(oldUnit, MolPerLiter).convertTo(value, currentUnit, isIntervalValue)
            Else
                returnValue = currentUnit.convertFrom(value, oldUnit, isIntervalValue)
            End If
        Else
            returnValue = currentUnit.convertFrom(value, oldUnit, getDependingParam().getDoubleValue, isIntervalValue)
        End If
        If displayFormat Is Nothing Then
            Return returnValue.ToString("G" + mSigDigits)
        Else
            Return returnValue.ToString(displayFormat)
        End If

    End Function

    ' Getter Setter for parameter base Unit
    Public Function getParameterBaseUnit() As Unit
        Return Me.mParameterBaseUnit
    End Function

    ' Getter Setter for parameter Units
    Public Function getParameterUnits() As Unit()
        Return mParameterUnits
    End Function

    ' Getter for base unit Name
    Public Function getBaseUnitName() As String
        Return mParameterBaseUnit.getName
    End Function

    ' Getter for current unit Name
    Public Function getCurrentUnitName() As String
        Return Me.getCurrentUnit.getName
    End Function

    ' Getter for current unit 
    Public Function getCurrentUnit() As Unit
        ' No null or range check, so mParameterUnits must be set and mCurrentUnitIndex must be
        ' valid.
        Return mParameterUnits(mCurrentUnitIndex)
    End Function


    ' Getter names
    Public Function getUnitsName() As String()
        ' Returns Nothing both when no units are set and when the array is empty.
        If mParameterUnits IsNot Nothing Then
            If mParameterUnits.Count() > 0 Then
                Dim unitsname(mParameterUnits.Count() - 1) As String
                For i = 0 To mParameterUnits.Count() - 1 Step 1
                    unitsname(i) = mParameterUnits(i).getName()
                Next
                Return unitsname
            End If
        End If
        Return Nothing
    End Function

    Public Sub setParameterUnits(ByVal parameterUnits As Unit())
        Me.mParameterUnits = parameterUnits
    End Sub

    Public Sub setBaseUnit(ByVal paramUnit As Unit)
        Me.mParameterBaseUnit = paramUnit
    End Sub

    ' Getter Setter for Lower Bound
    Public Function getLowerBound() As Double
        Return mLowerBound
    End Function

    Public Sub setLowerBound(ByVal lowerBound As Double)
        Me.mLowerBound = lowerBound
    End Sub

    ' Getter Setter for Upper Bound
    Public Function getUpperBound() As Double
        Return mUpperBound
    End Function

    Public Sub setUpperBound(ByVal upperBound As Double)
        Me.mUpperBound = upperBound
    End Sub

    Public Sub setSoftLimits(ByVal lowerBound As Double, ByVal upperBound As Double)
        Me.mLowerBound = lowerBound
        Me.mUpperBound = upperBound
    End Sub

    Public Sub setHardLimits(ByVal lowerBound As Double, ByVal upperBound As Double)
        Me.mHardLowerBound = lowerBound
        Me.mHardUpperBound = upperBound
    End Sub


    ' Getter for Hard Upper Limit
    Public Function getHardUpperBound() As Double
        Return mHardUpperBound
    End Function
    ' Getter for Hard Lower Limit
    Public Function getHardLowerBound() As Double
        Return mHardLowerBound
    End Function

    ''' <summary>
    ''' Widens the soft and hard bounds to the full Double range, so no limit check can fire.
    ''' </summary>
    Public Sub setNoLimits()
        Me.mLowerBound = Double.MinValue
        Me.mUpperBound = Double.MaxValue
        Me.mHardLowerBound = Double.MinValue
        Me.mHardUpperBound = Double.MaxValue
    End Sub

    ''' <summary>
    ''' Writes the value with the current culture's ToString. displayUnit is written only when units
    ''' exist, while unitIndex is always written.
    ''' </summary>
    Overloads Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        paramAttributes.Add(New XAttribute("currentValue", mParamValue.ToString))
        If mParameterUnits IsNot Nothing Then
            paramAttributes.Add(New XAttribute("displayUnit", mParameterUnits(mCurrentUnitIndex).ToString))
        End If

        paramAttributes.Add(New XAttribute("unitIndex", mCurrentUnitIndex.ToString))

    End Sub


    ''' <summary>
    ''' Requires the unitIndex and currentValue attributes, because a missing attribute gives
    ''' Nothing before .Value is read. The value is parsed with the case's culture.
    ''' </summary>
    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()

        Dim unitIndexStr As String = Me.mParamInputNode.Attribute("unitIndex").Value
        mCurrentUnitIndex = Integer.Parse(unitIndexStr)
        mParamValue = Double.Parse(Me.mParamInputNode.Attribute("currentValue").Value, DataController.getCorrosionCase.getCultureInfo)
        If Me.mParamInputNode.Attribute("unitType") IsNot Nothing Then
            ' The attribute holds the name of a shared field on the type named by
            ' UnitType.getAssemblyName. Reflection reads that field's UnitType, and its base unit
            ' becomes this parameter's base unit.
            Dim unitTypeFieldInfo As FieldInfo = System.Type.GetType(UnitType.getAssemblyName).GetField(Me.mParamInputNode.Attribute("unitType").Value)
            Me.mParameterBaseUnit = CType(unitTypeFieldInfo.GetValue(Nothing), UnitType).getBaseUnit()
        End If
        If Me.mParamInputNode.Attribute("units") IsNot Nothing Then
            Dim unitsFieldInfo As FieldInfo = System.Type.GetType(Unit.getAssemblyName).GetField(Me.mParamInputNode.Attribute("units").Value)
            mParameterUnits = unitsFieldInfo.GetValue(Nothing)
        End If
        If Me.mParamInputNode.Attribute("hasResult") IsNot Nothing Then
            Me.HasResult = Boolean.Parse(Me.mParamInputNode.Attribute("hasResult").Value)
        End If
        If mParameterUnits IsNot Nothing Then
            'bugfix 1009 for the parameters in the output field can not be saved if these parameters are outof the hardLimit
            getValidityAgainstHardLimits(mParamValue, mParameterUnits(0))
            If getValidityAgainstSoftLimits(mParamValue, mParameterUnits(0)).Length > 0 Then
                Me.OutofSoftLimit = True
            Else
                Me.OutofSoftLimit = False
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resets to an unbounded parameter with no unit type, the ph_units list and the first display
    ''' unit.
    ''' </summary>
    Public Overrides Sub populateAttributeManual()
        MyBase.populateAttributeManual()
        setNoLimits()
        mParameterBaseUnit = UnitType.NULLTYPE.getBaseUnit()
        mParameterUnits = Unit.ph_units
        mCurrentUnitIndex = 0
    End Sub
    ''' <summary>
    ''' Reacts only when this parameter is an input with a depending parameter. It turns its stored
    ''' value into a mole percentage using the sender's previous value, then back using the sender's
    ''' new value. The result goes through the Object overload of setValue with calculate True, so
    ''' hard limits, recalculation and listeners all apply.
    ''' </summary>
    Public Sub onParamValueChanged(ByRef sender As AbstractParameter) Implements ParameterValueChangeListener.onParamValueChanged
        Dim hasSameDependParam As Boolean = True

        If Not Me.getDependingParam Is Nothing Then
            If hasSameDependParam And Not Me.IsOutput Then
                Dim s As Parameter = sender
                Dim percent As Double = UnitType.PERCENT.convertFrom(mParamValue, Me.mParameterBaseUnit, Unit.MOL_PERCENTAGE, s.OldValue)
                Dim pressure As Double = UnitType.PERCENT.convertTo(percent, Unit.MOL_PERCENTAGE, Unit.BAR, sender.getDoubleValue())
                Me.setValue(pressure, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Passes the soft-limit text on to those listeners that implement
    ''' ParameterValueChangeListener; other listener types are skipped, and a missing listener list
    ''' does nothing.
    ''' </summary>
    Public Sub markOutOfSoftLimits(ByVal resultOfCheck As String) Implements ParameterValueChangeListener.markOutOfSoftLimits
        ' Fields would be associated with the varyingTask to mark the input parameter in the varyingtask out of soft limit
        If Me.mValueChangeListeners Is Nothing Then
            Return
        End If
        For Each listener As IListener In mValueChangeListeners
            If TypeOf (listener) Is ParameterValueChangeListener Then
                CType(listener, ParameterValueChangeListener).markOutOfSoftLimits(resultOfCheck)
            End If
        Next
    End Sub

    ''' <summary>
    ''' The order of reads sets which value wins. unitIndex and defaultValue are applied only when
    ''' overwriting, applyConfiguration runs between them, and currentValue is read last, so when it
    ''' is present it replaces both defaultValue and any configured value.
    ''' </summary>
    Overloads Overrides Sub readParamAttributes(ByVal isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)
        If mXMLNode.Attribute("unitType") IsNot Nothing Then
            Dim unitTypeFieldInfo As FieldInfo = System.Type.GetType(UnitType.getAssemblyName).GetField(mXMLNode.Attribute("unitType").Value)
            mParameterBaseUnit = CType(unitTypeFieldInfo.GetValue(Nothing), UnitType).getBaseUnit()
        End If
        If mXMLNode.Attribute("units") IsNot Nothing Then
            Dim unitsFieldInfo As FieldInfo = System.Type.GetType(Unit.getAssemblyName).GetField(mXMLNode.Attribute("units").Value)
            mParameterUnits = unitsFieldInfo.GetValue(Nothing)
        End If
        If isOverwriting And mXMLNode.Attribute("unitIndex") IsNot Nothing Then 'temporary fix 1009 to make the default display unit not changed
            mCurrentUnitIndex = Integer.Parse(mXMLNode.Attribute("unitIndex").Value)
        End If
        DataController.applyConfiguration(Me)
        If isOverwriting And mXMLNode.Attribute("defaultValue") IsNot Nothing Then
            mParamValue = Double.Parse(mXMLNode.Attribute("defaultValue").Value, DataController.DEFAULT_CULTURE.NumberFormat)
        End If
        If mXMLNode.Attribute("currentValue") IsNot Nothing Then
            mParamValue = Double.Parse(mXMLNode.Attribute("currentValue").Value, DataController.DEFAULT_CULTURE.NumberFormat)
        End If

        If mXMLNode.Attribute("isParametric") IsNot Nothing Then
            Me.IsParametric = Boolean.Parse(mXMLNode.Attribute("isParametric").Value)
        End If

        ' 0 370 means only the value in [0, 370] is allowed while "do not read properties"
        If mXMLNode.Attribute("hardLimit") IsNot Nothing Then
            ' Expects exactly two tokens separated by one space, for example "0 370" or "0 MAX",
            ' where any case of max gives Double.MaxValue. Any other token count leaves the hard
            ' limits unchanged.
            Dim limits As String() = mXMLNode.Attribute("hardLimit").Value.Split(" ")
            If limits.Length = 2 Then
                mHardLowerBound = Double.Parse(limits(0), DataController.DEFAULT_CULTURE.NumberFormat)

                If String.Compare(limits(1), "max", True) = 0 Then  'ignorecase
                    mHardUpperBound = Double.MaxValue
                Else
                    mHardUpperBound = Double.Parse(limits(1), DataController.DEFAULT_CULTURE.NumberFormat)
                End If
            End If
        End If

        If mXMLNode.Attribute("softLimit") IsNot Nothing Then
            ' Unlike the hard limit, there is no token-count check, so at least two
            ' space-separated tokens must be present or the parse throws.
            Dim limits As String() = mXMLNode.Attribute("softLimit").Value.Split(" ")
            mLowerBound = Double.Parse(limits(0), DataController.DEFAULT_CULTURE.NumberFormat)
            If String.Compare(limits(1), "max", True) = 0 Then  'ignorecase
                mUpperBound = Double.MaxValue
            Else
                mUpperBound = Double.Parse(limits(1), DataController.DEFAULT_CULTURE.NumberFormat)
            End If
        End If
        If mXMLNode.Attribute("significantDigits") IsNot Nothing Then
            mSigDigits = mXMLNode.Attribute("significantDigits").Value
        End If
        If mXMLNode.Attribute("toolTips") IsNot Nothing Then
            mToolTips = mXMLNode.Attribute("toolTips").Value.Replace(NameList.XML_NEW_LINE_CHAR, vbCrLf)
        End If
        If mXMLNode.Attribute("softLimitCheckParams") IsNot Nothing Then
            ' Comma-separated names, trimmed, so "a, b" gives "a" and "b"; the new list replaces
            ' the old one.
            Dim params As String() = mXMLNode.Attribute("softLimitCheckParams").Value.Split(",")
            For i = 0 To params.Length - 1
                params(i) = params(i).Trim
            Next
            mSoftLimitCheckParams = params.ToList
        End If
    End Sub

    ''' <summary>
    ''' Reads the same settings as readParamAttributes from a settings row. Each column is optional
    ''' and DBNull cells are skipped. currentValue is read after defaultValue, so it wins when both
    ''' are present.
    ''' </summary>
    Overrides Sub readDefaultValue_Settings(ByVal row As DataRow)
        MyBase.readDefaultValue_Settings(row)
        If row.Table.Columns.Contains("unitType") Then
            If row("unitType") IsNot DBNull.Value Then
                Dim unitTypeFieldInfo As FieldInfo = System.Type.GetType(UnitType.getAssemblyName).GetField(row("unitType"))
                mParameterBaseUnit = CType(unitTypeFieldInfo.GetValue(Nothing), UnitType).getBaseUnit()
            End If
        End If
        If row.Table.Columns.Contains("units") Then
            If row("units") IsNot DBNull.Value Then
                Dim unitsFieldInfo As FieldInfo = System.Type.GetType(Unit.getAssemblyName).GetField(row("units"))
                mParameterUnits = unitsFieldInfo.GetValue(Nothing)
            End If
        End If
        If row.Table.Columns.Contains("unitIndex") Then
            If row("unitIndex") IsNot DBNull.Value Then
                mCurrentUnitIndex = Integer.Parse(row("unitIndex"))
            End If
        End If
        If row.Table.Columns.Contains("defaultValue") Then
            If row("defaultValue") IsNot DBNull.Value Then
                mParamValue = Double.Parse(row("defaultValue"), DataController.DEFAULT_CULTURE.NumberFormat)
            End If
        End If
        'currentValue column may not exist, but defaultValue must exist.
        If row.Table.Columns.Contains("currentValue") Then
            If row("currentValue") IsNot DBNull.Value Then
                mParamValue = Double.Parse(row("currentValue"), DataController.DEFAULT_CULTURE.NumberFormat)
            End If
        End If
        If row.Table.Columns.Contains("isParametric") Then
            If row("isParametric") IsNot DBNull.Value Then
                Me.IsParametric = Boolean.Parse(row("isParametric"))
            End If
        End If
        ' 0 370 means only the value in [0, 370] is allowed while "do not read properties"
        If row.Table.Columns.Contains("hardLimit") Then
            If row("hardLimit") IsNot DBNull.Value Then
                Dim limits As String() = row("hardLimit").Split(" ")
                If limits.Length = 2 Then
                    mHardLowerBound = Double.Parse(limits(0), DataController.DEFAULT_CULTURE.NumberFormat)

                    If String.Compare(limits(1), "max", True) = 0 Then  'ignorecase
                        mHardUpperBound = Double.MaxValue
                    Else
                        mHardUpperBound = Double.Parse(limits(1), DataController.DEFAULT_CULTURE.NumberFormat)
                    End If
                End If
            End If
        End If

        If row.Table.Columns.Contains("softLimit") Then
            If row("softLimit") IsNot DBNull.Value Then
                Dim limits As String() = row("softLimit").Split(" ")
                mLowerBound = Double.Parse(limits(0), DataController.DEFAULT_CULTURE.NumberFormat)
                If String.Compare(limits(1), "max", True) = 0 Then  'ignorecase
                    mUpperBound = Double.MaxValue
                Else
                    mUpperBound = Double.Parse(limits(1), DataController.DEFAULT_CULTURE.NumberFormat)
                End If
            End If
        End If
        If row.Table.Columns.Contains("significantDigits") Then
            If row("significantDigits") IsNot DBNull.Value Then
                mSigDigits = CStr(row("significantDigits"))
            End If
        End If
        If row.Table.Columns.Contains("toolTips") Then
            If row("toolTips") IsNot DBNull.Value Then
                mToolTips = row("toolTips")
            End If
        End If
    End Sub
    Public Overrides Sub writeValue_Setting()
        ' Updates only the first row whose name matches this parameter; when no row matches,
        ' nothing is written.
        Dim queryResult = From p In DataController.settingsManager.Data.Tables("Parameter") Where (p.Field(Of String)("name") = mParamName)
        If queryResult IsNot Nothing Then
            Dim row = queryResult.FirstOrDefault()
            If row IsNot Nothing Then
                If row.Table.Columns.Contains("currentValue") Then
                    row("currentValue") = mParamValue
                End If
                If row.Table.Columns.Contains("unitIndex") Then
                    row("unitIndex") = mCurrentUnitIndex
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resolves the stored names through the owning model's case on every call. Empty names, such
    ''' as from a trailing comma, are skipped.
    ''' </summary>
    Public Function getSoftLimitCheckParams() As List(Of Parameter)
        If mSoftLimitCheckParams.Count = 0 Then Return New List(Of Parameter)
        Dim params_list As New List(Of Parameter)
        For Each param_name As String In mSoftLimitCheckParams
            If param_name IsNot Nothing And Not param_name.Equals("") Then
                Dim para As Parameter = mUser.getCorrosionCase.getParameter(param_name)
                params_list.Add(para)
            End If
        Next
        Return params_list

    End Function

    ''' <summary>
    ''' The lookup by name happens on each call, so the result follows the case's current contents,
    ''' and an empty name gives Nothing.
    ''' </summary>
    Public Function getDependingParam() As Parameter
        If (mDependingParamName IsNot Nothing) And (Not mDependingParamName.Equals("")) Then
            Return mUser.getCorrosionCase.getParameter(mDependingParamName)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' The name must be set before getDependingParam is called, and it must resolve to a parameter
    ''' so that this one can subscribe to it.
    ''' </summary>
    Public Overrides Sub setDependingParam(ByVal name As String)
        Me.setDependingParamName(name)
        Me.getDependingParam.registerListener(Me)
    End Sub

    Public Sub setDependingParamName(ByVal name As String)
        mDependingParamName = name
    End Sub

    Public Function getDependingParamName() As String
        Return mDependingParamName
    End Function

    ''' <summary>
    ''' Writes the value on its own line after the base fields, using the current culture.
    ''' </summary>
    Overrides Sub writeTxtCaseFile(ByVal fileWrite As IO.StreamWriter)
        MyBase.writeTxtCaseFile(fileWrite)
        fileWrite.WriteLine(Me.mParamValue.ToString)
    End Sub

    Overrides Function toCaseFileString() As String
        ' Uses the shared case-file number format instead of the current culture.
        Return Me.mParamValue.ToString(AbstractModel.caseFileNumberFormat)
    End Function

    Overrides Function getStringValue() As String
        Dim culture As CultureInfo = DataController.getCultureInfo()
        Return Me.mParamValue.ToString
    End Function

    ''' <summary>
    ''' Formats with the number format of the owning model's case, so the text matches what
    ''' readParamInputAttributes parses back.
    ''' </summary>
    Function getXmlStringValue() As String
        Dim culture As CultureInfo = mUser.getCorrosionCase.getCultureInfo()
        Return mParamValue.ToString(culture.NumberFormat)
    End Function

    Overrides Function getValue() As Object
        Return getDoubleValue()
    End Function

    ''' <summary>
    ''' With display name "T" and base unit "K" this gives "T / (K)"; without a unit it gives just
    ''' "T".
    ''' </summary>
    Overrides Function toCommentsString() As String
        If hasUnit Then
            Return DisplayName + " / (" + mParameterBaseUnit.ToString() + ")"
        Else
            Return DisplayName
        End If
    End Function

    ''' <summary>
    ''' For display name "T", unit "K" and text "max": Prefix gives "max T / (K)", Infix gives "T
    ''' max K", and Suffix gives "T / (K) max". Without a unit, Infix joins with no space. A Nothing
    ''' text falls back to the plain form, and an unknown location returns Nothing.
    ''' </summary>
    Overrides Function toCommentsString(ByVal text As String, ByVal location As TextLocation) As String
        If text Is Nothing Then
            Return toCommentsString()
        End If
        If location = TextLocation.Prefix Then
            If hasUnit Then
                Return text + " " + DisplayName + " / (" + mParameterBaseUnit.ToString() + ")"
            Else
                Return text + " " + DisplayName
            End If
        ElseIf location = TextLocation.Infix Then
            If hasUnit Then
                Return Me.DisplayName + " " + text + " " + mParameterBaseUnit.ToString()
            Else
                Return Me.DisplayName + text
            End If
        ElseIf location = TextLocation.Suffix Then
            If hasUnit Then
                Return Me.DisplayName + " / (" + mParameterBaseUnit.ToString() + ") " + text
            Else
                Return Me.DisplayName + " " + text
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' When there is no unit, all three parts are dropped and only the display name is returned.
    ''' </summary>
    Overrides Function toCommentsString(ByVal prefix As String, ByVal infix As String, ByVal suffix As String) As String
        If hasUnit Then
            Return prefix + DisplayName + infix + mParameterBaseUnit.ToString() + suffix
        Else
            Return DisplayName
        End If
    End Function

    ''' <summary>
    ''' Uses the internal parameter name, not the display name, together with the given unit.
    ''' </summary>
    Overrides Function toCommentsString(ByRef u As Unit) As String
        Return Me.ParamName + " / (" + u.ToString() + ")"
    End Function

    ''' <summary>
    ''' Fills four cells in a row starting at column: name, formatted value in the current unit,
    ''' unit name, and the soft-limit note.
    ''' </summary>
    Overrides Sub writeInExcel(ByVal sheet As excel.Worksheet, ByVal row As Integer, ByVal column As Integer)
        sheet.Cells(row, column).value = Me.mParamName
        sheet.Cells(row, column + 1).value = Me.getViewValue(getCurrentUnit)
        sheet.Cells(row, column + 2).value = Me.getCurrentUnitName
        sheet.Cells(row, column + 3).value = If(OutofSoftLimit, "Input Parameter out of program soft-limit", "")
    End Sub

    ''' <summary>
    ''' Copies the configuration but not the base unit, which the clone's constructor already
    ''' received. The units array and the soft-limit name list are assigned by reference, so the
    ''' clone shares them with this parameter.
    ''' </summary>
    Sub cloneProperties(ByVal p As Parameter)
        p.setParameterUnits(mParameterUnits)

        p.mUpperBound = mUpperBound
        p.mLowerBound = mLowerBound
        p.mHardUpperBound = mHardUpperBound
        p.mHardLowerBound = mHardLowerBound
        p.mParamValue = mParamValue
        p.mCurrentUnitIndex = mCurrentUnitIndex
        p.setDependingParamName(getDependingParamName())
        p.mSoftLimitCheckParams = mSoftLimitCheckParams
        p.mSigDigits = mSigDigits
        p.mDisplayOrder = mDisplayOrder
        p.mParamInputNode = mParamInputNode
        p.SaveResult = SaveResult
        p.mToolTips = mToolTips
    End Sub

    ''' <summary>
    ''' Builds the clone through the base-unit constructor, so it registers with the given model. It
    ''' records this parameter as its clone sample and then copies the remaining settings through
    ''' cloneProperties.
    ''' </summary>
    Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
        Dim p = New Parameter(user, mParamName, mParameterBaseUnit)
        p.mDisplayName = mDisplayName
        p.mVisible = mVisible
        p.FlotoolsReport = FlotoolsReport
        p.mIsOutput = mIsOutput
        p.mHasResult = mHasResult
        p.mEnabled = mEnabled
        p.mIsParametric = mIsParametric
        p.sFlag = sFlag
        p.mHasUseInput = mHasUseInput
        p.mCloneSample = Me
        p.mShowInTable = mShowInTable
        cloneProperties(p)
        Return p
    End Function

End Class
End Namespace
