' Holds the list of steady-state results from one model run and turns it into plot series and a
' worksheet block. A caller stores the list through setData. getDataset then reads each
' SteadyStateResult and pairs one curve value with its YValue for the chosen curve. writeInExcel
' lays all curves out side by side, and hasData reports whether the list has any entries. The
' three state getters map flags inherited from CorrosionResult onto COMPLETED or READY_TO_EXECUTE
' and do not look at the list.
Imports System.Drawing
Imports edu.obrelia.zalbemex.modeling.globalresources
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.util.plot
Imports Microsoft.Office.Interop

Namespace postprocessing
    ''' <summary>
    ''' Every consumer here reads the same ArrayList, so the order of entries set by the caller is
    ''' the order of points on each curve and of rows in the sheet.
    ''' </summary>
    Public Class SteadyStateModelResult

        Inherits CorrosionResult

        ''' <summary>
        ''' Entries are read as SteadyStateResult, so an entry of another type makes the For Each
        ''' loops below throw an InvalidCastException when they reach it.
        ''' </summary>
        Private data As ArrayList

        ''' <summary>
        ''' Starts with an empty list, so hasData is False and getDataset and writeInExcel return
        ''' early until setData supplies entries.
        ''' </summary>
        Sub New()
            mCorrosionResultName = NameList.MODEL_NAME_STEADYSTATE_MODEL_RESULT
            data = New ArrayList
        End Sub

        ''' <summary>
        ''' Keeps the caller's list itself rather than a copy, so later additions by the caller show
        ''' up in plots and exports. Passing Nothing is treated as an empty result by hasData,
        ''' getDataset and writeInExcel.
        ''' </summary>
        Public Sub setData(ByVal value As ArrayList)
            data = value
        End Sub


        ''' <summary>
        ''' Reads index 0 without checking the count, so the list must hold at least one entry; on
        ''' an empty ArrayList this raises ArgumentOutOfRangeException.
        ''' </summary>
        Public Function getFirstResult() As SteadyStateResult
            Return data.Item(0)
        End Function

        Public Overrides Sub doLoadData(ByVal newPath As String)
        End Sub

        ''' <summary>
        ''' Reads only the inherited mHasData flag rather than the list contents; any value other
        ''' than True gives READY_TO_EXECUTE.
        ''' </summary>
        Public Overrides Function getLoadState() As AbstractModel.ModelState
            If mHasData Then
                Return AbstractModel.ModelState.COMPLETED
            End If
            Return AbstractModel.ModelState.READY_TO_EXECUTE
        End Function

        ''' <summary>
        ''' Same mapping as getLoadState, driven by the inherited mIsDataSet flag.
        ''' </summary>
        Public Overrides Function getParameterSelectionState() As AbstractModel.ModelState
            If mIsDataSet Then
                Return AbstractModel.ModelState.COMPLETED
            End If
            Return AbstractModel.ModelState.READY_TO_EXECUTE
        End Function
        ''' <summary>
        ''' Same mapping again, driven by the inherited mIsDisplayed flag.
        ''' </summary>
        Public Overrides Function getDisplayState() As AbstractModel.ModelState
            If mIsDisplayed Then
                Return AbstractModel.ModelState.COMPLETED
            Else
                Return AbstractModel.ModelState.READY_TO_EXECUTE
            End If
        End Function


        ''' <summary>
        ''' Builds one plot series for the curve named by dataName, using each result's value for
        ''' that curve as x and its YValue as y, in list order. Returns Nothing when the list is
        ''' empty or Nothing, when the name matches no case, and for some curves when any point is
        ''' zero. For example, three results with IronDissolution 1, 2, 3 and YValue -0.5, -0.6,
        ''' -0.7 give the points (1, -0.5), (2, -0.6), (3, -0.7).
        ''' </summary>
        Public Function getDataset(ByVal dataName As String, ByVal indx As Integer, ByVal type As ANALYSIS_TYPE, Optional ByVal specName As String = Nothing) As Series
            If data Is Nothing OrElse data.Count = 0 Then
                Return Nothing
            Else
                Dim newdata As New ArrayList
                ' Each case fills newdata from scratch and returns at once, so one call builds at
                ' most one curve. The series title is the same NameList constant that selected the
                ' case.
                Select Case dataName


                    Case NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION
                        For Each result As SteadyStateResult In data
                            ' Zero values are kept here, unlike in the H+, H2S, O2 and HAc cases.
                            newdata.Add(New Point2D(result.IronDissolution, result.YValue))
                        Next
                        Dim iFeDissolutionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION)
                        iFeDissolutionSeries.LineColor = Color.LightSkyBlue
                        iFeDissolutionSeries.LineThickness = 1
                        Return iFeDissolutionSeries

                    Case NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION
                        For Each result As SteadyStateResult In data
                            ' A single zero anywhere in the list drops the whole H+ curve. The
                            ' method returns Nothing at once and discards points already
                            ' collected, so a caller gets no series rather than a partial one.
                            If result.HPlusReduction = 0 Then
                                Return Nothing
                            Else
                                newdata.Add(New Point2D(result.HPlusReduction, result.YValue))
                            End If
                        Next
                        Dim iH2PlusReductionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION)
                        iH2PlusReductionSeries.LineColor = Color.Red
                        iH2PlusReductionSeries.LineThickness = 1
                        Return iH2PlusReductionSeries


                    Case NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION
                        For Each result As SteadyStateResult In data
                            newdata.Add(New Point2D(result.H2OReduction, result.YValue))
                        Next
                        Dim iH2OReductionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION)
                        iH2OReductionSeries.LineColor = Color.Green
                        iH2OReductionSeries.LineThickness = 1
                        Return iH2OReductionSeries

                    Case NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION
                        For Each result As SteadyStateResult In data
                            newdata.Add(New Point2D(result.H2CO3Reduction, result.YValue))
                        Next
                        Dim iH2CO3ReductionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION)
                        iH2CO3ReductionSeries.LineColor = Color.LightPink
                        iH2CO3ReductionSeries.LineThickness = 1
                        Return iH2CO3ReductionSeries


                    Case NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION
                        For Each result As SteadyStateResult In data
                            ' Same all-or-nothing zero rule as the H+ curve, applied to H2S
                            ' values.
                            If result.H2SReduction = 0 Then
                                Return Nothing
                            Else
                                newdata.Add(New Point2D(result.H2SReduction, result.YValue))
                            End If
                        Next
                        Dim iH2SReductionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION)
                        iH2SReductionSeries.LineColor = Color.Lime
                        iH2SReductionSeries.LineThickness = 1
                        Return iH2SReductionSeries

                    Case NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION
                        For Each result As SteadyStateResult In data
                            ' O2 here, and HAc below, follow the same zero rule; the H2O and H2CO3
                            ' cases above keep zero points.
                            If result.O2Reduction = 0 Then
                                Return Nothing
                            Else
                                newdata.Add(New Point2D(result.O2Reduction, result.YValue))
                            End If
                        Next
                        Dim iO2ReductionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION)
                        iO2ReductionSeries.LineColor = Color.Chocolate
                        iO2ReductionSeries.LineThickness = 1
                        Return iO2ReductionSeries


                    Case NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION
                        For Each result As SteadyStateResult In data
                            If result.HAcReduction = 0 Then
                                Return Nothing
                            Else
                                newdata.Add(New Point2D(result.HAcReduction, result.YValue))
                            End If
                        Next
                        Dim iHACReductionSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION)
                        iHACReductionSeries.LineColor = Color.DarkSlateGray
                        iHACReductionSeries.LineThickness = 1
                        Return iHACReductionSeries


                    ' The two net curves are drawn with thickness 3 and the sweep curve with 5,
                    ' against 1 for each single reaction, so the combined curves draw wider than
                    ' their components.
                    Case NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE
                        For Each result As SteadyStateResult In data
                            newdata.Add(New Point2D(result.NetAnodicCurve, result.YValue))
                        Next
                        Dim iNetAnodicSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE)
                        iNetAnodicSeries.LineColor = Color.Blue
                        iNetAnodicSeries.LineThickness = 3
                        Return iNetAnodicSeries

                    Case NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE
                        For Each result As SteadyStateResult In data
                            newdata.Add(New Point2D(result.NetCathodicCurve, result.YValue))
                        Next
                        Dim iNetCathodicSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE)
                        iNetCathodicSeries.LineColor = Color.MediumPurple
                        iNetCathodicSeries.LineThickness = 3
                        Return iNetCathodicSeries

                    Case NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE
                        For Each result As SteadyStateResult In data
                            newdata.Add(New Point2D(result.SweepCurve, result.YValue))
                        Next
                        Dim iSweepSeries As New Series(newdata, NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE)
                        iSweepSeries.LineColor = Color.Black
                        iSweepSeries.LineThickness = 5
                        Return iSweepSeries

                    ' Unrecognised names give Nothing, the same value as an empty list or a
                    ' zero-valued curve, so callers cannot tell these cases apart from the return
                    ' value.
                    Case Else
                        Return Nothing
                End Select
            End If
        End Function

        ''' <summary>
        ''' Writes every curve as a block of three columns starting at (row, column). The curve name
        ''' goes in row and the unit labels in row + 1. From row + 2 there is one data row per
        ''' result, with YValue under the E/V label, the curve value under the current label, and
        ''' the third column left blank. With row = 1, column = 1 and three results, names land in
        ''' row 1 at columns 1, 4, ..., 28, units in row 2, and data in rows 3 to 5 up to column 29.
        ''' Both branches return the starting row and column unchanged.
        ''' </summary>
        Public Overrides Function writeInExcel(ByVal sheet As Excel.Worksheet, ByVal row As Integer, ByVal column As Integer) As Integer()

            'write the header
            Dim headerRow As Integer = row
            Dim headerColumn As Integer = column

            ' An empty or missing list writes nothing at all, not even the headers.
            If data Is Nothing OrElse data.Count = 0 Then
                Return New Integer() {headerRow, headerColumn}
            Else
                'write the headers of each curve
                sheet.Cells(headerRow, headerColumn).Value = NameList.STEADYSTATE_OPTION_NODE_IRON_DISSOLUTION
                sheet.Cells(headerRow + 1, headerColumn).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 1).Value = "i/(A/m^2)"

                ' The block order in the sheet differs from the case order in getDataset: H2S
                ' comes before H2CO3, and HAc before O2. The data loop below must keep the same
                ' column offsets as these headers.
                sheet.Cells(headerRow, headerColumn + 3).Value = NameList.STEADYSTATE_OPTION_NODE_HPLUS_REDUCTION
                sheet.Cells(headerRow + 1, headerColumn + 3).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 4).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 6).Value = NameList.STEADYSTATE_OPTION_NODE_H2O_REDUCTION
                sheet.Cells(headerRow + 1, headerColumn + 6).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 7).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 9).Value = NameList.STEADYSTATE_OPTION_NODE_H2S_REDUCTION
                sheet.Cells(headerRow + 1, headerColumn + 9).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 10).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 12).Value = NameList.STEADYSTATE_OPTION_NODE_H2CO3_REDUCTION
                sheet.Cells(headerRow + 1, headerColumn + 12).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 13).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 15).Value = NameList.STEADYSTATE_OPTION_NODE_HAC_REDUCTION
                sheet.Cells(headerRow + 1, headerColumn + 15).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 16).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 18).Value = NameList.STEADYSTATE_OPTION_NODE_O2_REDUCTION
                sheet.Cells(headerRow + 1, headerColumn + 18).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 19).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 21).Value = NameList.STEADYSTATE_OPTION_NODE_NET_ANODIC_CURVE
                sheet.Cells(headerRow + 1, headerColumn + 21).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 22).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 24).Value = NameList.STEADYSTATE_OPTION_NODE_NET_CATHODIC_CURVE
                sheet.Cells(headerRow + 1, headerColumn + 24).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 25).Value = "i/(A/m^2)"

                sheet.Cells(headerRow, headerColumn + 27).Value = NameList.STEADYSTATE_OPTION_NODE_SWEEP_CURVE
                sheet.Cells(headerRow + 1, headerColumn + 27).Value = "E/V"
                sheet.Cells(headerRow + 1, headerColumn + 28).Value = "i/(A/m^2)"

                'write the data
                Dim iIndex As Integer = 0
                Dim total As Integer = 0
                For Each result As SteadyStateResult In data
                    ' iIndex counts results from 0, so the first result lands two rows below
                    ' headerRow, under the name and unit rows. YValue is repeated in every block
                    ' so each pair of columns stands alone.
                    sheet.Cells(headerRow + iIndex + 2, headerColumn).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 1).Value = result.IronDissolution

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 3).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 4).Value = result.HPlusReduction

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 6).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 7).Value = result.H2OReduction

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 9).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 10).Value = result.H2SReduction

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 12).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 13).Value = result.H2CO3Reduction

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 15).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 16).Value = result.HAcReduction

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 18).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 19).Value = result.O2Reduction

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 21).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 22).Value = result.NetAnodicCurve

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 24).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 25).Value = result.NetCathodicCurve

                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 27).Value = result.YValue
                    sheet.Cells(headerRow + iIndex + 2, headerColumn + 28).Value = result.SweepCurve

                    iIndex += 1
                Next

                Return New Integer() {headerRow, headerColumn}
            End If
        End Function

        ''' <summary>
        ''' Derived from the list itself, so it is True exactly when the stored list holds at least
        ''' one entry, including entries the caller added after setData. The inherited mHasData flag
        ''' is not consulted.
        ''' </summary>
        Public Overrides Function hasData() As Boolean
            Return data IsNot Nothing AndAlso data.Count > 0
        End Function
    End Class
End Namespace
