' Builds one point of a parameter sweep as two parallel lists, holding one value per swept
' parameter, and pushes those values into a case. Each addValue call returns a fresh combination
' one entry longer and leaves the receiver unchanged, so callers can branch several points from a
' shared prefix. updatePointModel walks both lists in step. It writes each value into the case
' parameter of the same name and records the value on the sweep parameter.
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.param
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel
    ''' <summary>
    ''' Defifnes a combination of reactant concentrations
    ''' </summary>

    Public Class ACombination
        ' total pressure combination
        ' Variables set to public for the convenience of data transaction
        Public totalPressure As Double


        ' combination of variables 
        Private combination As List(Of Double)
        ''' <summary>
        ''' Parallel to combination: entry i is the sweep parameter that produced value i.
        ''' </summary>
        Private baseParams As List(Of LinearRangeParameter)

        ''' <summary>
        ''' Leaves both lists Nothing, so getLength and updatePointModel need at least one addValue
        ''' first.
        ''' </summary>
        Public Sub New(ByVal totalPressure As Double)
            Me.totalPressure = totalPressure
        End Sub


        Public Sub setTotalPressure(ByVal totalPressure As Double)
            Me.totalPressure = totalPressure
        End Sub

        Public Function addValue(ByVal baseParam As LinearRangeParameter, ByVal value As Double) As ACombination
            ' Clone might not be suitable for some objects, so a new combination is built instead

            Dim cloneCombination As New ACombination(totalPressure)

            ' Copying into new lists keeps the receiver's entries untouched when the copy is
            ' extended.
            If Me.combination IsNot Nothing Then
                cloneCombination.combination = New List(Of Double)(Me.combination)
            Else
                cloneCombination.combination = New List(Of Double)
            End If

            If baseParams IsNot Nothing Then
                cloneCombination.baseParams = New List(Of LinearRangeParameter)(Me.baseParams)
            Else
                cloneCombination.baseParams = New List(Of LinearRangeParameter)
            End If

            cloneCombination.combination.Add(value)

            cloneCombination.baseParams.Add(baseParam)

            Return cloneCombination
        End Function


        Public Function updatePointModel(ByVal cc As AbstractCase) As AbstractCase
            For i As Integer = 0 To combination.Count - 1
                Dim cParam As Parameter = cc.getParameter(baseParams(i).BaseParam.ParamName)
                If cParam IsNot Nothing Then
                    If cParam.getCurrentUnit().getUnitType().getName() = UnitType.PERCENT.getName Then
                        ' Percent values become a partial pressure. A view value of 2 mol% with
                        ' totalPressure 10 gives 2 * 10 / 100 = 0.2, and that result also
                        ' overwrites the stored entry.
                        Dim ppm As Double = baseParams(i).BaseParam.getViewValue(combination.Item(i), Unit.MOL_PERCENTAGE, False)
                        combination(i) = ppm * Me.totalPressure / 100.0
                        cParam.setValue(combination(i))
                    ElseIf cParam.ParamName = NameList.PH Then
                        ' The first three case path types at current version are for any pH.
                        Dim phtype As OptionParameter = cc.getParameter(NameList.PH_TYPE)
                        phtype.setOption(0)
                        cParam.setValue(combination(i))
                    Else
                        cParam.setValue(combination(i))
                    End If
                End If

                ' Runs even when the case has no parameter of that name, so the sweep parameter
                ' always tracks the stored value, converted or not.
                baseParams(i).setCurrent(combination(i))
            Next

            Return cc
        End Function

        Public Function getLength() As Integer
            Return combination.Count
        End Function

        Public Function getCombination() As List(Of Double)
            Return Me.combination
        End Function
    End Class
End Namespace
