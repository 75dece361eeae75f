Imports Microsoft.Office.Interop
Imports edu.obrelia.zalbemex.modeling.basemodel

Namespace param

''' <summary>
''' Varying parameter swept over numOfPoints evenly spaced values from minValue to maxValue, in
''' the base unit of its base parameter. Built from a parameter, it starts as that one value.
''' </summary>
<Serializable()>
Public Class LinearRangeParameter
    Inherits VaryingParameter

    ''' <summary>
    ''' Range ends are in the base parameter's base unit. numOfPoints starts at 1, so a new
    ''' parameter yields one value.
    ''' </summary>
    Protected mMinValue, mMaxValue As Double
    Protected mNumOfPoints As Integer = 1

    Public Sub New(ByRef user As AbstractModel, ByVal name As String)
        MyBase.New(user, name)
    End Sub

    Public Sub New(ByRef user As AbstractModel, ByVal para As Parameter)
        MyBase.New(user, para)
        ' The range collapses to the parameter's current value, with min equal to max, so
        ' getValues returns that single value until a range is read.
        mMinValue = para.getDoubleValue()
        mMaxValue = mMinValue
        ValidateRange()
    End Sub

    ''' <summary>
    ''' Valid only with a base parameter that has both hard limits and a range inside them.
    ''' </summary>
    Public Overrides Sub ValidateRange()
        ' A hard bound of Double.MinValue or Double.MaxValue counts as no bound, so a base
        ' parameter without both limits makes the range invalid.
        Vaild = mParam IsNot Nothing AndAlso mNumOfPoints >= 1 AndAlso mMinValue <= mMaxValue AndAlso _
            mParam.getHardLowerBound() > Double.MinValue AndAlso mParam.getHardUpperBound() < Double.MaxValue AndAlso _
            mMinValue >= mParam.getHardLowerBound() AndAlso mMaxValue <= mParam.getHardUpperBound()
    End Sub

    Public Overrides Function getValues() As Double()
        ' There is always at least one element, even for numOfPoints of zero or less. The step is
        ' (max - min) / (points - 1), so min 10, max 20 and 3 points give 10, 15, 20. The i = 0
        ' case avoids dividing by zero for a single point.
        Dim values(Math.Max(mNumOfPoints, 1) - 1) As Double
        For i As Integer = 0 To values.Length - 1
            values(i) = If(i = 0, mMinValue, mMinValue + i * (mMaxValue - mMinValue) / (values.Length - 1))
        Next
        Return values
    End Function

    Public Overrides Sub readParamAttributes(ByVal isOverwriting As Boolean)
        MyBase.readParamAttributes(isOverwriting)
        ' The base read runs first. Then range attributes on the same node overwrite the fields
        ' and the range is validated again.
        readRange(mXMLNode)
    End Sub

    Public Overrides Sub readParamInputAttributes()
        MyBase.readParamInputAttributes()
        readRange(mParamInputNode)
    End Sub

    Private Sub readRange(ByVal node As XElement)
        ' Each attribute is optional. A missing one keeps its current field, so a node may set
        ' only some of the three.
        If node.Attribute("minValue") IsNot Nothing Then mMinValue = CDbl(node.Attribute("minValue"))
        If node.Attribute("maxValue") IsNot Nothing Then mMaxValue = CDbl(node.Attribute("maxValue"))
        If node.Attribute("numOfPoints") IsNot Nothing Then mNumOfPoints = CInt(node.Attribute("numOfPoints"))
        ValidateRange()
    End Sub

    Public Overrides Sub createParameterAttributes()
        MyBase.createParameterAttributes()
        paramAttributes.Add(New XAttribute("minValue", mMinValue))
        paramAttributes.Add(New XAttribute("maxValue", mMaxValue))
        paramAttributes.Add(New XAttribute("numOfPoints", mNumOfPoints))
        paramAttributes.Add(New XAttribute("isVisible", IsVisible))
    End Sub

    Public Overrides Sub writeInExcel(ByVal sheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer)
        ' Name, min, max and point count fill four adjacent cells of one row, starting at the
        ' given column.
        sheet.Cells(row, column).value = ParamName
        sheet.Cells(row, column + 1).value = mMinValue
        sheet.Cells(row, column + 2).value = mMaxValue
        sheet.Cells(row, column + 3).value = mNumOfPoints
    End Sub

    Public Overrides Function Clone(ByVal user As AbstractModel) As AbstractParameter
        ' MemberwiseClone shares fields. The copy gets its own user, keeps this object as its
        ' sample and loses the listener list, so its changes reach none of this object's
        ' listeners.
        Dim p As LinearRangeParameter = MemberwiseClone()
        p.mUser = user
        p.mCloneSample = Me
        p.mValueChangeListeners = Nothing
        Return p
    End Function
End Class

End Namespace
