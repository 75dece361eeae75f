Imports edu.obrelia.zalbemex.modeling.basemodel
Imports edu.obrelia.zalbemex.util.units
Imports edu.obrelia.zalbemex.modeling.tracer
Imports edu.obrelia.zalbemex.modeling.globalresources

Namespace controller
''' <summary>
''' Class : SimulationController
''' Purpose : create the model, setup system of units, and link with data dictionary
'''                  dynamically assign the dimension and unit of variables when changed
'''                  interact the user
''' </summary>
''' 
<Serializable()>
Public Class SimulationController
    Private corrosionCase As AggregateModel
    Private waterChemistry As AbstractModel
    Private batchModel As AbstractModel
    Private modelList As LinkedList(Of AbstractModel)

    ''' <summary>
    ''' The unit system is set up before setupModels runs, so the factor lists are ready for
    ''' anything that reads units.
    ''' </summary>
    Public Sub New()
        setupUnitSystem()
        setupModels()
    End Sub

    ''' <summary>
    ''' set up unit of measurement system
    ''' </summary>
    Public Sub setupUnitSystem()
        ' initialize the factors for unit and basic factor list
        Call UnitType.setFactorList()
        ' init the basic units in basic factor lists
        Call UnitType.populateBases()
    End Sub

    Private Sub setupModels()
        System.Diagnostics.Trace.WriteLine("Setting Up Simulation")

        ' This sets the shared flag, so it changes the debug level for every component that reads
        ' Flags.DEBUG_LEVEL.
        Flags.DEBUG_LEVEL = 2

        System.Diagnostics.Trace.WriteLine("Setting Up is finished")
    End Sub

    Public Sub runSimulation(ByVal modelOfRun As String)
    End Sub

    ''' <summary>
    ''' Callers must handle Nothing, since modelList is not assigned anywhere in this class.
    ''' </summary>
    Public Function getAllModels() As LinkedList(Of AbstractModel)
        Return modelList
    End Function
End Class
End Namespace
