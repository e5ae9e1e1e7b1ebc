Option Strict Off
Option Explicit On

Imports System.IO

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "File commands"

    ''' <summary>
    ''' Appends text files, in the order given, into a new file. With header, the first line of
    ''' every file after the first is skipped.
    ''' </summary>
    Private Sub Cmd_fileappend()
        Dim i, j As Integer
        Dim sFiles() As String = Nothing
        Dim sOut As String = ""
        Dim bHeader As Boolean = False
        Dim lCount As Integer
        Dim FU As New UTFileUtilities

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                            ReDim sFiles(ParameterArray.GetUpperBound(0))
                            For j = 0 To ParameterArray.GetUpperBound(0)
                                sFiles(j) = UICommandUtilities.CheckFullPath(MsgLog, ParameterArray(j), True)
                            Next
                        Else
                            sFiles = New String() {UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)}
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "header"
                        bHeader = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sFiles Is Nothing Then
                MsgLog.AddMessage("The input files have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            lCount = FU.AppendFiles(sFiles, sOut, bHeader)
            For i = 0 To FU.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FU.MsgLog.MessageText(i), FU.MsgLog.MessageType(i))
                If FU.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If lCount > 0 Then MsgLog.AddMessage(lCount & " files written to: " & sOut, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Counts the lines of a text file, or only those containing match.
    ''' </summary>
    Private Sub Cmd_filecountlines()
        Dim i As Integer
        Dim sIn As String = ""
        Dim sMatch As String = ""
        Dim lCount As Integer
        Dim FU As New UTFileUtilities

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "match"
                        sMatch = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn = "" Then
                MsgLog.AddMessage("The input file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            FU.FilePath = sIn
            lCount = FU.CountLines(sMatch)
            For i = 0 To FU.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FU.MsgLog.MessageText(i), FU.MsgLog.MessageType(i))
                If FU.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If lCount >= 0 Then MsgLog.AddMessage("Number of lines: " & lCount, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Copies lines startline to endline (counted from 1) of a text file into a new file; an
    ''' endline below startline copies to the end of the file.
    ''' </summary>
    Private Sub Cmd_fileextractlines()
        Dim i As Integer
        Dim sIn As String = ""
        Dim sOut As String = ""
        Dim iStart As Integer = 1
        Dim iEnd As Integer = 0
        Dim FU As New UTFileUtilities

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "startline"
                        iStart = CInt(Arguments(i))
                    Case "endline"
                        iEnd = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn = "" Then
                MsgLog.AddMessage("The input file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            FU.FilePath = sIn
            If FU.ExtractLines(sOut, iStart, iEnd) Then
                MsgLog.AddMessage("Lines written to: " & sOut, SEMessageType.mtMessage)
            ElseIf FU.MsgLog.MessageCount = 0 Then
                MsgLog.AddMessage("No lines were extracted: the input file is empty or the output file already exists.", SEMessageType.mtError)
                G_ERROR = True
            End If
            For i = 0 To FU.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FU.MsgLog.MessageText(i), FU.MsgLog.MessageType(i))
                If FU.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Writes lines startline to endline (counted from 1) of a text file to the log; an endline
    ''' below startline reads to the end of the file.
    ''' </summary>
    Private Sub Cmd_filereadlines()
        Dim i As Integer
        Dim sIn As String = ""
        Dim iStart As Integer = 1
        Dim iEnd As Integer = 0
        Dim FU As New UTFileUtilities

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "startline"
                        iStart = CInt(Arguments(i))
                    Case "endline"
                        iEnd = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn = "" Then
                MsgLog.AddMessage("The input file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            FU.FilePath = sIn
            ' The lines are escaped for the HTML log and each line break becomes <br>.
            MsgLog.AddMessage(FU.ConvertToHTML(FU.ReadLines(iStart, iEnd)).Replace(vbCrLf, "<br>"), SEMessageType.mtPlainText)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Splits a text file into n files of about equal length in the output folder, named prefix1,
    ''' prefix2, ... with the input's extension; the first header lines are repeated in every part.
    ''' </summary>
    Private Sub Cmd_filesplit()
        Dim i As Integer
        Dim sIn As String = ""
        Dim sOutDir As String = ""
        Dim sPrefix As String = "part"
        Dim iCount As Integer = 0
        Dim iHeader As Integer = 0
        Dim sMatch As String = ""
        Dim FU As New UTFileUtilities

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "out"
                        sOutDir = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "prefix"
                        sPrefix = Arguments(i)
                    Case "n"
                        iCount = CInt(Arguments(i))
                    Case "header"
                        iHeader = CInt(Arguments(i))
                    Case "match"
                        sMatch = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sOutDir = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iCount < 1 Then
                MsgLog.AddMessage("The number of output files has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            Directory.CreateDirectory(sOutDir)
            FU.FilePath = sIn
            If FU.Split(sOutDir, sPrefix, iCount, iHeader, sMatch) Then
                MsgLog.AddMessage(iCount & " files written to: " & sOutDir, SEMessageType.mtMessage)
            ElseIf FU.MsgLog.MessageCount = 0 Then
                MsgLog.AddMessage("The specified file does not exist.", SEMessageType.mtError)
                G_ERROR = True
            End If
            For i = 0 To FU.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FU.MsgLog.MessageText(i), FU.MsgLog.MessageType(i))
                If FU.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Downloads the file at url into the output folder under the last part of the url.
    ''' </summary>
    Private Sub Cmd_download()
        Dim i As Integer
        Dim sURL As String = ""
        Dim sOutDir As String = ""
        Dim bOverwrite As Boolean = False
        Dim WT As New UTWebFileTransfer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "url"
                        sURL = Arguments(i)
                    Case "out"
                        sOutDir = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "overwrite"
                        bOverwrite = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sURL = "" Then
                MsgLog.AddMessage("The URL has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOutDir = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            Directory.CreateDirectory(sOutDir)
            If WT.DownloadFile(sURL, sOutDir, bOverwrite) Then
                MsgLog.AddMessage("File downloaded to: " & sOutDir, SEMessageType.mtMessage)
            Else
                MsgLog.AddMessage("The file was not downloaded; a file of that name may already exist in the output folder (see overwrite).", SEMessageType.mtError)
                G_ERROR = True
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

#End Region

End Class
End Namespace
