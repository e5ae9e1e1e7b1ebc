Namespace RENVILIA.Epi
Friend Class EpiStochSimValvatec4_2 : Inherits BTProgressMonitor

#Region " Private Data "
  'Population/State
  Private CurrentS As Integer  'Current S individuals
  Private CurrentE As Integer  'Current E individuals
  Private CurrentI As Integer  'Current I individuals
  Private CurrentN As Integer  'Current total number of individuals.

  'Number of stages
  Private EStages As Integer = 1  'Number of E stages
  Private IStages As Integer = 1  'Number of I stages

  'Event rates
  Private RBirth As Double  'Per-capita birth rate (N)
  Private RDeath As Double  'Per-capita death rate
  Private RExposure As Double  'Per-capita exposure rate for E to I events
  Private RInfection As Double  'Per-capita exposure rate for I to R events
  Private RBeta As Double  'Transmission rate per unit area.
  Private PropImmune As Double  'Proportion of E departing to R instead of I.  
  Private CountNormal As Integer  'Count of E/I transfers from normal path
  Private CountImmune As Integer  'Count of E/R departures

  Private RExternalInfection As Double  'External infection
  Private ExtInfCnt As Integer  'Number of external infection events

  Private TransCnt As Integer  'Number of S to E transfers.

  'Quantities of interest
  Private TimeToMaxI As Double  'Time at which infectious individuals were at a maximum
  Private MaxI As Integer  'Maximum number of infectious individuals

  'Variables for debugging
  Private DebugFS As System.IO.FileStream
  Private DebugSW As System.IO.StreamWriter
  Private bWriteDebug As Boolean = False 'Writes verbose output for debugging if TRUE

  Private TimeToFirstFadeout As Double = -1  'Simulation time at first fadeout
  Private TimeToExtinction As Double = -1  'Simulation time at total extiction

  Private sOutFile As String = "" 'Output file path for results directory
#End Region

#Region " Public Methods "
  Friend Sub New()
  End Sub

  ''' <summary>
  ''' Recovered individuals start at zero in every run. The simulation changes these counts, so call
  ''' this again before running again.
  ''' </summary>
  Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
    CurrentS = NS
    CurrentE = NE
    CurrentI = NI
    CurrentN = CurrentS + CurrentE + CurrentI
  End Sub

  Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, _
      ByVal Infectious As Double, ByVal Beta As Double, ByVal ProportionImmune As Double, Optional ByVal ExternalInfection As Double = 0)

    RBirth = Birth
    RDeath = Death
    RExposure = Exposure
    RInfection = Infectious
    RBeta = Beta
    PropImmune = ProportionImmune
    RExternalInfection = ExternalInfection
  End Sub

  ''' <summary>
  ''' Both counts must be at least 1.
  ''' </summary>
  Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
    EStages = StagesE
    IStages = StagesI
  End Sub

  Friend Sub InitializeDebug(ByVal DebugFile As String)
    bWriteDebug = True
    ' FileMode.Create replaces an existing file.
    DebugFS = New System.IO.FileStream(DebugFile, IO.FileMode.Create)
    DebugSW = New System.IO.StreamWriter(DebugFS)
  End Sub

  Friend Sub SetOutputFile(ByVal FilePath As String)
    sOutFile = FilePath
  End Sub
#End Region

#Region " Public Access Functions "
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

  Friend ReadOnly Property NumberImmune() As Integer
    Get
      Return CountImmune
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

#End Region

#Region " Alternate Calculate Functions "

  Friend Function Calculate2() As Int64
    Dim E As Integer()
    Dim I As Integer()

    Dim Mu As Double()
    Dim cumMu As Double()

    Dim oExpo As New Math.Exponential(1)

    Dim RemovedCount As Integer
    Dim MyTime As Double
    Dim j As Integer
    Dim k As Integer
    Dim dU As Double

    Dim CurCount As Integer
    Dim CurIndex As Integer
    Dim TotalLambda As Double

    Dim EventCount As Integer

    Dim sError As String = ""

    Dim CurLoopCount As Int64 = 0

    ReDim E(EStages - 1), I(IStages - 1)
    E(0) = CurrentE
    I(0) = CurrentI

    ' -1 means the time was not reached. A run that stops because no event is possible leaves both
    ' values at -1.
    TimeToFirstFadeout = -1
    TimeToExtinction = -1
    MaxI = CurrentI
    TimeToMaxI = 0
    TransCnt = 0
    ExtInfCnt = 0
    CountNormal = 0
    CountImmune = 0

    EventCount = 5 + EStages * 2 + IStages * 2 + 2
    ReDim Mu(EventCount - 1)

    If bWriteDebug = True Then
      DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
      DebugSW.WriteLine("")
      DebugSW.WriteLine("Birth rate: " & RBirth)
      DebugSW.WriteLine("Death rate: " & RDeath)
      DebugSW.WriteLine("Beta rate: " & RBeta)
      DebugSW.WriteLine("Exp rate: " & RExposure)
      DebugSW.WriteLine("Inf rate: " & RInfection)
      DebugSW.WriteLine("Proportion immune: " & PropImmune)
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
      Do
        'Create an array of the event rates.  Events are in the following order:
        '  0:  S birth
        '  1:  S death
        '  2:  recruitment to E(0)
        '  3:  external infection
        '  4 to 3 + EStages - 1:  transfer within E
        '  3 + EStages: exposure to I - normal
        '  4 + EStages: exposure to I - immune
        '  5 + EStages to 4 + 2 * EStages: E deaths
        '  5 + 2 * EStages to 4 + 2 * EStages + IStages: transfer within I
        '  5 + 2 * EStages + IStages to 4 + 2 * EStages + 2 * IStages: I deaths
        '  5 + 2 * EStages + 2 * IStages: R deaths

        'S birth
        Mu(0) = RBirth * CurrentN
        'S death
        Mu(1) = CurrentS * RDeath
        'S to E
        Mu(2) = RBeta * CurrentS * CurrentI
        'external infection
        Mu(3) = RExternalInfection

        'Transfer within E
        CurIndex = 4
        For j = 0 To EStages - 2
          ' Each stage rate is multiplied by the number of stages so the mean total time in E
          ' stays 1 / RExposure. With RExposure = 0.5 and 4 stages, each stage runs at 2, which is
          ' a mean of 0.5 per stage and 2 in all.
          Mu(CurIndex) = RExposure * EStages * E(j)
          CurIndex = CurIndex + 1
        Next

        'Exposure to I - Normal
        Mu(CurIndex) = (1 - PropImmune) * RExposure * EStages * E(EStages - 1)
        CurIndex = CurIndex + 1
        'Exposure to I - Immune
        Mu(CurIndex) = PropImmune * RExposure * EStages * E(EStages - 1)
        CurIndex = CurIndex + 1
        'E deaths
        For j = 0 To EStages - 1
          Mu(CurIndex) = RDeath * E(j)
          CurIndex = CurIndex + 1
        Next
        'Transfer within I
        For j = 0 To IStages - 1
          Mu(CurIndex) = RInfection * IStages * I(j)
          CurIndex = CurIndex + 1
        Next
        'I deaths
        For j = 0 To IStages - 1
          Mu(CurIndex) = RDeath * I(j)
          CurIndex = CurIndex + 1
        Next
        'R deaths
        Mu(CurIndex) = RDeath * RemovedCount
        CurIndex = CurIndex + 1

        TotalLambda = 0
        For k = 0 To EventCount - 1
          TotalLambda += Mu(k)
        Next

        'If TotalLambda is zero then no events are possible and the simulation is finished
        If TotalLambda = 0 Then Exit Do

        ' Mu is rebuilt on every pass, so normalizing it in place does not carry over. TotalLambda
        ' keeps the unnormalized sum that is used for the waiting time.
        For k = 0 To EventCount - 1
          Mu(k) /= TotalLambda
        Next

        'Calculate the cumulative rates.
        ReDim cumMu(EventCount - 1)
        cumMu(0) = Mu(0)
        For k = 1 To EventCount - 1
          cumMu(k) = cumMu(k - 1) + Mu(k)
        Next

        'generate time to next event and add it to current simulation time
        dU = oExpo.NextValue(1 / TotalLambda)
        MyTime += dU

        'generate which event and do it

        dU = G_MASTER_RANDOM.NextDouble

        If dU <= cumMu(0) AndAlso Mu(0) <> 0 Then
          CurrentS = CurrentS + 1
          CurrentN = CurrentN + 1

        ElseIf dU <= cumMu(1) AndAlso Mu(1) <> 0 Then
          CurrentS = CurrentS - 1
          CurrentN = CurrentN - 1

        ElseIf dU <= cumMu(2) AndAlso Mu(2) <> 0 Then
          CurrentS = CurrentS - 1
          CurrentE += 1
          E(0) += 1
          TransCnt += 1

          'External infection:  Add a new infected individual
        ElseIf dU <= cumMu(3) AndAlso Mu(3) <> 0 Then
          I(0) += 1
          CurrentI = CurrentI + 1
          CurrentN = CurrentN + 1
          ExtInfCnt = ExtInfCnt + 1

          'Record max I over time.
          If CurrentI > MaxI Then
            MaxI = CurrentI
            TimeToMaxI = MyTime
          End If

        Else
          'Transfers within E
          CurCount = 4
          For j = 0 To EStages - 2
            ' The Mu <> 0 test stops a draw that lands exactly on a cumulative boundary from
            ' picking an event with a zero rate, since such an event shares its cumulative value
            ' with the one before it.
            If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
              E(j) -= 1
              E(j + 1) += 1

              ' GoTo skips the remaining branches once an event has been applied. The stop checks
              ' at UpdateI still run.
              GoTo UpdateI
            End If

            CurCount = CurCount + 1
          Next

          'Exposure to I.  Either normal or immune.
          If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
            E(EStages - 1) -= 1
            I(0) += 1
            CurrentE = CurrentE - 1
            CurrentI = CurrentI + 1
            'Record max I over time
            If CurrentI > MaxI Then
              MaxI = CurrentI
              TimeToMaxI = MyTime
            End If
            CountNormal = CountNormal + 1

          Else
            CurCount = CurCount + 1
            If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
              ' After the transfer loop above finishes, j equals EStages - 1, so E(j) is the last
              ' E stage. Reassigning j between that loop and here would remove from the wrong
              ' stage.
              E(j) -= 1
              RemovedCount += 1
              CurrentE = CurrentE - 1
              CountImmune = CountImmune + 1

            Else
              CurCount = CurCount + 1

              'E deaths
              For j = 0 To EStages - 1
                If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
                  E(j) -= 1
                  CurrentE = CurrentE - 1
                  CurrentN = CurrentN - 1

                  GoTo UpdateI
                End If

                CurCount = CurCount + 1
              Next

              'Transfers within I
              For j = 0 To IStages - 2
                If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
                  I(j) -= 1
                  I(j + 1) += 1

                  GoTo UpdateI
                End If

                CurCount = CurCount + 1
              Next

              'I transfer to R.  Dead individual. Update CurrentI but not NumberRemoved.  
              If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
                I(IStages - 1) -= 1
                CurrentI = CurrentI - 1
                CurrentN = CurrentN - 1

              Else
                CurCount = CurCount + 1

                'I deaths
                For j = 0 To IStages - 1
                  If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
                    I(j) -= 1
                    CurrentI = CurrentI - 1
                    CurrentN = CurrentN - 1

                    GoTo UpdateI
                  End If

                  CurCount = CurCount + 1
                Next

                'Deaths of R individuals
                If dU <= cumMu(CurCount) AndAlso Mu(CurCount) <> 0 Then
                  RemovedCount -= 1
                  CurrentN = CurrentN - 1

                Else
                  ' Reached only when the draw is above every cumulative value with a nonzero
                  ' rate. The run is flagged through G_ERROR and returns -1 instead of an event
                  ' count.
                  CurCount += 1
                  MsgLog.AddMessage("Unable to resolve Event (P=" & dU & ")", SEMessageType.mtError)
                  If DebugSW IsNot Nothing Then DebugSW.Close()
                  ' GetFileNameWithoutExtension drops the directory, so this file is created
                  ' relative to the current working directory and replaces any earlier one.
                  DebugFS = New System.IO.FileStream(System.IO.Path.GetFileNameWithoutExtension(sOutFile) & "eventfail.csv", IO.FileMode.Create)
                  DebugSW = New System.IO.StreamWriter(DebugFS)
                  sError &= cumMu(0)
                  For j = 1 To cumMu.GetUpperBound(0)
                    sError &= "," & cumMu(j)
                  Next
                  DebugSW.WriteLine(sError)
                  DebugSW.WriteLine("")
                  DebugSW.WriteLine("UniformValue: " & dU)
                  DebugSW.WriteLine("EventCount: " & EventCount)
                  DebugSW.WriteLine("UBound: " & cumMu.GetUpperBound(0))
                  DebugSW.Close()
                  DebugSW = Nothing
                  DebugFS.Close()
                  DebugFS = Nothing
                  G_ERROR = True
                  Return -1
                End If  'R deaths
              End If  'I transfer to R
            End If  'Immune
          End If  'Normal
        End If

' The run ends at the first fadeout, at extinction, or when the error flag is set. An exception
' ends it in the Catch, and the function then returns 0.
UpdateI:
        'Increment time step saving counter
        CurLoopCount = CurLoopCount + 1

        '************************************************************************
        'Check to see if we've reached fadeout (all E and I are zero) 
        If TimeToFirstFadeout = -1 AndAlso _
            CurrentE = 0 And CurrentI = 0 Then
          TimeToFirstFadeout = MyTime
          If CurrentN = 0 Then TimeToExtinction = MyTime
          Exit Do
        End If

        '************************************************************************
        'Check to see if we've reached total extinction.
        If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
          TimeToExtinction = MyTime
          Exit Do
        End If

        If G_ERROR Then Exit Do
      Loop


      Calculate2 = CurLoopCount
    Catch ex As Exception
      ShowErrorMessage(ex)
    End Try
  End Function 'Calculate2

#End Region

End Class 'EpiStochSimValvatec4_2
End Namespace
