' Runs a batch of stochastic SIR simulations and streams each iteration's time series into five
' raw CSV files as it goes, instead of holding them in memory. Per-iteration summary values are
' kept in the class's arrays: fadeout and extinction times, external infection and transmission
' counts, and the peak infectious count and its time. The statistics and summary steps run only
' once every iteration is done. The output folder, suffix, iteration count and stage counts come
' from the class's fields, so they must be set before RunSIR is called.
Imports GardaTia.RENVILIA.Math
Imports GardaTia.RENVILIA.Math.Statistics
Imports GardaTia.RENVILIA._Initialization
Namespace RENVILIA.Epi
Partial Friend Class EpiSimController
  Inherits BTProgressMonitor

  'Output data...
  ''' <summary>
  ''' Runs Iters independent stochastic SIR simulations and writes one row per iteration to five raw
  ''' CSV files (S, R, I, N and persistence). Returns Iters after a full run, the index of the
  ''' iteration that logged an error, or 0 when cancelled.
  ''' </summary>
  Friend Function RunSIR(ByVal dDur As Double, ByVal dStep As Double, _
                         ByVal Birth As Double, ByVal Death As Double, _
                         ByVal Infec As Double, ByVal Beta As Double, _
                         ByVal nS As Integer, ByVal nI As Integer, ByVal nR As Integer, _
                         Optional ByVal sdebug As String = "") As Integer
    Dim myS() As Integer, myN() As Integer, myI() As Integer, myP() As Byte
    Dim i As Integer, j As Integer, K As Integer
    Dim stg As String = "" : Dim nTrans As Long
    Dim pSim As EpiStochSimSIR
    ' All summary arrays are resized to Iters on each run, discarding values from any earlier run.
    ReDim FadeOutTime(Iters - 1) : ReDim ExtinctionTime(Iters - 1)
    ReDim ExtInf(Iters - 1) : ReDim TransCnt(Iters - 1) : ReDim MaxI(Iters - 1)
    ReDim TimeToMaxI(Iters - 1)
    Dim pSStream As System.IO.FileStream = Nothing, pSSW As System.IO.StreamWriter = Nothing
    Dim pERStream As System.IO.FileStream = Nothing, pERSW As System.IO.StreamWriter = Nothing
    Dim pISStream As System.IO.FileStream = Nothing, pISSW As System.IO.StreamWriter = Nothing
    Dim pNStream As System.IO.FileStream = Nothing, pNSW As System.IO.StreamWriter = Nothing
    Dim pPersStream As IO.FileStream = Nothing, pPersSW As IO.StreamWriter = Nothing
    Try
      ' The files go into a folder named after sOutFolder plus _raw, so sOutFolder run1 gives
      ' run1_raw\rawsuscb followed by the suffix and .csv. That folder must already exist, or the
      ' FileStream constructor throws.
      pSStream = New System.IO.FileStream(sOutFolder & "_raw\rawsuscb" & sSuffix & ".csv", IO.FileMode.Create)
      pSSW = New System.IO.StreamWriter(pSStream)
      pERStream = New System.IO.FileStream(sOutFolder & "_raw\rawrecb" & sSuffix & ".csv", IO.FileMode.Create)
      pERSW = New System.IO.StreamWriter(pERStream)
      pISStream = New System.IO.FileStream(sOutFolder & "_raw\rawinfb" & sSuffix & ".csv", IO.FileMode.Create)
      pISSW = New System.IO.StreamWriter(pISStream)
      pNStream = New System.IO.FileStream(sOutFolder & "_raw\rawnb" & sSuffix & ".csv", IO.FileMode.Create)
      pNSW = New System.IO.StreamWriter(pNStream)
      pPersStream = New IO.FileStream(sOutFolder & "_raw\rawpersb" & sSuffix & ".csv", IO.FileMode.Create)
      pPersSW = New IO.StreamWriter(pPersStream)
      bS = True : bE = False : bI = True : bN = True
      StatusMessage = "Simulating..."
      For i = 0 To Iters - 1
        InformProgress(((i + 1) * 100) / Iters)
        pSim = New EpiStochSimSIR(dDur, dStep)
        If sdebug <> "" Then pSim.InitializeDebug(sdebug)
        pSim.InitializePopulation(nS, nI, nR)
        ' The external infection rate is passed as 0 for every iteration.
        pSim.InitializeRates(Birth, Death, Infec, Beta, 0.0)
        pSim.SetNStages(EStages, IStages)
        nTrans += pSim.Calculate() 'Update the number of infections...
        ' The shared header comes from the first iteration's time points, so times 0, 0.5 and 1
        ' give T0,T0.5,T1. Later rows line up with it because every iteration is built with the
        ' same dDur and dStep.
        If i = 0 Then 'Set the time series...
          SimTime = pSim.SimulationTimeSeriesT : stg = "T" & SimTime(0)
          For K = 1 To SimTime.GetUpperBound(0) : stg &= ",T" & SimTime(K) : Next K
          pSSW.WriteLine(stg) : pERSW.WriteLine(stg) : pISSW.WriteLine(stg)
          pNSW.WriteLine(stg) : pPersSW.WriteLine(stg)
        End If
        FadeOutTime(i) = pSim.SimulationTimeToFirstFadeout
        ExtinctionTime(i) = pSim.SimulationTimeToExtinction
        ExtInf(i) = pSim.SimulationExternalInfectionCount
        TransCnt(i) = pSim.SimulationTransmissionCount
        MaxI(i) = pSim.SimulationMaximumInfectious
        TimeToMaxI(i) = pSim.SimulationTimeToMaxInfectious
        myS = pSim.SimulationTimeSeriesS : stg = myS(0)
        For j = 1 To myS.GetUpperBound(0) : stg &= "," & myS(j) : Next j
        pSSW.WriteLine(stg)
        myI = pSim.SimulationTimeSeriesR : stg = myI(0)
        For j = 1 To myI.GetUpperBound(0) : stg &= "," & myI(j) : Next j
        pERSW.WriteLine(stg)
        myI = pSim.SimulationTimeSeriesI : stg = myI(0)
        For j = 1 To myI.GetUpperBound(0) : stg &= "," & myI(j) : Next j
        pISSW.WriteLine(stg)
        myN = pSim.SimulationTimeSeriesN : stg = myN(0)
        For j = 1 To myN.GetUpperBound(0) : stg &= "," & myN(j) : Next j
        pNSW.WriteLine(stg)
        myP = pSim.SimulationTimeSeriesPersistence : stg = myP(0)
        For j = 1 To myP.GetUpperBound(0) : stg &= "," & myP(j) : Next j
        pPersSW.WriteLine(stg)
        For j = 0 To pSim.MsgLog.MessageCount - 1
          MsgLog.AddMessage(pSim.MsgLog.MessageText(j), pSim.MsgLog.MessageType(j))
          ' An error message from the simulation ends the loop after this iteration's rows are
          ' written, so the files hold rows up to and including the failing one.
          If pSim.MsgLog.MessageType(j) = SEMessageType.mtError Then bErrorCondition = True
        Next j
        If bErrorCondition = True Then Exit For
        System.Windows.Forms.Application.DoEvents()
        ' Cancelling returns 0 with the files partly written; Finally closes them, but the
        ' statistics and summary output are skipped.
        If G_CANCEL_ALL_PROCESSING = True Then Return 0
        pSim = Nothing
      Next i
      ' The raw files are closed before the statistics and summary steps run, and each variable is
      ' cleared so Finally does not close it a second time.
      pSSW.Close() : pSSW = Nothing : pSStream.Close() : pSStream = Nothing
      pERSW.Close() : pERSW = Nothing : pERStream.Close() : pERStream = Nothing
      pISSW.Close() : pISSW = Nothing : pISStream.Close() : pISStream = Nothing
      pNSW.Close() : pNSW = Nothing : pNStream.Close() : pNStream = Nothing
      pPersSW.Close() : pPersSW = Nothing : pPersStream.Close() : pPersStream = Nothing
      Me.CalculateStatisticsB() : Me.WriteOutputB()
      MsgLog.AddMessage(nTrans & " events simulated", SEMessageType.mtMessage)
      pSim = Nothing
      Return i
    Catch ex As Exception
      Throw
    Finally
      ' On an exception or a cancel, this closes whichever writers and streams were opened, since
      ' opening could fail partway through the five files.
      Me.InformProgress(0)
      If pSSW IsNot Nothing Then pSSW.Close()
      If pSStream IsNot Nothing Then pSStream.Close()
      If pERSW IsNot Nothing Then pERSW.Close()
      If pERStream IsNot Nothing Then pERStream.Close()
      If pISSW IsNot Nothing Then pISSW.Close()
      If pISStream IsNot Nothing Then pISStream.Close()
      If pNSW IsNot Nothing Then pNSW.Close()
      If pNStream IsNot Nothing Then pNStream.Close()
      If pPersSW IsNot Nothing Then pPersSW.Close()
      If pPersStream IsNot Nothing Then pPersStream.Close()
    End Try
  End Function
End Class 'EpiSimController...
End Namespace
