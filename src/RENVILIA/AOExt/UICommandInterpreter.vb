' Runs typed command text one queued command at a time. Interpret adds text to a UICommandQueue,
' takes the next command into CmdText and calls InterpretText. InterpretText splits it into
' statements, expands for loops into Execs through UICommandForLoop, and passes each statement to
' SubmitExec, stopping at the first one that sets G_ERROR. Commands and statements are recorded in
' fixed-size history arrays that drop the oldest entry when full. Raising ProcessingThreadFinished
' makes the class pull and run the next queued command.
#Region "References"
Imports System.Threading
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase

#End Region

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Instance variables"

    ''' <summary>
    ''' Filled while a command runs and handed to WriteMessages in InterpretText's Finally block.
    ''' </summary>
    Friend MsgLog As New UTMessageLog
    Private ExecutionThread As System.Threading.Thread
    Friend Command As String
    ''' <summary>
    ''' Cursor into CmdHist for history browsing; it stays between -1 and CmdHistCnt, and both ends
    ''' mean "no entry".
    ''' </summary>
    Private CommandHistIndex As Integer = 0
    Private sWorkspaceDirectory As String = ""
    Private CQ As New UICommandQueue
    ''' <summary>
    ''' Holds the statements of the current for loop; starts at 101 slots in each run and grows 100
    ''' slots at a time.
    ''' </summary>
    Private Execs() As String
    Friend CmdHist() As String
    Friend ExecHist() As String
    Friend Vars As New UIVariables
    ''' <summary>
    ''' Parallel to CmdHist and ExecHist; times are whole seconds from DateDiff, and -1 in
    ''' CmdProcTime marks a command that has not finished.
    ''' </summary>
    Friend CmdProcTime() As Long
    Friend ExecProcTime() As Long
    Private CmdCnt As Integer = 0
    ''' <summary>
    ''' Count of filled CmdHist slots, which is also the index of the slot the next command is
    ''' written to.
    ''' </summary>
    Friend CmdHistCnt As Integer = 0
    Private ExecCnt As Integer = 0
    Friend ExecHistCnt As Integer = 0
    ''' <summary>
    ''' Sets the size of the four history arrays in New only; changing it later does not resize
    ''' them.
    ''' </summary>
    Private HistLimit As Integer = 100

#End Region

#Region "Events"

    Public Event ProcessingThreadFinished As ProcessingThreadFinishedEventHandler

#End Region

#Region "Methods"

    ''' <summary>
    ''' Interpret("") queues nothing and only takes the next command from CQ, so each raise of the
    ''' event runs one more pending command.
    ''' </summary>
    Private Sub Event_ProcessingThreadFinished() Handles Me.ProcessingThreadFinished

        If CQ.HasPendingCommands Then
            Me.Interpret("")
        End If

    End Sub

#Region "Constructors"

    Friend Sub New()

        ' An upper bound of HistLimit - 1 gives HistLimit slots, 0 to 99.
        ReDim CmdHist(HistLimit - 1)
        ReDim ExecHist(HistLimit - 1)
        ReDim CmdProcTime(HistLimit - 1)
        ReDim ExecProcTime(HistLimit - 1)

    End Sub

#End Region

#Region "Command functions"

    ''' <summary>
    ''' Sends the text through Interpret, so it is queued and run like any typed command.
    ''' </summary>
    Friend Sub ShowSyntax(ByVal CommandString As String)

        Interpret(CommandString)

    End Sub

#End Region

#Region "Interpret"

    ''' <summary>
    ''' Steps back through the history. Example: with 3 entries after ResetCommandIndex the index is
    ''' 3, so calls return CmdHist(2), (1), (0), then "" with the index held at -1.
    ''' </summary>
    Friend Function PreviousCommand() As String

        Me.CommandHistIndex -= 1
        If Me.CommandHistIndex < 0 Then
            Me.CommandHistIndex = -1
            Return ""
        ElseIf Me.CommandHistIndex < Me.CmdHistCnt Then
            Return Me.CmdHist(Me.CommandHistIndex)
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Steps forward. From -1 it returns CmdHist(0); at or past CmdHistCnt it returns "" and holds
    ''' the index at CmdHistCnt, so PreviousCommand then gives the newest entry.
    ''' </summary>
    Friend Function NextCommand() As String

        Me.CommandHistIndex += 1
        If Me.CommandHistIndex >= Me.CmdHistCnt Then
            Me.CommandHistIndex = Me.CmdHistCnt
            Return ""
        ElseIf Me.CommandHistIndex < Me.CmdHistCnt Then
            Return Me.CmdHist(Me.CommandHistIndex)
        End If
        Return ""

    End Function

    Friend Sub ResetCommandIndex()

        Me.CommandHistIndex = Me.CmdHistCnt

    End Sub

    ''' <summary>
    ''' Returns True only when no statement set G_ERROR; otherwise, and after a caught exception, it
    ''' falls through to the default False.
    ''' </summary>
    Friend Function Interpret(ByVal sCmdText As String) As Boolean

        Try

            ' Shows the second tab and pumps pending window messages so the output page is drawn
            ' before a possibly long run.
            Initialization.G_GUI_CMDFRM.TabControl1.SelectedTab = Initialization.G_GUI_CMDFRM.TabControl1.TabPages(1)
            Call Initialization.G_GUI_CMDFRM.wbOP.Refresh()
            Call Initialization.G_GUI_CMDFRM.Refresh()
            Call System.Windows.Forms.Application.DoEvents()

            ' The command run here is the next one in the queue, which can be an earlier queued
            ' command rather than sCmdText.
            If sCmdText <> "" Then Me.CQ.AddCommand(Initialization.ReplacePunctuation(sCmdText))
            Me.CmdText = CQ.NextCommand
            Me.InterpretText()
            If Not Initialization.G_ERROR Then Return True

        Catch ex As Exception
            Call Initialization.ShowErrorMessage(ex)
        End Try

    End Function

    ''' <summary>
    ''' Works on CmdText, which Interpret must set first. It records the command, runs its
    ''' statements in order and stops at the first error.
    ''' </summary>
    Friend Sub InterpretText()

        ReDim Execs(100)
        Me.ExecCnt = 0
        Initialization.G_ERROR = False

        Try

            ' Leaving here still runs the Finally block, so messages are written and the license
            ' released even for empty text.
            If Me.CmdText Is Nothing OrElse Me.CmdText = "" Then Exit Sub

            Dim sCom As String = ""
            Dim Coms() As String
            Dim iComLen As Integer
            Dim iTemp As Integer
            Dim sValue As String = ""
            Dim BraceCount As Integer = 0
            Dim i, L As Integer
            Dim cpt As Integer

            ' Once the history is full (CmdHistCnt = 100 > 99), slots 1..99 move down to 0..98 and
            ' the count drops to 99, so the new text lands in slot 99.
            If Me.CmdHistCnt > Me.CmdHist.GetUpperBound(0) Then
                For L = 0 To Me.CmdHistCnt - 2
                    Me.CmdHist(L) = Me.CmdHist(L + 1)
                    Me.CmdProcTime(L) = Me.CmdProcTime(L + 1)
                Next L
                Me.CmdHistCnt -= 1
            End If
            ' CmdHistCnt only advances at the end of a full run, so a command that stops early
            ' keeps -1 as its time and its slot is overwritten by the next command.
            Me.CmdHist(Me.CmdHistCnt) = Me.CmdText
            Me.CmdProcTime(CmdHistCnt) = -1
            Dim PF As Date = Now
            ' The appended ";" ends the last statement, for text typed without a final separator.
            Coms = UICommandUtilities.SplitCommands(Me.CmdText & ";")
            iComLen = Coms.GetUpperBound(0) + 1
            For i = 0 To iComLen - 1
                sCom = Coms(i).Trim
                If sCom.StartsWith("for(") Or sCom.StartsWith("for (") Then
                    ' Each loop is expanded from slot 0, so an earlier loop's commands do not run again.
                    Me.ExecCnt = 0
                    ' An empty loop header is not expanded; it is passed on as a single statement.
                    If sCom.StartsWith("for()") Or sCom.StartsWith("for ()") Then
                        If Me.ExecCnt > Me.Execs.GetUpperBound(0) Then
                            ReDim Preserve Me.Execs(Me.Execs.GetUpperBound(0) + 100)
                        End If
                        Me.Execs(Me.ExecCnt) = sCom
                        Me.ExecCnt += 1
                    Else
                        Dim forLoop As New UICommandForLoop()
                        Dim txtLine As String

                        If sCom.StartsWith("for(") Then
                            txtLine = sCom.Substring(4)
                        Else
                            txtLine = sCom.Substring(5)
                        End If
                        ' A header without " in " gives IndexOf = -1 and makes Substring throw,
                        ' which the Catch below reports.
                        sValue = txtLine.Substring(0, txtLine.IndexOf(" in ")).Trim()
                        forLoop.VariableName = sValue
                        txtLine = txtLine.Substring(txtLine.IndexOf(" in ") + 4).Trim()
                        ' Range form, e.g. "for(i in 2:n)": the start is a number or a variable
                        ' holding one, and the end follows below.
                        If txtLine.Contains(":") Then
                            sValue = txtLine.Substring(0, txtLine.IndexOf(":")).Trim()
                            If Not IsNumeric(sValue) Then
                                sValue = Vars.GetValue(sValue)
                                If Not IsNumeric(sValue) Then
                                    Me.MsgLog.AddMessage("The arguments to the for loop statement must be numeric, or must refer to a defined variable", SEMessageType.mtError)
                                    Exit Sub
                                End If
                            End If
                            ' Implicit String to Integer conversion; a value such as "2.5" is
                            ' rounded by VB's CInt rules to 2.
                            iTemp = sValue
                            forLoop.LoopStart = iTemp
                            txtLine = txtLine.Substring(txtLine.IndexOf(":") + 1).Trim()
                            sValue = txtLine.Substring(0, txtLine.IndexOf(")")).Trim()
                            If Not IsNumeric(sValue) Then
                                ' Taking text up to the first ")" turns "length(v))" into
                                ' "length(v", so the part after "(" is already the vector name.
                                If sValue.StartsWith("length(") Then
                                    sValue = sValue.Substring(sValue.IndexOf("(") + 1)
                                    If sValue.EndsWith(")") Then sValue = sValue.Substring(0, sValue.Length - 1).Trim()
                                    If Vars.IsVector(sValue) = True Then
                                        iTemp = Vars.VectorLength(sValue)
                                        If iTemp <= 0 Then
                                            Me.MsgLog.AddMessage("The for loop has not been specified correctly. The length function does not appear to refer to a defined vector.", SEMessageType.mtError)
                                            Exit Sub
                                        Else
                                            forLoop.LoopStart = 1
                                            forLoop.LoopEnd = iTemp
                                        End If
                                    Else
                                        Me.MsgLog.AddMessage("The for loop has not been specified correctly. The length function does not appear to refer to a defined vector.", SEMessageType.mtError)
                                        Exit Sub
                                    End If
                                Else
                                    sValue = Me.Vars.GetValue(sValue)
                                    If Not IsNumeric(sValue) Then
                                        Me.MsgLog.AddMessage("The arguments to the for loop statement must be numeric, or must refer to a defined variable", SEMessageType.mtError)
                                        Exit Sub
                                    End If
                                    iTemp = sValue
                                    forLoop.LoopEnd = iTemp
                                End If
                            Else
                                iTemp = sValue
                                forLoop.LoopEnd = iTemp
                            End If
                        Else
                            ' Single-argument form, e.g. "for(x in v)" with a 4-item vector, runs
                            ' from 1 to 4.
                            txtLine = txtLine.Substring(0, txtLine.IndexOf(")")).Trim()
                            If Vars.IsVector(txtLine) = True Then
                                iTemp = Vars.VectorLength(txtLine)
                                If iTemp <= 0 Then
                                    Me.MsgLog.AddMessage("The for loop has not been specified correctly. If a single argument is specified in the for loop command, it must refer to a defined vector variable.", SEMessageType.mtError)
                                    Exit Sub
                                End If

                                forLoop.LoopStart = 1
                                forLoop.LoopEnd = iTemp
                            Else
                                Me.MsgLog.AddMessage("The for loop has not been specified correctly. If a single argument is specified in the for loop command, it must refer to a defined vector variable.", SEMessageType.mtError)
                                Exit Sub
                            End If
                        End If

                        i += 1
                        If i > iComLen - 1 Then
                            Me.MsgLog.AddMessage("For loop commands must be contained within a pair of braces: { }.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        ' Coms(i) is compared untrimmed, so the opening brace must come out of
                        ' SplitCommands as exactly "{".
                        If Coms(i) <> "{" Then
                            Me.MsgLog.AddMessage("For loop commands must be contained within a pair of braces: { }.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        BraceCount += 1
                        ' Collects the loop body up to the matching close brace; nested braces
                        ' change BraceCount and are also passed to the loop as commands.
                        Do
                            i += 1
                            If i > iComLen - 1 Then
                                Me.MsgLog.AddMessage("For loop commands must be contained within a pair of braces: { }.", SEMessageType.mtError)
                                Exit Sub
                            End If
                            If Coms(i) = "{" Then
                                BraceCount += 1
                            ElseIf Coms(i) = "}" Then
                                BraceCount -= 1
                            End If
                            If BraceCount = 0 Then
                                Exit Do
                            ElseIf Coms(i) <> "" Then
                                forLoop.AddCommand(Coms(i))
                            End If
                        Loop
                        ' After ResolveLoop, Count and Item give the expanded statements that are
                        ' copied into Execs.
                        forLoop.ResolveLoop()

                        For cpt = 0 To forLoop.Count - 1
                            If Me.ExecCnt > Me.Execs.GetUpperBound(0) Then
                                ReDim Preserve Me.Execs(Me.Execs.GetUpperBound(0) + 100)
                            End If
                            Me.Execs(Me.ExecCnt) = forLoop.Item(cpt)
                            Me.ExecCnt += 1
                        Next

                    End If

                    ' Separator entries are logged and written into the history slot, but
                    ' ExecHistCnt does not advance for them, so the next statement reuses that
                    ' slot.
                    For iTemp = 0 To Me.ExecCnt - 1
                        If Initialization.G_INTERPRETONLY = False Then Me.MsgLog.AddMessage(Execs(iTemp) & ";", SEMessageType.mtCommand)
                        If Me.ExecHistCnt > Me.ExecHist.GetUpperBound(0) Then
                            For L = 0 To Me.ExecHistCnt - 2
                                Me.ExecHist(L) = Me.ExecHist(L + 1)
                                Me.ExecProcTime(L) = Me.ExecProcTime(L + 1)
                            Next L
                            Me.ExecHistCnt -= 1
                        End If
                        Me.ExecHist(Me.ExecHistCnt) = Me.Execs(iTemp)
                        Me.ExecProcTime(Me.ExecHistCnt) = 0
                        Dim PF2 As DateTime = Now
                        If Not (Me.Execs(iTemp).Trim() = ";" Or Me.Execs(iTemp).Trim() = "" Or Me.Execs(iTemp).Trim() = "}" Or Me.Execs(iTemp).Trim() = "{") Then
                            Me.SubmitExec(Me.Execs(iTemp))
                            ' DateDiff("s") counts whole seconds, so fast statements record 0.
                            Me.ExecProcTime(Me.ExecHistCnt) = DateDiff("s", PF2, Now)
                            Me.ExecHistCnt += 1
                        End If
                        If Initialization.G_ERROR = True Then
                            Exit Sub
                        End If
                    Next
                ElseIf sCom.Trim = ";" Or sCom.Trim = "" Or sCom.Trim = "}" Or sCom.Trim = "{" Then
                    'do nothing
                Else
                    ' Plain statement path, with the same history bookkeeping as each statement of
                    ' an expanded loop.
                    If Initialization.G_INTERPRETONLY = False Then Me.MsgLog.AddMessage(sCom & ";", SEMessageType.mtCommand)
                    If Me.ExecHistCnt > Me.ExecHist.GetUpperBound(0) Then
                        For L = 0 To Me.ExecHistCnt - 2
                            Me.ExecHist(L) = Me.ExecHist(L + 1)
                            Me.ExecProcTime(L) = Me.ExecProcTime(L + 1)
                        Next L
                        Me.ExecHistCnt -= 1
                    End If
                    Me.ExecHist(Me.ExecHistCnt) = sCom
                    Me.ExecProcTime(Me.ExecHistCnt) = 0
                    Dim PF2 As DateTime = Now
                    Me.SubmitExec(sCom)
                    Me.ExecProcTime(Me.ExecHistCnt) = DateDiff("s", PF2, Now)
                    Me.ExecHistCnt += 1
                    If Initialization.G_ERROR = True Then
                        Exit Sub
                    End If

                End If
            Next i
            ' Reached only when every statement ran without error; advancing the count keeps the
            ' entry in the history.
            Me.CmdProcTime(CmdHistCnt) = DateDiff("s", PF, Now)
            Me.CmdHistCnt = Me.CmdHistCnt + 1
        Catch ex As Exception
            ' The exception is logged instead of rethrown, so it reaches the user through MsgLog
            ' like any other error.
            Me.MsgLog.AddMessage("An important error has occurred. Please include the information below if you submit a query about this error." & _
            "<br>" & ex.Message & "<br>", SEMessageType.mtError)
        Finally
            ' Runs on every exit, including each Exit Sub above, so output is always written and
            ' the status text cleared.
            Me.WriteMessages(MsgLog)
            Initialization.G_GUI_CMDFRM.ToolStripStatusLabel1.Text = ""
            Initialization.G_GUI_CMDFRM.Refresh()
            ' Releases the ESRI license after each command, then forces a collection and waits for
            ' finalizers so finalizable objects from the run are cleaned up before returning.
            Utilities.ESRILicenseRelease()
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Sub

#End Region

#End Region

#Region "Fields"

    Private Params() As String
    Private Parameters() As String
    Private Arguments() As String
    Private ParameterCnt As Integer = 0
    Private ParameterArray() As String
    ''' <summary>
    ''' Set by Interpret from the queue and read by InterpretText, which records it in CmdHist.
    ''' </summary>
    Private CmdText As String = ""

#End Region

End Class
End Namespace
