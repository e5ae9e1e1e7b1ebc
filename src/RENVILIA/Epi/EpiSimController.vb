Imports System.IO
Namespace RENVILIA.Epi
Partial Friend Class EpiSimController
    Inherits BTProgressMonitor

    'Evolution Multipliers
    '-------------------------------------------
    'Array to hold the state arrays from each
    'simulation.
    '(1,i) is S
    '(2,i) is E
    '(3,i) is I
    Private SimsS() As System.Array
    ''' <summary>
    ''' Each element holds one run's full series. Only RunValvatec1 fills these.
    ''' </summary>
    Private SimsE() As System.Array
    Private SimsI() As System.Array
    Private SimsN() As System.Array
    Private SimsP() As System.Array

    'Results Arrays
    '-------------------------------------------
    'Array to hold the first fade out time in each sim
    Private FadeOutTime() As Double
    Private FadeOutProp() As Double
    Private ExtinctionProp() As Double
    'Array to hold the time to Extinction in each sim
    Private ExtinctionTime() As Double
    'Array to hold the number of transmissions in each sim
    Private TransCnt() As Integer
    'Array to hold number of births in each sim
    Private BirthCnt() As Integer
    'Array to hold number of deaths in each
    Private DeathCnt() As Integer
    'Array to hold the simulation times
    Private SimTime() As Double = Nothing
    'Array to store the number of external infection events
    '(Prob baseline infection rate)
    Private ExtInf() As Integer

    
    ''' <summary>
    ''' Number of simulation runs. Result arrays are sized Iters - 1. With 0 they are empty, the
    ''' loop never runs, and the progress division is never reached.
    ''' </summary>
    Friend Property Iterations() As Integer
        Get
            Iterations = Iters
        End Get
        Set(ByVal Value As Integer)
            Iters = Value
        End Set
    End Property

    ''' <summary>
    ''' Used as a path prefix. Summary files go inside it, while raw files go to a folder named by
    ''' appending "_raw" to it.
    ''' </summary>
    Friend WriteOnly Property OutputFolder() As String
        Set(ByVal Value As String)
            sOutFolder = Value
        End Set
    End Property
    ''' <summary>
    ''' Inserted just before ".csv" in every file name, so runs with different suffixes do not
    ''' overwrite each other.
    ''' </summary>
    Friend WriteOnly Property OutFileSuffix() As String
        Set(ByVal Value As String)
            sSuffix = Value
        End Set
    End Property


    Private Iters As Integer
    Private EStages As Integer = 1
    Private IStages As Integer = 1
    Private sOutFolder As String = ""
    Private bErrorCondition As Boolean = False
    Private sSuffix As String = ""

    ''' <summary>
    ''' Peak infectious count per run, with TimeToMaxI holding when it was first reached, as
    ''' reported by the simulation.
    ''' </summary>
    Private MaxI() As Integer
    Private TimeToMaxI() As Double
    Private StatsS(,) As Double
    Private StatsE(,) As Double
    Private StatsI(,) As Double
    Private StatsN(,) As Double
    ''' <summary>
    ''' Set by each Run method to show which series the current model produced.
    ''' </summary>
    Private bS As Boolean
    Private bE As Boolean
    Private bI As Boolean
    Private bN As Boolean


    ''' <summary>
    ''' Defaults to 1. It is passed to each simulation through SetNStages before Calculate runs.
    ''' </summary>
    Friend WriteOnly Property NStagesExposure() As Integer
        Set(ByVal Value As Integer)
            EStages = Value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to 1 and is passed alongside NStagesExposure on every run.
    ''' </summary>
    Friend WriteOnly Property NStagesInfectious() As Integer
        Set(ByVal Value As Integer)
            IStages = Value
        End Set
    End Property

#Region "Valvatec 1.2,1.3,2.2,2.3"
    ''' <summary>
    ''' Runs Iters stochastic simulations of model 1.2 and keeps only the per-run summary values.
    ''' Output is written by WriteOutputC. Returns the run count, or 0 if cancelled.
    ''' </summary>
    Friend Function RunValvatec1_2(ByVal Birth As Double, ByVal Death As Double, _
                                     ByVal Expos As Double, ByVal Infec As Double, _
                                     ByVal Beta As Double, _
                                     ByVal nS As Integer, ByVal nE As Integer, _
                                     ByVal nI As Integer, ByVal nV As Integer, _
                                     ByVal ExternalInfection As Double) As Integer
        '** Run the Valvatec Model 1.2
        Dim Evnts As Long
        ' Evnts is a Long because it sums event counts over every run and can exceed the Integer
        ' range.
        Dim I As Integer, M As Integer

        'For each, set the variables
        '-------------------------------------------
        ReDim FadeOutTime(Iters - 1)						'Size the failure time array
        ReDim ExtinctionTime(Iters - 1)						'Size the extinction time array
        ReDim ExtInf(Iters - 1)

        ReDim TransCnt(Iters - 1)							  'Transmission count
        ReDim MaxI(Iters - 1)
        ReDim TimeToMaxI(Iters - 1)

        bS = False								'Flags for requesting and saving results
        bE = False
        bI = False
        bN = False
        Try
            Dim MySim As EpiStochSimValvatec1_2
            '-------------------------------------------
            StatusMessage = "Simulating..."            'Message
            '''' Start simulation loops
            '-------------------------------------------
            For I = 0 To Iters - 1
                ' Percent of runs started, counting this one. With Iters = 3 the first run reports
                ' CInt(100 / 3) = 33 and the last reports 100.
                InformProgress(CInt(((I + 1) * 100) / Iters))
                ' A new simulation object for every run, so no population, rate or result state
                ' carries over between runs.
                MySim = New EpiStochSimValvatec1_2   'Create new simulation object
                'set initial conditions, and rates
                '-------------------------------------------
                MySim.InitializePopulation(nS, nE, nI, nV)
                MySim.InitializeRates(Birth, Death, Expos, Infec, Beta, ExternalInfection)
                'set the number of stages
                '-------------------------------------------
                MySim.SetNStages(EStages, IStages)
                'Execute
                '-------------------------------------------
                Evnts += MySim.Calculate()  'Execute the simulation
                'Get the number of events
                'Extract the desired results
                '-------------------------------------------
                FadeOutTime(I) = MySim.SimulationTimeToFirstFadeout
                ExtinctionTime(I) = MySim.SimulationTimeToExtinction
                ExtInf(I) = MySim.SimulationExternalInfectionCount
                TransCnt(I) = MySim.SimulationTransmissionCount
                MaxI(I) = MySim.SimulationMaximumInfectious
                TimeToMaxI(I) = MySim.SimulationTimeToMaxInfectious
                ' Copies this run's messages into the controller log. Any message of type mtError
                ' marks the whole batch as failed.
                For M = 0 To MySim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(MySim.MsgLog.MessageText(M), MySim.MsgLog.MessageType(M))
                    If MySim.MsgLog.MessageType(M) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                ' An error message from any run stops further runs. The output below is still
                ' written, and entries for runs after the failing one stay at zero.
                If bErrorCondition Then Exit For
                ' Lets the form handle pending events, including a cancel request, before the
                ' cancel flag is checked.
                System.Windows.Forms.Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then
                    ' On cancel no output is written and the method returns 0. The Finally block
                    ' still resets the progress bar.
                    Return 0
                End If
                MySim = Nothing
            Next I
            'Write output and calculate statistics
            WriteOutputC()
            ' The total is over every run in the batch, not one simulation.
            MsgLog.AddMessage(Evnts & " events simulated", SEMessageType.mtMessage)
            MySim = Nothing
            Return I
        Catch ex As Exception
            ' Rethrows with the original stack trace. Cleanup is left to the Finally block.
            Throw
        Finally
            ' Runs on success, cancel and exception alike, so the progress bar always ends at 0.
            InformProgress(0)
        End Try
    End Function

#End Region
#Region "Valvatec 1.B"
    ''' <summary>
    ''' Like RunValvatec1, but each run's S, E, I, N and persistence series are written straight
    ''' to the raw CSV files. Nothing is kept in memory across runs.
    ''' </summary>
    Friend Function RunValvatec1B(ByVal dDur As Double, ByVal dStep As Double, _
                                    ByVal Birth As Double, ByVal Death As Double, _
                                     ByVal Expos As Double, ByVal Infec As Double, _
                                     ByVal Beta As Double, _
                                     ByVal nS As Integer, ByVal nE As Integer, _
                                     ByVal nI As Integer, _
                                     ByVal ExternalInfection As Double, Optional ByVal sdebug As String = "") As Integer
        ' Long, since the event total covers all runs.
        Dim Evnts As Long
        Dim I As Integer, M As Integer
        Dim vSim() As Integer
        Dim p() As Byte
        Dim sOut As String = ""
        Dim MySim As EpiStochSimValvatec1


        '''' For each, set the variables
        ReDim FadeOutTime(Iters - 1)							'Size the failure time array
        ReDim ExtinctionTime(Iters - 1)						'Size the extinction time array
        ReDim ExtInf(Iters - 1)

        ReDim TransCnt(Iters - 1)							  'Transmission count
        ReDim MaxI(Iters - 1)
        ReDim TimeToMaxI(Iters - 1)

        'Open the raw data files
        '-------------------------------------------
        Dim FS3 As New FileStream(sOutFolder & "_raw\rawsuscb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3 As StreamWriter = New StreamWriter(FS3)
        Dim FS3a As New FileStream(sOutFolder & "_raw\rawexpb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3a As StreamWriter = New StreamWriter(FS3a)
        Dim FS3b As New FileStream(sOutFolder & "_raw\rawinfb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3b As StreamWriter = New StreamWriter(FS3b)
        Dim FS3c As New FileStream(sOutFolder & "_raw\rawnb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3c As StreamWriter = New StreamWriter(FS3c)
        Dim FS3d As New FileStream(sOutFolder & "_raw\rawpersb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3d As StreamWriter = New StreamWriter(FS3d)

        ' All four series are written for this model, so every result flag is set.
        bS = True
        bE = True
        bI = True
        bN = True


        Try
            StatusMessage = "Simulating..."
            '''' Start simulation loops
            For I = 0 To Iters - 1

                InformProgress(CInt(((I + 1) * 100) / Iters))

                ' Duration and step are fixed per call, so all runs share the same time grid.
                MySim = New EpiStochSimValvatec1(dDur, dStep)
                ' Debug output is only set up when a debug string is given.
                If sdebug <> "" Then
                    MySim.InitializeDebug(sdebug)
                End If
                MySim.InitializePopulation(nS, nE, nI)
                MySim.InitializeRates(Birth, Death, Expos, Infec, Beta, ExternalInfection)
                'set the number of stages
                MySim.SetNStages(EStages, IStages)
                ' Accumulates event counts from every run for the final log message.
                Evnts = Evnts + MySim.Calculate2()
                ' The header comes from the first run's time points alone. Every run here uses the
                ' same dDur and dStep. A series of 0, 0.5 and 1 gives the header
                ' "T0,T0.5,T1", one name per value of a row.
                If I = 0 Then
                    SimTime = MySim.SimulationTimeSeriesT
                    sOut = "T" & SimTime(0)
                    For M = 1 To SimTime.GetUpperBound(0)
                        sOut = sOut & ",T" & SimTime(M)
                    Next
                    'Write the header for the raw files and for the
                    'set of sim results
                    SW3.WriteLine(sOut)
                    SW3a.WriteLine(sOut)
                    SW3b.WriteLine(sOut)
                    SW3c.WriteLine(sOut)
                    SW3d.WriteLine(sOut)

                End If

                'Extract the desired results
                '-------------------------------------------
                FadeOutTime(I) = MySim.SimulationTimeToFirstFadeout
                ExtinctionTime(I) = MySim.SimulationTimeToExtinction
                ExtInf(I) = MySim.SimulationExternalInfectionCount
                TransCnt(I) = MySim.SimulationTransmissionCount
                MaxI(I) = MySim.SimulationMaximumInfectious
                TimeToMaxI(I) = MySim.SimulationTimeToMaxInfectious
                vSim = MySim.SimulationTimeSeriesS
                ' The first value is written without a separator and the rest are prefixed with a
                ' comma, so a row has no leading or trailing comma. At least one element is
                ' required.
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3.WriteLine(sOut)

                vSim = MySim.SimulationTimeSeriesE
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3a.WriteLine(sOut)

                vSim = MySim.SimulationTimeSeriesI
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3b.WriteLine(sOut)

                vSim = MySim.SimulationTimeSeriesN
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3c.WriteLine(sOut)

                ' Persistence comes back as a Byte array but is written the same way as the
                ' integer series.
                p = MySim.SimulationTimeSeriesPersistence
                sOut = CStr(p(0))
                For M = 1 To p.GetUpperBound(0)
                    sOut = sOut & "," & p(M)
                Next
                SW3d.WriteLine(sOut)


                'Log Messages
                '-------------------------------------------
                For M = 0 To MySim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(MySim.MsgLog.MessageText(M), MySim.MsgLog.MessageType(M))
                    If MySim.MsgLog.MessageType(M) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                If bErrorCondition Then Exit For
                System.Windows.Forms.Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then
                    SW3.Close()
                    SW3a.Close()
                    SW3b.Close()
                    SW3c.Close()
                    SW3d.Close()
                    Return 0
                End If
                ' Drops the reference before the next run creates its replacement.
                MySim = Nothing
            Next I
            'Close the raw data files
            '-------------------------------------------
            SW3.Close()
            SW3 = Nothing
            FS3.Close()
            FS3 = Nothing

            SW3a.Close()
            SW3a = Nothing
            FS3a.Close()
            FS3a = Nothing

            SW3b.Close()
            SW3b = Nothing
            FS3b.Close()
            FS3b = Nothing

            SW3c.Close()
            SW3c = Nothing
            FS3c.Close()
            FS3c = Nothing

            SW3d.Close()
            SW3d = Nothing
            FS3d.Close()
            FS3d = Nothing

            '''' Calculate the statistics
            CalculateStatisticsB()

            '''' Write the summary output to the stats file from the sum results
            WriteOutputB()
            'Done
            MsgLog.AddMessage(Evnts & " events simulated", SEMessageType.mtMessage)
            MySim = Nothing
            Return I
        Catch ex As Exception
            Throw
        Finally
            InformProgress(0)
            ' A failed run leaves the raw files open as well; close them so their rows are kept
            ' and a later run can write them again.
            If Not SW3 Is Nothing Then SW3.Close()
            If Not SW3a Is Nothing Then SW3a.Close()
            If Not SW3b Is Nothing Then SW3b.Close()
            If Not SW3c Is Nothing Then SW3c.Close()
            If Not SW3d Is Nothing Then SW3d.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs model 1 and keeps every run's full time series in the Sims arrays. CalculateStatistics
    ''' then runs over all of them after the loop.
    ''' </summary>
    Friend Function RunValvatec1(ByVal dDur As Double, ByVal dStep As Double, _
                                    ByVal Birth As Double, ByVal Death As Double, _
                                     ByVal Expos As Double, ByVal Infec As Double, _
                                     ByVal Beta As Double, _
                                     ByVal nS As Integer, ByVal nE As Integer, _
                                     ByVal nI As Integer, _
                                     ByVal ExternalInfection As Double, Optional ByVal sdebug As String = "") As Integer
        '** Run the Valvatec Model 1
        Dim Evnts As Long
        Dim I As Integer, M As Integer

        '''' For each, set the variables
        ReDim SimsS(Iters - 1)							'Size the simulation time series array
        ReDim SimsE(Iters - 1)							'Size the simulation time series array
        ReDim SimsI(Iters - 1)							'Size the simulation time series array
        ReDim SimsN(Iters - 1)
        ReDim SimsP(Iters - 1)

        ReDim FadeOutTime(Iters - 1)							'Size the failure time array
        ReDim ExtinctionTime(Iters - 1)						'Size the extinction time array
        ReDim ExtInf(Iters - 1)

        ReDim TransCnt(Iters - 1)							  'Transmission count
        ReDim MaxI(Iters - 1)
        ReDim TimeToMaxI(Iters - 1)

        bS = True								'Flags for requesting and saving results
        bE = True
        bI = True
        bN = True
        Try
            Dim MySim As EpiStochSimValvatec1
            '-------------------------------------------
            StatusMessage = "Simulating..."            'Message
            '''' Start simulation loops
            '-------------------------------------------
            For I = 0 To Iters - 1
                InformProgress(CInt(((I + 1) * 100) / Iters))
                MySim = New EpiStochSimValvatec1(dDur, dStep)
                If sdebug <> "" Then
                    MySim.InitializeDebug(sdebug)
                End If
                'set initial conditions, and rates
                '-------------------------------------------
                MySim.InitializePopulation(nS, nE, nI)
                MySim.InitializeRates(Birth, Death, Expos, Infec, Beta, ExternalInfection)
                'set the number of stages
                '-------------------------------------------
                MySim.SetNStages(EStages, IStages)
                'Execute
                '-------------------------------------------
                Evnts += MySim.Calculate2()  'Execute the simulation
                ' Only the first run's time points are kept. Every run shares the same duration
                ' and step.
                If I = 0 Then
                    SimTime = MySim.SimulationTimeSeriesT
                End If
                'Extract the desired results
                '-------------------------------------------
                SimsS(I) = MySim.SimulationTimeSeriesS
                SimsE(I) = MySim.SimulationTimeSeriesE
                SimsI(I) = MySim.SimulationTimeSeriesI
                SimsN(I) = MySim.SimulationTimeSeriesN
                SimsP(I) = MySim.SimulationTimeSeriesPersistence

                FadeOutTime(I) = MySim.SimulationTimeToFirstFadeout
                ExtinctionTime(I) = MySim.SimulationTimeToExtinction
                ExtInf(I) = MySim.SimulationExternalInfectionCount
                TransCnt(I) = MySim.SimulationTransmissionCount
                MaxI(I) = MySim.SimulationMaximumInfectious
                TimeToMaxI(I) = MySim.SimulationTimeToMaxInfectious
                For M = 0 To MySim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(MySim.MsgLog.MessageText(M), MySim.MsgLog.MessageType(M))
                    If MySim.MsgLog.MessageType(M) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                If bErrorCondition Then Exit For
                System.Windows.Forms.Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then
                    Return 0
                End If
                MySim = Nothing
            Next I
            'Write output and calculate statistics
            CalculateStatistics()
            WriteOutput()
            MsgLog.AddMessage(Evnts & " events simulated", SEMessageType.mtMessage)
            MySim = Nothing
            Return I
        Catch ex As Exception
            Throw
        Finally
            InformProgress(0)
        End Try
    End Function
    ''' <summary>
    ''' Runs model 2.2, which splits exposed individuals into normal and slow incubators. It also
    ''' writes the per-run incubator counts to a CSV file.
    ''' </summary>
    Friend Function RunValvatec2_2(ByVal Birth As Double, ByVal Death As Double, _
                                     ByVal Expos As Double, ByVal ExposSlow As Double, _
                                     ByVal ProportionSlow As Double, _
                                     ByVal Infec As Double, _
                                     ByVal Beta As Double, _
                                     ByVal nS As Integer, ByVal nE As Integer, _
                                     ByVal nI As Integer, _
                                     ByVal ExternalInfection As Double) As Integer
        '** Run the Valvatec Model 2.2
        Dim Evnts As Long
        Dim I As Integer, M As Integer
        Dim N As Integer
        ' These are local to this call and are indexed by run, like the result arrays.
        Dim NNormal(Iters - 1) As Integer
        Dim NSlow(Iters - 1) As Integer

        '''' For each, set the variables
        ReDim FadeOutTime(Iters - 1)							'Size the failure time array
        ReDim ExtinctionTime(Iters - 1)						'Size the extinction time array
        ReDim ExtInf(Iters - 1)

        ReDim TransCnt(Iters - 1)							  'Transmission count
        ReDim MaxI(Iters - 1)
        ReDim TimeToMaxI(Iters - 1)

        bS = False
        bE = False
        bI = False
        bN = False
        Try
            Dim MySim As EpiStochSimValvatec2_2
            '''' Start simulation loops
            StatusMessage = "Simulating..."
            For I = 0 To Iters - 1
                InformProgress(CInt(((I + 1) * 100) / Iters))
                MySim = New EpiStochSimValvatec2_2   'Create new simulation object
                'set initial conditions, and rates
                MySim.InitializePopulation(nS, nE, nI)
                ' The argument order differs from model 1. ProportionSlow and ExposSlow come after
                ' Beta and before ExternalInfection.
                MySim.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionSlow, ExposSlow, ExternalInfection)
                'set the number of stages
                MySim.SetNStages(EStages, IStages)
                'Execute
                Evnts = Evnts + MySim.Calculate2()  'Execute the simulation
                'Extract the desired results
                FadeOutTime(I) = MySim.SimulationTimeToFirstFadeout
                ExtinctionTime(I) = MySim.SimulationTimeToExtinction
                ExtInf(I) = MySim.SimulationExternalInfectionCount
                TransCnt(I) = MySim.SimulationTransmissionCount
                MaxI(I) = MySim.SimulationMaximumInfectious
                TimeToMaxI(I) = MySim.SimulationTimeToMaxInfectious
                NNormal(I) = MySim.NumberNormalIncubators
                NSlow(I) = MySim.NumberSlowIncubators
                For M = 0 To MySim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(MySim.MsgLog.MessageText(M), MySim.MsgLog.MessageType(M))
                    If MySim.MsgLog.MessageType(M) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                If bErrorCondition Then Exit For
                System.Windows.Forms.Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then
                    Return 0
                End If
                MySim = Nothing
            Next I
            'Write output and calculate statistics
            WriteOutputC()
            ' Unlike the raw files, this file is written inside sOutFolder itself. It is
            ' overwritten if it already exists.
            Dim FS As New FileStream(sOutFolder & "\nincubators" & sSuffix & ".csv", FileMode.Create)
            Dim SW As StreamWriter = New StreamWriter(FS)
            SW.WriteLine("ITER,NNORMAL,NSLOW,PROPSLOW")
            ' Reuses I, so the value returned below is Iters, whatever the simulation loop left in
            ' I.
            For I = 0 To Iters - 1
                ' PROPSLOW is the slow share of all incubators, e.g. 30 slow and 70 normal gives
                ' 0.3. "/" on integers yields a Double in Visual Basic, so 0 of both gives NaN
                ' rather than an exception.
                SW.WriteLine(I + 1 & "," & NNormal(I) & "," & NSlow(I) & "," & NSlow(I) / (NSlow(I) + NNormal(I)))
            Next
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing
            MsgLog.AddMessage(Evnts & " events simulated", SEMessageType.mtMessage)
            MySim = Nothing
            Return I
        Catch ex As Exception
            Throw
        Finally
            InformProgress(0)
        End Try
    End Function
#End Region

#Region "Valvatec 2.B"
    ''' <summary>
    ''' Model 2 with time series. It combines the raw-file streaming of RunValvatec1B with the
    ''' incubator counts of RunValvatec2_2.
    ''' </summary>
    Friend Function RunValvatec2B(ByVal dDur As Double, ByVal dStep As Double, _
                                    ByVal Birth As Double, ByVal Death As Double, _
                                     ByVal Expos As Double, ByVal ExposSlow As Double, ByVal ProportionSlow As Double, ByVal Infec As Double, _
                                     ByVal Beta As Double, _
                                     ByVal nS As Integer, ByVal nE As Integer, _
                                     ByVal nI As Integer, _
                                     ByVal ExternalInfection As Double, Optional ByVal sdebug As String = "") As Integer
        Dim Evnts As Long
        Dim I As Integer, M As Integer
        Dim vSim() As Integer
        Dim p() As Byte
        Dim N As Integer
        Dim sOut As String = ""
        Dim NNormal() As Integer
        Dim NSlow() As Integer
        Dim MySim As EpiStochSimValvatec2

        'For each, set the variables
        '-------------------------------------------
        ReDim FadeOutTime(Iters - 1)							'Size the failure time array
        ReDim ExtinctionTime(Iters - 1)						'Size the extinction time array
        ReDim ExtInf(Iters - 1)

        ReDim TransCnt(Iters - 1)							  'Transmission count
        ReDim MaxI(Iters - 1)
        ReDim TimeToMaxI(Iters - 1)

        ' One entry per run, written to the incubator file after all runs finish.
        ReDim NNormal(Iters - 1)
        ReDim NSlow(Iters - 1)

        'Open the raw data files
        '-------------------------------------------
        Dim FS3 As New FileStream(sOutFolder & "_raw\rawsuscb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3 As StreamWriter = New StreamWriter(FS3)
        Dim FS3a As New FileStream(sOutFolder & "_raw\rawexpb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3a As StreamWriter = New StreamWriter(FS3a)
        Dim FS3b As New FileStream(sOutFolder & "_raw\rawinfb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3b As StreamWriter = New StreamWriter(FS3b)
        Dim FS3c As New FileStream(sOutFolder & "_raw\rawnb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3c As StreamWriter = New StreamWriter(FS3c)
        Dim FS3d As New FileStream(sOutFolder & "_raw\rawpersb" & sSuffix & ".csv", FileMode.Create)
        Dim SW3d As StreamWriter = New StreamWriter(FS3d)
        'Set all of the output flags to be true
        bS = True
        bE = True
        bI = True
        bN = True


        Try
            '-------------------------------------------
            StatusMessage = "Simulating..."            'Message
            '''' Start simulation loops
            '-------------------------------------------
            For I = 0 To Iters - 1
                InformProgress(CInt(((I + 1) * 100) / Iters))

                MySim = New EpiStochSimValvatec2(dDur, dStep)
                If sdebug <> "" Then
                    MySim.InitializeDebug(sdebug)
                End If
                'set initial conditions, and rates
                '-------------------------------------------
                MySim.InitializePopulation(nS, nE, nI)
                MySim.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionSlow, ExposSlow, ExternalInfection)
                'set the number of stages
                '-------------------------------------------
                MySim.SetNStages(EStages, IStages)
                'Execute
                '-------------------------------------------
                Evnts = Evnts + MySim.Calculate2()  'Execute the simulation
                ' The header uses only the first run's time grid, written once to each of the five
                ' raw files.
                If I = 0 Then
                    SimTime = MySim.SimulationTimeSeriesT

                    sOut = "T" & SimTime(0)
                    For M = 1 To SimTime.GetUpperBound(0)
                        sOut = sOut & ",T" & SimTime(M)
                    Next
                    'Write the header for the raw files and for the
                    'set of sim results
                    SW3.WriteLine(sOut)
                    SW3a.WriteLine(sOut)
                    SW3b.WriteLine(sOut)
                    SW3c.WriteLine(sOut)
                    SW3d.WriteLine(sOut)

                End If

                'Extract the desired results
                '-------------------------------------------
                FadeOutTime(I) = MySim.SimulationTimeToFirstFadeout
                ExtinctionTime(I) = MySim.SimulationTimeToExtinction
                ExtInf(I) = MySim.SimulationExternalInfectionCount
                TransCnt(I) = MySim.SimulationTransmissionCount
                MaxI(I) = MySim.SimulationMaximumInfectious
                TimeToMaxI(I) = MySim.SimulationTimeToMaxInfectious
                NNormal(I) = MySim.NumberNormalIncubators
                NSlow(I) = MySim.NumberSlowIncubators
                vSim = MySim.SimulationTimeSeriesS
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3.WriteLine(sOut)

                vSim = MySim.SimulationTimeSeriesE
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3a.WriteLine(sOut)

                vSim = MySim.SimulationTimeSeriesI
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3b.WriteLine(sOut)

                vSim = MySim.SimulationTimeSeriesN
                sOut = CStr(vSim(0))
                For M = 1 To vSim.GetUpperBound(0)
                    sOut = sOut & "," & vSim(M)
                Next
                SW3c.WriteLine(sOut)

                p = MySim.SimulationTimeSeriesPersistence
                sOut = CStr(p(0))
                For M = 1 To p.GetUpperBound(0)
                    sOut = sOut & "," & p(M)
                Next
                SW3d.WriteLine(sOut)


                'Log Messages
                '-------------------------------------------
                For M = 0 To MySim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(MySim.MsgLog.MessageText(M), MySim.MsgLog.MessageType(M))
                    If MySim.MsgLog.MessageType(M) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                If bErrorCondition Then Exit For
                System.Windows.Forms.Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then
                    SW3.Close()
                    SW3a.Close()
                    SW3b.Close()
                    SW3c.Close()
                    SW3d.Close()
                    Return 0
                End If
                MySim = Nothing
            Next I
            'Close the raw data files
            '-------------------------------------------
            SW3.Close()
            SW3 = Nothing
            FS3.Close()
            FS3 = Nothing

            SW3a.Close()
            SW3a = Nothing
            FS3a.Close()
            FS3a = Nothing

            SW3b.Close()
            SW3b = Nothing
            FS3b.Close()
            FS3b = Nothing

            SW3c.Close()
            SW3c = Nothing
            FS3c.Close()
            FS3c = Nothing

            SW3d.Close()
            SW3d = Nothing
            FS3d.Close()
            FS3d = Nothing

            '''' Calculate the statistics
            CalculateStatisticsB()

            '''' Write the summary output to the stats file from the sum results
            WriteOutputB()
            ' Written after WriteOutputB, in sOutFolder rather than the "_raw" folder.
            Dim FS As New FileStream(sOutFolder & "\nincubators" & sSuffix & ".csv", FileMode.Create)
            Dim SW As StreamWriter = New StreamWriter(FS)
            SW.WriteLine("ITER,NNORMAL,NSLOW,PROPSLOW")
            ' Reuses I, so the method returns Iters here even when the loop above stopped early.
            For I = 0 To Iters - 1
                SW.WriteLine(I + 1 & "," & NNormal(I) & "," & NSlow(I) & "," & NSlow(I) / (NSlow(I) + NNormal(I)))
            Next
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing
            'Done
            MsgLog.AddMessage(Evnts & " events simulated", SEMessageType.mtMessage)
            MySim = Nothing
            Return I
        Catch ex As Exception
            Throw
        Finally
            InformProgress(0)
            ' A failed run leaves the raw files open as well; close them so their rows are kept
            ' and a later run can write them again.
            If Not SW3 Is Nothing Then SW3.Close()
            If Not SW3a Is Nothing Then SW3a.Close()
            If Not SW3b Is Nothing Then SW3b.Close()
            If Not SW3c Is Nothing Then SW3c.Close()
            If Not SW3d Is Nothing Then SW3d.Close()
        End Try


    End Function
#End Region

End Class
End Namespace
