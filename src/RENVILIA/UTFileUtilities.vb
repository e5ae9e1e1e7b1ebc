' Line-based utilities for a text file whose path is held in sPath: reading a range of lines,
' counting lines, cutting the file into two parts or into many parts, copying out a line range,
' and joining several files into one. Lines are numbered from 1. Each method opens its own streams
' and closes them before returning. Progress and status text go through the inherited
' StatusMessage and InformProgress. On an exception, G_ERROR is set (except in AppendFiles), and
' the message is shown when G_DEBUG is on or rethrown otherwise.
Imports GardaTia.RENVILIA.AOAnalysis

Namespace RENVILIA
    ''' <summary>
    ''' A general utilities class for file manipulation
    ''' </summary>
    Friend Class UTFileUtilities
        Inherits BTProgressMonitor

        ''' <summary>
        ''' An empty string means no file has been chosen, and each file method checks for this
        ''' before doing anything else.
        ''' </summary>
        Private sPath As String = ""

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal FilePath As String)
            sPath = FilePath
        End Sub

        Friend Property FilePath() As String
            Get
                Return sPath
            End Get
            Set(ByVal value As String)
                sPath = value
            End Set
        End Property

        ''' <summary>
        ''' Reads the specified line numbers from the file.
        ''' </summary>
        ''' <param name="StartLine">The start line, inclusive.</param>
        ''' <param name="EndLine">The end line, inclusive.</param>
        ''' <param name="LineDelimiter">An additional line delimiter (optional).</param>
        ''' <returns>The specified lines as a string.</returns>
        Friend Function ReadLines(ByVal StartLine As Integer, ByVal EndLine As Integer, Optional ByVal LineDelimiter As String = vbCrLf) As String
            Dim fs As System.IO.FileStream
            Dim sr As System.IO.StreamReader
            Dim lLine As Integer
            Dim sLine As String
            Dim sText As String
            Dim bError As Boolean

            ' Problems are returned as plain text in the same string as the file content, so a
            ' caller cannot tell them apart by type.
            If sPath = "" Then Return "File has not been specified"

            If System.IO.File.Exists(sPath) Then
                fs = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                sr = New System.IO.StreamReader(fs)
                lLine = 0
                sLine = ""
                sText = ""
                bError = False
                Try
                    StatusMessage = "Reading..."
                    InformProgress(0)
                    ' An empty file returns "File is empty" without entering the line loops.
                    If sr.EndOfStream Then
                        sText = "File is empty"
                        Exit Try
                    End If
                    'Get to the start line
                    Do While lLine <> StartLine
                        sLine = sr.ReadLine()
                        lLine = lLine + 1
                        ' The check runs only after a line has been consumed. If StartLine is the
                        ' file's last line, lLine already equals StartLine and no error is raised.
                        ' If StartLine is 0 the loop is skipped entirely, and the result starts
                        ' with an empty line.
                        If sr.EndOfStream AndAlso lLine <> StartLine Then
                            sText = "End of file encountered before startline was reached"
                            bError = True
                            Exit Do
                        End If
                    Loop

                    If Not bError Then
                        sText = sLine & LineDelimiter
                        Do While lLine <> EndLine AndAlso Not sr.EndOfStream
                            sLine = sr.ReadLine()
                            sText = sText & sLine & LineDelimiter
                            ' Leaving before the increment stops the loop at end of file even when
                            ' EndLine lies beyond it. The text then ends with the file's last
                            ' line.
                            If sr.EndOfStream Then Exit Do
                            lLine = lLine + 1
                        Loop
                    End If

                Catch ex As Exception
                    ' In debug mode the error is shown and the function still returns whatever
                    ' text was built so far.
                    G_ERROR = True
                    If G_DEBUG Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                Finally
                    ' Closing here runs on every path, including the empty-file Exit Try, so the
                    ' file is released before the text is returned.
                    sr.Close()
                    sr = Nothing
                    fs.Close()
                    fs = Nothing
                    StatusMessage = ""
                    InformProgress(0)
                End Try
                Return sText
            Else
                Return "File does not exist: " & sPath
            End If
        End Function

        ''' <summary>
        ''' Returns -1 when no path is set or the file is missing, and 0 for an empty file.
        ''' Otherwise it returns the total number of lines, or, when MatchString is given, the
        ''' number of lines containing it anywhere.
        ''' </summary>
        Friend Function CountLines(Optional ByVal MatchString As String = "") As Integer
            Dim fs As System.IO.FileStream
            Dim sr As System.IO.StreamReader
            Dim lLine As Long
            Dim sLine As String
            Dim bError As Boolean

            If sPath = "" Then Return -1

            If System.IO.File.Exists(sPath) Then
                fs = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                sr = New System.IO.StreamReader(fs)
                lLine = 0
                sLine = ""
                bError = False
                Try
                    StatusMessage = "Counting..."
                    InformProgress(0)
                    If sr.EndOfStream Then
                        lLine = 0
                        bError = True
                    End If
                    If Not bError Then
                        If MatchString <> "" Then
                            Do While Not sr.EndOfStream
                                sLine = sr.ReadLine()
                                ' Only lines containing MatchString are counted. A line containing
                                ' it twice still counts once.
                                If sLine.IndexOf(MatchString) > -1 Then
                                    lLine = lLine + 1
                                End If
                            Loop
                        Else
                            Do While Not sr.EndOfStream
                                sLine = sr.ReadLine()
                                lLine = lLine + 1
                            Loop
                        End If
                    End If
                    sr.Close()
                    sr = Nothing
                    fs.Close()
                    fs = Nothing
                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                Finally
                    StatusMessage = ""
                    InformProgress(0)
                End Try
                ' The Long count is narrowed with CInt, which throws if it exceeds the Integer
                ' range.
                Return CInt(lLine)
            Else
                MsgLog.AddMessage("The specified file does not exist.", SEMessageType.mtError)
                Return -1
            End If
        End Function

        ''' <summary>
        ''' Splits a file into two parts.
        ''' </summary>
        ''' <param name="sNewFile1">The path for the first file.</param>
        ''' <param name="sNewFile2">The path for the second file.</param>
        ''' <param name="PartitionLine">The line from which the file will be split.</param>
        Friend Function PartitionFile(ByVal sNewFile1 As String, ByVal sNewFile2 As String, _
                                      ByVal PartitionLine As Integer, Optional ByVal MatchString As String = "") As Boolean
            Dim fs1 As System.IO.FileStream
            Dim fs2 As System.IO.FileStream
            Dim sr1 As System.IO.StreamReader
            Dim sw1 As System.IO.StreamWriter
            Dim lLine As Integer
            Dim sLine As String
            Dim bError As Boolean
            Dim bEmpty As Boolean

            If sPath = "" Then Return False
            ' Both outputs are opened with CreateNew, so existing files would make the opens
            ' throw. Returning False here avoids that and leaves existing files untouched.
            If System.IO.File.Exists(sNewFile1) Then Return False
            If System.IO.File.Exists(sNewFile2) Then Return False

            If System.IO.File.Exists(sPath) Then
                fs1 = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                sr1 = New System.IO.StreamReader(fs1)
                lLine = 0
                bError = False
                sLine = ""
                bEmpty = False
                ' An empty input returns False without creating either output file.
                If sr1.EndOfStream Then
                    lLine = 0
                    bEmpty = True
                End If
                If Not bEmpty Then
                    fs2 = New System.IO.FileStream(sNewFile1, System.IO.FileMode.CreateNew)
                    sw1 = New System.IO.StreamWriter(fs2)
                    Try
                        If MatchString = "" Then
                            Do While Not sr1.EndOfStream
                                sLine = sr1.ReadLine()
                                lLine = lLine + 1
                                If lLine = PartitionLine Then
                                    sw1.Close()
                                    fs2 = New System.IO.FileStream(sNewFile2, System.IO.FileMode.CreateNew)
                                    sw1 = New System.IO.StreamWriter(fs2)
                                End If
                                sw1.WriteLine(sLine)
                            Loop
                        Else
                            Do While Not sr1.EndOfStream
                                sLine = sr1.ReadLine()
                                ' In this mode lLine counts only the lines that contain
                                ' MatchString.
                                If sLine.IndexOf(MatchString) > -1 Then
                                    lLine = lLine + 1
                                End If
                                ' The switch happens on the PartitionLine-th matching line, which
                                ' becomes the first line of sNewFile2. Requiring a match here
                                ' stops later non-matching lines, which leave lLine unchanged,
                                ' from switching again.
                                If lLine = PartitionLine AndAlso sLine.IndexOf(MatchString) > -1 Then
                                    sw1.Close()
                                    fs2 = New System.IO.FileStream(sNewFile2, System.IO.FileMode.CreateNew)
                                    sw1 = New System.IO.StreamWriter(fs2)
                                End If
                                sw1.WriteLine(sLine)
                            Loop
                        End If
                        ' The function returns True only after the whole input has been copied.
                        ' Every other path leaves the default False.
                        PartitionFile = True
                    Catch ex As Exception
                        G_ERROR = True
                        If G_DEBUG Then
                            ShowErrorMessage(ex)
                        Else
                            Throw
                        End If
                    Finally
                        sw1.Close()
                        sw1 = Nothing
                        fs2.Close()
                        sr1.Close()
                        sr1 = Nothing
                        fs1.Close()
                        fs1 = Nothing
                    End Try
                End If
            Else
                Exit Function
            End If
        End Function

        ''' <summary>
        ''' Copies lines StartLine through EndLine (1-based, inclusive) into the new file sNewFile,
        ''' which must not already exist. If EndLine is below StartLine, the equality below never
        ''' holds once copying starts, so copying runs to the end of the file.
        ''' </summary>
        Friend Function ExtractLines(ByVal sNewFile As String, ByVal StartLine As Integer, ByVal EndLine As Integer) As Boolean
            Dim fs1 As System.IO.FileStream
            Dim fs2 As System.IO.FileStream
            Dim sr1 As System.IO.StreamReader
            Dim sw1 As System.IO.StreamWriter
            Dim lLine As Integer
            Dim sLine As String
            Dim bError As Boolean
            Dim bEmpty As Boolean

            If sPath = "" Then Return False
            If System.IO.File.Exists(sNewFile) Then Return False

            If System.IO.File.Exists(sPath) Then
                fs1 = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                sr1 = New System.IO.StreamReader(fs1)
                lLine = 0
                bError = False
                sLine = ""
                bEmpty = False
                If sr1.EndOfStream Then
                    lLine = 0
                    bEmpty = True
                End If
                If Not bEmpty Then
                    StatusMessage = "Extracting..."
                    InformProgress(0)
                    fs2 = New System.IO.FileStream(sNewFile, System.IO.FileMode.CreateNew)
                    sw1 = New System.IO.StreamWriter(fs2)
                    Try
                        Do While Not sr1.EndOfStream
                            sLine = sr1.ReadLine()
                            lLine = lLine + 1
                            ' Lines before StartLine are still read, to advance through the file,
                            ' but are not written.
                            If lLine >= StartLine Then
                                sw1.WriteLine(sLine)
                                If lLine = EndLine Then Exit Do
                            End If
                        Loop
                        ExtractLines = True
                    Catch ex As Exception
                        G_ERROR = True
                        If G_DEBUG Then
                            ShowErrorMessage(ex)
                        Else
                            Throw
                        End If
                    Finally
                        sw1.Close()
                        sw1 = Nothing
                        fs2.Close()
                        sr1.Close()
                        sr1 = Nothing
                        fs1.Close()
                        fs1 = Nothing
                        StatusMessage = ""
                        InformProgress(0)
                    End Try
                End If
            Else
                MsgLog.AddMessage("The specified file does not exist.", SEMessageType.mtError)
                Exit Function
            End If
        End Function

        ''' <summary>
        ''' Splits the input into FileCount files in sFolder (fewer when the lines run out first),
        ''' each starting with the first HdrLines lines, and sets FileCount to the number written.
        ''' The input path must contain a dot and FileCount must be at least 1. Returns True even if
        ''' cancelled part way.
        ''' </summary>
        Friend Function Split(ByVal sFolder As String, ByVal sPrefix As String, ByRef FileCount As Integer, Optional ByVal HdrLines As Integer = 0, Optional ByVal MatchString As String = "") As Boolean
            Dim fsIn As System.IO.FileStream
            Dim fsOut As System.IO.FileStream
            Dim srIn As System.IO.StreamReader
            Dim swOut As System.IO.StreamWriter
            Dim lLine As Long = 0
            Dim lCount As Integer = 0
            Dim iWritten As Integer = 0
            Dim TotalLines As Long = 0
            Dim lSplitLine As Long = 0
            Dim CheckSplitLine As Long = 0
            Dim sHeader As String = ""
            Dim bError As Boolean = False
            Dim bEmpty As Boolean = False
            Dim sLine As String = ""

            If sPath = "" Then
                MsgLog.AddMessage("Input file has not been defined.", SEMessageType.mtError)
                Exit Function
            End If

            If System.IO.File.Exists(sPath) Then
                fsIn = New System.IO.FileStream(sPath, System.IO.FileMode.Open, System.IO.FileAccess.Read)
                srIn = New System.IO.StreamReader(fsIn)
                lLine = 0
                lCount = 0
                If srIn.EndOfStream Then
                    lLine = 0
                    bEmpty = True
                    MsgLog.AddMessage("The input file appears to be empty.", SEMessageType.mtError)
                End If
                If Not bEmpty Then
                    'Count the total number of lines
                    Do While Not srIn.EndOfStream
                        TotalLines = TotalLines + 1
                        srIn.ReadLine()
                    Loop
                    fsIn.Position = 0
                    If HdrLines > 0 Then
                        'Now extract the header if it is there
                        lLine = 1
                        ' The header lines are joined with CRLF and written as one block at the
                        ' top of every part. lLine ends equal to HdrLines, so body reading starts
                        ' after them.
                        sHeader = srIn.ReadLine()
                        Do While lLine < HdrLines
                            sHeader = sHeader & vbCrLf & srIn.ReadLine()
                            lLine = lLine + 1
                        Loop
                    End If
                    'Get the split line
                    lSplitLine = (TotalLines - HdrLines) / FileCount
                    Try
                        For lCount = 1 To FileCount
                            ' When the previous parts have already consumed every line, no further
                            ' empty files are created.
                            If lLine >= TotalLines Then Exit For
                            ' Each part is named from the folder, the prefix, the part number and
                            ' the input's extension taken from its last dot. For example, input
                            ' "data.csv" with prefix "part" gives "part1.csv", "part2.csv" and so
                            ' on.
                            fsOut = New System.IO.FileStream(sFolder & "\" & sPrefix & lCount & sPath.Substring(sPath.LastIndexOf(".")), System.IO.FileMode.CreateNew)
                            swOut = New System.IO.StreamWriter(fsOut)
                            iWritten += 1
                            If HdrLines > 0 Then
                                swOut.WriteLine(sHeader)
                            End If
                            CheckSplitLine = lCount * lSplitLine + HdrLines
                            ' The last part takes every line left, so none is dropped by the rounding,
                            ' and no part reads past the end.
                            If lCount = FileCount OrElse CheckSplitLine > TotalLines Then CheckSplitLine = TotalLines
                            Try
                                If MatchString = "" Then
                                    Do
                                        swOut.WriteLine(srIn.ReadLine())
                                        lLine = lLine + 1
                                    Loop Until lLine >= CheckSplitLine
                                Else
                                    ' A part after the first starts with the matching line that
                                    ' ended the part before.
                                    If lCount > 1 Then
                                        ' This writes the matching line held over from the
                                        ' previous part. It counts toward lLine so that the seek
                                        ' below stays aligned with the input.
                                        swOut.WriteLine(sLine)
                                        lLine = lLine + 1
                                    End If
                                    'Seek to split line
                                    Do While lLine < CheckSplitLine
                                        sLine = srIn.ReadLine()
                                        swOut.WriteLine(sLine)
                                        lLine = lLine + 1
                                    Loop
                                    ' Lines keep going to this file up to the next one that
                                    ' starts with MatchString, which is kept for the next part.
                                    'Add more lines to the file until the string is matched
                                    Do
                                        sLine = srIn.ReadLine()
                                        ' ReadLine returns Nothing at end of file. This ends both
                                        ' this loop and, just below, the whole split, even if
                                        ' fewer than FileCount parts were made.
                                        If sLine Is Nothing OrElse sLine.StartsWith(MatchString) Then Exit Do
                                        swOut.WriteLine(sLine)
                                        lLine = lLine + 1
                                    Loop
                                    ' The split stops at the end of the file.
                                    If sLine Is Nothing Then Exit For
                                End If
                            Catch ex As Exception
                                G_ERROR = True
                                If G_DEBUG Then
                                    ShowErrorMessage(ex)
                                Else
                                    Throw
                                End If
                            Finally
                                swOut.Close()
                                swOut = Nothing
                                fsOut.Close()
                            End Try
                            ' Cancellation is checked only between parts, so the part being
                            ' written is always completed and closed first.
                            If G_CANCEL_ALL_PROCESSING Then
                                Exit For
                            End If
                        Next lCount
                        ' The ByRef FileCount reports how many files were actually created, which
                        ' can be fewer than requested.
                        FileCount = iWritten
                        Split = True
                    Catch ex As Exception
                        G_ERROR = True
                        If G_DEBUG Then
                            ShowErrorMessage(ex)
                        Else
                            Throw
                        End If
                    Finally
                        srIn.Close()
                        srIn = Nothing
                        fsIn.Close()
                        fsIn = Nothing
                    End Try
                End If
            Else
                'The file or folder cannot be found
                Exit Function
            End If
        End Function

        ''' <summary>
        ''' Escapes text for HTML. "&amp;" is replaced first so that the ampersands in the entities
        ''' added afterwards are not escaped a second time.
        ''' </summary>
        Friend Function ConvertToHTML(ByVal sText As String) As String
            Dim sOut As String

            sOut = sText
            sOut = sOut.Replace("&", "&amp;")
            sOut = sOut.Replace("<", "&lt;")
            sOut = sOut.Replace(">", "&gt;")
            sOut = sOut.Replace("""", "&quot;")

            Return sOut

        End Function

        ''' <summary>
        ''' Joins the files into sOutFile in list order and returns how many files went in, counting
        ''' the first. The result is 0 when fewer than two files are given, any input is missing,
        ''' the output already exists, or an error is shown in debug mode.
        ''' </summary>
        Friend Function AppendFiles(ByVal FileList As String(), ByVal sOutFile As String, Optional ByVal SkipFirstLine As Boolean = False) As Integer
            Dim j As Integer
            Dim lCount As Integer

            Dim fsIn As System.IO.FileStream
            Dim fsOut As System.IO.FileStream
            Dim srIn As System.IO.StreamReader
            Dim swOut As System.IO.StreamWriter

            'Test to see if there are enough files
            If FileList.GetUpperBound(0) > 0 Then
                For j = 0 To FileList.GetUpperBound(0)
                    If Not System.IO.File.Exists(FileList(j)) Then
                        MsgLog.AddMessage("One or more input files does not exist.", SEMessageType.mtError)
                        AppendFiles = 0
                        Exit Function
                    End If
                Next
                If System.IO.File.Exists(sOutFile) Then
                    MsgLog.AddMessage("The output file already exists.", SEMessageType.mtError)
                    AppendFiles = 0
                    Exit Function
                End If
                Try
                    ' The first file is copied byte for byte, so its header is always kept.
                    ' SkipFirstLine affects only the files after it.
                    System.IO.File.Copy(FileList(0), sOutFile)
                    MsgLog.AddMessage(FileList(0), SEMessageType.mtPlainText)
                    lCount = 1
                    StatusMessage = "Appending..."
                    ' Progress is reported as the share of files handled. With 4 files it reports
                    ' 25 here, then 50, 75 and 100 as files 2 to 4 start.
                    InformProgress(Int(100 / FileList.Length))
                    fsOut = New System.IO.FileStream(sOutFile, System.IO.FileMode.Append)
                    swOut = New System.IO.StreamWriter(fsOut)
                    ' This writes a carriage return followed by the writer's line ending,
                    ' separating the copied first file from the appended lines.
                    swOut.WriteLine(vbCr)
                    For j = 1 To FileList.GetUpperBound(0)
                        InformProgress(Int((j + 1) * 100 / FileList.Length))
                        fsIn = New System.IO.FileStream(FileList(j), System.IO.FileMode.Open, System.IO.FileAccess.Read)
                        srIn = New System.IO.StreamReader(fsIn)
                        ' When SkipFirstLine is set, each later file loses exactly one line, so
                        ' repeated header rows do not appear in the output.
                        If SkipFirstLine Then
                            'Read and discard the first line (header)
                            srIn.ReadLine()
                        End If
                        Do While Not srIn.EndOfStream
                            swOut.WriteLine(srIn.ReadLine())
                        Loop
                        srIn.Close()
                        srIn = Nothing
                        fsIn = Nothing
                        MsgLog.AddMessage(FileList(j), SEMessageType.mtPlainText)
                        lCount = lCount + 1
                        ' On cancel, the files already appended are kept, and the returned count
                        ' covers only those.
                        If G_CANCEL_ALL_PROCESSING Then Exit For
                    Next
                    swOut.Close()
                    swOut = Nothing
                    fsOut.Close()
                    fsOut = Nothing
                    AppendFiles = lCount
                Catch ex As Exception
                    If G_DEBUG Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                Finally
                    StatusMessage = ""
                    InformProgress(0)
                End Try
            Else
                'Too few files, send an error message
                MsgLog.AddMessage("Two or more files must be specified for the append command.", SEMessageType.mtWarning)
                AppendFiles = 0
                Exit Function
            End If
        End Function
    End Class

End Namespace
