' Keeps the session's HTML log. The constructor applies colour and font overrides from an ini file
' under the user profile, creates a timestamped folder under TEMP (or that profile folder), opens
' a log page there, writes stylesheet.css beside it and points the command form's browser at the
' page. Each entry method wraps its text in a full-width table, then flushes and reloads the
' browser, so the view follows every write. SetStyle and ApplyNewSettings regenerate the
' stylesheet, and ApplyNewSettings also saves the ini file. One FileStream/StreamWriter pair is
' shared by all writes; SaveToNewFolder swaps it and Close ends it, so no write may follow Close.
Imports System.IO

Namespace RENVILIA.AOExt
Friend Class UIOutputWriter

    Private sHome As String
    Private sFolder As String
    Private sFile As String
    Private sNow As String
    Private bDeleteOutputOnSessionClose As Boolean = True
    ''' <summary>
    ''' Sized to CmdHistLen entries by the constructor and again whenever CommandHistoryLength is
    ''' set; ReDim without Preserve discards what it held.
    ''' </summary>
    Private sCmdHist() As String
    Private CmdHistLen As Integer = 20
    Private CmdHistCnt As Integer = 0
    ''' <summary>
    ''' Incremented before use in GetTempImageNameRoot, so the first image name is built from 1.
    ''' </summary>
    Private ImgCnt As Integer = 0

    Private sFontFace As String = "Verdana"
    Private sFontSize As String = "12px"
    Private colBackground As String = "#FFFFFF"
    Private colCmd As String = "#0000FF"
    Private colR As String = "#008000"
    Private colFig As String = "#000000"
    Private colErr As String = "#FF0000"
    Private colWarn As String = "#FF6701"
    Private colText As String = "#000000"
    Private colSyntax As String = "#C000C0"
    Private colLink As String = "#0000FF"
    Private colInfo As String = "#20B2AA"

    ''' <summary>
    ''' The open log shared by every write method; SaveToNewFolder replaces both and Close sets both
    ''' to Nothing.
    ''' </summary>
    Private FS As FileStream
    Private SW As StreamWriter

#Region "Constructors, Initialisation and Output file management routines"

    Friend Sub New()

        ' Settings, and the fallback output root, live under the profile's Application Data
        ' subfolder, created here so ApplyNewSettings can later write the ini file into it.
        sHome = System.Environment.GetEnvironmentVariable("USERPROFILE") & "\Application Data\GardaTia"
        If Directory.Exists(sHome) = False Then Directory.CreateDirectory(sHome)
        ' The ini file is read as pairs: a bracketed header line, matched trimmed and
        ' case-insensitively, followed by one value line. An unrecognised line is skipped on its
        ' own, so it never consumes the line after it as a value.
        If File.Exists(sHome & "\sme_settings.ini") = True Then
            Dim fs1 As FileStream
            Dim sr1 As StreamReader
            Dim s1 As String
            Dim s2 As String
            fs1 = New FileStream(sHome & "\sme_settings.ini", FileMode.Open)
            sr1 = New StreamReader(fs1)
            ' The first header is read before the loop; a file with only one line never enters it.
            s1 = UCase(sr1.ReadLine).Trim
            Do While sr1.EndOfStream = False
                Select Case s1
                    Case "[BACKGROUND]"
                        s2 = sr1.ReadLine.Trim
                        ' A colour is taken only when its trimmed value has exactly 7 characters,
                        ' e.g. "#1A1A1A"; "#FFF" or "red" keeps the default.
                        If s2.Length = 7 Then colBackground = s2
                    Case "[CMD]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colCmd = s2
                    Case "[R]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colR = s2
                    Case "[ERR]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colErr = s2
                    Case "[WARN]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colWarn = s2
                    Case "[INFO]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colInfo = s2
                    Case "[TEXT]"
                        s2 = sr1.ReadLine.Trim
                        ' [TEXT] also sets the figure colour, matching the ColourText setter.
                        If s2.Length = 7 Then
                            colText = s2
                            colFig = s2
                        End If
                    Case "[SYNTAX]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colSyntax = s2
                    Case "[LINK]"
                        s2 = sr1.ReadLine.Trim
                        If s2.Length = 7 Then colLink = s2
                    Case "[FONTSIZE]"
                        ' Font size is taken without any check, e.g. "14px", and goes straight
                        ' into every font-size rule of the stylesheet.
                        s2 = sr1.ReadLine.Trim
                        sFontSize = s2
                End Select
                ' The next header is read only while data remains; once the last value line is
                ' consumed the loop ends, and a trailing header with no value line is ignored.
                If sr1.EndOfStream = False Then s1 = UCase(sr1.ReadLine).Trim
            Loop
            sr1.Close()
            fs1.Close()
            sr1 = Nothing
            fs1 = Nothing
        End If

        ' One timestamp names both the session folder and the log file; e.g. with TEMP set to
        ' C:\Temp the log is C:\Temp\GardaTia\<stamp>\Log_<stamp>.htm.
        sNow = GetDateTimeString(Now)
        sFolder = Environment.GetEnvironmentVariable("TEMP")
        ' When TEMP is unset or names a missing folder, the output goes under sHome instead.
        If Directory.Exists(sFolder) = False Then sFolder = sHome
        sFolder &= "\GardaTia\" & sNow
        sFile = "Log_" & sNow & ".htm"
        Directory.CreateDirectory(sFolder)
        ' CreateNew makes the constructor throw if a log of this name already exists in the
        ' folder, rather than overwrite it.
        FS = New FileStream(sFolder & "\" & sFile, FileMode.CreateNew, FileAccess.Write)
        SW = New StreamWriter(FS)
        ReDim sCmdHist(CmdHistLen - 1)

        ' Order matters: the header links ./stylesheet.css, which CreateCSS must place in the
        ' folder before the browser loads the page, and the startup entry is flushed to disk by
        ' its container close before Navigate opens the file.
        WriteHdr()
        CreateCSS()
        Me.Write(UISyntax.GetStartupText, SEMessageType.mtPlainText)

        G_GUI_CMDFRM.wbOP.Navigate(sFolder & "\" & sFile)

    End Sub

    ''' <summary>
    ''' Moves the session to NewFolder\&lt;stamp&gt;: the writer is closed so buffered text reaches
    ''' disk, every file directly in the current output folder (log, stylesheet, images) is copied
    ''' across, and the log is reopened there in Append mode with deletion on session close turned
    ''' off. Returns the new log path, or "" when the folder is unavailable or any step throws.
    ''' </summary>
    Friend Function SaveToNewFolder(ByVal NewFolder As String, ByRef MsgLog As UTMessageLog) As String
        Try
            Dim sFD As String = NewFolder
            ' A trailing backslash is dropped so "C:\Out\" and "C:\Out" both give
            ' "C:\Out\<stamp>".
            If sFD.EndsWith("\") = True Then sFD = sFD.Substring(0, sFD.Length - 1)
            sFD &= "\" & sNow
            If Directory.Exists(sFD) = False Then Directory.CreateDirectory(sFD)
            If Directory.Exists(sFD) = False Then
                MsgLog.AddMessage("Unable to create output folder:" & sFD, SEMessageType.mtError)
                Return ""
            End If
            Dim c As Integer
            Dim sFN As String
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing
            ' GetFiles is not recursive, so subfolders of the output folder are not carried over.
            Dim sFL() As String = Directory.GetFiles(sFolder)
            For c = 0 To sFL.GetUpperBound(0)
                sFN = Path.GetFileName(sFL(c))
                ' Copy does not overwrite, so a target already holding one of these names throws,
                ' e.g. a second save to the same NewFolder.
                File.Copy(sFL(c), sFD & "\" & sFN)
            Next c
            ' The session switches folders only after every copy succeeds; later entries,
            ' CreateCSS and OutputFolder then use the new location.
            sFolder = sFD
            FS = New FileStream(sFolder & "\" & sFile, FileMode.Append, FileAccess.Write)
            SW = New StreamWriter(FS)
            bDeleteOutputOnSessionClose = False
            Return sFolder & "\" & sFile
        Catch ex As Exception
            ' If the exception came after the writer was closed, it is reopened in Append mode on
            ' sFolder so later writes still have a stream.
            If SW Is Nothing Then
                FS = New FileStream(sFolder & "\" & sFile, FileMode.Append, FileAccess.Write)
                SW = New StreamWriter(FS)
            End If
            ShowErrorMessage(ex)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' These style setters only store the value; the stylesheet changes when CreateCSS runs, via
    ''' SetStyle or ApplyNewSettings.
    ''' </summary>
    Friend Property FontSize() As String
        Get
            Return sFontSize
        End Get
        Set(ByVal value As String)
            sFontSize = value
        End Set
    End Property

    Friend Property ColourText() As String
        Get
            Return colText
        End Get
        Set(ByVal value As String)
            ' Setting the text colour also sets the figure colour, as [TEXT] does when the ini
            ' file is read.
            colText = value
            colFig = value
        End Set
    End Property

    Friend Property ColourSyntax() As String
        Get
            Return colSyntax
        End Get
        Set(ByVal value As String)
            colSyntax = value
        End Set
    End Property

    Friend Property ColourWarning() As String
        Get
            Return colWarn
        End Get
        Set(ByVal value As String)
            colWarn = value
        End Set
    End Property

    Friend Property ColourInformation() As String
        Get
            Return colInfo
        End Get
        Set(ByVal value As String)
            colInfo = value
        End Set
    End Property

    Friend Property ColourError() As String
        Get
            Return colErr
        End Get
        Set(ByVal value As String)
            colErr = value
        End Set
    End Property

    Friend Property ColourBackground() As String
        Get
            Return colBackground
        End Get
        Set(ByVal value As String)
            colBackground = value
        End Set
    End Property

    Friend Property ColourCommand() As String
        Get
            Return colCmd
        End Get
        Set(ByVal value As String)
            colCmd = value
        End Set
    End Property

    Friend Property ColourR() As String
        Get
            Return colR
        End Get
        Set(ByVal value As String)
            colR = value
        End Set
    End Property

    Friend Property ColourLink() As String
        Get
            Return colLink
        End Get
        Set(ByVal value As String)
            colLink = value
        End Set
    End Property
    ''' <summary>
    ''' Points to the new location after SaveToNewFolder succeeds.
    ''' </summary>
    Friend ReadOnly Property OutputFolder() As String
        Get
            Return sFolder
        End Get
    End Property
    Friend Property DeleteOutputOnSessionClose(ByVal [bool] As Boolean) As Object
        Get
            Return bDeleteOutputOnSessionClose
        End Get
        Set(ByVal Value As Object)
            bDeleteOutputOnSessionClose = [bool]
        End Set
    End Property

    ''' <summary>
    ''' Setting this empties the history, since the array is ReDimmed without Preserve; a value of 0
    ''' gives an empty array.
    ''' </summary>
    Friend Property CommandHistoryLength() As Integer
        Get
            Return CmdHistLen
        End Get
        Set(ByVal Value As Integer)
            CmdHistLen = Value
            ReDim sCmdHist(CmdHistLen - 1)
        End Set
    End Property

#End Region

#Region "Header, Footer, Formatting"

    ''' <summary>
    ''' The html and body elements opened here stay open until WriteFtr; the stylesheet link is
    ''' relative, so stylesheet.css must stay beside the log, which is why SaveToNewFolder copies
    ''' every file.
    ''' </summary>
    Private Sub WriteHdr()
        SW.WriteLine("<html><head><title>GME Log File</title><link rel=""stylesheet"" type=""text/css"" href=""./stylesheet.css""></link></head><body>")
    End Sub
    ''' <summary>
    ''' Called only from Close, ending the document with a footer entry and the closing tags.
    ''' </summary>
    Private Sub WriteFtr()
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""footer"">All graphs on this page were produced using <bold>R</bold> (visit http://www.r-project.org) .<br>" & _
            "GME</p>")
        WriteTableContainerClose()
        SW.WriteLine("</body></html>")
        SW.Flush()
    End Sub
    Private Sub WriteTableContainerOpen()
        SW.WriteLine("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr><td width=""100%"" valign=""top"">")
    End Sub
    ''' <summary>
    ''' Every entry ends here: a spacer row, a flush so the file on disk is complete, then a browser
    ''' reload, so each write shows at once.
    ''' </summary>
    Private Sub WriteTableContainerClose()
        SW.WriteLine("</td></tr></table>")
        Me.WriteSpacer()
        SW.Flush()
        RefreshViewer()
    End Sub

#End Region

#Region "Add content to output log"

    ''' <summary>
    ''' Each call advances the counter, giving names unique within this writer, e.g. the third call
    ''' builds its name from 3 after "pic".
    ''' </summary>
    Friend Function GetTempImageNameRoot() As String
        ImgCnt += 1
        Return "pic" & Make4CharCounterStr(ImgCnt)
    End Function
    ''' <summary>
    ''' Writes one value per line; CStr formats with the current culture. An empty array leaves an
    ''' empty paragraph.
    ''' </summary>
    Friend Sub WriteArrayDbl_1xN(ByVal data() As Double)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""text"">")
        Dim r As Integer
        For r = data.GetLowerBound(0) To data.GetUpperBound(0)
            SW.WriteLine(CStr(data(r)) & "<br>")
        Next r
        SW.WriteLine("</p>")
        WriteTableContainerClose()
    End Sub
    ''' <summary>
    ''' Writes one row per index of the first dimension, showing only columns 0 and 1; an array with
    ''' a single column throws IndexOutOfRangeException.
    ''' </summary>
    Friend Sub WriteArrayDbl_2xN(ByVal data(,) As Double)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""text""><table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        Dim r As Integer
        For r = data.GetLowerBound(0) To data.GetUpperBound(0)
            SW.WriteLine("<tr><td width=""20%"" halign=""left"">" & CStr(data(r, 0)) & "</td><td width=""80%"" halign=""left"">" & _
                CStr(data(r, 1)) & "</td></tr>")
        Next r
        SW.WriteLine("</table></p>")
        WriteTableContainerClose()
    End Sub
    ''' <summary>
    ''' Same layout as WriteArrayDbl_1xN, with values formatted by Integer.ToString.
    ''' </summary>
    Friend Sub WriteArrayInt32_1xN(ByVal data() As Integer)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""text"">")
        Dim r As Integer
        For r = data.GetLowerBound(0) To data.GetUpperBound(0)
            SW.WriteLine(data(r).ToString & "<br>")
        Next r
        SW.WriteLine("</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteArrayInt32_2xN(ByVal data(,) As Integer)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""text""><table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0"">")
        Dim r As Integer
        For r = data.GetLowerBound(0) To data.GetUpperBound(0)
            SW.WriteLine("<tr><td width=""20%"" halign=""left"">" & data(r, 0).ToString & "</td><td width=""80%"" halign=""left"">" & _
                data(r, 1).ToString & "</td></tr>")
        Next r
        SW.WriteLine("</table></p>")
        WriteTableContainerClose()
    End Sub
    ''' <summary>
    ''' The img tag is written outside any container, with sName as its src resolved relative to the
    ''' log page, so a bare file name must be in the output folder. With an empty legend there is no
    ''' container close, so the image appears only after the next entry flushes; a Nothing legend
    ''' throws NullReferenceException.
    ''' </summary>
    Friend Sub WriteImage(ByVal sName As String, ByVal sLegend As String)
        SW.WriteLine("<img border=""0"" src=""" & sName & """>")
        If sLegend.Length > 0 Then
            WriteTableContainerOpen()
            SW.WriteLine("<p class=""image"">" & sLegend & "</p>")
            WriteTableContainerClose()
        End If
    End Sub

    ''' <summary>
    ''' Routes a message to its styled writer; message, plain text and result types share the text
    ''' style, and a type not listed here writes nothing.
    ''' </summary>
    Friend Sub Write(ByVal MessageText As String, ByVal MessageType As SEMessageType, _
        Optional ByVal MessageTime As Date = #12:00:00 AM#)
        Select Case MessageType
            Case SEMessageType.mtCommand
                WriteCommand(MessageText)
            Case SEMessageType.mtError
                WriteError(MessageText)
            Case SEMessageType.mtMessage
                WriteText(MessageText)
            Case SEMessageType.mtPlainText
                WriteText(MessageText)
            Case SEMessageType.mtResult
                WriteText(MessageText)
            Case SEMessageType.mtWarning
                WriteWarning(MessageText)
            Case SEMessageType.mtInformation
                WriteInformation(MessageText)
            Case SEMessageType.mtROutput
                WriteROutput(MessageText)
            Case SEMessageType.mtSyntax
                WriteSyntax(MessageText)
        End Select
    End Sub
    ''' <summary>
    ''' Text is written as raw HTML without encoding, so markup in sTxt, such as the tags in the
    ''' startup text, is rendered rather than shown; the same holds for all the entry writers below.
    ''' </summary>
    Friend Sub WriteWarning(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""warning"">Warning: " & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteInformation(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""information"">" & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteError(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""error"">Error: " & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteCommand(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p  class=""command"">" & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteSyntax(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""syntax"">" & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteText(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""text"">" & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    Friend Sub WriteROutput(ByVal sTxt As String)
        WriteTableContainerOpen()
        SW.WriteLine("<p class=""R"">" & sTxt & "</p>")
        WriteTableContainerClose()
    End Sub
    ''' <summary>
    ''' A height of 0 writes nothing; the container close uses the default of 10.
    ''' </summary>
    Friend Sub WriteSpacer(Optional ByVal lHeight As Integer = 10)
        If lHeight = 0 Then Exit Sub
        SW.WriteLine("<table width=""100%"" border=""0"" cellpadding=""0"" cellspacing=""0""><tr height=""" & lHeight & """><td></td></tr></table>")
    End Sub
    ''' <summary>
    ''' A full reload makes the browser reread the file that has just been flushed.
    ''' </summary>
    Private Sub RefreshViewer()
        G_GUI_CMDFRM.wbOP.Refresh(WebBrowserRefreshOption.Completely)
    End Sub

#End Region

    ''' <summary>
    ''' Writes the footer and releases the file; afterwards every write, and a second Close, would
    ''' hit the Nothing stream.
    ''' </summary>
    Friend Sub Close()
        WriteFtr()
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing
    End Sub

#Region "Style"

    ''' <summary>
    ''' Replaces every style value except the information colour, then rebuilds the stylesheet at
    ''' once; nothing is saved to the ini file, which only ApplyNewSettings does.
    ''' </summary>
    Friend Sub SetStyle(ByVal colourText As String, ByVal colourWarning As String, ByVal colourError As String, _
        ByVal colourSyntax As String, ByVal colourR As String, ByVal colourCommand As String, _
        ByVal colourLink As String, ByVal colourBackground As String, ByVal TextSize As String)

        Me.FontSize = TextSize
        colBackground = colourBackground
        colCmd = colourCommand
        colR = colourR
        colFig = colourText
        colErr = colourError
        colWarn = colourWarning
        colText = colourText
        colSyntax = colourSyntax
        colLink = colourLink
        CreateCSS()

    End Sub

    ''' <summary>
    ''' FileMode.Create overwrites the previous stylesheet; each p class matches one entry writer,
    ''' and p.image gives legends the text colour. The open page picks up new rules on its next
    ''' reload, at the next entry.
    ''' </summary>
    Private Sub CreateCSS()
        Dim FS2 As New FileStream(sFolder & "\stylesheet.css", FileMode.Create, FileAccess.Write)
        Dim SW2 As New StreamWriter(FS2)

        SW2.WriteLine("body {font-family:Verdana,Arial,Helvetica,Sans-Serif; font-size:" & FontSize & "; font-weight:normal; margin-left:10; margin-right:10; background-color:" & colBackground & "}")
        SW2.WriteLine("A {font-family:Verdana,Arial,Helvetica,Sans-Serif; color:" & colLink & "; font-size:" & FontSize & "}")
        SW2.WriteLine("p {font-family:Verdana,Arial,Helvetica,Sans-Serif; font-size:" & FontSize & "}")
        SW2.WriteLine("p.warning {color:" & colWarn & "}")
        SW2.WriteLine("p.error {color:" & colErr & "}")
        SW2.WriteLine("p.information {color:" & colInfo & "}")
        SW2.WriteLine("p.syntax {color:" & colSyntax & "}")
        SW2.WriteLine("p.R {color:" & colR & "}")
        SW2.WriteLine("p.command {color:" & colCmd & "; font-weight:bold}")
        SW2.WriteLine("p.text {color:" & colText & "}")
        SW2.WriteLine("p.image {color:" & colText & "; font-style:italic}")
        SW2.WriteLine("table {font-family:Verdana,Arial,Helvetica,Sans-Serif; font-size:" & FontSize & "}")
        SW2.WriteLine("table.syntax {color:" & colSyntax & "}")

        ' Closing the StreamWriter also closes FS2.
        SW2.Close()
        SW2 = Nothing
        FS2 = Nothing

    End Sub

    ''' <summary>
    ''' Only updates the fields, matched case-insensitively; an unknown name changes nothing, and
    ''' neither scheme touches the information colour or font size. ApplyNewSettings is needed to
    ''' rebuild the stylesheet.
    ''' </summary>
    Friend Sub SetPredefinedScheme(ByVal name As String)
        MsgBox("preset: " & name)
        Select Case UCase(name)
            Case "DEFAULT SETTINGS"
                colBackground = "#FFFFFF"
                colCmd = "#0000FF"
                colR = "#008000"
                colFig = "#000000"
                colErr = "#FF0000"
                colWarn = "#FF6701"
                colText = "#000000"
                colSyntax = "#C000C0"
                colLink = "#0000FF"
            Case "THE MATRIX"
                colBackground = "#1A1A1A"
                colCmd = "#BFFF2B"
                colR = "#FFFF06"
                colFig = "#80FF00"
                colErr = "#FF0000"
                colWarn = "#FF6701"
                colText = "#09FF09"
                colSyntax = "#C8C8C8"
                colLink = "#80FFFF"
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds the stylesheet, then overwrites the ini file in the header/value layout the
    ''' constructor reads, so values round-trip; a colour whose length is not 7 is still written but
    ''' is ignored on the next load.
    ''' </summary>
    Friend Sub ApplyNewSettings()
        CreateCSS()

        Dim fs1 As FileStream
        Dim sw1 As StreamWriter
        fs1 = New FileStream(sHome & "\sme_settings.ini", FileMode.Create)
        sw1 = New StreamWriter(fs1)

        sw1.WriteLine("[BACKGROUND]")
        sw1.WriteLine(colBackground)
        sw1.WriteLine("[CMD]")
        sw1.WriteLine(colCmd)
        sw1.WriteLine("[R]")
        sw1.WriteLine(colR)
        sw1.WriteLine("[ERR]")
        sw1.WriteLine(colErr)
        sw1.WriteLine("[WARN]")
        sw1.WriteLine(colWarn)
        sw1.WriteLine("[INFO]")
        sw1.WriteLine(colInfo)
        sw1.WriteLine("[TEXT]")
        sw1.WriteLine(colText)
        sw1.WriteLine("[SYNTAX]")
        sw1.WriteLine(colSyntax)
        sw1.WriteLine("[LINK]")
        sw1.WriteLine(colLink)
        sw1.WriteLine("[FONTSIZE]")
        sw1.WriteLine(sFontSize)

        sw1.Close()
        fs1.Close()
        sw1 = Nothing
        fs1 = Nothing

    End Sub

#End Region

End Class
End Namespace
