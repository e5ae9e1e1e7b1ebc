' Runs a stochastic epidemic model many times with the same inputs and turns the runs into
' statistics and CSV files, with one runner for each model variant. Each runner makes a new
' simulation object for every run and sets it up with optional debug, population, rates, then
' stages. It calls Calculate2, copies the run's summary values into controller arrays shared by
' index, forwards the run's log messages, and then checks for errors and cancellation. After the
' loop it calls the shared statistics and output methods and writes one extra per-run count CSV.
' Iters, EStages, IStages, sOutFolder and sSuffix are shared with the rest of the class.
#Region "Imports"
Imports System
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.BaseClasses
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.Display
Imports Microsoft.Win32
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geoprocessor
#End Region

Namespace RENVILIA.Epi

    Partial Friend Class EpiSimController
        Inherits BTProgressMonitor


#Region "Valvatec 2 simulation"
        ''' <summary>
        ''' Runs Iters independent Valvatec2 simulations with identical parameters. It keeps each
        ''' run's S, E, I, N and persistence series plus per-run summaries, then writes statistics,
        ''' output and a per-run incubator count file. It returns 0 on cancel, otherwise Iters.
        ''' </summary>
        Friend Function RunValvatec2(dDur As Double, dStep As Double, Birth As Double, Death As Double, Expos As Double, ExposSlow As Double, ProportionSlow As Double, _
            Infec As Double, Beta As Double, nS As Integer, nE As Integer, nI As Integer, ExternalInfection As Double, Optional ByVal sdebug As String = "") As Integer
            ' Running total of the values returned by Calculate2 across all runs, reported at the
            ' end as the number of events simulated; it is a Long so that many large runs can be
            ' summed.
            Dim ISim As Long
            Dim Iter As Integer
            Dim Simul As EpiStochSimValvatec2
            Dim nNormIncub() As Integer
            Dim nSlowIncub() As Integer

            ' Every per-run array is sized to Iters and indexed by run number, so slot k of SimsS,
            ' FadeOutTime, MaxI and the rest all describe the same run. With Iters = 0, ReDim to
            ' -1 gives empty arrays and neither loop runs.
            ReDim SimsS(Iters - 1)
            ReDim SimsE(Iters - 1)
            ReDim SimsI(Iters - 1)
            ReDim SimsN(Iters - 1)
            ReDim SimsP(Iters - 1) 'array added 5/10/2011

            ' Controller-level summary arrays that CalculateStatistics and WriteOutput read after
            ' the loop, so they must be filled before those calls.
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1) 'added 7/11/12
            ReDim TimeToMaxI(Iters - 1) 'added 7/11/12

            ' These two counts are local and feed only the nincubators file written after the
            ' loop.
            ReDim nNormIncub(Iters - 1)
            ReDim nSlowIncub(Iters - 1)

            ' Set true here because this runner fills SimsS to SimsN; the runners that keep no
            ' time series set them false.
            Me.bS = True
            Me.bE = True
            Me.bI = True
            Me.bN = True

            Try
                Me.StatusMessage = "Simulating..."

                For Iter = 0 To Iters - 1
                    ' The / operator divides as Double before CInt rounds, so with Iters = 3 the
                    ' runs report 33, 67 and 100.
                    Me.InformProgress(CInt(((Iter + 1) * 100) / (Iters)))

                    ' A new object per run means each run starts from its own initial population
                    ' and counters instead of the previous run's end state.
                    Simul = New EpiStochSimValvatec2(dDur, dStep)

                    ' Debug setup runs only when a debug value is given; the default empty string
                    ' skips it.
                    If sdebug <> "" Then
                        Simul.InitializeDebug(sdebug)
                    End If
                    ' Population, rates and stage counts are all set before Calculate2, which uses
                    ' them. EStages and IStages come from the controller and are the same for
                    ' every run.
                    Simul.InitializePopulation(nS, nE, nI)
                    ' Arguments are positional, so ProportionSlow goes before ExposSlow here,
                    ' which is not the order of this method's own parameters.
                    Simul.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionSlow, ExposSlow, ExternalInfection)
                    Simul.SetNStages(EStages, IStages)
                    ' Calculate2 runs the whole simulation and returns its event count, which is
                    ' added to ISim.
                    ISim = ISim + Simul.Calculate2()

                    ' Only the first run's time axis is kept. Every run is built with the same
                    ' dDur and dStep.
                    If Iter = 0 Then
                        SimTime = Simul.SimulationTimeSeriesT
                    End If
                    ' Each run's whole series is stored by reference, so memory grows with Iters
                    ' times the series length.
                    SimsS(Iter) = Simul.SimulationTimeSeriesS
                    SimsE(Iter) = Simul.SimulationTimeSeriesE
                    SimsI(Iter) = Simul.SimulationTimeSeriesI

                    SimsN(Iter) = Simul.SimulationTimeSeriesN
                    SimsP(Iter) = Simul.SimulationTimeSeriesPersistence

                    FadeOutTime(Iter) = Simul.SimulationTimeToFirstFadeout
                    ExtinctionTime(Iter) = Simul.SimulationTimeToExtinction
                    nNormIncub(Iter) = Simul.NumberNormalIncubators
                    nSlowIncub(Iter) = Simul.NumberSlowIncubators
                    ExtInf(Iter) = Simul.SimulationExternalInfectionCount
                    TransCnt(Iter) = Simul.SimulationTransmissionCount
                    MaxI(Iter) = Simul.SimulationMaximumInfectious 'added 7/11/12
                    TimeToMaxI(Iter) = Simul.SimulationTimeToMaxInfectious 'added 7/11/12

                    ' Copies every message from the run's log into the controller's log in order.
                    ' Any message of error type sets bErrorCondition, which these runners never
                    ' clear.
                    For iMsg As Integer = 0 To Simul.MsgLog.MessageCount - 1
                        Me.MsgLog.AddMessage(Simul.MsgLog.MessageText(iMsg), Simul.MsgLog.MessageType(iMsg))
                        If Simul.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then Me.bErrorCondition = True
                    Next iMsg

                    ' An error stops the loop early, but statistics and files are still produced
                    ' afterwards. Slots for runs not reached keep their default values.
                    If Me.bErrorCondition Then Exit For
                    ' Letting the UI handle events here is what allows a cancel request to set
                    ' G_CANCEL_ALL_PROCESSING before the check below.
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling returns 0 right away and skips statistics and every output file.
                    ' The Finally block still resets progress.
                    If G_CANCEL_ALL_PROCESSING Then Return 0
                Next Iter

                ' Statistics must be computed from the filled arrays before WriteOutput writes
                ' them.
                CalculateStatistics()
                WriteOutput()


                ' FileMode.Create overwrites any earlier file of the same name in sOutFolder.
                Dim f As New IO.FileStream(sOutFolder & "\nincubators" & sSuffix & ".csv", IO.FileMode.Create)
                Dim fout As New StreamWriter(f)
                fout.WriteLine("ITER,NNORMAL,NSLOW,PROPSLOW")
                For Iter = 0 To Iters - 1
                    ' Each row gives the run number counted from 1 and the slow share; 3 slow and
                    ' 7 normal give 3 / 10 = 0.3. When both counts are 0, the Double division 0 /
                    ' 0 gives NaN.
                    fout.WriteLine((Iter + 1) & "," & nNormIncub(Iter) & "," & nSlowIncub(Iter) & "," & (nSlowIncub(Iter) / (nSlowIncub(Iter) + nNormIncub(Iter))))
                Next Iter
                fout.Close()
                fout = Nothing
                f.Close()
                f = Nothing

                ' Logged only after all output has been written.
                Me.MsgLog.AddMessage(ISim & " events simulated", SEMessageType.mtMessage)

                ' Destroy simulation object...
                Simul = Nothing

                ' The file loop has just run past its last index, so Iter equals Iters here; with
                ' Iters = 5 this returns 5, even after an early error exit.
                Return Iter

            Catch ex As Exception
                ' Rethrow keeps the original exception and stack for the caller; the Catch adds no
                ' handling.
                Throw
            Finally
                ' Runs on success, cancel and exception alike, so the progress bar always goes
                ' back to 0.
                Me.InformProgress(0)

            End Try
        End Function

#End Region


        ''' <summary>
        ''' Runs Iters Valvatec3_2 simulations. This variant takes no duration or step and keeps
        ''' no time series, only per-run summaries and normal versus carrier infectious counts. It
        ''' writes through WriteOutputC.
        ''' </summary>
        Friend Function RunValvatec3_2(Birth As Double, Death As Double, Expos As Double, ProportionCarrier As Double, Infec As Double, Beta As Double, nS As Integer, _
                                     nE As Integer, nI As Integer, ExternalInfection As Double, InitAsCarrier As Boolean, RQ As Double) As Integer

            ' Same loop shape as RunValvatec2, but the constructor takes no duration or step.
            Dim ISim As Long
            Dim Iter As Integer
            Dim Simul As EpiStochSimValvatec3_2
            Dim nCarrierInfec() As Integer
            Dim nNormalInfec() As Integer

            ' SimsS to SimsP are not resized here, so they keep whatever an earlier runner left in
            ' them.
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1) 'added 7/11/12
            ReDim TimeToMaxI(Iters - 1) 'added 7/11/12

            ReDim nNormalInfec(Iters - 1)
            ReDim nCarrierInfec(Iters - 1)

            Me.bS = False
            Me.bE = False
            Me.bI = False
            Me.bN = False

            Try
                Me.StatusMessage = "Simulating..."

                For Iter = 0 To Iters - 1
                    Me.InformProgress(CInt(((Iter + 1) * 100) / (Iters)))

                    ' A new object each run; there is no debug option in this variant.
                    Simul = New EpiStochSimValvatec3_2()

                    'added 1/6/2015
                    Simul.InitializeAsCarrier = InitAsCarrier

                    ' The carrier start flag is set just before this call, so it is in place
                    ' during population setup.
                    Simul.InitializePopulation(nS, nE, nI)
                    ' The extra RQ value is passed between the carrier proportion and external
                    ' infection.
                    Simul.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionCarrier, RQ, ExternalInfection)
                    Simul.SetNStages(EStages, IStages)
                    ' Calculate2 here is called without the time-series steps the other runners
                    ' use; only its event count is summed.
                    ISim = ISim + Simul.Calculate2()

                    FadeOutTime(Iter) = Simul.SimulationTimeToFirstFadeout
                    ExtinctionTime(Iter) = Simul.SimulationTimeToExtinction
                    ExtInf(Iter) = Simul.SimulationExternalInfectionCount
                    TransCnt(Iter) = Simul.SimulationTransmissionCount
                    MaxI(Iter) = Simul.SimulationMaximumInfectious 'added 7/11/12
                    TimeToMaxI(Iter) = Simul.SimulationTimeToMaxInfectious 'added 7/11/12
                    nNormalInfec(Iter) = Simul.NumberNormalInfectious
                    nCarrierInfec(Iter) = Simul.NumberCarrierInfectious

                    For iMsg As Integer = 0 To Simul.MsgLog.MessageCount - 1
                        Me.MsgLog.AddMessage(Simul.MsgLog.MessageText(iMsg), Simul.MsgLog.MessageType(iMsg))
                        If Simul.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then Me.bErrorCondition = True
                    Next iMsg

                    If Me.bErrorCondition Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                    If G_CANCEL_ALL_PROCESSING Then Return 0

                    ' Destroy simulation object...
                    Simul = Nothing
                Next Iter

                ' WriteOutputC is the only output step; no statistics call comes first in this
                ' runner.
                WriteOutputC()

                ' Same file name and header as RunValvatec3, so running either one replaces the
                ' other's file for the same folder and suffix.
                Dim f As New IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim fout As New StreamWriter(f)
                fout.WriteLine("ITER,NNORMAL,NCARRIER,PROPCARRIER")
                For Iter = 0 To Iters - 1
                    ' Carrier share per run; 2 carriers and 6 normal give 2 / 8 = 0.25, and 0 of
                    ' each gives NaN.
                    fout.WriteLine((Iter + 1) & "," & nNormalInfec(Iter) & "," & nCarrierInfec(Iter) & "," & (nCarrierInfec(Iter) / (nCarrierInfec(Iter) + nNormalInfec(Iter))))
                Next Iter
                fout.Close()
                fout = Nothing
                f.Close()
                f = Nothing

                Me.MsgLog.AddMessage(ISim & " events simulated", SEMessageType.mtMessage)

                ' Destroy simulation object...
                Simul = Nothing

                ' As in the other runners, Iter equals Iters after the file loop.
                Return Iter

            Catch ex As Exception
                Throw
            Finally
                Me.InformProgress(0)

            End Try
        End Function


        ''' <summary>
        ''' Same model as RunValvatec3, but each run's S, E, I, N and persistence series are
        ''' streamed to raw CSV rows instead of held for all runs. The summaries then go through
        ''' CalculateStatisticsB and WriteOutputB.
        ''' </summary>
        Friend Function RunValvatec3B(dDur As Double, dStep As Double, Birth As Double, Death As Double, Expos As Double, ProportionCarrier As Double, Infec As Double, _
                 Beta As Double, nS As Integer, nE As Integer, nI As Integer, ExternalInfection As Double, InitAsCarrier As Boolean, Optional ByVal sDebug As String = "") As Integer

            Dim ISim As Long
            Dim Iter As Integer
            Dim Simul As EpiStochSimValvatec3
            Dim nCarrierInfec() As Integer
            Dim nNormalInfec() As Integer

            ' Buffers reused for each row: sData holds the CSV line being built, and aSeries and
            ' bP hold the current run's series.
            Dim sData As String = ""
            Dim aSeries() As Integer
            Dim bP() As Byte

            ' Only summary arrays are sized; the series go straight to disk, so memory does not
            ' grow with Iters times the series length.
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1) 'added 7/11/12
            ReDim TimeToMaxI(Iters - 1) 'added 7/11/12

            ReDim nNormalInfec(Iters - 1)
            ReDim nCarrierInfec(Iters - 1)

            'added 8/17/2015
            Dim fS As New IO.FileStream(sOutFolder & "_raw\rawsuscb" & sSuffix & ".csv", FileMode.Create)
            ' The raw files are written to a sibling folder named sOutFolder plus "_raw", not a
            ' subfolder; with sOutFolder "results" the first goes to results_raw\rawsuscb plus the
            ' suffix. That folder must already exist, or opening the stream throws before the Try
            ' is reached.
            Dim fSout As New StreamWriter(fS)
            Dim fE As New IO.FileStream(sOutFolder & "_raw\rawexpb" & sSuffix & ".csv", FileMode.Create)
            Dim fEout As New StreamWriter(fE)
            Dim fI As New IO.FileStream(sOutFolder & "_raw\rawinfb" & sSuffix & ".csv", FileMode.Create)
            Dim fIout As New StreamWriter(fI)
            Dim fN As New IO.FileStream(sOutFolder & "_raw\rawnb" & sSuffix & ".csv", FileMode.Create)
            Dim fNout As New StreamWriter(fN)
            Dim fP As New IO.FileStream(sOutFolder & "_raw\rawpersb" & sSuffix & ".csv", FileMode.Create)
            Dim fPout As New StreamWriter(fP)

            ' Flags are set true as in RunValvatec3, even though the series are written here and
            ' not kept in SimsS to SimsN.
            Me.bS = True
            Me.bE = True
            Me.bI = True
            Me.bN = True

            Try
                Me.StatusMessage = "Simulating..."

                For Iter = 0 To Iters - 1
                    Me.InformProgress(CInt(((Iter + 1) * 100) / (Iters)))

                    Simul = New EpiStochSimValvatec3(dDur, dStep)

                    If sDebug <> "" Then
                        Simul.InitializeDebug(sDebug)
                    End If

                    'added 1/6/2015
                    Simul.InitializeAsCarrier = InitAsCarrier

                    Simul.InitializePopulation(nS, nE, nI)
                    Simul.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionCarrier, ExternalInfection)
                    Simul.SetNStages(EStages, IStages)
                    ISim = ISim + Simul.Calculate2()

                    ' The header row is built once from the first run's time axis, prefixed with
                    ' T. Times 0 and 0.5 give "T0,T0.5". All five raw files share this
                    ' header.
                    If Iter = 0 Then
                        ' SimTime is still set for later use by the statistics and output methods.
                        SimTime = Simul.SimulationTimeSeriesT

                        'add these lines 8/18/2015
                        sData = "T" & SimTime(0)
                        ' Starts at index 1 because index 0 was written without a leading comma.
                        For t As Integer = 1 To SimTime.GetUpperBound(0)
                            sData = sData & ",T" & SimTime(t)
                        Next
                        fSout.WriteLine(sData)
                        fEout.WriteLine(sData)
                        fIout.WriteLine(sData)
                        fNout.WriteLine(sData)
                        fPout.WriteLine(sData)
                    End If

                    FadeOutTime(Iter) = Simul.SimulationTimeToFirstFadeout
                    ExtinctionTime(Iter) = Simul.SimulationTimeToExtinction

                    ExtInf(Iter) = Simul.SimulationExternalInfectionCount
                    TransCnt(Iter) = Simul.SimulationTransmissionCount
                    MaxI(Iter) = Simul.SimulationMaximumInfectious 'added 7/11/12
                    TimeToMaxI(Iter) = Simul.SimulationTimeToMaxInfectious 'added 7/11/12
                    nNormalInfec(Iter) = Simul.NumberNormalInfectious
                    nCarrierInfec(Iter) = Simul.NumberCarrierInfectious

                    ' Each run adds one row to each raw file, so row k plus 1 of every file, after
                    ' the header, is run k.
                    aSeries = Simul.SimulationTimeSeriesS
                    ' The Integer is turned into text when assigned to a String. Later elements
                    ' are added with a comma before each one.
                    sData = aSeries(0)
                    For i As Integer = 1 To aSeries.GetUpperBound(0)
                        sData = sData & "," & aSeries(i)
                    Next

                    ' The row is written at once, so the next run can reuse sData.
                    fSout.WriteLine(sData)

                    'write exposed


                    aSeries = Simul.SimulationTimeSeriesE
                    sData = aSeries(0)
                    For i As Integer = 1 To aSeries.GetUpperBound(0)
                        sData = sData & "," & aSeries(i)
                    Next

                    fEout.WriteLine(sData)

                    'write infectious
                    aSeries = Simul.SimulationTimeSeriesI
                    sData = aSeries(0)
                    For i As Integer = 1 To aSeries.GetUpperBound(0)
                        sData = sData & "," & aSeries(i)
                    Next

                    fIout.WriteLine(sData)

                    'write N
                    aSeries = Simul.SimulationTimeSeriesN
                    sData = aSeries(0)
                    For i As Integer = 1 To aSeries.GetUpperBound(0)
                        sData = sData & "," & aSeries(i)
                    Next

                    fNout.WriteLine(sData)
                    'end add

                    'write persistence array
                    bP = Simul.SimulationTimeSeriesPersistence
                    'added 1/3/2015
                    sData = bP(0)
                    ' Persistence values are Bytes and are written as their numbers.
                    For i As Integer = 1 To bP.GetUpperBound(0)
                        sData = sData & "," & bP(i)
                    Next
                    fPout.WriteLine(sData)
                    'end added 1/3/2015

                    For iMsg As Integer = 0 To Simul.MsgLog.MessageCount - 1
                        Me.MsgLog.AddMessage(Simul.MsgLog.MessageText(iMsg), Simul.MsgLog.MessageType(iMsg))
                        If Simul.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then Me.bErrorCondition = True
                    Next iMsg

                    ' Rows for runs already done stay in the raw files when the loop stops on an
                    ' error.
                    If Me.bErrorCondition Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                    ' On cancel the raw files keep the rows written so far; the Finally block
                    ' closes the writers.
                    If G_CANCEL_ALL_PROCESSING Then Return 0

                    ' Destroy simulation object...
                    Simul = Nothing

                Next Iter


                ' Each writer is closed and set to Nothing so the Finally block will not close it
                ' again. The raw files are complete before the statistics step runs.
                fSout.Close()
                fSout = Nothing

                fS.Close()
                fS = Nothing

                fEout.Close()
                fEout = Nothing

                fE.Close()
                fE = Nothing

                fIout.Close()
                fIout = Nothing

                fI.Close()
                fI = Nothing

                fNout.Close()
                fNout = Nothing

                fN.Close()
                fN = Nothing

                fPout.Close()
                fPout = Nothing

                fP.Close()
                fP = Nothing

                ' The B versions of statistics and output work from the summary arrays and
                ' SimTime, since SimsS to SimsP were not filled here.
                CalculateStatisticsB()
                WriteOutputB()


                ' Same ninfectious file name as RunValvatec3 and RunValvatec3_2.
                Dim f As New IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim fout As New StreamWriter(f)
                fout.WriteLine("ITER,NNORMAL,NCARRIER,PROPCARRIER")
                For Iter = 0 To Iters - 1
                    fout.WriteLine((Iter + 1) & "," & nNormalInfec(Iter) & "," & nCarrierInfec(Iter) & "," & (nCarrierInfec(Iter) / (nCarrierInfec(Iter) + nNormalInfec(Iter))))
                Next Iter
                fout.Close()
                fout = Nothing
                f.Close()
                f = Nothing

                Me.MsgLog.AddMessage(ISim & " events simulated", SEMessageType.mtMessage)

                ' Destroy simulation object...
                Simul = Nothing

                ' As in the other runners, Iter equals Iters after the file loop.
                Return Iter

            Catch ex As Exception
                Throw
            Finally
                Me.InformProgress(0)
                ' Only writers still set are closed here, which covers cancel and exceptions
                ' during the loop.
                If fSout IsNot Nothing Then fSout.Close()
                If fEout IsNot Nothing Then fEout.Close()
                If fIout IsNot Nothing Then fIout.Close()
                If fNout IsNot Nothing Then fNout.Close()
                If fPout IsNot Nothing Then fPout.Close()

            End Try
        End Function

#Region "Valvatec 3 simulation"
        ''' <summary>
        ''' Runs Iters Valvatec3 simulations and keeps every run's series in SimsS..SimsP for
        ''' CalculateStatistics and WriteOutput. It also writes normal versus carrier infectious
        ''' counts per run.
        ''' </summary>
        Friend Function RunValvatec3(dDur As Double, dStep As Double, Birth As Double, Death As Double, Expos As Double, ProportionCarrier As Double, Infec As Double, _
         Beta As Double, nS As Integer, nE As Integer, nI As Integer, ExternalInfection As Double, InitAsCarrier As Boolean, Optional ByVal sDebug As String = "") As Integer

            Dim ISim As Long
            Dim Iter As Integer
            Dim Simul As EpiStochSimValvatec3
            Dim nCarrierInfec() As Integer
            Dim nNormalInfec() As Integer

            ' Sizes all five series arrays, so CalculateStatistics and WriteOutput see one entry
            ' per run for this model.
            ReDim SimsS(Iters - 1)
            ReDim SimsE(Iters - 1)
            ReDim SimsI(Iters - 1)
            ReDim SimsN(Iters - 1)
            ReDim SimsP(Iters - 1) 'array added 5/10/2011

            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1) 'added 7/11/12
            ReDim TimeToMaxI(Iters - 1) 'added 7/11/12

            ReDim nNormalInfec(Iters - 1)
            ReDim nCarrierInfec(Iters - 1)

            Me.bS = True
            Me.bE = True
            Me.bI = True
            Me.bN = True

            Try
                Me.StatusMessage = "Simulating..."

                For Iter = 0 To Iters - 1
                    Me.InformProgress(CInt(((Iter + 1) * 100) / (Iters)))

                    Simul = New EpiStochSimValvatec3(dDur, dStep)

                    If sDebug <> "" Then
                        Simul.InitializeDebug(sDebug)
                    End If

                    'added 1/6/2015
                    Simul.InitializeAsCarrier = InitAsCarrier

                    Simul.InitializePopulation(nS, nE, nI)
                    Simul.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionCarrier, ExternalInfection)
                    Simul.SetNStages(EStages, IStages)
                    ISim = ISim + Simul.Calculate2()

                    ' The time axis comes from the first run only, as in RunValvatec2.
                    If Iter = 0 Then
                        SimTime = Simul.SimulationTimeSeriesT
                    End If
                    SimsS(Iter) = Simul.SimulationTimeSeriesS
                    SimsE(Iter) = Simul.SimulationTimeSeriesE
                    SimsI(Iter) = Simul.SimulationTimeSeriesI
                    SimsN(Iter) = Simul.SimulationTimeSeriesN

                    'add this line 5/10/2011
                    SimsP(Iter) = Simul.SimulationTimeSeriesPersistence

                    FadeOutTime(Iter) = Simul.SimulationTimeToFirstFadeout
                    ExtinctionTime(Iter) = Simul.SimulationTimeToExtinction
                    nNormalInfec(Iter) = Simul.NumberNormalInfectious
                    nCarrierInfec(Iter) = Simul.NumberCarrierInfectious
                    ExtInf(Iter) = Simul.SimulationExternalInfectionCount
                    TransCnt(Iter) = Simul.SimulationTransmissionCount
                    MaxI(Iter) = Simul.SimulationMaximumInfectious 'added 7/11/12
                    TimeToMaxI(Iter) = Simul.SimulationTimeToMaxInfectious 'added 7/11/12

                    For iMsg As Integer = 0 To Simul.MsgLog.MessageCount - 1
                        Me.MsgLog.AddMessage(Simul.MsgLog.MessageText(iMsg), Simul.MsgLog.MessageType(iMsg))
                        If Simul.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then Me.bErrorCondition = True
                    Next iMsg

                    If Me.bErrorCondition Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                    If G_CANCEL_ALL_PROCESSING Then Return 0
                Next Iter

                ' The order is the same as RunValvatec2: fill the arrays, compute statistics, then
                ' write.
                CalculateStatistics()
                WriteOutput()


                ' Per-run normal and carrier infectious counts, written after the main output.
                Dim f As New IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim fout As New StreamWriter(f)
                fout.WriteLine("ITER,NNORMAL,NCARRIER,PROPCARRIER")
                For Iter = 0 To Iters - 1
                    fout.WriteLine((Iter + 1) & "," & nNormalInfec(Iter) & "," & nCarrierInfec(Iter) & "," & (nCarrierInfec(Iter) / (nCarrierInfec(Iter) + nNormalInfec(Iter))))
                Next Iter
                fout.Close()
                fout = Nothing
                f.Close()
                f = Nothing

                Me.MsgLog.AddMessage(ISim & " events simulated", SEMessageType.mtMessage)

                ' Destroy simulation object...
                Simul = Nothing

                ' As in the other runners, Iter equals Iters after the file loop.
                Return Iter

            Catch ex As Exception
                Throw
            Finally
                Me.InformProgress(0)

            End Try
        End Function

#End Region


#Region "Valvatec 4 simulation 2"
        ''' <summary>
        ''' Runs Iters Valvatec4_2 simulations with no time series kept. It writes summaries
        ''' through WriteOutputC and a per-run normal versus immune count file.
        ''' </summary>
        Friend Function RunValvatec4_2(Birth As Double, Death As Double, Expos As Double, ProportionImmune As Double, Infec As Double, Beta As Double, nS As Integer, _
                                  nE As Integer, nI As Integer, ExternalInfection As Double) As Integer

            ' Same loop shape as RunValvatec3_2. nCarrierInfec is reused to hold the immune
            ' counts.
            Dim ISim As Long
            Dim Iter As Integer
            Dim Simul As EpiStochSimValvatec4_2
            Dim nCarrierInfec() As Integer
            Dim nNormalInfec() As Integer

            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)


            ReDim MaxI(Iters - 1) 'added 7/11/12
            ReDim TimeToMaxI(Iters - 1) 'added 7/11/12

            ReDim nNormalInfec(Iters - 1)
            ReDim nCarrierInfec(Iters - 1)

            ' No time series are kept, so the series flags are cleared.
            Me.bS = False
            Me.bE = False
            Me.bI = False
            Me.bN = False

            Try
                Me.StatusMessage = "Simulating..."

                For Iter = 0 To Iters - 1
                    Me.InformProgress(CInt(((Iter + 1) * 100) / (Iters)))

                    ' A new object per run; this variant has no carrier flag and no debug option.
                    Simul = New EpiStochSimValvatec4_2()

                    Simul.InitializePopulation(nS, nE, nI)
                    ' ProportionImmune goes in the slot the carrier variants use for the carrier
                    ' proportion.
                    Simul.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionImmune, ExternalInfection)
                    Simul.SetNStages(EStages, IStages)
                    ISim = ISim + Simul.Calculate2()

                    FadeOutTime(Iter) = Simul.SimulationTimeToFirstFadeout
                    ExtinctionTime(Iter) = Simul.SimulationTimeToExtinction
                    ExtInf(Iter) = Simul.SimulationExternalInfectionCount
                    TransCnt(Iter) = Simul.SimulationTransmissionCount
                    MaxI(Iter) = Simul.SimulationMaximumInfectious 'added 7/11/12
                    TimeToMaxI(Iter) = Simul.SimulationTimeToMaxInfectious 'added 7/11/12
                    nNormalInfec(Iter) = Simul.NumberNormalInfectious
                    ' The immune count goes into the array named for carriers; the file header
                    ' below labels it NIMMUNE.
                    nCarrierInfec(Iter) = Simul.NumberImmune

                    For iMsg As Integer = 0 To Simul.MsgLog.MessageCount - 1
                        Me.MsgLog.AddMessage(Simul.MsgLog.MessageText(iMsg), Simul.MsgLog.MessageType(iMsg))
                        If Simul.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then Me.bErrorCondition = True
                    Next iMsg

                    If Me.bErrorCondition Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                    If G_CANCEL_ALL_PROCESSING Then Return 0

                    ' Destroy simulation object...
                    Simul = Nothing
                Next Iter

                ' Output goes through WriteOutputC, with no statistics call first, as in
                ' RunValvatec3_2.
                WriteOutputC()

                Dim f As New IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim fout As New StreamWriter(f)
                ' Same ninfectious file name as the carrier runners, but the columns are immune
                ' counts and the immune share; 4 immune and 12 normal give 0.25.
                fout.WriteLine("ITER,NNORMAL,NIMMUNE,PROPIMMUNE")
                For Iter = 0 To Iters - 1
                    fout.WriteLine((Iter + 1) & "," & nNormalInfec(Iter) & "," & nCarrierInfec(Iter) & "," & (nCarrierInfec(Iter) / (nCarrierInfec(Iter) + nNormalInfec(Iter))))
                Next Iter
                fout.Close()
                fout = Nothing
                f.Close()
                f = Nothing

                Me.MsgLog.AddMessage(ISim & " events simulated", SEMessageType.mtMessage)

                ' Destroy simulation object...
                Simul = Nothing

                ' As in the other runners, Iter equals Iters after the file loop.
                Return Iter

            Catch ex As Exception
                Throw
            Finally
                Me.InformProgress(0)

            End Try
        End Function

#End Region

    End Class

End Namespace
