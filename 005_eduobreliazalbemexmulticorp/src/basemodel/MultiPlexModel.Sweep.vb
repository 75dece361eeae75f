Imports System.Threading
Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace basemodel
    Partial Public MustInherit Class MultiPlexModel
        ''' <summary>
        ''' Groups of the range parameters that can be varied, one per group of the case.
        ''' </summary>
        Protected mDoubleParamGroupList As New List(Of ParamGroup)
        Protected mNamesOfParamToWrap As List(Of String)
        ''' <summary>
        ''' The point model of the combination being run.
        ''' </summary>
        Protected mCurSinglePModel As PointModel
        <NonSerialized()> Protected thdRunSimu As Thread

        Public Sub New(ByRef cc As AggregateModel, ByVal name As String)
            MyBase.New(cc, name)
        End Sub

        ''' <summary>
        ''' The run of a subclass: this class's simulate (output file and header), then one output line per
        ''' point model that rows() runs. The first failure stops the run.
        ''' </summary>
        Protected Sub runSweep(ByVal rows As Func(Of IEnumerable(Of String)))
            Try
                MyClass.simulate()
                getParameter(NameList.SIMU_COUNT_CURRENT).setValue(0, True, True)
                For Each row As String In rows()
                    outputWriter.WriteLine(row)
                Next
                outputWriter.Close()
                simulationFihished()
            Catch ex As Exception
                Trace.WriteLine("Failed while running simulation. " & ex.Message, TraceEventType.Error.ToString)
                stopSimulation()
            End Try
        End Sub

        ''' <summary>
        ''' Runs a point model on this thread with the case as it stands now and returns its last corrosion
        ''' rate; its output file is this run's, numbered.
        ''' </summary>
        Protected Function runPointModel() As Double
            Dim cc As AbstractCase = getCorrosionCase()
            Dim n As Integer = getParameter(NameList.SIMU_COUNT_CURRENT).getIntegerValue + 1
            cc.preCalculate()
            mCurSinglePModel = makeNewPointModel(cc)
            ' The point model reads the case, but this model stays the case's corrosion model.
            mCurSinglePModel.setCorrosionCase(cc)
            cc.setModel(getModelType(), Me)
            mCurSinglePModel.setOutputPath(cc.fileManager.currentOutputFilename & "." & n)
            If Not mCurSinglePModel.prepareSimulation() Then Throw New MulticorpException(Messages.ERR_FAILED_TO_COLLECT_DATA)
            mCurSinglePModel.simulateWithoutState()
            getParameter(NameList.SIMU_COUNT_CURRENT).setValue(n, True, True)
            notifySimuProgressListenerToUpdate(n, getParameter(NameList.SIMU_COUNT_TOTAL).getDoubleValue)
            Return mCurSinglePModel.getCorrosionRate()
        End Function

        ''' <summary>
        ''' One line of the output file, in the current culture as the result classes read it.
        ''' </summary>
        Protected Shared Function joinRow(ByVal ParamArray values() As Object) As String
            Return String.Join(Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator, values)
        End Function
    End Class
End Namespace
