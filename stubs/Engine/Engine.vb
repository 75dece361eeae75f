' Stand-in for the native corrosion engine, the simulation library whose "*_F" entry points PointModel calls.
' It keeps the data its model uses; runSimulation_F steps simulated time (minutes) to the duration at the output
' interval, rates CO2 corrosion with the de Waard-Lotz-Dugstad (1995) correlation (reaction term with fugacity and
' pH correction, flow term with velocity and diameter), adds mass-transfer-limited H2S and HAc reduction
' (Berger-Hau), lets FeCO3 (de Waard-Milliams scale factor) and FeS films grow, and writes the output file that
' SinglePointModelResult reads. The getters answer from the running or last run.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.IO
Imports System.Threading

Public Class Engine
    ''' <summary>Run states; PointModel.SimuState lists them in the same order.</summary>
    Public Enum RunState
        Ready
        Running
        Paused
        Finished
        Destroyed
    End Enum

    ''' <summary>Wall-clock pause after each output step (ms), so a run can be watched, paused and stopped.</summary>
    Public Shared Property StepDelay As Integer = 20

    Private Const M_FE = 55.845, RHO_FE = 7870.0          ' kg/kmol, kg/m3
    Private Const N0_FECO3 = 3900.0 * 0.000001 / 115.85   ' kmol/m2 of FeCO3 in 1 um of film
    Private Const N0_FES = 4300.0 * 0.000001 / 87.91      ' kmol/m2 of FeS in 1 um of film
    Private Const NODES = 11
    ' mm/y of steel per kmol/(m2 s) of Fe
    Private Shared ReadOnly MMY As Double = M_FE / RHO_FE * 1000 * 31557600
    ' Diffusion coefficients at 25 C (m2/s) of the species the engine models.
    Private Shared ReadOnly DIFFUSIVITY As New Dictionary(Of String, Double) From {
        {"H+", 0.00000000931}, {"OH-", 0.00000000527}, {"CO2", 0.00000000196}, {"H2CO3", 0.000000002},
        {"HCO3-", 0.000000001105}, {"CO32-", 0.00000000092}, {"Fe2+", 0.00000000072}, {"HAc", 0.00000000129},
        {"Ac-", 0.00000000109}, {"H2S", 0.00000000161}, {"HS-", 0.00000000173}, {"S2-", 0.00000000173}}

    Private Shared ReadOnly mLock As New Object
    Private Shared mTraceLevel As Integer
    Private Shared mTempC, mPressure, mPh, mDiameter, mPCO2, mPH2S, mPHAc, mDensity, mKinVisc, mVelocity, mLayer As Double
    Private Shared mDuration, mInterval As Double
    Private Shared mGenOutput As Boolean = True
    Private Shared mOptions As String() = {}
    Private Shared mCaseDir As String = "", mFileName As String = ""
    Private Shared mState As RunState
    Private Shared mPause, mStop As Boolean
    Private Shared mTime, mRate, mSurfacePh, mPrecFeCO3, mPrecFeS As Double
    Private Shared mPorFeCO3 As Double = 1, mPorFeS As Double = 1

    Public Shared ReadOnly Property State As RunState
        Get
            SyncLock mLock
                Return mState
            End SyncLock
        End Get
    End Property

#Region "Setters"
    Public Shared Function getCorrSimMajorRelease_F() As Integer
        Return 1
    End Function

    Public Shared Function getCorrSimMinorRelease_F() As Integer
        Return 0
    End Function

    Public Shared Sub setTraceLevel_F(level As Integer)
        mTraceLevel = level
    End Sub

    ''' <summary>The stand-in traces to System.Diagnostics.Trace whatever unit is given.</summary>
    Public Shared Sub setTraceUnit_F(unit As Integer)
    End Sub

    ''' <summary>The stand-in writes one output format whatever mode is given.</summary>
    Public Shared Sub setOutputMode_F(mode As Integer)
    End Sub

    Public Shared Sub isGenOutputFile_F(flag As Integer)
        mGenOutput = flag <> 0
    End Sub

    ''' <summary>Clears the case, composition, flow and simulation data and the last run; output settings stay.</summary>
    Public Shared Sub initData_F()
        SyncLock mLock
            mTempC = 0 : mPressure = 0 : mPh = 7 : mDiameter = 0 : mPCO2 = 0 : mPH2S = 0 : mPHAc = 0
            mDensity = 0 : mKinVisc = 0 : mVelocity = 0 : mLayer = 0 : mDuration = 0 : mInterval = 0
            mTime = 0 : mRate = 0 : mSurfacePh = 7 : mPrecFeCO3 = 0 : mPrecFeS = 0 : mPorFeCO3 = 1 : mPorFeS = 1
            mPause = False : mStop = False : mState = RunState.Ready
        End SyncLock
    End Sub

    ''' <summary>Simulated minutes between two output records.</summary>
    Public Shared Sub setIntervalOfOutput_F(interval As Double)
        mInterval = interval
    End Sub

    ''' <summary>Temperature in C, total pressure in bar; the stand-in rates every corrosion and steel type alike.</summary>
    Public Shared Sub setCorrosionCaseData_F(corrosionType As Integer, temperature As Double, totalPressure As Double, pH As Double, steelType As Integer)
        mTempC = temperature : mPressure = totalPressure : mPh = pH
    End Sub

    ''' <summary>The native routine took the first element of each array; the stand-in works from pH and gas contents instead.</summary>
    Public Shared Sub setCompositionData_F(numSpecies As Integer, specIndex As Integer, concentration As Double, numReactions As Integer,
                                           charge As Integer, diffCoef As Double, stoich As Integer, rate As Double)
    End Sub

    ''' <summary>Diameter and water layer thickness in m, gas contents as partial pressures in bar, density kg/m3,
    ''' kinematic viscosity m2/s, water layer velocity m/s.</summary>
    Public Shared Sub setFlowModelData_F(diameter As Double, co2Content As Double, h2sContent As Double, hacContent As Double,
                                         waterDensity As Double, kinematicViscosity As Double, waterLayerVelocity As Double,
                                         waterLayerThickness As Double, flowType As Integer)
        mDiameter = diameter : mPCO2 = co2Content : mPH2S = h2sContent : mPHAc = hacContent : mDensity = waterDensity
        mKinVisc = kinematicViscosity : mVelocity = waterLayerVelocity : mLayer = waterLayerThickness
    End Sub

    ''' <summary>The species to write, as one list (separated by "," ";" "|" or tabs).</summary>
    Public Shared Sub setOutputOptions_F(count As Integer, options As String, length As Integer)
        mOptions = Array.ConvertAll(Left(options, length).Split({","c, ";"c, "|"c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries), Function(s) s.Trim())
    End Sub

    ''' <summary>"folder,case name"; the folder is joined to a relative output file name as it stands.</summary>
    Public Shared Sub setCaseDirAndName_F(dirAndName As String, length As Integer)
        Dim s = Left(dirAndName, length), i = s.LastIndexOf(","c)
        mCaseDir = If(i < 0, s, s.Substring(0, i))
    End Sub

    Public Shared Sub setOutputFileName_F(fileName As String, length As Integer)
        mFileName = Left(fileName, length)
    End Sub

    ''' <summary>Duration in minutes; every run starts afresh (callers pass restart False).</summary>
    Public Shared Sub setSimulationData_F(duration As Double, restart As Boolean)
        mDuration = duration
    End Sub
#End Region

#Region "Run control"
    Public Shared Sub pauseSimu_F()
        SyncLock mLock
            mPause = True
            If mState = RunState.Running Then mState = RunState.Paused
        End SyncLock
    End Sub

    Public Shared Sub continueSimu_F()
        SyncLock mLock
            mPause = False
            If mState = RunState.Paused Then mState = RunState.Running
            Monitor.PulseAll(mLock)
        End SyncLock
    End Sub

    Public Shared Sub stopSimu_F()
        SyncLock mLock
            mStop = True
            If mState <> RunState.Running AndAlso mState <> RunState.Paused Then mState = RunState.Destroyed
            Monitor.PulseAll(mLock)
        End SyncLock
    End Sub

    ''' <summary>Runs on the caller's thread until the duration is reached (Finished) or stopSimu_F (Destroyed).</summary>
    Public Shared Sub runSimulation_F()
        Dim tk = mTempC + 273.15, h = 10 ^ -mPh, u = Math.Abs(mVelocity)
        Dim dh = If(mLayer > 0 AndAlso 4 * mLayer < mDiameter, 4 * mLayer, mDiameter)   ' hydraulic diameter of a water layer
        ' de Waard-Lotz-Dugstad 1995, mm/y: 1/V = 1/Vr + 1/Vm; fugacity log a = P (0.0031 - 1.4/T)
        Dim fCO2 = mPCO2 * 10 ^ (mPressure * (0.0031 - 1.4 / tk)), vCO2 = 0.0, fScale = 1.0
        If fCO2 > 0 Then
            Dim pHco2 = 3.82 + 0.000384 * mTempC - 0.438 * Math.Log10(fCO2)
            Dim vr = 10 ^ (4.93 - 1119 / tk + 0.58 * Math.Log10(fCO2) - 0.34 * (mPh - pHco2))
            Dim vm = 2.45 * u ^ 0.8 / dh ^ 0.2 * fCO2
            If vm > 0 Then vCO2 = 1 / (1 / vr + 1 / vm)
            fScale = Math.Min(1, 10 ^ (2400 / tk - 0.6 * Math.Log10(fCO2) - 6.7))
        End If
        ' Equilibrium constants (mol/L, bar) at T by van 't Hoff from 25 C values.
        Dim kw = vh(0.00000000000001, -6710, tk), k1 = vh(0.000000445, -1100, tk), k2 = vh(0.0000000000469, -1790, tk)
        Dim ks1 = vh(0.0000001, -2650, tk), ks2 = 0.00000000000000001, ka = 0.0000175
        Dim cCO2 = vh(0.034, 2400, tk) * mPCO2, cH2S = vh(0.1, 2100, tk) * mPH2S, cHAc = vh(4046, 6255, tk) * mPHAc
        Dim vH2S = MMY * km("H2S", u, dh, tk) * cH2S, vHAc = MMY * km("HAc", u, dh, tk) * cHAc / 2
        Dim kH = km("H+", u, dh, tk), kC = km("CO2", u, dh, tk), kFe = km("Fe2+", u, dh, tk)
        Dim delta = If(kH > 0, dif("H+", tk) / kH, 0.0001)
        Dim names As New List(Of String)(Array.FindAll(mOptions, Function(n) DIFFUSIVITY.ContainsKey(n)))
        If names.Count = 0 Then names.Add("Fe2+")
        Dim interval = If(mInterval > 0, mInterval, Math.Max(mDuration / 100, 1))
        Dim nC = 0.0, nS = 0.0, tMin = 0.0, loopNo = 0
        SyncLock mLock
            mState = RunState.Running : mTime = 0 : mRate = (vCO2 + vH2S + vHAc) : mSurfacePh = mPh
            mPorFeCO3 = 1 : mPorFeS = 1 : mPrecFeCO3 = 0 : mPrecFeS = 0
        End SyncLock
        If mTraceLevel > 0 Then Trace.WriteLine(String.Format(CultureInfo.InvariantCulture, "Engine stand-in: T={0} C, P={1} bar, pH={2}, pCO2={3}, pH2S={4}, pHAc={5} bar, U={6} m/s, d={7} m, {8} min", mTempC, mPressure, mPh, mPCO2, mPH2S, mPHAc, u, dh, mDuration))
        Dim file = If(Path.IsPathRooted(mFileName), mFileName, mCaseDir & mFileName)
        Dim w As StreamWriter = Nothing
        Try
            If mGenOutput AndAlso mFileName <> "" Then w = New StreamWriter(file, False)
            If w IsNot Nothing Then
                w.WriteLine("#Species Names")
                w.WriteLine(String.Join(",", names))
                w.WriteLine("#Layers")
                w.WriteLine(row(Function(j) delta * j / (NODES - 1)))
            End If
            Do While tMin < mDuration
                SyncLock mLock
                    While mPause AndAlso Not mStop
                        mState = RunState.Paused
                        Monitor.Wait(mLock)
                    End While
                    If mStop Then
                        mState = RunState.Destroyed
                        Exit Do
                    End If
                    mState = RunState.Running
                End SyncLock
                Dim dt = Math.Min(interval, mDuration - tMin), j As Double, precC, precS As Double
                ' Films grow in steps of at most one minute; porosity = exp(-film / 1 um of film).
                Dim steps = CInt(Math.Ceiling(dt))
                For i = 1 To steps
                    Dim eps = Math.Exp(-nC / N0_FECO3 - nS / N0_FES)
                    j = (vCO2 + vH2S + vHAc) * eps / MMY
                    precC = j * (1 - fScale) : precS = vH2S * eps / MMY
                    nC += precC * dt * 60 / steps : nS += precS * dt * 60 / steps
                Next
                tMin += dt : loopNo += 1
                Dim porC = Math.Exp(-nC / N0_FECO3), porS = Math.Exp(-nS / N0_FES), rate = (vCO2 + vH2S + vHAc) * porC * porS
                j = rate / MMY
                Dim den = kH * h + kC * cCO2
                Dim hs = h / If(den > 0, 1 + 2 * j / den, 1)            ' alkalinity 2J against the H+ and CO2 supply
                Dim cFe = If(kFe > 0, j / kFe, 0)
                Dim film = nC * 115.85 / 3900 + nS * 87.91 / 4300      ' m
                SyncLock mLock
                    mTime = tMin : mRate = rate : mSurfacePh = -Math.Log10(hs)
                    mPorFeCO3 = porC : mPorFeS = porS : mPrecFeCO3 = precC : mPrecFeS = precS
                End SyncLock
                If w IsNot Nothing Then
                    Dim x = Function(n As Integer) delta * n / (NODES - 1)
                    Dim hAt = Function(n As Integer) hs + (h - hs) * n / (NODES - 1)
                    w.WriteLine("#Loop " & loopNo)
                    w.WriteLine(String.Join(",", Array.ConvertAll({tMin, rate, 1 - fScale, -Math.Log10(hs), dt}, Function(v) num(v))))
                    w.WriteLine(row(Function(n) If(x(n) < film, porC * porS, 1)))
                    w.WriteLine(row(Function(n) -Math.Log10(hAt(n))))
                    For Each s In names
                        Dim c = Function(n As Integer) conc(s, hAt(n), cFe * (1 - n / (NODES - 1)), kw, k1, k2, ks1, ks2, ka, cCO2, cH2S, cHAc)
                        w.WriteLine(row(c))
                        ' Diffusive flux towards the wall, D dc/dx with x from the wall, kmol/(m2 s)
                        w.WriteLine(row(Function(n) dif(s, tk) * (c(Math.Max(n, 1)) - c(Math.Max(n, 1) - 1)) / (delta / (NODES - 1))))
                    Next
                    w.Flush()
                End If
                If StepDelay > 0 Then Thread.Sleep(StepDelay)
            Loop
        Finally
            If w IsNot Nothing Then w.Close()
            SyncLock mLock
                If mState <> RunState.Destroyed Then mState = RunState.Finished
            End SyncLock
            If mTraceLevel > 0 Then Trace.WriteLine("Engine stand-in: run ended at " & tMin & " min, corrosion rate " & mRate & " mm/y")
        End Try
    End Sub
#End Region

#Region "Getters"
    ''' <summary>Simulated time in minutes.</summary>
    Public Shared Sub getSimulationTime_F(ByRef time As Double)
        SyncLock mLock
            time = mTime
        End SyncLock
    End Sub

    ''' <summary>Corrosion rate in mm/y.</summary>
    Public Shared Sub getCorrosionRate_F(ByRef rate As Double)
        SyncLock mLock
            rate = mRate
        End SyncLock
    End Sub

    Public Shared Sub getSurfacePh_F(ByRef pH As Double)
        SyncLock mLock
            pH = mSurfacePh
        End SyncLock
    End Sub

    Public Shared Sub getPorosityFeCO3_F(ByRef porosity As Double)
        SyncLock mLock
            porosity = mPorFeCO3
        End SyncLock
    End Sub

    Public Shared Sub getPorosityFeS_F(ByRef porosity As Double)
        SyncLock mLock
            porosity = mPorFeS
        End SyncLock
    End Sub

    ''' <summary>FeCO3 precipitation rate in kmol/(m2 s).</summary>
    Public Shared Sub getPrecipitationRateFeCO3_F(ByRef rate As Double)
        SyncLock mLock
            rate = mPrecFeCO3
        End SyncLock
    End Sub

    ''' <summary>FeS formation rate in kmol/(m2 s).</summary>
    Public Shared Sub getPrecipitationRateFeS_F(ByRef rate As Double)
        SyncLock mLock
            rate = mPrecFeS
        End SyncLock
    End Sub
#End Region

#Region "Helpers"
    Private Shared Function vh(k25 As Double, c As Double, T As Double) As Double
        Return k25 * Math.Exp(c * (1 / T - 1 / 298.15))
    End Function

    ''' <summary>Diffusion coefficient at T (Stokes-Einstein with the given water viscosity).</summary>
    Private Shared Function dif(name As String, T As Double) As Double
        Dim mu = mKinVisc * mDensity
        Return DIFFUSIVITY(name) * If(mu > 0, T / 298.15 * 0.00089 / mu, 1)
    End Function

    ''' <summary>Mass-transfer coefficient (m/s), Berger-Hau: Sh = 0.0165 Re^0.86 Sc^0.33.</summary>
    Private Shared Function km(name As String, u As Double, dh As Double, T As Double) As Double
        If u <= 0 OrElse dh <= 0 OrElse mKinVisc <= 0 Then Return 0
        Dim df = dif(name, T)
        Return 0.0165 * (u * dh / mKinVisc) ^ 0.86 * (mKinVisc / df) ^ 0.33 * df / dh
    End Function

    ''' <summary>Concentration (mol/L) of a species at hydrogen ion concentration h.</summary>
    Private Shared Function conc(name As String, h As Double, fe As Double, kw As Double, k1 As Double, k2 As Double,
                                 ks1 As Double, ks2 As Double, ka As Double, cCO2 As Double, cH2S As Double, cHAc As Double) As Double
        Select Case name
            Case "H+" : Return h
            Case "OH-" : Return kw / h
            Case "CO2" : Return cCO2
            Case "H2CO3" : Return 0.00258 * cCO2
            Case "HCO3-" : Return k1 * cCO2 / h
            Case "CO32-" : Return k1 * k2 * cCO2 / (h * h)
            Case "Fe2+" : Return fe
            Case "HAc" : Return cHAc
            Case "Ac-" : Return ka * cHAc / h
            Case "H2S" : Return cH2S
            Case "HS-" : Return ks1 * cH2S / h
            Case Else : Return ks1 * ks2 * cH2S / (h * h)
        End Select
    End Function

    Private Shared Function row(f As Func(Of Integer, Double)) As String
        Dim v(NODES - 1) As String
        For n = 0 To NODES - 1
            v(n) = num(f(n))
        Next
        Return String.Join(",", v)
    End Function

    Private Shared Function num(v As Double) As String
        Return v.ToString("G8", CultureInfo.InvariantCulture)
    End Function
#End Region
End Class
