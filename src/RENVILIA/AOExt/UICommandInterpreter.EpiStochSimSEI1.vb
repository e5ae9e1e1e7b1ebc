Imports System.IO
Imports System.Windows.Forms

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

    ''' <summary>
    ''' Each keyword comes from Parameters and its value from Arguments at the same index. Duration,
    ''' timestep, birth, death and beta are read into Double by Visual Basic's implicit conversion
    ''' of the argument text.
    ''' </summary>
    Private Sub Cmd_epistochsimSEI1()
        Dim beta As Double
        Dim birth As Double
        Dim duration As Double
        Dim death As Double
        Dim timestep As Double

        Dim debugfile As String = ""
        Dim errormsg As String = ""
        Dim outdir As String = ""

        'defaults
        Dim niter As Integer = 1

        Dim ns As Integer = 1000

        ' The starting arrays hold one zero element, so InitializePopulation and InitializeRates
        ' get a one-element array when ne, ni, exposure or infectious is not given.
        Dim ni(0) As Integer
        Dim ne(0) As Integer
        Dim quantile As Integer

        Dim exposures(0) As Double
        Dim infectious(0) As Double

        ni(0) = 0
        ne(0) = 0

        exposures(0) = 0
        infectious(0) = 0

        Dim i, j As Integer

        'assign as appropriate
        For i = 0 To Parameters.GetUpperBound(0)
            ' A keyword that appears twice overwrites the earlier value, because later indices are
            ' assigned last.
            Select Case (Parameters(i))

                Case "debug"
                    debugfile = Arguments(i)
                Case "out"
                    outdir = Arguments(i)
                Case "duration"
                    duration = Arguments(i)
                Case "timestep"
                    timestep = Arguments(i)
                Case "ns"
                    ns = CInt(Arguments(i))
                Case "iterations"
                    niter = CInt(Arguments(i))
                Case "ne"
                    ' A value beginning with "c(" is parsed as a list by ParseParameterArray, and
                    ' ne is resized to match it. If the list holds 2 and 5, ne becomes {2, 5}. Any
                    ' other value becomes a one-element array, so 3 gives ne = {3}.
                    If Arguments(i).StartsWith("c(") Then
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        ReDim ne(ParameterArray.GetUpperBound(0))
                        For j = 0 To ParameterArray.GetUpperBound(0)
                            ne(j) = CInt(ParameterArray(j))
                        Next
                    Else
                        ' quantile only carries the scalar into the array here; it is not used as
                        ' a statistical quantile anywhere below.
                        quantile = CInt(Arguments(i))
                        ReDim ne(0)
                        ne(0) = quantile
                    End If
                Case "ni"
                    ' Same list-or-scalar rule as ne, applied to the initial infectious counts.
                    If Arguments(i).StartsWith("c(") Then
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        ReDim ni(ParameterArray.GetUpperBound(0))
                        For j = 0 To ParameterArray.GetUpperBound(0)
                            ni(j) = CInt(ParameterArray(j))
                        Next
                    Else
                        quantile = CInt(Arguments(i))
                        ReDim ni(0)
                        ni(0) = quantile
                    End If
                Case "birth"
                    birth = Arguments(i)
                Case "death"
                    death = Arguments(i)
                Case "beta"
                    beta = Arguments(i)
                Case "exposure"
                    ' Same list-or-scalar rule, but elements are converted with CDbl so fractional
                    ' rates are kept, whereas ne and ni use CInt and round.
                    If Arguments(i).StartsWith("c(") Then
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        ReDim exposures(ParameterArray.GetUpperBound(0))
                        For j = 0 To ParameterArray.GetUpperBound(0)
                            exposures(j) = CDbl(ParameterArray(j))
                        Next
                    Else
                        ReDim exposures(0)
                        exposures(0) = CDbl(Arguments(i))
                    End If
                Case "infectious"
                    If Arguments(i).StartsWith("c(") Then
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        ReDim infectious(ParameterArray.GetUpperBound(0))
                        For j = 0 To ParameterArray.GetUpperBound(0)
                            infectious(j) = CDbl(ParameterArray(j))
                        Next
                    Else
                        ReDim infectious(0)
                        infectious(0) = CDbl(Arguments(i))
                    End If
                Case Else
                    ' Unknown keywords only log a warning; parsing continues and the simulation
                    ' still runs.
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        ' The work is skipped entirely if the error flag was already set before this command, but
        ' the status label is still cleared at the end.
        If G_ERROR = False Then

            Dim a(), b(), c(), d() As System.Array
            Dim su(), td() As Double

            ReDim su(niter - 1)
            ReDim td(niter - 1)

            Dim t() As Double = Nothing
            ReDim a(niter - 1)
            ReDim b(niter - 1)
            ReDim c(niter - 1)
            ReDim d(niter - 1)

            Dim sim As GardaTia.RENVILIA.Epi.EpiStochSim1
            For i = 0 To (niter - 1)
                ' The status label updates every 20th iteration, so 50 iterations show 20/50 and
                ' 40/50. DoEvents further down lets the form repaint and respond between runs.
                If (i + 1) Mod 20 = 0 Then
                    G_GUI_CMDFRM.ToolStripStatusLabel1.Text = "Simulating (" & i + 1 & "/" & niter & ")"
                    G_GUI_CMDFRM.Refresh()
                End If
                ' A fresh model is built each iteration, so runs share only the settings parsed
                ' above; the debug file, if given, is initialised on every run's model.
                sim = New GardaTia.RENVILIA.Epi.EpiStochSim1(duration, timestep) 'initialize the model for duration and timestep
                If debugfile <> "" Then
                    sim.InitializeDebug(debugfile)
                End If
                sim.InitializePopulation(ns, ne, ni) ' initial numbers S, E, I
                sim.InitializeRates(birth, death, exposures, infectious, beta) '# births, deaths, exps, infs, tran per timestep
                Dim tsi As Long = sim.Calculate
                ' The time axis is copied from the first run only. Every run uses the same
                ' duration and timestep, and the summary below reads each run's series at the
                ' indices of this one axis.
                If i = 0 Then t = sim.SimulationTimeSeriesT
                a(i) = sim.SimulationTimeSeriesS
                b(i) = sim.SimulationTimeSeriesE
                c(i) = sim.SimulationTimeSeriesI
                d(i) = sim.SimulationTimeSeriesN
                su(i) = sim.SimulationTimeToFirstFadeout
                td(i) = sim.SimulationTimeToExtinction
                ' The model's own log is copied into this command's log. Any error-type message
                ' sets G_ERROR, which stops the loop after the current run and skips all output.
                For j = 0 To (sim.MsgLog.MessageCount - 1) ' print messages from the EpiStochSim1 class
                    MsgLog.AddMessage(sim.MsgLog.MessageText(j), sim.MsgLog.MessageType(j))
                    If sim.MsgLog.MessageType(j) = SEMessageType.mtError Then
                        G_ERROR = True
                    End If
                Next
                If G_ERROR = True Then
                    Exit For
                End If
                Application.DoEvents()
            Next

            ' After a loop that finishes normally the counter equals niter, so 100 iterations
            ' report "100 simulations completed".
            MsgLog.AddMessage(CStr(i) & " simulations completed", SEMessageType.mtMessage)

            sim = Nothing 'clean it up

            If G_ERROR = True Then
                G_GUI_CMDFRM.ToolStripStatusLabel1.Text = ""
                Exit Sub
            End If

            G_GUI_CMDFRM.ToolStripStatusLabel1.Text = "Calculating statistics"
            G_GUI_CMDFRM.Refresh()

            'now, let's summarize the run
            Dim S As New GardaTia.RENVILIA.Math.MAStatistics
            ' sd is Integer, so each series value is converted to Integer when it is gathered
            ' across runs for the statistics.
            Dim sd(niter - 1) As Integer

            ' Each table has one row per time point and eight columns in this order: mean,
            ' standard deviation, minimum, maximum, lower quantile, upper quantile, median and
            ' standard error. This matches the CSV header written later.
            Dim su_pop(t.GetUpperBound(0), 7) As Double
            Dim e_pop(t.GetUpperBound(0), 7) As Double
            Dim i_pop(t.GetUpperBound(0), 7) As Double
            Dim n_pop(t.GetUpperBound(0), 7) As Double

            For j = 0 To t.GetUpperBound(0)
                ReDim sd(niter - 1)
                For i = 0 To (niter - 1)
                    sd(i) = a(i)(j)
                Next
                Call S.InputData(sd, True, 0.025)
                su_pop(j, 0) = S.Mean
                su_pop(j, 1) = S.StdDev
                su_pop(j, 2) = S.Minimum
                su_pop(j, 3) = S.Maximum
                su_pop(j, 4) = S.QuantileLower
                su_pop(j, 5) = S.QuantileUpper
                su_pop(j, 6) = S.Median
                su_pop(j, 7) = S.StdErr

                ReDim sd(niter - 1)
                For i = 0 To (niter - 1)
                    sd(i) = b(i)(j)
                Next
                Call S.InputData(sd, True, 0.025)
                e_pop(j, 0) = S.Mean
                e_pop(j, 1) = S.StdDev
                e_pop(j, 2) = S.Minimum
                e_pop(j, 3) = S.Maximum
                e_pop(j, 4) = S.QuantileLower
                e_pop(j, 5) = S.QuantileUpper
                e_pop(j, 6) = S.Median
                e_pop(j, 7) = S.StdErr

                ReDim sd(niter - 1)
                For i = 0 To (niter - 1)
                    sd(i) = c(i)(j)
                Next
                Call S.InputData(sd, True, 0.025)
                i_pop(j, 0) = S.Mean
                i_pop(j, 1) = S.StdDev
                i_pop(j, 2) = S.Minimum
                i_pop(j, 3) = S.Maximum
                i_pop(j, 4) = S.QuantileLower
                i_pop(j, 5) = S.QuantileUpper
                i_pop(j, 6) = S.Median
                i_pop(j, 7) = S.StdErr

                ReDim sd(niter - 1)
                For i = 0 To (niter - 1)
                    sd(i) = d(i)(j)
                Next
                Call S.InputData(sd, True, 0.025)
                n_pop(j, 0) = S.Mean
                n_pop(j, 1) = S.StdDev
                n_pop(j, 2) = S.Minimum
                n_pop(j, 3) = S.Maximum
                n_pop(j, 4) = S.QuantileLower
                n_pop(j, 5) = S.QuantileUpper
                n_pop(j, 6) = S.Median
                n_pop(j, 7) = S.StdErr
            Next

            Dim fs As FileStream
            Dim fw As StreamWriter

            ' The raw file is written only with 30 or more iterations. It has a TIME column
            ' followed by S1..Sn, one column per run and one row per time point, so 30 runs give
            ' 31 columns.
            If (niter >= 30) Then
                'write out raw susceptibles file
                fs = New FileStream(outdir & "\" & "rawsusc.csv", FileMode.Create)
                fw = New StreamWriter(fs)
                Dim str As String = ""
                str = "TIME"
                For i = 0 To (niter - 1)
                    str = str & ",S" & CStr(i + 1)
                Next
                fw.WriteLine(str)
                For i = 0 To t.GetUpperBound(0)
                    str = CStr(t(i))
                    For j = 0 To (niter - 1)
                        str = str & "," & a(j)(i)
                    Next
                    fw.WriteLine(str)
                Next
                ' The writer is closed before the stream so its buffered text is flushed into the
                ' file; closing the stream first would lose that text.
                fw.Close()
                fw = Nothing
                fs.Close()
                fs = Nothing
            End If

            'write out susceptibles file
            fs = New FileStream(outdir & "\" & "susc.csv", FileMode.Create)
            fw = New StreamWriter(fs)
            fw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            For i = 0 To t.GetUpperBound(0)
                fw.WriteLine(t(i) & "," & su_pop(i, 0) & "," & su_pop(i, 1) & "," & su_pop(i, 2) & "," & su_pop(i, 3) & "," & su_pop(i, 4) & "," & su_pop(i, 5) & "," & su_pop(i, 6) & "," & su_pop(i, 7))
            Next
            fw.Close()
            fw = Nothing
            fs.Close()
            fs = Nothing

            'write out exposed file
            fs = New FileStream(outdir & "\" & "exp.csv", FileMode.Create)
            fw = New StreamWriter(fs)
            fw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            For i = 0 To t.GetUpperBound(0)
                fw.WriteLine(t(i) & "," & e_pop(i, 0) & "," & e_pop(i, 1) & "," & e_pop(i, 2) & "," & e_pop(i, 3) & "," & e_pop(i, 4) & "," & e_pop(i, 5) & "," & e_pop(i, 6) & "," & e_pop(i, 7))
            Next
            fw.Close()
            fw = Nothing
            fs.Close()
            fs = Nothing

            'write out infected file
            fs = New FileStream(outdir & "\" & "inf.csv", FileMode.Create)
            fw = New StreamWriter(fs)
            fw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            For i = 0 To t.GetUpperBound(0)
                fw.WriteLine(t(i) & "," & i_pop(i, 0) & "," & i_pop(i, 1) & "," & i_pop(i, 2) & "," & i_pop(i, 3) & "," & i_pop(i, 4) & "," & i_pop(i, 5) & "," & i_pop(i, 6) & "," & i_pop(i, 7))
            Next
            fw.Close()
            fw = Nothing
            fs.Close()
            fs = Nothing

            'write out total file
            fs = New FileStream(outdir & "\" & "totaln.csv", FileMode.Create)
            fw = New StreamWriter(fs)
            fw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            For i = 0 To t.GetUpperBound(0)
                fw.WriteLine(t(i) & "," & n_pop(i, 0) & "," & n_pop(i, 1) & "," & n_pop(i, 2) & "," & n_pop(i, 3) & "," & n_pop(i, 4) & "," & n_pop(i, 5) & "," & n_pop(i, 6) & "," & n_pop(i, 7))
            Next
            fw.Close()
            fw = Nothing
            fs.Close()
            fs = Nothing

            'write out fadeout file
            fs = New FileStream(outdir & "\" & "fadeout.csv", FileMode.Create)
            fw = New StreamWriter(fs)
            fw.WriteLine("ITERS,NFADEOUT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            ' Unlike the per-time tables, fadeout and extinction each become a single row: the
            ' iteration count, S.Count, and the same eight statistics taken over all runs' values.
            Call S.InputData(su, True, 0.025)
            S.NoDataValue = -1
            fw.WriteLine(niter & "," & S.Count & "," & S.Mean & "," & S.StdDev & "," & S.Minimum & "," & S.Maximum & "," & S.QuantileLower & "," & S.QuantileUpper & "," & S.Median & "," & S.StdErr)
            fw.Close()
            fw = Nothing
            fs.Close()
            fs = Nothing

            'write out extinction file
            fs = New FileStream(outdir & "\" & "extinction.csv", FileMode.Create)
            fw = New StreamWriter(fs)
            fw.WriteLine("ITERS,NEXTINCT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            Call S.InputData(td, True, 0.025)
            S.NoDataValue = -1
            fw.WriteLine(niter & "," & S.Count & "," & S.Mean & "," & S.StdDev & "," & S.Minimum & "," & S.Maximum & "," & S.QuantileLower & "," & S.QuantileUpper & "," & S.Median & "," & S.StdErr)
            fw.Close()
            fw = Nothing
            fs.Close()
            fs = Nothing
        End If

        ' Reached both after all files are written and when the work was skipped; the early exit
        ' on a run error clears the label itself.
        G_GUI_CMDFRM.ToolStripStatusLabel1.Text = ""
    End Sub


End Class
End Namespace
