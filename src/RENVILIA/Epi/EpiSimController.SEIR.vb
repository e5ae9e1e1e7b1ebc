' Runs a stochastic SEIR simulation Iters times and writes the results as CSV files. Each run
' entry point sizes the class's per-iteration arrays to Iters and builds a new simulation object
' for each iteration. It copies that object's scalar results and log messages back, and stops
' early on a logged error or on the global cancel flag. RunSEIR and RunSEIRDeaths stream each
' iteration's time series into raw files as they go, and RunSEIRDeaths also writes death timings.
' RunSEIR2 keeps only the scalars and then calls WriteOutputC, which reads the same shared arrays
' to write summary and per-iteration tables. Progress is reported through the inherited
' InformProgress and always reset to 0 when a run ends.
Option Strict Off
Option Explicit On

Imports System
Imports System.IO
Imports System.Windows.Forms
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi
  Partial Friend Class EpiSimController
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Writes three CSV files to sOutFolder, each named with sSuffix: one-row summaries of
    ''' FadeOutTime and of ExtinctionTime, then one row per iteration. It reads the shared arrays as
    ''' they were left by the last run, so it must be called after they have been sized and filled.
    ''' </summary>
    Private Sub WriteOutputC()
      Dim fs As FileStream
      Dim i As Integer
      Dim sbuf As String
      Dim stats As New MAStatistics
      sbuf = ""
      Dim sw As StreamWriter
      Try
        '******************************************************************************************
        '* SUMMARY STATS OF FADE OUT TIMES
        '******************************************************************************************
        fs = New FileStream(sOutFolder + "\fadeout" + sSuffix + ".csv", FileMode.Create)
        sw = New StreamWriter(fs)
        sw.WriteLine("ITERS,NFADEOUT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
        ' The same MAStatistics instance is fed FadeOutTime here and ExtinctionTime below. Each
        ' data row lists its values in the same order as the header above it, and the first column
        ' is Iters rather than a count taken from the statistics.
        stats.InputData(FadeOutTime, True, 0.025)
        stats.NoDataValue = -1
        sw.WriteLine("" & Iters _
                     & "," & stats.Count _
                     & "," & stats.Mean _
                     & "," & stats.StdDev _
                     & "," & stats.Minimum _
                     & "," & stats.Maximum _
                     & "," & stats.QuantileLower _
                     & "," & stats.QuantileUpper _
                     & "," & stats.Median _
                     & "," & stats.StdErr _
                     )
        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing
        ' Same layout as the fade-out summary, but computed from ExtinctionTime and written to its
        ' own file.
        fs = New FileStream(sOutFolder + "\extinction" + sSuffix + ".csv", FileMode.Create)
        sw = New StreamWriter(fs)
        sw.WriteLine("ITERS,NEXTINCT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
        stats.InputData(ExtinctionTime, True, 0.025)
        stats.NoDataValue = -1
        sw.WriteLine("" & Iters _
                     & "," & stats.Count _
                     & "," & stats.Mean _
                     & "," & stats.StdDev _
                     & "," & stats.Minimum _
                     & "," & stats.Maximum _
                     & "," & stats.QuantileLower _
                     & "," & stats.QuantileUpper _
                     & "," & stats.Median _
                     & "," & stats.StdErr _
                     )
        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing
        ' One row per iteration, numbered from 1. Each column comes from the shared array at the
        ' same index.
        fs = New FileStream(sOutFolder + "\iterstats" + sSuffix + ".csv", FileMode.Create)
        sw = New StreamWriter(fs)
        sw.WriteLine("ITER,FADEOUT,EXTINCT,TRANSMISSIONS,EXTERNALINFCNT,MAXI,TIMETOMAXI,BIRTHCNT,DEATHCNT")
        ' Every array read here must hold at least Iters elements, which each Run function ensures
        ' by its ReDim calls.
        For i = 0 To Iters - 1
          sw.WriteLine("" & (i + 1) _
                       & "," & FadeOutTime(i) _
                       & "," & ExtinctionTime(i) _
                       & "," & TransCnt(i) _
                       & "," & ExtInf(i) _
                       & "," & MaxI(i) _
                       & "," & TimeToMaxI(i) _
                       & "," & If(BirthCnt Is Nothing, -1, BirthCnt(i)) _
                       & "," & If(DeathCnt Is Nothing, -1, DeathCnt(i)) _
                       )
        Next i
        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing
      Catch exc As Exception
        ' The exception is reported to the user and not rethrown, so a caller such as RunSEIR2
        ' carries on as if the write had succeeded.
        Call ShowErrorMessage(exc)
      End Try
    End Sub
    ''' <summary>
    ''' Runs the compartmental simulation once per iteration and streams five time series into
    ''' separate raw files. It returns the number of the loop counter: Iters after a full run, the
    ''' zero-based index of the iteration whose log held an error, or 0 when cancelled.
    ''' </summary>
    Friend Function RunSEIR(ByVal dDur As Double, ByVal dStep As Double, _
                      ByVal Birth As Double, ByVal Death As Double, _
                      ByVal Expos As Double, ByVal Infec As Double, _
                      ByVal Beta As Double, _
                      ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, ByVal nR As Integer, _
              Optional ByVal sdebug As String = "") As Integer
      Dim st() As Integer
      Dim sp() As Byte
      Dim fs As FileStream
      Dim fse As FileStream
      Dim fsi As FileStream
      Dim fsn As FileStream
      Dim fsp As FileStream
      Dim obiter As EpiStochSimSEIR
      Dim calls As Long
      Dim i As Integer
      Dim j As Integer
      Dim k As Integer
      Dim sbuf As String
      Dim swn As StreamWriter
      Dim swi As StreamWriter
      Dim swe As StreamWriter
      Dim sws As StreamWriter
      Dim swp As StreamWriter
      sbuf = ""
      ' Sizing to Iters elements (indices 0 to Iters-1) discards the previous run's values.
      ' BirthCnt and DeathCnt are not resized here.
      ReDim FadeOutTime(Iters - 1)
      ReDim ExtinctionTime(Iters - 1)
      ReDim ExtInf(Iters - 1)
      ReDim TransCnt(Iters - 1)
      ReDim MaxI(Iters - 1)
      ReDim TimeToMaxI(Iters - 1)
      '******************************************************************************************
      '* TIME SERIES INPUTS
      '******************************************************************************************
      fs = New FileStream(sOutFolder & "_raw\rawsuscb" + sSuffix + ".csv", FileMode.Create)
      swn = New StreamWriter(fs)
      fse = New FileStream(sOutFolder & "_raw\rawexpb" + sSuffix + ".csv", FileMode.Create)
      swe = New StreamWriter(fse)
      fsi = New FileStream(sOutFolder & "_raw\rawinfb" + sSuffix + ".csv", FileMode.Create)
      swi = New StreamWriter(fsi)
      fsn = New FileStream(sOutFolder & "_raw\rawnb" + sSuffix + ".csv", FileMode.Create)
      sws = New StreamWriter(fsn)
      fsp = New FileStream(sOutFolder & "_raw\rawpersb" + sSuffix + ".csv", FileMode.Create)
      swp = New StreamWriter(fsp)

      '******************************************************************************************
      '* SKIP OUTPUT ACCORDING TO USER PREFERENCES
      '******************************************************************************************
      bS = True
      bE = True
      bI = True
      bN = True

      '******************************************************************************************
      '* RR SIMULATIONS
      '******************************************************************************************
      Try
        StatusMessage = "Simulating..."
        For i = 0 To Iters - 1
          ' Integer percentage of iterations started: with Iters = 3, i = 0 gives 100/3 = 33.3,
          ' reported as 33, and i = 1 gives 66.7, reported as 67.
          InformProgress(CInt(((i + 1) * 100) / Iters))
          ' A fresh simulation object per iteration keeps runs independent. Debug setup,
          ' population, rates, stage counts and then Calculate are called in this order before any
          ' result property is read.
          obiter = New EpiStochSimSEIR(dDur, dStep)
          If sdebug <> "" Then
            obiter.InitializeDebug(sdebug)
          End If
          obiter.InitializePopulation(nS, nE, nI, nR)
          obiter.InitializeRates(Birth, Death, Expos, Infec, Beta, 0)
          obiter.SetNStages(EStages, IStages)
          ' Calculate's return value is summed across all iterations into a Long and reported as
          ' the number of events simulated once the loop ends.
          calls = calls + obiter.Calculate()
          ' Only the first iteration's time vector becomes the header of all five files; for
          ' example, SimTime {0, 0.5, 1} gives "TIME,T0,T0.5,T1".
          If i = 0 Then
            '******************************************************************************************
            '* WRITE OUT CONTENT TO HEADER OF RAW CSV FILE - THIS ASSUMES THAT THE TIME (DAY) VALUES
            '* DON'T CHANGE BETWEEN ITERATIONS
            '******************************************************************************************
            SimTime = obiter.SimulationTimeSeriesT
            sbuf = "TIME"
            For j = 0 To SimTime.GetUpperBound(0)
              sbuf = sbuf & ",T" & SimTime(j)
            Next
            swn.WriteLine(sbuf)
            swe.WriteLine(sbuf)
            swi.WriteLine(sbuf)
            sws.WriteLine(sbuf)
            swp.WriteLine(sbuf)
          End If
          '******************************************************************************************
          '* SET STATS ESTIMATES OF THIS ITERATION
          '******************************************************************************************
          FadeOutTime(i) = obiter.SimulationTimeToFirstFadeout
          ExtinctionTime(i) = obiter.SimulationTimeToExtinction
          ExtInf(i) = obiter.SimulationExternalInfectionCount
          TransCnt(i) = obiter.SimulationTransmissionCount
          MaxI(i) = obiter.SimulationMaximumInfectious
          TimeToMaxI(i) = obiter.SimulationTimeToMaxInfectious
          '******************************************************************************************
          '* TIME-SERIES VECTOR DATA FROM THIS ITERATION
          '******************************************************************************************
          st = obiter.SimulationTimeSeriesS
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          swn.WriteLine(sbuf)
          st = obiter.SimulationTimeSeriesE
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          swe.WriteLine(sbuf)
          st = obiter.SimulationTimeSeriesI
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          swi.WriteLine(sbuf)
          st = obiter.SimulationTimeSeriesN
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          sws.WriteLine(sbuf)
          sp = obiter.SimulationTimeSeriesPersistence
          sbuf = "" & (i + 1) & "," & sp(0)
          For j = 1 To sp.GetUpperBound(0)
            sbuf = sbuf & "," & sp(j)
          Next
          swp.WriteLine(sbuf)

          ' The child's messages are appended to this controller's log in order. Any error message
          ' sets the shared bErrorCondition, which is not cleared anywhere in this method.
          For k = 0 To obiter.MsgLog.MessageCount - 1
            MsgLog.AddMessage(obiter.MsgLog.MessageText(k), obiter.MsgLog.MessageType(k))
            If (obiter.MsgLog.MessageType(k) = SEMessageType.mtError) Then
              bErrorCondition = True
            End If
          Next k

          ' The failing iteration's rows are already written when the loop ends. The loop counter
          ' keeps that iteration's index, which becomes the return value.
          If (bErrorCondition = True) Then
            Exit For
          End If

          ' Lets the form process pending events between iterations, which is how
          ' G_CANCEL_ALL_PROCESSING can change while this loop runs.
          Application.DoEvents()

          ' On cancel the writers are closed here and 0 is returned; Exit Function still runs the
          ' Finally block, which resets progress.
          If (G_CANCEL_ALL_PROCESSING = True) Then
            swn.Close()
            swe.Close()
            swi.Close()
            sws.Close()
            swp.Close()
            RunSEIR = 0
            Exit Function
          End If

          obiter = Nothing
        Next i

        ' Each writer is set to Nothing after closing, so the Finally block only closes writers
        ' that this normal path did not reach.
        swn.Close()
        swn = Nothing
        fs.Close()
        fs = Nothing

        swe.Close()
        swe = Nothing
        fse.Close()
        fse = Nothing

        swi.Close()
        swi = Nothing
        fsi.Close()
        fsi = Nothing

        sws.Close()
        sws = Nothing
        fsn.Close()
        fsn = Nothing

        swp.Close()
        swp = Nothing
        fsp.Close()
        fsp = Nothing

        MsgLog.AddMessage(calls & " events simulated", SEMessageType.mtMessage)
        obiter = Nothing
        ' After a complete For loop the counter has passed its last value, so Iters = 10 returns
        ' 10.
        RunSEIR = i
      Catch e As Exception
        ' Rethrows the original exception unchanged, so the Finally block still closes the files
        ' and resets progress.
        Throw
      Finally
        InformProgress(0)
        ' A failed run leaves the raw files open as well; close them so their rows are kept and a
        ' later run can write them again.
        If Not swn Is Nothing Then swn.Close()
        If Not swe Is Nothing Then swe.Close()
        If Not swi Is Nothing Then swi.Close()
        If Not sws Is Nothing Then sws.Close()
        If Not swp Is Nothing Then swp.Close()
      End Try
    End Function

    ''' <summary>
    ''' Same loop as RunSEIR, plus a per-iteration record of death times. Here DeathCnt is the
    ''' parameter, the number of deaths to record, and it hides the class array of the same name
    ''' within this method. Return values follow RunSEIR.
    ''' </summary>
    Friend Function RunSEIRDeaths(ByVal dDur As Double, ByVal dStep As Double, _
                      ByVal Birth As Double, ByVal Death As Double, _
                      ByVal Expos As Double, ByVal Infec As Double, _
                      ByVal Beta As Double, _
                      ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, ByVal nR As Integer, _
                      ByVal DeathCnt As Integer, _
              Optional ByVal sdebug As String = "") As Integer
      Dim st() As Integer
      Dim sp() As Byte
      Dim dt() As Double
      Dim fs As FileStream
      Dim fse As FileStream
      Dim fsi As FileStream
      Dim fsn As FileStream
      Dim fsp As FileStream
      Dim std As FileStream
      Dim obiter As EpiStochSimSEIR
      Dim calls As Long
      Dim i As Integer
      Dim j As Integer
      Dim k As Integer
      Dim sbuf As String
      Dim swn As StreamWriter
      Dim swi As StreamWriter
      Dim swe As StreamWriter
      Dim sws As StreamWriter
      Dim swp As StreamWriter
      Dim swd As StreamWriter
      sbuf = ""
      ReDim FadeOutTime(Iters - 1)
      ReDim ExtinctionTime(Iters - 1)
      ReDim ExtInf(Iters - 1)
      ReDim TransCnt(Iters - 1)
      ReDim MaxI(Iters - 1)
      ReDim TimeToMaxI(Iters - 1)
      '******************************************************************************************
      '* TIME SERIES INPUTS
      '******************************************************************************************
      fs = New FileStream(sOutFolder + "\rawsuscb" + sSuffix + ".csv", FileMode.Create)
      swn = New StreamWriter(fs)
      fse = New FileStream(sOutFolder + "\rawexpb" + sSuffix + ".csv", FileMode.Create)
      swe = New StreamWriter(fse)
      fsi = New FileStream(sOutFolder + "\rawinfb" + sSuffix + ".csv", FileMode.Create)
      swi = New StreamWriter(fsi)
      fsn = New FileStream(sOutFolder + "\rawnb" + sSuffix + ".csv", FileMode.Create)
      sws = New StreamWriter(fsn)
      fsp = New FileStream(sOutFolder + "\rawpersb" + sSuffix + ".csv", FileMode.Create)
      swp = New StreamWriter(fsp)
      std = New FileStream(sOutFolder + "\deathtimings" + sSuffix + ".csv", FileMode.Create)
      swd = New StreamWriter(std)
      '******************************************************************************************
      '* SKIP OUTPUT ACCORDING TO USER PREFERENCES
      '******************************************************************************************
      bS = True
      bE = True
      bI = True
      bN = True

      '******************************************************************************************
      '* RR SIMULATIONS
      '******************************************************************************************
      Try
        StatusMessage = "Simulating..."
        For i = 0 To Iters - 1
          InformProgress(CInt(((i + 1) * 100) / Iters))
          obiter = New EpiStochSimSEIR(dDur, dStep)
          If sdebug <> "" Then
            obiter.InitializeDebug(sdebug)
          End If
          obiter.InitializePopulation(nS, nE, nI, nR)
          obiter.InitializeRates(Birth, Death, Expos, Infec, Beta, 0)
          ' Requested before Calculate so that SimulationDeathTimes is available afterwards.
          obiter.RecordDeathTimes(DeathCnt)
          obiter.SetNStages(EStages, IStages)
          calls = calls + obiter.Calculate()
          If i = 0 Then
            '******************************************************************************************
            '* WRITE OUT CONTENT TO HEADER OF RAW CSV FILE - THIS ASSUMES THAT THE TIME (DAY) VALUES
            '* DON'T CHANGE BETWEEN ITERATIONS
            '******************************************************************************************
            sbuf = "ITER,OBSIZE,OBDUR,MAXI,TIMEMAXI"
            For j = 1 To DeathCnt
              sbuf = sbuf & ",DTIME" & j
            Next
            swd.WriteLine(sbuf)
            SimTime = obiter.SimulationTimeSeriesT
            sbuf = "TIME"
            For j = 0 To SimTime.GetUpperBound(0)
              sbuf = sbuf & ",T" & SimTime(j)
            Next
            swn.WriteLine(sbuf)
            swe.WriteLine(sbuf)
            swi.WriteLine(sbuf)
            sws.WriteLine(sbuf)
            swp.WriteLine(sbuf)
          End If
          ' OBSIZE takes the transmission count and OBDUR the time to first fade-out, followed by
          ' the peak infectious count and its time.
          sbuf = "" & (i + 1) & "," & obiter.SimulationTransmissionCount _
                 & "," & obiter.SimulationTimeToFirstFadeout _
                 & "," & obiter.SimulationMaximumInfectious _
                 & "," & obiter.SimulationTimeToMaxInfectious
          dt = obiter.SimulationDeathTimes
          ' Reads exactly DeathCnt entries, so the returned array must hold at least that many.
          For k = 0 To DeathCnt - 1
            sbuf = sbuf & "," & dt(k)
          Next k
          swd.WriteLine(sbuf)
          '******************************************************************************************
          '* SET STATS ESTIMATES OF THIS ITERATION
          '******************************************************************************************
          FadeOutTime(i) = obiter.SimulationTimeToFirstFadeout
          ExtinctionTime(i) = obiter.SimulationTimeToExtinction
          ExtInf(i) = obiter.SimulationExternalInfectionCount
          TransCnt(i) = obiter.SimulationTransmissionCount
          MaxI(i) = obiter.SimulationMaximumInfectious
          TimeToMaxI(i) = obiter.SimulationTimeToMaxInfectious
          '******************************************************************************************
          '* TIME-SERIES VECTOR DATA FROM THIS ITERATION
          '******************************************************************************************
          st = obiter.SimulationTimeSeriesS
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          swn.WriteLine(sbuf)
          st = obiter.SimulationTimeSeriesE
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          swe.WriteLine(sbuf)
          st = obiter.SimulationTimeSeriesI
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          swi.WriteLine(sbuf)
          st = obiter.SimulationTimeSeriesN
          sbuf = "" & (i + 1) & "," & st(0)
          For j = 1 To st.GetUpperBound(0)
            sbuf = sbuf & "," & st(j)
          Next
          sws.WriteLine(sbuf)
          sp = obiter.SimulationTimeSeriesPersistence
          sbuf = "" & (i + 1) & "," & sp(0)
          For j = 1 To sp.GetUpperBound(0)
            sbuf = sbuf & "," & sp(j)
          Next
          swp.WriteLine(sbuf)

          For k = 0 To obiter.MsgLog.MessageCount - 1
            MsgLog.AddMessage(obiter.MsgLog.MessageText(k), obiter.MsgLog.MessageType(k))
            If (obiter.MsgLog.MessageType(k) = SEMessageType.mtError) Then
              bErrorCondition = True
            End If
          Next k

          If (bErrorCondition = True) Then
            Exit For
          End If

          Application.DoEvents()

          ' Closes the death-timings writer along with the five series writers before returning 0.
          If (G_CANCEL_ALL_PROCESSING = True) Then
            swn.Close()
            swe.Close()
            swi.Close()
            sws.Close()
            swp.Close()
            swd.Close()
            RunSEIRDeaths = 0
            Exit Function
          End If

          obiter = Nothing
        Next i

        swn.Close()
        swn = Nothing
        fs.Close()
        fs = Nothing

        swe.Close()
        swe = Nothing
        fse.Close()
        fse = Nothing

        swi.Close()
        swi = Nothing
        fsi.Close()
        fsi = Nothing

        sws.Close()
        sws = Nothing
        fsn.Close()
        fsn = Nothing

        swp.Close()
        swp = Nothing
        fsp.Close()
        fsp = Nothing

        swd.Close()
        swd = Nothing
        std.Close()
        std = Nothing

        MsgLog.AddMessage(calls & " events simulated", SEMessageType.mtMessage)
        obiter = Nothing
        RunSEIRDeaths = i
      Catch e As Exception
        Throw
      Finally
        InformProgress(0)
        ' A failed run leaves the files open as well; close them so their rows are kept and a
        ' later run can write them again.
        If Not swn Is Nothing Then swn.Close()
        If Not swe Is Nothing Then swe.Close()
        If Not swi Is Nothing Then swi.Close()
        If Not sws Is Nothing Then sws.Close()
        If Not swp Is Nothing Then swp.Close()
        If Not swd Is Nothing Then swd.Close()
      End Try
    End Function

    ''' <summary>
    ''' Runs the second simulation type, which takes no duration or step, and keeps only
    ''' per-iteration scalars, including birth and death counts. After the loop it writes the
    ''' summaries through WriteOutputC. Return values follow RunSEIR.
    ''' </summary>
    Friend Function RunSEIR2(ByVal Birth As Double, ByVal Death As Double, _
                             ByVal Expos As Double, ByVal Infec As Double, _
                             ByVal Beta As Double, _
                             ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, ByVal nR As Integer, _
                     Optional ByVal sdebug As String = "") As Integer
      Dim obiter As EpiStochSimSEIR2
      Dim calls As Long
      Dim i As Integer
      Dim j As Integer
      ReDim FadeOutTime(Iters - 1)
      ReDim ExtinctionTime(Iters - 1)
      ReDim ExtInf(Iters - 1)
      ReDim TransCnt(Iters - 1)
      ' Allocating these arrays makes WriteOutputC write real counts instead of -1.
      ReDim BirthCnt(Iters - 1)
      ReDim DeathCnt(Iters - 1)
      ReDim MaxI(Iters - 1)
      ReDim TimeToMaxI(Iters - 1)
      '******************************************************************************************
      '* SKIP OUTPUT ACCORDING TO USER PREFERENCES
      '******************************************************************************************
      bS = False
      bE = False
      bI = False
      bN = False

      '******************************************************************************************
      '* RR SIMULATIONS
      '******************************************************************************************
      Try
        StatusMessage = "Simulating..."
        For i = 0 To Iters - 1
          InformProgress(CInt(((i + 1) * 100) / Iters))
          obiter = New EpiStochSimSEIR2()
          If sdebug <> "" Then
            obiter.InitializeDebug(sdebug)
          End If
          obiter.InitializePopulation(nS, nE, nI, nR)
          obiter.InitializeRates(Birth, Death, Expos, Infec, Beta, 0)
          obiter.SetNStages(EStages, IStages)
          calls = calls + obiter.Calculate()
          FadeOutTime(i) = obiter.SimulationTimeToFirstFadeout
          ExtinctionTime(i) = obiter.SimulationTimeToExtinction
          ExtInf(i) = obiter.SimulationExternalInfectionCount
          TransCnt(i) = obiter.SimulationTransmissionCount
          BirthCnt(i) = obiter.SimulationBirthCount
          DeathCnt(i) = obiter.SimulationDeathCount
          MaxI(i) = obiter.SimulationMaximumInfectious
          TimeToMaxI(i) = obiter.SimulationTimeToMaxInfectious

          For j = 0 To obiter.MsgLog.MessageCount - 1
            MsgLog.AddMessage(obiter.MsgLog.MessageText(j), obiter.MsgLog.MessageType(j))
            If (obiter.MsgLog.MessageType(j) = SEMessageType.mtError) Then
              bErrorCondition = True
            End If
          Next j

          If (bErrorCondition = True) Then
            Exit For
          End If

          Application.DoEvents()

          ' Cancelling returns before WriteOutputC, so no summary files are written.
          If (G_CANCEL_ALL_PROCESSING = True) Then
            RunSEIR2 = 0
            Exit Function
          End If
          obiter = Nothing
        Next i

        ' Also reached after an error exit. WriteOutputC then still writes all Iters rows, and
        ' entries for iterations that never ran keep their default value of 0.
        WriteOutputC()

        MsgLog.AddMessage(calls & " events simulated", SEMessageType.mtMessage)
        obiter = Nothing
        ' Like RunSEIR, this returns Iters after a full loop or the index of the iteration that
        ' logged an error.
        RunSEIR2 = i
      Catch e As Exception
        Throw
      Finally
        InformProgress(0)
      End Try
    End Function
  End Class
End Namespace
