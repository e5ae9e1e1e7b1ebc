Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.Epi
Friend Class EpiStochSimValvatec3_2
    Inherits BTProgressMonitor

#Region " Stochastic Simulation Variables "
    'Condition variables to modify behavior of simulation
    Private CurrentS As Integer 'Current number of susceptibles in gridcell
    Private CurrentE As Integer 'Current number of exposed in gridcell
    Private CurrentI As Integer 'Current nunmber of infectives in gridcell
    Private CurrentN As Integer 'Current population in gridcell

    'Integrated stage solutions (n>=1)
    Private EStages As Integer = 1
    Private IStages As Integer = 1

    'Modificiation rates (per day) for transitions
    Private RBirth As Double 'Birth rate
    Private RDeath As Double 'Death rate
    Private RExposure As Double 'Exposure rate
    Private RInfection As Double 'Infection rate
    Private RBeta As Double 'Contact rate for infectives
    Private PropCarrier As Double 'Proportion of infections that become carriers
    Private CountNormal As Integer 'Number of normal infectives
    Private CountCarrier As Integer 'Number of carrier infectives
    Private RExternalInfection As Double 'Rate for external infection

    Private bInitAsCarrier As Boolean = False 'Initialize as carriers based on proportion (default false)
    Private RQ As Double 'Modifier for carrier infectives

    'Measured events
    Private ExtInfCnt As Integer 'Cumulative external infections
    Private TransCnt As Integer 'Cumulative transmission events
    Private TimeToMaxI As Double 'Time to maximum I
    Private MaxI As Integer 'Maximum number of infected hosts

    'Debugging
    Private DebugFS As System.IO.FileStream
    Private DebugSW As System.IO.StreamWriter
    Private bWriteDebug As Boolean = False

    'Time to fade out
    Private TimeToFirstFadeout As Double = -1 'Time to first fade out current point
    Private TimeToExtinction As Double = -1 'Time to die out (no S, E or I)

    Private sOutFile As String = ""
#End Region

    ''' <summary>
    ''' Calculate2 changes these counts in place, so call this again before each new run.
    ''' </summary>
    Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
        CurrentS = NS
        CurrentE = NE
        CurrentI = NI

        CurrentN = CurrentS + CurrentE + CurrentI
    End Sub
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, _
                               ByVal Infectious As Double, ByVal Beta As Double, ByVal ProportionCarriers As Double, _
                               ByVal Q As Double, Optional ByVal ExternalInfection As Double = 0)

        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RBeta = Beta
        PropCarrier = ProportionCarriers

        RExternalInfection = ExternalInfection

        RQ = Q
    End Sub
    ''' <summary>
    ''' Both values must be 1 or more, since the run indexes stage EStages - 1 and IStages - 1.
    ''' </summary>
    Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
        EStages = StagesE
        IStages = StagesI
    End Sub
    Friend Sub InitializeDebug(ByVal DebugFile As String)
        bWriteDebug = True
        ' FileMode.Create overwrites any existing file of that name.
        DebugFS = New System.IO.FileStream(DebugFile, IO.FileMode.Create)
        DebugSW = New System.IO.StreamWriter(DebugFS)
    End Sub
    Friend Sub SetOutputFile(ByVal FilePath As String)
        sOutFile = FilePath
    End Sub
    Friend Property InitializeAsCarrier() As Boolean
        Get
            Return bInitAsCarrier
        End Get

        Set(ByVal Value As Boolean)
            bInitAsCarrier = Value
        End Set
    End Property
    Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double
        Get
            Return TimeToFirstFadeout
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeToExtinction() As Double
        Get
            Return TimeToExtinction
        End Get
    End Property
    Friend ReadOnly Property NumberNormalInfectious() As Integer
        Get
            Return CountNormal
        End Get
    End Property
    Friend ReadOnly Property NumberCarrierInfectious() As Integer
        Get
            Return CountCarrier
        End Get
    End Property
    Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
        Get
            Return ExtInfCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationTransmissionCount() As Integer
        Get
            Return TransCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
        Get
            Return TimeToMaxI
        End Get
    End Property
    Friend ReadOnly Property SimulationMaximumInfectious() As Integer
        Get
            Return MaxI
        End Get
    End Property
    Friend Function Calculate2() As Long
        Dim rValue As Double
        Dim nCarrier As Integer 'Carriers currently present in the simulation
        Dim j As Integer

        Dim ExpRand As New GardaTia.RENVILIA.Math.Exponential(1)
        Dim dummy As Double

        Dim cm As String = ""


        '*START OF GILLESPIE STOCHASTIC SIM*
        'Initialize values
        Dim EinStages(EStages - 1) As Integer
        Dim IinStages(IStages - 1) As Integer
        Dim t As Long = 0

        EinStages(0) = CurrentE
        IinStages(0) = 0

        CountNormal = 0
        CountCarrier = 0
        For i As Integer = 1 To CurrentI
            If Not bInitAsCarrier OrElse G_MASTER_RANDOM.NextDouble() > PropCarrier Then
                IinStages(0) += 1
                CountNormal += 1
            Else
                nCarrier += 1
                CountCarrier += 1
            End If
        Next
        CurrentI -= nCarrier

        ' Outputs are reset per run, and -1 means the event was not reached.
        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        MaxI = CurrentI
        TimeToMaxI = 0
        TransCnt = 0
        ExtInfCnt = 0
        Dim EventCount As Integer = 6 + EStages * 2 + IStages * 2 + 2
        Dim EventRate(EventCount - 1) As Double

        If bWriteDebug = True Then
            DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
            DebugSW.WriteLine("")
            DebugSW.WriteLine("Birth rate: " & RBirth)
            DebugSW.WriteLine("Death rate: " & RDeath)
            DebugSW.WriteLine("Beta rate: " & RBeta)
            DebugSW.WriteLine("Exp rate: " & RExposure)
            DebugSW.WriteLine("Inf rate: " & RInfection)
            DebugSW.WriteLine("Proportion carrier: " & PropCarrier)
            DebugSW.WriteLine("Start S: " & CurrentS)
            DebugSW.WriteLine("Start E: " & CurrentE)
            DebugSW.WriteLine("Start I: " & CurrentI)
            DebugSW.WriteLine("E Stages: " & EStages)
            DebugSW.WriteLine("I Stages: " & IStages)
            DebugSW.WriteLine("External infection: " & RExternalInfection)
            DebugSW.WriteLine("")

            DebugSW.Flush()
        End If

        Try
            While True

            'Set Event rates and accumulate total event rate for exponential decay
            'use proportion of normals and carriers as a way to handle carriers


            EventRate(0) = RBirth * CurrentN 'Birth
            EventRate(1) = CurrentS * RDeath 'Death
            EventRate(2) = RBeta * CurrentS * CurrentI 'Bleeding contact (CV terms assigned externally)
            EventRate(3) = (RQ * RBeta * CurrentS * nCarrier) 'Carrier-based contact (CV terms assigned externally)
            EventRate(4) = RExternalInfection
            Dim EventIndex As Integer = 5
            For j = 0 To EStages - 2
                ' Each stage runs at EStages times the base rate, so the mean time through all
                ' stages stays 1/RExposure. With RExposure = 0.5 and EStages = 4, each stage has
                ' rate 2 per day and the total mean is 2 days.
                EventRate(EventIndex) = RExposure * EStages * EinStages(j)
                EventIndex += 1
            Next
            ' The last E stage splits into a normal and a carrier outcome by PropCarrier, and the
            ' two rates add up to the full stage rate.
            EventRate(EventIndex) = (1 - PropCarrier) * RExposure * EStages * EinStages(EStages - 1)
            EventIndex += 1
            EventRate(EventIndex) = PropCarrier * RExposure * EStages * EinStages(EStages - 1)
            EventIndex += 1
            For j = 0 To EStages - 1
                EventRate(EventIndex) = RDeath * EinStages(j)
                EventIndex = EventIndex + 1
            Next
            For j = 0 To IStages - 1
                EventRate(EventIndex) = RInfection * IStages * IinStages(j)
                EventIndex = EventIndex + 1
            Next
            For j = 0 To IStages - 1
                EventRate(EventIndex) = RDeath * IinStages(j)
                EventIndex = EventIndex + 1
            Next
            EventRate(EventIndex) = RDeath * nCarrier
            EventIndex += 1

            'accumulate all event rates for P number computation
            Dim GlobEventRateAccum As Double = 0
            For j = 0 To EventCount - 1
                GlobEventRateAccum = GlobEventRateAccum + EventRate(j)
            Next
            ' With every rate at zero no event can happen, so the run ends and returns the event
            ' count so far.
            If GlobEventRateAccum = 0 Then Exit While

            'Scale individual event rates for P number computation
            'and accumulate for event selection columns
            For j = 0 To EventCount - 1
                EventRate(j) = EventRate(j) / GlobEventRateAccum
            Next
            ' Rounding can leave the last sum slightly under 1, so ustar is scaled to the last
            ' sum below to keep it inside the slots.
            Dim EventRateAccum(EventCount - 1) As Double 'Cumulative event rates by proportion (0-1)
            EventRateAccum(0) = EventRate(0)
            For j = 1 To EventCount - 1
                EventRateAccum(j) = EventRateAccum(j - 1) + EventRate(j)
            Next

            'Generate random exponential waiting time for event
            dummy = ExpRand.NextValue(1 / GlobEventRateAccum)
            rValue += dummy

            'Generate uniform RV to select event
            Dim ustar As Double = G_MASTER_RANDOM.NextDouble()
            ustar *= EventRateAccum(EventCount - 1)
            ' The non-zero check keeps a zero-width slot from being chosen when ustar lands
            ' exactly on a boundary, for example ustar = 0 with leading rates of zero.
            If ustar <= EventRateAccum(0) AndAlso EventRate(0) <> 0 Then
                'Apply BIRTH event modifications to departments
                CurrentS += 1
                CurrentN += 1
            ElseIf ustar <= EventRateAccum(1) AndAlso EventRate(1) <> 0 Then
                'Apply DEATH event modifications to departments
                CurrentS -= 1
                CurrentN -= 1
            ElseIf ustar <= EventRateAccum(2) AndAlso EventRate(2) <> 0 Then
                'Apply BLEEDING CONTACT event to transfer random counts from susceptible to exposed
                'In bleeding contact, add to lead exposed (stage 0)
                CurrentS -= 1
                CurrentE += 1
                EinStages(0) += 1
                TransCnt += 1
            ElseIf ustar <= EventRateAccum(3) AndAlso EventRate(3) <> 0 Then
                'Apply CARRIER CONTACT event to transfer random counts from susceptible to exposed
                CurrentS -= 1
                CurrentE += 1
                EinStages(0) += 1
                TransCnt += 1
            ElseIf ustar <= EventRateAccum(4) AndAlso EventRate(4) <> 0 Then
                'Apply EXTERNAL INFECTION event to move from S directly to I
                IinStages(0) += 1
                CurrentI += 1
                CurrentN += 1
                ExtInfCnt += 1
                If CurrentI > MaxI Then
                    MaxI = CurrentI
                    TimeToMaxI = rValue
                End If
            Else
                'Check for all other events
                EventIndex = 5 'Reset event index to first intra-map event
                For j = 0 To EStages - 2
                    If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                        'Change from one E stage to subsequent (E(j) => E(j+1))
                        EinStages(j) -= 1
                        EinStages(j + 1) += 1
                        ' Exactly one event is applied per step, and the jump skips the remaining
                        ' checks.
                        GoTo TopEvent
                    End If
                    EventIndex += 1
                Next
                If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                    'Change from final E state to lead I state
                    EinStages(EStages - 1) -= 1
                    IinStages(0) += 1
                    CurrentE -= 1
                    CurrentI += 1
                    If CurrentI > MaxI Then
                        MaxI = CurrentI
                        TimeToMaxI = rValue
                    End If
                    ' CountNormal includes the initial normal infectives counted before the loop.
                    CountNormal += 1
                    GoTo TopEvent
                End If
                EventIndex += 1
                If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                    'Move carrier from E to I
                    EinStages(j) -= 1
                    nCarrier += 1
                    CurrentE -= 1
                    CountCarrier += 1
                    GoTo TopEvent
                End If
                EventIndex += 1
                For j = 0 To EStages - 1
                    If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                        'E(j) -> N (departure from E stage)
                        EinStages(j) -= 1
                        CurrentE -= 1
                        CurrentN -= 1
                        GoTo TopEvent
                    End If
                    EventIndex += 1
                Next
                For j = 0 To IStages - 2
                    If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                        'I(j) -> I(j + 1) (change from one I stage to next)
                        IinStages(j) -= 1
                        IinStages(j + 1) += 1
                        GoTo TopEvent
                    End If
                    EventIndex += 1
                Next
                If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                    'Depart from last I stage
                    IinStages(IStages - 1) -= 1
                    CurrentI -= 1
                    CurrentN -= 1
                    GoTo TopEvent
                End If
                EventIndex += 1
                For j = 0 To IStages - 1
                    If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                        'Depart from any I stage
                        IinStages(j) -= 1
                        CurrentI -= 1
                        CurrentN -= 1
                        GoTo TopEvent
                    End If
                    EventIndex += 1
                Next
                'Apply CARRIER DEATH event sill need total count of carriers
                If ustar <= EventRateAccum(EventIndex) AndAlso EventRate(EventIndex) <> 0 Then
                    ' A carrier death changes nCarrier and N only, leaving CurrentI as it is.
                    nCarrier -= 1
                    CurrentN -= 1
                    GoTo TopEvent
                End If
                EventIndex += 1

                'If we are here, we have a problem!
                'Write out UValue
                MsgLog.AddMessage("Unable to resolve Event (P=" & ustar & ")", SEMessageType.mtError)
                ' Only the file name is taken from the output path, so this file is written
                ' relative to the current directory. Any debug stream opened earlier is closed first.
                If DebugSW IsNot Nothing Then DebugSW.Close()
                If DebugFS IsNot Nothing Then DebugFS.Close()
                DebugFS = New System.IO.FileStream(System.IO.Path.GetFileNameWithoutExtension(sOutFile) & "eventfail.csv", IO.FileMode.Create)
                DebugSW = New System.IO.StreamWriter(DebugFS)
                Dim sOut As String = ""
                sOut = CStr(EventRateAccum(0))
                For cv As Integer = 1 To EventRateAccum.GetUpperBound(0)
                    sOut = sOut & "," & EventRateAccum(cv)
                Next
                DebugSW.WriteLine(sOut)
                DebugSW.WriteLine("")
                DebugSW.WriteLine("UniformValue: " & ustar)
                DebugSW.WriteLine("EventCount: " & EventCount)
                DebugSW.WriteLine("UBound: " & EventRateAccum.GetUpperBound(0))
                DebugSW.Close()
                DebugSW = Nothing
                DebugFS.Close()
                DebugFS = Nothing
                ' A return of -1 marks a failed run, and G_ERROR tells other code the same.
                G_ERROR = True
                Return -1
            End If
TopEvent:

            t += 1

            'Test whether fadeout has occurred, if yes record the time and quit
            If TimeToFirstFadeout = -1 AndAlso CurrentE = 0 And CurrentI = 0 And nCarrier = 0 Then
                TimeToFirstFadeout = rValue
                If CurrentN = 0 Then TimeToExtinction = rValue
                Exit While
            End If

            'Test whether extinction has occurred, if yes record the time and quit
            If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
                TimeToExtinction = rValue
                Exit While
            End If
            ' G_ERROR is global, so an error raised elsewhere also stops this run.
            If G_ERROR Then Exit While

            End While

            ' After an exception the function returns the Long default of 0.
            Return t
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

    End Function
End Class
End Namespace
