' Runs a batch of start-of-outbreak SEIR simulations and writes their death timing to two CSV
' files. The caller sets the output folder, suffix, stage counts, iteration count and target death
' count through the properties, then calls RunStartofOutbreakSimulator1. Each iteration uses a
' fresh EpiSEIRStartOfOutbreak object. Its transmission count, death times and AWPMO series are
' kept in per-iteration arrays, and its log messages are copied into this monitor's log. Both
' writers run after the loop and read only those arrays.
Imports GardaTia.RENVILIA._Initialization
Namespace RENVILIA.Epi
Friend Class EpiSOOController : Inherits BTProgressMonitor
  'Control Variables...
  Private TransCnt() As Integer 'Total transmission count...
  Private ExtInf() As Integer 'External infection count...
  Private Iters As Integer 'Number of model iterations...
  Private EStages As Integer = 1 'Number of exposed stages...
  Private IStages As Integer = 1 'Number of infectious stages...
  Private sOutFolder As String = "" 'Output folder...
  Private bErrorCondition As Boolean = False 'True for run-time error...
  Private sSuffix As String = "" 'Output file suffix...
  Friend WriteOnly Property OutputFolder() As String
    Set(ByVal value As String)
      sOutFolder = value
    End Set
  End Property
  Friend WriteOnly Property OutFileSuffix() As String
    Set(ByVal value As String)
      sSuffix = value
    End Set
  End Property
  Friend WriteOnly Property NStagesExposure() As Integer
    Set(ByVal value As Integer)
      EStages = value
    End Set
  End Property
  Friend WriteOnly Property NStagesInfectious() As Integer
    Set(ByVal value As Integer)
      IStages = value
    End Set
  End Property
  Friend Property Iterations() As Integer
    Get
      Return Iters
    End Get
    Set(ByVal value As Integer)
      Iters = value
    End Set
  End Property
  ''' <summary>
  ''' Besides ending each simulation, this count sets how many TIME and INTVL columns WriteOutputA
  ''' writes, so each iteration's death-time array needs at least this many elements.
  ''' </summary>
  Friend WriteOnly Property TargetDeathCount() As Integer
    Set(ByVal value As Integer)
      TargetDeathCnt = value
    End Set
  End Property
  ''' <summary>
  ''' Each element holds one iteration's array, indexed late-bound by the writers; entries stay
  ''' Nothing for iterations never reached, and the writers stop at the first such entry.
  ''' </summary>
  Private SimDeathTimes() As Array 'Death times for iterations...
  Private SimAWPMO() As Array 'Time frames...
  Private TargetDeathCnt As Integer 'Death count to terminate simulation...

  Friend Function RunStartofOutbreakSimulator1( _
         ByVal Birth As Double, ByVal Death As Double, _
         ByVal Expos As Double, ByVal Infec As Double, _
         ByVal Beta As Double, _
         ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, _
         ByVal ExternalInfection As Double, ByVal bDiseaseDeathOnly As Boolean, _
         ByVal BailoutTime As Double) As Integer
    ReDim TransCnt(Iters - 1) : ReDim SimDeathTimes(Iters - 1) : ReDim SimAWPMO(Iters - 1)
    bErrorCondition = False
    Try
      Dim i As Integer, j As Integer, nDeathCnt As Long
      Dim pEpiSEIR As EpiSEIRStartOfOutbreak
      StatusMessage = "Simulating..."
      For i = 0 To Iters - 1
        ' Reports the share of iterations started; with Iters 4 the first pass reports 25 and the
        ' last 100.
        InformProgress(((i + 1) * 100) / Iters)
        pEpiSEIR = New EpiSEIRStartOfOutbreak() 'Instantiate a EpiSEIR object...
        pEpiSEIR.InitializePopulation(nS, nE, nI)
        pEpiSEIR.InitializeRates(Birth, Death, Expos, Infec, Beta, ExternalInfection)
        pEpiSEIR.SetNStages(EStages, IStages)
        pEpiSEIR.SetBailoutTime = BailoutTime
        nDeathCnt += pEpiSEIR.Calculate(TargetDeathCnt, bDiseaseDeathOnly) 'Update the death count...
        TransCnt(i) = pEpiSEIR.SimulationTransmissionCount 'Save number of infections...
        SimDeathTimes(i) = pEpiSEIR.SimulationDeathTimes 'Save array of death times...
        SimAWPMO(i) = pEpiSEIR.SimulationAWPMO
        For j = 0 To pEpiSEIR.MsgLog.MessageCount - 1 'Debug...
          MsgLog.AddMessage(pEpiSEIR.MsgLog.MessageText(j), pEpiSEIR.MsgLog.MessageType(j))
          ' An error message from the simulation ends the loop after this iteration, whose results
          ' are already saved.
          If pEpiSEIR.MsgLog.MessageType(j) = SEMessageType.mtError Then bErrorCondition = True
        Next j
        If bErrorCondition = True Then Exit For
        ' DoEvents lets pending window messages run before the global cancel flag is checked; a
        ' cancel returns 0 before either file is written, though Finally still resets progress.
        System.Windows.Forms.Application.DoEvents()
        If G_CANCEL_ALL_PROCESSING = True Then Return 0
        pEpiSEIR = Nothing
      Next i
      Me.WriteOutputA()
      Me.WriteOutputB(TargetDeathCnt)
      MsgLog.AddMessage(nDeathCnt & " deaths simulated", SEMessageType.mtMessage)
      pEpiSEIR = Nothing
      ' After a full loop the For counter has moved past the last index, so a complete run returns
      ' Iters, while an error exit returns the failing iteration's index.
      Return i
    Catch ex As Exception
      Throw
    Finally
      Me.InformProgress(0)
    End Try
  End Function
  Friend Sub WriteOutputA() 'Time series generation...
    Dim pStream As System.IO.FileStream = Nothing, pSW As System.IO.StreamWriter = Nothing
    Try
      pStream = New System.IO.FileStream(sOutFolder & "\deathtimes" & sSuffix & ".csv", IO.FileMode.Create)
      pSW = New System.IO.StreamWriter(pStream)
      Dim stg As String = "", i, j As Integer
      stg = "ITER"
      For i = 1 To TargetDeathCnt : stg &= ",TIME" & i : Next i
      For i = 2 To TargetDeathCnt : stg &= ",INTVL" & i - 1 & "_" & i : Next i
      pSW.WriteLine(stg) : pSW.Flush()
      For i = 0 To Iters - 1
        If SimDeathTimes(i) Is Nothing Then Exit For
        stg = i + 1
        'Write the death time...
        For j = 0 To TargetDeathCnt - 1
          ' A death time of 0 means that death did not occur in this iteration, and it is written
          ' as NA.
          If SimDeathTimes(i)(j) = 0 Then
            stg &= ",NA"
          Else
            stg &= "," & SimDeathTimes(i)(j)
          End If
        Next j
        'Write the inter-death interval...
        For j = 1 To TargetDeathCnt - 1
          If SimDeathTimes(i)(j) = 0 Then
            stg &= ",NA"
          Else
            ' Each interval is the gap from the previous death; times 2.5 and 4 give 1.5 for
            ' INTVL1_2.
            stg &= "," & SimDeathTimes(i)(j) - SimDeathTimes(i)(j - 1)
          End If
        Next j
        pSW.WriteLine(stg) : pSW.Flush()
      Next i
      pSW.Close() : pSW = Nothing : pStream.Close() : pStream = Nothing
    Catch ex As Exception
      ' Errors are reported through ShowErrorMessage and not rethrown, so
      ' RunStartofOutbreakSimulator1 still goes on to WriteOutputB.
      ShowErrorMessage(ex)
    Finally
      If pSW IsNot Nothing Then pSW.Close()
      If pStream IsNot Nothing Then pStream.Close()
    End Try
  End Sub
  Friend Sub WriteOutputB(ByVal MaxDeaths As Integer) 'Awaiting mortal outcme...
    Dim pStream As System.IO.FileStream = Nothing, pSW As System.IO.StreamWriter = Nothing
    Try
      pStream = New System.IO.FileStream(sOutFolder & "\awpmo" & sSuffix & ".csv", IO.FileMode.Create)
      pSW = New System.IO.StreamWriter(pStream)
      Dim stg As String = "", i, j As Integer
      stg = "ITER,TRANSCNT"
      For i = 1 To MaxDeaths : stg &= ",PRD" & i : Next i
      pSW.WriteLine(stg) : pSW.Flush()
      For i = 0 To Iters - 1
        If SimAWPMO(i) Is Nothing Then Exit For
        stg = (i + 1) & "," & TransCnt(i)
        For j = 1 To MaxDeaths
          ' Column j reads element j of the series, so element 0 is never written; with an upper
          ' bound of 2 and MaxDeaths 4, a row ends in two values followed by NA,NA.
          If j > SimAWPMO(i).GetUpperBound(0) Then
            stg &= ",NA"
          Else
            stg &= "," & SimAWPMO(i)(j)
          End If
        Next j
        pSW.WriteLine(stg) : pSW.Flush()
      Next i
      pSW.Close() : pSW = Nothing : pStream.Close() : pStream = Nothing
    Catch ex As Exception
      ShowErrorMessage(ex)
    Finally
      If pSW IsNot Nothing Then pSW.Close()
      If pStream IsNot Nothing Then pStream.Close()
    End Try
  End Sub
End Class
End Namespace
