' Two command-line tools run from the interpreter's parsed Parameters and Arguments arrays. The
' first walks each immediate subfolder of the in folder and reads every file whose name ends in
' rawsuscb.csv. For each one it writes an itersize.csv that classes every data row as 1 or 2 by
' comparing one column against a threshold. The second runs the EpiPatchOcc1 model once per
' iteration with the same inputs, gathers each run's V and T sums into matrices with one column
' per run, and writes them as an R script defining sumt and sumv. Both stop early when G_ERROR is
' already set, and on failure they set G_ERROR and either show the error under G_DEBUG or rethrow
' it.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework

Namespace RENVILIA.AOExt
Partial Class UICommandInterpreter

    Public Delegate Sub ProcessingThreadFinishedEventHandler()

    Private Sub Cmd_epistochsimvalvatecpostproc1()
        '*************************************************************************
        '* Sample for command-line execution under Windows batch file:
        '*
        '*   RENVILIA.EXE epistochsimvalvatecpostproc1 in=D:\mystochsimdir threshold=5 timestep=1000
        '*
        '*************************************************************************
        'Name           Alias           Description
        '------------------------------------------
        'USE_STOCHSIM   in=             Folder location with stochastic simulation output to post-process.
        'TIMESTEP       timestep=       Timestep around which threshold applies.
        'THRESHOLD      threshold=      Threshold used for post-processing.

        Dim i As Integer
        Dim j As Integer
        Dim data_dir As String = ""
        Dim iTimestep As Integer
        Dim iThreshold As Integer
        ' Parameters and Arguments are parallel arrays, so the key at index i goes with the value
        ' at the same index. A repeated key overwrites the earlier value, and an unknown key only
        ' logs a warning.
        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                '**************************************************
                Case "in"
                    data_dir = Arguments(i)
                    '**************************************************
                Case "timestep"
                    ' The timestep is used directly as a zero-based column index into each CSV
                    ' row, so timestep=1000 reads the 1001st field.
                    iTimestep = CInt(Arguments(i))
                    '**************************************************
                Case "threshold"
                    ' Converting through Double lets a decimal threshold through, and CInt then
                    ' rounds to nearest with halves to even, so 5.6 becomes 6 and 2.5 becomes 2.
                    iThreshold = CInt(CDbl(Arguments(i)))
                    '**************************************************
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        ' Stops before touching any file if an earlier step has flagged an error.
        If G_ERROR = True Then Exit Sub

        Try

            Dim in_fs As IO.FileStream
            Dim files_raw() As String
            Dim itercnt As Integer
            Dim currval() As String
            Dim out_fs As IO.FileStream

            If IO.Directory.Exists(data_dir) = False Then
                MsgLog.AddMessage("Folder does not exist.", SEMessageType.mtError)
                Exit Sub
            End If

            Dim subdir() As String
            Dim processcnt As Integer = 0
            ' Only one level is searched, so files lying directly in data_dir or in deeper folders
            ' are not looked at.
            subdir = IO.Directory.GetDirectories(data_dir)
            For i = 0 To subdir.GetUpperBound(0)
                files_raw = IO.Directory.GetFiles(subdir(i))
                For j = 0 To files_raw.GetUpperBound(0)
                    ' EndsWith here is case-sensitive, so a name ending in RAWSUSCB.CSV is
                    ' skipped.
                    If files_raw(j).EndsWith("rawsuscb.csv") = True Then

                        in_fs = New IO.FileStream(files_raw(j), IO.FileMode.Open, IO.FileAccess.Read)
                        Dim in_sr As New IO.StreamReader(in_fs)
                        ' Skips the header row, so each following line is one iteration.
                        in_sr.ReadLine()
                        Try
                            ' Output goes to the folder named by the path up to the last "_raw\".
                            ' For example, D:\sim\a_raw\b_rawsuscb.csv gives
                            ' D:\sim\a\itersize.csv. That folder must already exist, and
                            ' FileMode.Create overwrites any earlier itersize.csv there. If the
                            ' path has no "_raw\", LastIndexOf returns -1 and Substring throws,
                            ' and the catch closes the reader before rethrowing.
                            out_fs = New IO.FileStream(files_raw(j).Substring(0, files_raw(j).LastIndexOf("_raw\")) & "\itersize.csv", IO.FileMode.Create)
                        Catch
                            in_sr.Close()
                            Throw
                        End Try
                        Dim out_sw As New IO.StreamWriter(out_fs)
                        out_sw.WriteLine("ITER,SIZE")
                        Try
                            ' Iterations are numbered from 1 in row order, restarting at 1 for
                            ' each file.
                            itercnt = 1
                            Do Until in_sr.EndOfStream
                                currval = in_sr.ReadLine.Split(",".ToCharArray)
                                ' A value below the threshold gives size 2, otherwise 1. With
                                ' threshold=5, a value of 3 in the first row writes "1,2", and a
                                ' value of 5 writes "1,1".
                                If (CInt(currval(iTimestep)) < iThreshold) Then
                                    out_sw.WriteLine(CStr(itercnt) & ",2")
                                Else
                                    out_sw.WriteLine(CStr(itercnt) & ",1")
                                End If
                                itercnt = itercnt + 1
                            Loop

                            ' Counted only after the whole file has been converted without an
                            ' exception.
                            processcnt = processcnt + 1

                        Catch ex As Exception

                            G_ERROR = True
                            ' Under G_DEBUG the error is shown and the loop goes on to the next
                            ' file. Otherwise it propagates to the outer catch, and in both cases
                            ' Finally closes all four streams first.
                            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

                        Finally
                            ' The writer is closed before its stream so that buffered lines are
                            ' flushed to the file.
                            out_sw.Close()
                            out_sw = Nothing
                            out_fs.Close()
                            out_fs = Nothing
                            in_sr.Close()
                            in_sr = Nothing
                            in_fs.Close()
                            in_fs = Nothing
                        End Try

                    End If
                Next
            Next

            MsgLog.AddMessage(CStr(processcnt) & " files processed.", SEMessageType.mtMessage)

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

    Private Sub Cmd_epistochsimspom()
        '*************************************************************************
        '* Sample for command-line execution under Windows batch file:
        '*
        '*   RENVILIA.EXE epistochsimspom
        '*
        '*************************************************************************
        'Name           Alias           Description
        '------------------------------------------

        Dim i As Integer
        Dim bWriteData As Boolean
        Dim iWriteLimit As Integer = -1
        Dim bDebug As Boolean
        Dim sOutFile As String = ""
        Dim dBeta As Double
        Dim dDelta As Double
        Dim dKappa As Double
        Dim dPsi As Double
        Dim dMu As Double
        Dim dPhi As Double
        Dim dRho As Double
        Dim dTau As Double
        ' One run and a burn-in of 1 are used unless iterations or burnin are given.
        Dim iIterations As Integer = 1
        Dim iTimeSteps As Integer
        Dim iInitInf As Integer
        Dim iBurnIn As Integer = 1
        Dim nPop As Integer
        Dim nEnvt As Integer
        Dim sModel As String = ""
        Dim sInPopFile As String = ""
        Dim sOutTimeFile As String = ""

        bWriteData = False
        bDebug = False

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                '**************************************************
                Case "inpop"
                    sInPopFile = Arguments(i)
                    '**************************************************
                Case "out"
                    sOutFile = Arguments(i)
                    '**************************************************
                Case "model"
                    sModel = Arguments(i)
                    '**************************************************
                Case "iterations"
                    iIterations = CInt(Arguments(i))
                    '**************************************************
                Case "initinf"
                    iInitInf = CInt(Arguments(i))
                    '**************************************************
                    '**************************************************
                Case "nv"
                    ' nv sizes the V rows and nt sizes the T rows (and, without timesteps, the population read). Both
                    ' default to 0, which leaves the matrices empty.
                    nEnvt = CInt(Arguments(i))
                    '**************************************************
                Case "nt"
                    nPop = CInt(Arguments(i))
                    '**************************************************
                Case "beta"
                    dBeta = CDbl(Arguments(i))
                    '**************************************************
                Case "delta"
                    dDelta = CDbl(Arguments(i))
                    '**************************************************
                Case "kappa"
                    dKappa = CDbl(Arguments(i))
                    '**************************************************
                Case "psi"
                    dPsi = CDbl(Arguments(i))
                    '**************************************************
                Case "mu"
                    dMu = CDbl(Arguments(i))
                    '**************************************************
                Case "phi"
                    dPhi = CDbl(Arguments(i))
                    '**************************************************
                Case "rho"
                    dRho = CDbl(Arguments(i))
                    '**************************************************
                Case "tau"
                    dTau = CDbl(Arguments(i))
                    '**************************************************
                Case "timesteps"
                    iTimeSteps = CInt(Arguments(i))
                    '**************************************************
                Case "burnin"
                    iBurnIn = CInt(Arguments(i))
                    '**************************************************
                Case "writedata"
                    ' Any value beginning with T or t counts as true, such as true or TRUE.
                    ' Anything else, including yes or 1, is false.
                    If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                        bWriteData = True
                    Else
                        bWriteData = False
                    End If
                    '**************************************************
                Case "writelimit"
                    iWriteLimit = CInt(Arguments(i))
                    '**************************************************
                Case "debug"
                    If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                        bDebug = True
                    Else
                        bDebug = False
                    End If
                    '**************************************************
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If G_ERROR = True Then Exit Sub

        Try

            Dim mystime As New UIProcessTimer(True)
            Dim vVector(,) As Double
            Dim tVector(,) As Double
            Dim myEpi As GardaTia.RENVILIA.Epi.EpiPatchOcc1
            Dim execCnt As Integer
            Dim fs As IO.FileStream
            Dim sw As IO.StreamWriter
            Dim sBuf As String

            ' Rows are the V or T entries and columns are runs, so column execCnt holds run
            ' execCnt+1. For example, nt=2 and iterations=3 give a 2 by 3 tVector.
            ReDim vVector(0 To nEnvt - 1, 0 To iIterations - 1)
            ReDim tVector(0 To nPop - 1, 0 To iIterations - 1)
            ' The model runs timesteps steps (default nt), of which the first nt are written.
            If iTimeSteps = 0 Then iTimeSteps = nPop

            For execCnt = 0 To iIterations - 1

                ' A new model instance is created for every run, and all of its inputs are set
                ' before Calculate.
                myEpi = New GardaTia.RENVILIA.Epi.EpiPatchOcc1
                myEpi.InitialInfections = iInitInf
                myEpi.WriteDebugFile = bDebug
                ' Each run's own data files sit beside the output script, e.g. out_run2_iter1_infm.csv.
                myEpi.SetOutput(IO.Path.GetDirectoryName(IO.Path.GetFullPath(sOutFile)), IO.Path.GetFileNameWithoutExtension(sOutFile) & "_run" & CStr(execCnt + 1))
                myEpi.SetPopulationData2(sInPopFile, iTimeSteps)
                ' The three zeros fill the arguments between phi and rho, which this command does
                ' not take from the command line.
                myEpi.SetParameters(dBeta, dDelta, dKappa, dPsi, dMu, dPhi, 0, 0, 0, dRho, dTau, iBurnIn)

                myEpi.Calculate(sModel)
                ' writelimit caps the runs whose data are written; -1 (the default) writes every run.
                If bWriteData AndAlso (iWriteLimit < 0 OrElse execCnt < iWriteLimit) Then myEpi.WriteSimulatedData()

                ' Copies this run's sums into its column, read after Calculate and after any data
                ' writing.
                For i = 0 To nEnvt - 1
                    vVector(i, execCnt) = myEpi.SumVVector(i)
                Next
                For i = 0 To nPop - 1
                    tVector(i, execCnt) = myEpi.SumTVector(i)
                Next

                ' Model messages are forwarded to this log. An error message sets G_ERROR, but the
                ' remaining runs and the script writing still go ahead.
                For i = 0 To myEpi.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(myEpi.MsgLog.MessageText(i), myEpi.MsgLog.MessageType(i))
                    If myEpi.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
                Next

            Next

            sBuf = ""

            ' The script is written only after all runs finish, and FileMode.Create replaces an
            ' existing file.
            fs = New IO.FileStream(sOutFile, IO.FileMode.Create)
            sw = New IO.StreamWriter(fs)

            ' R indexes from 1, hence i+1. Each row becomes one assignment, e.g. sumt[1,] <-
            ' c(4,7,5) for three runs.
            sw.WriteLine("sumt <- matrix(0, nrow=" & CStr(nPop) & ", ncol=" & CStr(iIterations) & ")")
            sBuf = ""
            For i = 0 To nPop - 1
                sBuf = "sumt[" & CStr(i + 1) & ",] <- c("
                For execCnt = 0 To iIterations - 1
                    ' InvariantCulture keeps a dot as the decimal mark, so 0.5 is never written as
                    ' 0,5, which would clash with the comma separators.
                    sBuf = sBuf & tVector(i, execCnt).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                Next
                ' Drops the trailing comma left by the inner loop.
                sw.WriteLine(sBuf.Substring(0, sBuf.Length - 1) & ")")
            Next

            sw.WriteLine("")
            ' Same layout as sumt, with its rows taken from vVector.
            sw.WriteLine("sumv <- matrix(0, nrow=" & CStr(nEnvt) & ", ncol=" & CStr(iIterations) & ")")
            sBuf = ""
            For i = 0 To nEnvt - 1
                sBuf = "sumv[" & CStr(i + 1) & ",] <- c("
                For execCnt = 0 To iIterations - 1
                    sBuf = sBuf & vVector(i, execCnt).ToString(Globalization.CultureInfo.InvariantCulture) & ","
                Next
                sw.WriteLine(sBuf.Substring(0, sBuf.Length - 1) & ")")
            Next

            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing

            MsgLog.AddMessage("Done", SEMessageType.mtMessage)
            If G_TIMER_ON = True Then
                MsgLog.AddMessage(mystime.GetHTMLMessage, SEMessageType.mtPlainText)
            End If

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

End Class
End Namespace
