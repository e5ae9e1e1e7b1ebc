' Turns the raw per-iteration simulation output into per-time-step summary statistics and writes
' them out as CSV tables. CalculateStatisticsB reads five raw CSV files from the folder named by
' sOutFolder plus "_raw". Each file holds one row per iteration and one column per time step, and
' it is read in blocks of 100 columns so only one slice is in memory at a time. Each column's
' values across iterations pass through one shared MAStatistics instance, and the results go into
' the class arrays StatsS, StatsE, StatsI, StatsN, FadeOutProp and ExtinctionProp. WriteOutputB
' writes those arrays, plus per-iteration arrays such as FadeOutTime and ExtinctionTime, to CSV
' files inside sOutFolder.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports GardaTia.RENVILIA.File
Imports GardaTia.RENVILIA.Math
Imports ESRI.ArcGIS.Carto
Imports GardaTia.RENVILIA.Teste


Namespace RENVILIA.Epi
Partial Friend Class EpiSimController
    Inherits BTProgressMonitor

#Region "Members"
#End Region

#Region "Calculate Statistics"
    ''' <summary>
    ''' Runs five passes, one per raw file, each built on the same block-reading loop; the status
    ''' text names the pass and the progress bar restarts at 0 for each one.
    ''' </summary>
    Private Sub CalculateStatisticsB()
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Try
            Dim iLoops As Integer
            Dim iLoopSize As Integer = 100
            Dim TimeStepResults() As Integer
            Dim data(,) As Integer
            Dim i, j, k, m As Integer
            Dim lData As Integer
            Dim fields() As String
            Dim iOffset As Integer
            ' Gives the number of 100-column blocks. With 250 time steps, Int(250 / 100) + 1 = 3
            ' blocks of 100, 100 and 50. An exact multiple such as 200 still gives 3, and the last
            ' block then has size 0, so that pass reopens the file and reads no columns.
            iLoops = Int((SimTime.GetUpperBound(0) + 1) / iLoopSize) + 1
            lData = 0
            Dim Stats As New MAStatistics
            ReDim TimeStepResults(Iters - 1)
            ' Each stats table has one row per time step and eight columns: mean, std dev, min,
            ' max, lower quantile, upper quantile, median, std err.
            If bS Then
                ReDim StatsS(SimTime.GetUpperBound(0), 7)
            End If
            If bE Then
                ReDim StatsE(SimTime.GetUpperBound(0), 7)
            End If
            If bI Then
                ReDim StatsI(SimTime.GetUpperBound(0), 7)
            End If
            If bN Then
                ReDim StatsN(SimTime.GetUpperBound(0), 7)
            End If
            ReDim FadeOutProp(SimTime.GetUpperBound(0))
            ReDim ExtinctionProp(SimTime.GetUpperBound(0))

            ' m2 is the absolute time-step row in the tables; it keeps counting across blocks
            ' while j restarts at 0 in every block.
            Dim m2 As Integer
            m2 = 0
            iLoopSize = 100
            lData = 0
            For i = 0 To iLoops - 1
                StatusMessage = "Calculating statistics (1 of 5)"
                InformProgress(Int(((i + 1) * 100) / (iLoops)))
                ' Only the final block can be short. Its size is what remains after i full blocks,
                ' and the formula depends on iLoopSize still being 100 at this point.
                If i = iLoops - 1 Then
                    iLoopSize = SimTime.GetUpperBound(0) - (i * iLoopSize) + 1
                End If
                ' Rows are iterations and columns are this block's time steps; ReDim zero-fills
                ' it, so iterations absent from the file stay 0.
                ReDim data(Iters - 1, iLoopSize - 1)
                ' The file is reopened and read from the top for every block, which trades
                ' repeated reading for holding just one block of columns.
                fs = New FileStream(sOutFolder + "_raw\rawsuscb" + sSuffix + ".csv", FileMode.Open, FileAccess.Read)
                sr = New StreamReader(fs)
                ' Skips the header row. Data fields are indexed from 0, so each row must start
                ' with time step 0 and have no label column.
                sr.ReadLine()
                iOffset = 0
                ' Every remaining line is taken as one iteration. More than Iters data lines would
                ' overflow data's first dimension and throw into the Catch.
                While sr.EndOfStream = False
                    fields = sr.ReadLine.Split(",")
                    For j = 0 To iLoopSize - 1
                        ' lData is the absolute column of the block's first time step, so block 2
                        ' reads fields 100 to 199; a short row or a non-integer field throws.
                        data(iOffset, j) = CInt(fields(lData + j))
                    Next
                    iOffset += 1
                End While
                lData += iLoopSize
                sr.Close()
                ' Clearing the references after closing keeps the Finally block from closing them
                ' again.
                sr = Nothing
                fs.Close()
                fs = Nothing
                For j = 0 To data.GetUpperBound(1)
                    ReDim TimeStepResults(Iters - 1)
                    For k = 0 To Iters - 1
                        TimeStepResults(k) = data(k, j)
                    Next
                    ' The shared MAStatistics instance receives this time step's Iters values, and
                    ' its results are read immediately after.
                    Stats.InputData(TimeStepResults, True, 0.025)
                    ' Statistics are computed for every column even when bS is off; only the store
                    ' is skipped, and m2 still advances.
                    If bS Then
                        StatsS(m2, 0) = Stats.Mean
                        StatsS(m2, 1) = Stats.StdDev
                        StatsS(m2, 2) = Stats.Minimum
                        StatsS(m2, 3) = Stats.Maximum
                        StatsS(m2, 4) = Stats.QuantileLower
                        StatsS(m2, 5) = Stats.QuantileUpper
                        StatsS(m2, 6) = Stats.Median
                        StatsS(m2, 7) = Stats.StdErr
                    End If
                    m2 += 1
                    ' Lets the UI process pending events between columns so the form stays
                    ' responsive.
                    Application.DoEvents()
                Next
            Next

            ' Unlike the other passes, this one is skipped entirely when bE is off, so its raw
            ' file is never opened.
            If bE Then
                m2 = 0
                iLoopSize = 100
                lData = 0
                For i = 0 To iLoops - 1
                    StatusMessage = "Calculating statistics (2 of 5)"
                    InformProgress(Int(((i + 1) * 100) / (iLoops)))
                    If i = iLoops - 1 Then
                        iLoopSize = SimTime.GetUpperBound(0) - (i * iLoopSize) + 1
                    End If
                    ReDim data(Iters - 1, iLoopSize - 1)
                    fs = New FileStream(sOutFolder + "_raw\rawexpb" + sSuffix + ".csv", FileMode.Open, FileAccess.Read)
                    sr = New StreamReader(fs)
                    sr.ReadLine()
                    iOffset = 0
                    While sr.EndOfStream = False
                        fields = sr.ReadLine.Split(",")
                        For j = 0 To iLoopSize - 1
                            data(iOffset, j) = CInt(fields(lData + j))
                        Next
                        iOffset += 1
                    End While
                    lData += iLoopSize
                    sr.Close()
                    sr = Nothing
                    fs.Close()
                    fs = Nothing
                    For j = 0 To data.GetUpperBound(1)
                        ReDim TimeStepResults(Iters - 1)
                        For k = 0 To Iters - 1
                            TimeStepResults(k) = data(k, j)
                        Next
                        Stats.InputData(TimeStepResults, True, 0.025)
                        StatsE(m2, 0) = Stats.Mean
                        StatsE(m2, 1) = Stats.StdDev
                        StatsE(m2, 2) = Stats.Minimum
                        StatsE(m2, 3) = Stats.Maximum
                        StatsE(m2, 4) = Stats.QuantileLower
                        StatsE(m2, 5) = Stats.QuantileUpper
                        StatsE(m2, 6) = Stats.Median
                        StatsE(m2, 7) = Stats.StdErr
                        m2 += 1
                        Application.DoEvents()
                    Next
                Next
            End If

            ' Like the first pass, this one always reads its file and computes statistics, storing
            ' them only when bI is set.
            m2 = 0
            iLoopSize = 100
            lData = 0
            For i = 0 To iLoops - 1
                StatusMessage = "Calculating statistics (3 of 5)"
                InformProgress(Int(((i + 1) * 100) / (iLoops)))
                If i = iLoops - 1 Then
                    iLoopSize = SimTime.GetUpperBound(0) - (i * iLoopSize) + 1
                End If
                ReDim data(Iters - 1, iLoopSize - 1)
                fs = New FileStream(sOutFolder + "_raw\rawinfb" + sSuffix + ".csv", FileMode.Open, FileAccess.Read)
                sr = New StreamReader(fs)
                sr.ReadLine()
                iOffset = 0
                While sr.EndOfStream = False
                    fields = sr.ReadLine.Split(",")
                    For j = 0 To iLoopSize - 1
                        data(iOffset, j) = CInt(fields(lData + j))
                    Next
                    iOffset += 1
                End While
                lData += iLoopSize
                sr.Close()
                sr = Nothing
                fs.Close()
                fs = Nothing
                For j = 0 To data.GetUpperBound(1)
                    ReDim TimeStepResults(Iters - 1)
                    For k = 0 To Iters - 1
                        TimeStepResults(k) = data(k, j)
                    Next
                    Stats.InputData(TimeStepResults, True, 0.025)
                    If bI Then
                        StatsI(m2, 0) = Stats.Mean
                        StatsI(m2, 1) = Stats.StdDev
                        StatsI(m2, 2) = Stats.Minimum
                        StatsI(m2, 3) = Stats.Maximum
                        StatsI(m2, 4) = Stats.QuantileLower
                        StatsI(m2, 5) = Stats.QuantileUpper
                        StatsI(m2, 6) = Stats.Median
                        StatsI(m2, 7) = Stats.StdErr
                    End If
                    m2 += 1
                    Application.DoEvents()
                Next
            Next

            ' Besides the statistics, this pass counts how many iterations are at 0 for each time
            ' step and stores that share in ExtinctionProp.
            m2 = 0
            iLoopSize = 100
            lData = 0
            For i = 0 To iLoops - 1
                StatusMessage = "Calculating statistics (4 of 5)"
                InformProgress(Int(((i + 1) * 100) / (iLoops)))
                If i = iLoops - 1 Then
                    iLoopSize = SimTime.GetUpperBound(0) - (i * iLoopSize) + 1
                End If
                ReDim data(Iters - 1, iLoopSize - 1)
                fs = New FileStream(sOutFolder + "_raw\rawnb" + sSuffix + ".csv", FileMode.Open, FileAccess.Read)
                sr = New StreamReader(fs)
                sr.ReadLine()
                iOffset = 0
                While sr.EndOfStream = False
                    fields = sr.ReadLine.Split(",")
                    For j = 0 To iLoopSize - 1
                        data(iOffset, j) = CInt(fields(lData + j))
                    Next
                    iOffset += 1
                End While
                lData += iLoopSize
                sr.Close()
                sr = Nothing
                fs.Close()
                fs = Nothing
                ' Sized once per block here and overwritten per column, since every element is
                ' reassigned before InputData.
                ReDim TimeStepResults(Iters - 1)
                For j = 0 To data.GetUpperBound(1)
                    k = 0
                    For m = 0 To Iters - 1
                        TimeStepResults(m) = data(m, j)
                        ' k counts the zero entries for this time step; for example, 3 zeros with
                        ' Iters = 20 gives ExtinctionProp = 0.15.
                        If (TimeStepResults(m) = 0) Then k += 1
                    Next
                    Stats.InputData(TimeStepResults, True, 0.025)
                    If bN Then
                        StatsN(m2, 0) = Stats.Mean
                        StatsN(m2, 1) = Stats.StdDev
                        StatsN(m2, 2) = Stats.Minimum
                        StatsN(m2, 3) = Stats.Maximum
                        StatsN(m2, 4) = Stats.QuantileLower
                        StatsN(m2, 5) = Stats.QuantileUpper
                        StatsN(m2, 6) = Stats.Median
                        StatsN(m2, 7) = Stats.StdErr
                    End If
                    ' The / operator is floating-point division, so the proportion is not
                    ' truncated to an integer.
                    ExtinctionProp(m2) = k / Iters
                    m2 += 1
                    Application.DoEvents()
                Next
            Next

            ' This last pass uses no MAStatistics; it only sums each time-step column to derive
            ' FadeOutProp.
            m2 = 0
            lData = 0
            iLoopSize = 100
            For i = 0 To iLoops - 1
                StatusMessage = "Calculating statistics (5 of 5)"
                InformProgress(Int(((i + 1) * 100) / (iLoops)))
                If i = iLoops - 1 Then
                    iLoopSize = SimTime.GetUpperBound(0) - (i * iLoopSize) + 1
                End If
                ReDim data(Iters - 1, iLoopSize - 1)
                fs = New FileStream(sOutFolder + "_raw\rawpersb" + sSuffix + ".csv", FileMode.Open, FileAccess.Read)
                sr = New StreamReader(fs)
                sr.ReadLine()
                iOffset = 0
                While sr.EndOfStream = False
                    fields = sr.ReadLine.Split(",")
                    For j = 0 To iLoopSize - 1
                        data(iOffset, j) = CInt(fields(lData + j))
                    Next
                    iOffset += 1
                End While
                lData += iLoopSize
                sr.Close()
                sr = Nothing
                fs.Close()
                fs = Nothing
                For j = 0 To data.GetUpperBound(1)
                    k = 0
                    For m = 0 To Iters - 1
                        k += data(m, j)
                    Next
                    ' The proportion is Iters minus the column sum, divided by Iters: with Iters =
                    ' 10 and a sum of 7, the result is 0.3.
                    FadeOutProp(m2) = (Iters - k) / Iters
                    m2 += 1
                Next
                ' DoEvents runs once per block here, not once per column as in the other passes.
                Application.DoEvents()
            Next

        Catch ex As Exception
            ' Any failure, such as a missing file, a short row or a bad number, ends the whole
            ' calculation here; the arrays keep whatever was filled before it.
            Call Initialization.ShowErrorMessage(ex)     ' handles any suprises.
        Finally
            ' Only streams still open because an exception interrupted a block reach these closes.
            If sr IsNot Nothing Then sr.Close()
            If fs IsNot Nothing Then fs.Close()
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Writes one CSV per enabled stats table, then the fade-out and extinction summaries, the
    ''' per-time-step proportions and a per-iteration table. FileMode.Create overwrites any earlier
    ''' files of the same name.
    ''' </summary>
    Private Sub WriteOutputB()
        Dim Stats As New MAStatistics
        Dim s As String = ""
        Try
            Dim fs As FileStream
            Dim stw As StreamWriter
            Dim i As Integer

            If bS Then
                ' Output goes inside sOutFolder, while CalculateStatisticsB read its input from
                ' the separate folder sOutFolder plus "_raw".
                fs = New FileStream(sOutFolder & "\susc" & sSuffix & ".csv", FileMode.Create)
                stw = New StreamWriter(fs)
                ' Header columns follow the 0 to 7 order of the stats table, with CILOWER and
                ' CIUPPER holding QuantileLower and QuantileUpper.
                stw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
                ' One row per time step, labelled with SimTime(i), matching the row index m2 used
                ' when the table was filled.
                For i = 0 To SimTime.GetUpperBound(0)
                    stw.WriteLine(CStr(SimTime(i)) & "," & CStr(StatsS(i, 0)) & "," & CStr(StatsS(i, 1)) & "," & CStr(StatsS(i, 2)) & "," & CStr(StatsS(i, 3)) & "," & CStr(StatsS(i, 4)) & "," & CStr(StatsS(i, 5)) & "," & CStr(StatsS(i, 6)) & "," & CStr(StatsS(i, 7)))
                Next i
                stw.Close()
                stw = Nothing
                fs.Close()
                fs = Nothing
            End If

            If bE Then
                fs = New FileStream(sOutFolder & "\exp" & sSuffix & ".csv", FileMode.Create)
                stw = New StreamWriter(fs)
                stw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
                For i = 0 To SimTime.GetUpperBound(0)
                    stw.WriteLine(CStr(SimTime(i)) & "," & CStr(StatsE(i, 0)) & "," & CStr(StatsE(i, 1)) & "," & CStr(StatsE(i, 2)) & "," & CStr(StatsE(i, 3)) & "," & CStr(StatsE(i, 4)) & "," & CStr(StatsE(i, 5)) & "," & CStr(StatsE(i, 6)) & "," & CStr(StatsE(i, 7)))
                Next i
                stw.Close()
                stw = Nothing
                fs.Close()
                fs = Nothing
            End If

            If bI Then
                fs = New FileStream(sOutFolder & "\inf" & sSuffix & ".csv", FileMode.Create)
                stw = New StreamWriter(fs)
                stw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
                For i = 0 To SimTime.GetUpperBound(0)
                    stw.WriteLine(CStr(SimTime(i)) & "," & CStr(StatsI(i, 0)) & "," & CStr(StatsI(i, 1)) & "," & CStr(StatsI(i, 2)) & "," & CStr(StatsI(i, 3)) & "," & CStr(StatsI(i, 4)) & "," & CStr(StatsI(i, 5)) & "," & CStr(StatsI(i, 6)) & "," & CStr(StatsI(i, 7)))
                Next i
                stw.Close()
                stw = Nothing
                fs.Close()
                fs = Nothing
            End If

            If bN Then
                fs = New FileStream(sOutFolder & "\totaln" & sSuffix & ".csv", FileMode.Create)
                stw = New StreamWriter(fs)
                stw.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
                For i = 0 To SimTime.GetUpperBound(0)
                    stw.WriteLine(CStr(SimTime(i)) & "," & CStr(StatsN(i, 0)) & "," & CStr(StatsN(i, 1)) & "," & CStr(StatsN(i, 2)) & "," & CStr(StatsN(i, 3)) & "," & CStr(StatsN(i, 4)) & "," & CStr(StatsN(i, 5)) & "," & CStr(StatsN(i, 6)) & "," & CStr(StatsN(i, 7)))
                Next i
                stw.Close()
                stw = Nothing
                fs.Close()
                fs = Nothing
            End If

            ' The fade-out summary is one row covering all iterations, built from FadeOutTime
            ' rather than from the per-time-step data.
            fs = New FileStream(sOutFolder & "\fadeout" & sSuffix & ".csv", FileMode.Create)
            stw = New StreamWriter(fs)
            stw.WriteLine("ITERS,NFADEOUT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            Stats.InputData(FadeOutTime, True, 0.025)
            Stats.NoDataValue = -1
            ' Stats.Count is written under NFADEOUT, next to the total Iters.
            stw.WriteLine(CStr(Iters) & "," & CStr(Stats.Count) & "," & CStr(Stats.Mean) & "," & CStr(Stats.StdDev) & "," & CStr(Stats.Minimum) & "," & CStr(Stats.Maximum) & "," & CStr(Stats.QuantileLower) & "," & CStr(Stats.QuantileUpper) & "," & CStr(Stats.Median) & "," & CStr(Stats.StdErr))
            stw.Close()
            stw = Nothing
            fs.Close()
            fs = Nothing

            fs = New FileStream(sOutFolder & "\extinction" & sSuffix & ".csv", FileMode.Create)
            stw = New StreamWriter(fs)
            stw.WriteLine("ITERS,NEXTINCT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
            ' Mirrors the fade-out summary, with the Count of ExtinctionTime written under
            ' NEXTINCT.
            Stats.InputData(ExtinctionTime, True, 0.025)
            Stats.NoDataValue = -1
            stw.WriteLine(CStr(Iters) & "," & CStr(Stats.Count) & "," & CStr(Stats.Mean) & "," & CStr(Stats.StdDev) & "," & CStr(Stats.Minimum) & "," & CStr(Stats.Maximum) & "," & CStr(Stats.QuantileLower) & "," & CStr(Stats.QuantileUpper) & "," & CStr(Stats.Median) & "," & CStr(Stats.StdErr))
            stw.Close()
            stw = Nothing
            fs.Close()
            fs = Nothing

            ' Joins the two proportion arrays by time step; CalculateStatisticsB sized both to
            ' SimTime's length.
            fs = New FileStream(sOutFolder & "\fadeextprop" & sSuffix & ".csv", FileMode.Create)
            stw = New StreamWriter(fs)
            stw.WriteLine("TIME,FADEOUT,EXTINCT")
            For i = 0 To SimTime.GetUpperBound(0)
                stw.WriteLine(CStr(SimTime(i)) & "," & CStr(FadeOutProp(i)) & "," & CStr(ExtinctionProp(i)))
            Next i
            stw.Close()
            stw = Nothing
            fs.Close()
            fs = Nothing

            ' One row per iteration, numbered from 1; each of the six per-iteration arrays needs
            ' at least Iters elements.
            fs = New FileStream(sOutFolder & "\iterstats" & sSuffix & ".csv", FileMode.Create)
            stw = New StreamWriter(fs)
            stw.WriteLine("ITER,FADEOUT,EXTINCT,TRANSMISSIONS,EXTERNALINFCNT,MAXI,TIMETOMAXI")
            For i = 0 To Iters - 1
                stw.WriteLine(CStr(i + 1) & "," & CStr(FadeOutTime(i)) & "," & CStr(ExtinctionTime(i)) & "," & CStr(TransCnt(i)) & "," & CStr(ExtInf(i)) & "," & CStr(MaxI(i)) & "," & CStr(TimeToMaxI(i)))
            Next i
            stw.Close()
            stw = Nothing
            fs.Close()
            fs = Nothing

        Catch ex As Exception
            ' A failure here skips the remaining files and leaves the ones already written in
            ' place.
            Call Initialization.ShowErrorMessage(ex)     ' handles any suprises.
        End Try
    End Sub

End Class
End Namespace
