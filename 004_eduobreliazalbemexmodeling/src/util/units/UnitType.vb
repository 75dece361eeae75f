Namespace Global.edu.obrelia.zalbemex.util.units
    ''' <summary>
    ''' A physical quantity. Types are public shared fields, found by name (GetField) from data files.
    ''' </summary>
    Public Class UnitType
        Private mName As String
        Private mFactorList As List(Of Unit)

        Public Shared NULLTYPE As New UnitType("None")
        Public Shared TEMPERATURE As New UnitType("Temperature")
        Public Shared PRESSURE As New UnitType("Pressure")
        Public Shared PERCENT As New UnitType("Percent")
        Public Shared LENGTH As New UnitType("Length")
        Public Shared VELOCITY As New UnitType("Velocity")
        Public Shared FLOW_RATE As New UnitType("FlowRate")
        Public Shared GAS_FLOW_RATE As New UnitType("GasFlowRate")
        Public Shared TIME As New UnitType("Time")
        Public Shared ANGLE As New UnitType("Angle")
        Public Shared CONCENTRATION As New UnitType("Concentration")
        Public Shared CORROSION_RATE As New UnitType("CorrosionRate")
        Public Shared CONDENSATION_RATE As New UnitType("CondensationRate")
        Public Shared FLUX As New UnitType("Flux")

        Private Sub New(ByVal name As String)
            mName = name
        End Sub

        Public Shared Function getAssemblyName() As String
            Return GetType(UnitType).AssemblyQualifiedName
        End Function

        Private Shared Iterator Function sharedFields(Of T)(ByVal owner As Type) As IEnumerable(Of T)
            For Each fi As Reflection.FieldInfo In owner.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static)
                If GetType(T).IsAssignableFrom(fi.FieldType) Then Yield CType(fi.GetValue(Nothing), T)
            Next
        End Function

        ''' <summary>
        ''' Puts every unit of Unit into the factor list of its type. Safe to call again.
        ''' </summary>
        Public Shared Sub setFactorList()
            For Each t As UnitType In sharedFields(Of UnitType)(GetType(UnitType))
                t.mFactorList = New List(Of Unit)
            Next
            For Each u As Unit In sharedFields(Of Unit)(GetType(Unit))
                u.getUnitType.mFactorList.Add(u)
            Next
        End Sub

        ''' <summary>
        ''' Moves the base unit (factor 1, no offset) of each type to the head of its factor list.
        ''' </summary>
        Public Shared Sub populateBases()
            For Each t As UnitType In sharedFields(Of UnitType)(GetType(UnitType))
                Dim b As Unit = t.mFactorList.Find(Function(u) u.toBase(1, False) = 1 AndAlso u.toBase(0, False) = 0)
                t.mFactorList.Remove(b)
                t.mFactorList.Insert(0, b)
            Next
        End Sub

        Public Function getBaseUnit() As Unit
            Return mFactorList(0)
        End Function

        Public Function getName() As String
            Return mName
        End Function

        ''' <summary>
        ''' Converts value in fromUnit into toUnit. Across pressure and percent, dependValue is the total
        ''' pressure in bar: mol% = p / P * 100 and p = mol% / 100 * P.
        ''' </summary>
        Public Function convertFrom(ByVal value As Double, ByVal fromUnit As Unit, ByVal toUnit As Unit, ByVal dependValue As Double) As Double
            Dim fromType As UnitType = fromUnit.getUnitType, toType As UnitType = toUnit.getUnitType
            If fromType Is toType Then Return toUnit.convertFrom(value, fromUnit)
            If fromType Is PRESSURE AndAlso toType Is PERCENT Then
                Return toUnit.convertFrom(Unit.BAR.convertFrom(value, fromUnit) / dependValue * 100, Unit.MOL_PERCENTAGE)
            ElseIf fromType Is PERCENT AndAlso toType Is PRESSURE Then
                Return toUnit.convertFrom(Unit.MOL_PERCENTAGE.convertFrom(value, fromUnit) / 100 * dependValue, Unit.BAR)
            End If
            Throw New ArgumentException("Cannot convert " & fromUnit.ToString & " to " & toUnit.ToString)
        End Function

        Public Function convertTo(ByVal value As Double, ByVal fromUnit As Unit, ByVal toUnit As Unit, ByVal dependValue As Double) As Double
            Return convertFrom(value, fromUnit, toUnit, dependValue)
        End Function
    End Class
End Namespace
