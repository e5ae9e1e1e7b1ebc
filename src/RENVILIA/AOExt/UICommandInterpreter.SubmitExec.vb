' Interprets one line of command text and routes it to the matching handler. SubmitExec first
' handles the r(...) and system(...) forms, which go straight to Cmd_R or the operating-system
' shell without any substitution. Every other line is passed through ResolveRClauses and then
' ResolvePasteClauses, loses one trailing semicolon, and is then treated as an assignment into
' Vars, a '?' syntax query, or a named command. Named commands go through ParseParameters and then
' either a small built-in set or a large dispatch to Cmd_ methods, most of which first require
' ESRILicenseConsume to succeed. Messages collect in MsgLog and are flushed by WriteMessages, and
' the shared flag G_ERROR both gates that dispatch and is raised on licence or interpretation
' failure.
Imports ESRI.ArcGIS.NetworkAnalyst
Imports System.IO
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports Microsoft.VisualBasic
Imports GardaTia.RENVILIA.AOExt.MovementModule
Imports GardaTia.RENVILIA.AOExt.EpiModule
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Catalog


Namespace RENVILIA.AOExt
Partial Class UICommandInterpreter
    Inherits System.Object

#Region " SubmitExec "
    ''' <summary>
    ''' Cmd is one complete command line. All prefix and name tests here are literal StartsWith,
    ''' IndexOf and Select Case string comparisons, so spelling and spacing must match exactly. A
    ''' Nothing Cmd makes the first StartsWith call throw, and that exception is handled by the
    ''' Catch block like any other failure. The method returns nothing: its effects are entries in
    ''' MsgLog, changes to Vars, G_ERROR and whatever the called Cmd_ handler does.
    ''' </summary>
    Friend Sub SubmitExec(ByVal Cmd As String)
        ' Loop index used only when the ls command walks Vars by position.
        Dim Pos As Integer
        ' Receives the pieces of an assignment split on "<-"; it is filled and read only in the
        ' assignment branch.
        Dim Parts() As String
        ' Command name: the text before the first "(" or, when there is no "(", the whole line. It
        ' selects the branch in both Select Case blocks and is also the topic passed to GetSyntax.
        Dim CmdName As String
        ' Topic name for '?' syntax queries, built by stripping quotes, question marks and
        ' anything from the first "(" onward.
        Dim cmdtp As String = ""
        ' Working copy of the command. It is first the body of an r(...) or system(...) call, and
        ' otherwise the substituted, semicolon-stripped text used for every later test.
        Dim cmdtx As String = ""
        Dim cmdtr As String = ""
        ' Every path, including exceptions raised inside the Cmd_ handlers, runs inside this Try,
        ' so any failure is logged, G_ERROR is set and the exception is passed on to the caller by
        ' the Catch block.
        Try
            'Determine if the command is an R(...) command
            If Cmd.StartsWith("r(") = True Then
                cmdtr = "r"
                ' "r(" is two characters, so Substring(2) keeps everything after the opening
                ' bracket. The test needs "(" directly after a lowercase r, so "R(", " r(" and
                ' dotted names such as r.hist or r.ls do not match and fall through to normal
                ' parsing.
                cmdtx = Cmd.Substring(2)
                If cmdtx.EndsWith(";") Then
                    ' With a semicolon the last two characters, ")" and ";", are removed: "r(x <-
                    ' 1);" becomes "x <- 1);" after the prefix and then "x <- 1". This assumes the
                    ' semicolon sits directly after the closing bracket.
                    cmdtx = cmdtx.Substring(0, cmdtx.Length - 2)
                Else
                    ' Without a semicolon only the closing bracket is removed: "r(mean(v))"
                    ' becomes "mean(v))" and then "mean(v)". If Cmd is exactly "r(" the remainder
                    ' is empty, Substring(0, -1) throws ArgumentOutOfRangeException and the Catch
                    ' block reports it.
                    cmdtx = cmdtx.Substring(0, cmdtx.Length - 1)
                End If
                ' The R text goes to Cmd_R exactly as typed. R-clause and paste substitution,
                ' ParseParameters and the G_ERROR gate further down are all skipped for this form.
                Cmd_R(cmdtx)
                WriteMessages(MsgLog)
                ' Exit Sub inside the Try leaves without entering the Catch block, so none of the
                ' later classification runs for an r(...) line.
                Exit Sub
            End If
            'Determine if the command is a system(...) command
            If Cmd.StartsWith("system(") = True Then
                cmdtr = "system"
                ' "system(" is seven characters long. For "system(dir /b);" the remainder is "dir
                ' /b);", and the trimming below turns it into "dir /b".
                cmdtx = Cmd.Substring(7)
                If cmdtx.EndsWith(";") Then
                    ' Same two-character trim as for r(...): the closing bracket and the semicolon
                    ' are removed together.
                    cmdtx = cmdtx.Substring(0, cmdtx.Length - 2)
                Else
                    ' Without a semicolon only the final ")" is removed. A bare "system(" leaves
                    ' an empty remainder, and the negative Substring length throws into the Catch
                    ' block.
                    cmdtx = cmdtx.Substring(0, cmdtx.Length - 1)
                End If
                ' Microsoft.VisualBasic Shell with Wait True blocks this thread until the started
                ' process ends; no timeout is given, so the wait is unbounded. NormalNoFocus shows
                ' the program's window without giving it focus. If the program cannot be found,
                ' Shell throws and the Catch block reports it.
                Shell(cmdtx, AppWinStyle.NormalNoFocus, True)
                ' The information message is added once Shell returns. Shell exposes no exit code,
                ' so the message does not say whether the command itself succeeded.
                MsgLog.AddMessage("Executed system command", SEMessageType.mtInformation)
                WriteMessages(MsgLog)
                Exit Sub
            End If

            'Make substitutions
            cmdtx = UICommandUtilities.ResolveRClauses(Cmd, MsgLog)

            'Make substitutions
            cmdtx = UICommandUtilities.ResolvePasteClauses(cmdtx, Vars)

            ' Only one trailing semicolon is removed: "buffer(in=a);" becomes "buffer(in=a)",
            ' while "x;;" becomes "x;". The later checks for "()" at the end and for a closing
            ' bracket depend on this strip.
            If cmdtx.EndsWith(";") Then
                cmdtx = cmdtx.Substring(0, cmdtx.Length - 1)
            End If
            'Determine if the command is an assignment
            If cmdtx.IndexOf("<-") > -1 Then
                ' Strings.Split splits on every occurrence of the two-character delimiter "<-".
                ' For example, "pts <- c:\data\pts.shp" gives "pts " and " c:\data\pts.shp".
                Parts = Split(cmdtx, "<-")
                ' An upper bound of 1 means exactly one "<-" was present. A line such as "a <- b
                ' <- c" splits into three parts, has an upper bound of 2, and is dropped without
                ' any message.
                If Parts.GetUpperBound(0) = 1 Then
                    ' The name is trimmed and has every internal space removed, while the value is
                    ' only trimmed. For example, "my var <- 5 m" stores the name "myvar" with the
                    ' value "5 m". This branch does not call WriteMessages itself.
                    Vars.Add(Parts(0).Trim.Replace(" ", ""), Parts(1).Trim)
                End If
            ElseIf cmdtx.StartsWith("?") Then
                'Get syntax
                cmdtp = cmdtx.Replace("""", "")
                ' Every "?" is removed, not only the leading ones, and the result is trimmed. For
                ' example, '?? "buffer"' becomes 'buffer'.
                cmdtp = cmdtp.Replace("?", "").Trim
                If (cmdtp.IndexOf("(") > -1) Then
                    ' A topic written with arguments is cut at its first bracket: "?kde(in=pts)"
                    ' becomes "kde".
                    cmdtp = cmdtp.Substring(0, cmdtp.IndexOf("("))
                End If
                ' Both the double "??" form and the single "?" form look up cmdtp with GetSyntax
                ' and add the result as an mtSyntax message. This branch does not call
                ' WriteMessages itself.
                If cmdtx.StartsWith("??") Then
                    MsgLog.AddMessage(G_GUI_CMDFRM.GetSyntax(cmdtp), SEMessageType.mtSyntax)
                Else
                    MsgLog.AddMessage(G_GUI_CMDFRM.GetSyntax(cmdtp), SEMessageType.mtSyntax)
                End If
            Else
                ' Runs before CmdName is taken and before any read of ParameterCnt or G_ERROR
                ' below, so that those checks see the state left by this call for the current
                ' line.
                ParseParameters(cmdtx)
                If cmdtx.IndexOf("(") = -1 Then
                    ' A line with no bracket is its own name, so "ls" and "citation" reach the
                    ' built-in cases directly.
                    CmdName = cmdtx
                Else
                    ' Takes the text before the first bracket: "geom.clip(in=a,out=b)" gives
                    ' "geom.clip". No trimming is applied here, so a space before the bracket
                    ' becomes part of the name.
                    CmdName = cmdtx.Substring(0, cmdtx.IndexOf("("))
                End If
                ' When G_ERROR is already True at this point, nothing is dispatched and the
                ' WriteMessages call after the outer Select is not reached. Nothing in this method
                ' sets G_ERROR back to False.
                If G_ERROR = False Then
                    Select Case CmdName
                        ' The built-in cases do not look at ParameterCnt, so "ls" and "ls()"
                        ' behave the same.
                        Case "ls" 'List stuff
                            Dim ListParam As String
                            ' Header row of an HTML table with two columns, Variable name and
                            ' Value, the name column taking 30% of the width.
                            ListParam = "<table width=100%><tr><td width=30%><b>Variable name</b></td><td><b>Value</b></td></tr>"
                            ' Walks Vars by position from 0 to Count - 1. With no variables the
                            ' loop body never runs and only the header row is shown. A stored pair
                            ' such as a = 5 adds the row "<tr><td
                            ' width=30%>a</td><td>5</td></tr>".
                            For Pos = 0 To Vars.Count - 1
                                ' Names and values are concatenated into the markup as they are
                                ' stored, without any escaping.
                                ListParam = ListParam & "<tr><td width=30%>" & Vars.ItemName(Pos) & "</td><td>" & Vars.ItemValue(Pos) & "</td></tr>"
                            Next
                            ListParam = ListParam & "</table>"
                            ' The whole table goes out as one mtPlainText message, which the
                            ' WriteMessages call after this Select flushes.
                            MsgLog.AddMessage(ListParam, SEMessageType.mtPlainText)
                        Case "save"
                            ' With no parameters, save only reports its syntax and the current log
                            ' folder. Any parameter hands control to Cmd_save instead.
                            If Me.ParameterCnt = 0 Then
                                MsgLog.AddMessage(G_GUI_CMDFRM.GetSyntax(CmdName), SEMessageType.mtSyntax)
                                'Now, check if there is some output folder information
                                If G_SILENT = False Then
                                    MsgLog.AddMessage("Current log location: " & G_GUI_CMDFRM.OutputWriter.OutputFolder, SEMessageType.mtMessage)
                                End If
                                ' Flushes here as well; control then continues to the shared
                                ' WriteMessages call after the outer Select.
                                WriteMessages(MsgLog)
                            Else
                                Cmd_save()
                            End If
                        Case "setwd" 'Set working directory
                            ' With no parameters, setwd reports its syntax and both the input and
                            ' output working directories instead of changing them.
                            If Me.ParameterCnt = 0 Then
                                MsgLog.AddMessage(G_GUI_CMDFRM.GetSyntax(CmdName), SEMessageType.mtSyntax)
                                'Now, check if there is some output folder information
                                If G_WDIn = "" OrElse G_WDIn.Length = 0 Then
                                    MsgLog.AddMessage("Current input working directory:<br>" & "NONE", SEMessageType.mtMessage)
                                Else
                                    MsgLog.AddMessage("Current input working directory:<br>" & G_WDIn, SEMessageType.mtMessage)
                                End If
                                ' Same rule for the output directory, which is checked and
                                ' reported separately from the input one, so one can be NONE while
                                ' the other is set.
                                If G_WDOut = "" OrElse G_WDOut.Length = 0 Then
                                    MsgLog.AddMessage("Current output working directory:<br>" & "NONE", SEMessageType.mtMessage)
                                Else
                                    MsgLog.AddMessage("Current output working directory:<br>" & G_WDOut, SEMessageType.mtMessage)
                                End If
                                WriteMessages(MsgLog)
                            Else
                                ' Any parameter at all means the change itself is delegated to
                                ' Cmd_setwd.
                                Cmd_setwd()
                            End If
                        Case "citation" 'List citation stuff
                            ' Citation text runs whether or not parameters were given, and it
                            ' needs no licence.
                            MsgLog.AddMessage("The suggested citation for GME is:", SEMessageType.mtPlainText)
                            MsgLog.AddMessage(G_Citation, SEMessageType.mtPlainText)
                            MsgLog.AddMessage("For the tools that make use of R, please include the following citations in your work:", SEMessageType.mtPlainText)
                            ' Appends whatever text G_RI.GetCitation returns, as its own
                            ' plain-text message between the two fixed lines.
                            MsgLog.AddMessage(G_RI.GetCitation, SEMessageType.mtPlainText)
                            MsgLog.AddMessage("Type 'citation()' in R for further details.", SEMessageType.mtPlainText)
                        Case "r.ls"
                            ' Runs with no parameter count check and no licence request.
                            Cmd_rls()
                        Case "licensestatus"
                            ' Adds the text returned by G_LM.GetLicenseStatus as an information
                            ' message; no licence is requested for this.
                            MsgLog.AddMessage(G_LM.GetLicenseStatus, SEMessageType.mtInformation)
                        Case Else
                            ' Every name not handled above needs at least one parameter. Without
                            ' one, only the syntax help for CmdName is added, and Exit Sub skips
                            ' the WriteMessages call after the outer Select.
                            If Me.ParameterCnt = 0 Then
                                MsgLog.AddMessage(G_GUI_CMDFRM.GetSyntax(CmdName), SEMessageType.mtSyntax)
                                Exit Sub
                            Else
                                ' Syntax is shown when the text ends in "()" or lacks either
                                ' bracket. For example, "kde()" and "kde(in=a" both show syntax,
                                ' while "kde(in=a)" goes on to dispatch. Or evaluates both IndexOf
                                ' calls, which is harmless here.
                                If cmdtx.EndsWith("()") = True OrElse (cmdtx.IndexOf("(") = -1 Or cmdtx.IndexOf(")") = -1) Then
                                    MsgLog.AddMessage(G_GUI_CMDFRM.GetSyntax(CmdName), SEMessageType.mtSyntax)
                                    Exit Sub
                                Else
                                    'Execute the appropriate command
                                    If G_INTERPRETONLY = False Then
                                        ' Each name selects one handler. Most handlers first call
                                        ' ESRILicenseConsume, while a subset, such as
                                        ' convert.units, the epi.* names and the file.* names,
                                        ' runs without it.
                                        Select Case CmdName
                                            Case "access.summary"
                                                ' access.summary is the first name in the list and
                                                ' has no licence request before its handler.
                                                Cmd_accesssummary()
                                            Case "addarea"
                                                ' Standard guard: when ESRILicenseConsume returns
                                                ' False, an error is logged, G_ERROR is raised and
                                                ' the handler is never called. When it returns True
                                                ' the handler runs. The same three-step pattern
                                                ' repeats for each name that needs a licence.
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    ' G_ERROR stays True after this call, because
                                                    ' nothing here clears it. Later calls to SubmitExec
                                                    ' will then skip the whole named-command branch
                                                    ' until other code resets the flag.
                                                    G_ERROR = True
                                                Else
                                                    ' Handlers take no arguments. The only per-command
                                                    ' step this method performs before them is
                                                    ' ParseParameters(cmdtx).
                                                    Cmd_addarea()
                                                End If
                                            Case "addcodedfield"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    ' addcodedfield follows the same licence-then-run
                                                    ' pattern; on failure the handler is skipped and no
                                                    ' further call is made.
                                                    Cmd_addcodedfield()
                                                End If
                                            Case "addlength"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_addlength()
                                                End If
                                            Case "addxy"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_addxy()
                                                End If
                                            ' buffer needs a licence; if ESRILicenseConsume fails,
                                            ' no output is produced and only the error message and
                                            ' G_ERROR mark the failure.
                                            Case "buffer"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_buffer()
                                                End If
                                            Case "calc.sharedborders"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_calcsharedborders()
                                                End If
                                            Case "clipraster"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_clipraster()
                                                End If
                                            Case "cliprasterbypolys"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_cliprasterbypolys()
                                                End If
                                            Case "contour"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_contour()
                                                End If
                                            ' All convert.* names that change geometry type need a
                                            ' licence; convert.units, further down, is the one
                                            ' convert.* name that does not.
                                            Case "convert.linestopoints"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_convertlinestopoints()
                                                End If
                                            Case "convert.pointstolines"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_convertpointstolines()
                                                End If
                                            Case "convert.pointstopolygons"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_convertpointstopolygons()
                                                End If
                                            Case "convert.polygonstolines"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_convertpolygonstolines()
                                                End If
                                            Case "convert.polygonstopoints"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_convertpolygonstopoints()
                                                End If
                                            Case "convert.polygonstoraster"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_convertpolygonstoraster()
                                                End If
                                            Case "convert.tabletolines"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_converttabletolines()
                                                End If
                                            Case "convert.units"
                                                ' Unit conversion is dispatched without
                                                ' ESRILicenseConsume, so it still runs when no
                                                ' licence can be acquired.
                                                Cmd_convertunits()
                                            Case "copyfeaturedataset"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_copyfeaturedataset()
                                                End If
                                            ' The typed name countpntsinpolys differs from the
                                            ' handler it calls, Cmd_countpointsinpolygons; only
                                            ' the shorter spelling is recognised here.
                                            Case "countpntsinpolys"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_countpointsinpolygons()
                                                End If
                                            Case "deletefeatures"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_deletefeatures()
                                                End If
                                            Case "delimiter"
                                                ' delimiter is dispatched without a licence request.
                                                Cmd_delimiter()
                                            ' Three spellings share one handler, and all of them
                                            ' request a licence first.
                                            Case "deletefield", "deletefields", "field.delete"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_deletefield()
                                                End If
                                            Case "download"
                                                ' download runs without a licence request.
                                                Cmd_download()
                                            Case "epi.simstartofoutbreak"
                                                ' None of the epi.* names request a licence; each
                                                ' spelling, including the _2, _3, _4, smc and r0grid
                                                ' suffixes, maps to its own separate handler.
                                                Cmd_episimstartofoutbreak()
                                            Case "epi.stochsimsei1"
                                                Cmd_epistochsimSEI1()
                                            Case "epi.stochsimvalvatec1"
                                                Cmd_epistochsimvalvatec1()
                                            Case "epi.stochsimvalvatec2"
                                                Cmd_epistochsimvalvatec2()
                                            Case "epi.stochsimvalvatec3"
                                                Cmd_epistochsimvalvatec3()
                                            Case "epi.stochsimvalvatec4"
                                                Cmd_epistochsimvalvatec4()
                                            Case "epi.stochsimvalvatec1_2"
                                                ' The _2 suffix selects a different handler,
                                                ' Cmd_epistochsimvalvatec1_2, not a parameter of
                                                ' Cmd_epistochsimvalvatec1.
                                                Cmd_epistochsimvalvatec1_2()
                                            Case "epi.stochsimvalvatec2_2"
                                                Cmd_epistochsimvalvatec2_2()
                                            Case "epi.stochsimvalvatec3_2"
                                                Cmd_epistochsimvalvatec3_2()
                                            Case "epi.stochsimvalvatec4_2"
                                                Cmd_epistochsimvalvatec4_2()
                                            Case "epi.stochsimseiivhi"
                                                Cmd_epistochsimseiivhi()
                                            Case "epi.stochsimseiivhismc"
                                                Cmd_epistochsimseiivhismc()
                                            Case "epi.stochsimseiivhismc_2"
                                                Cmd_epistochsimseiivhismc_2()
                                            Case "epi.stochsimseiivhismc_3"
                                                Cmd_epistochsimseiivhismc_3()
                                            Case "epi.stochsimseiivhismc_4"
                                                Cmd_epistochsimseiivhismc_4()
                                            Case "epi.stochsimseiivhi_r0grid"
                                                ' The _r0grid variant is a separate name and handler
                                                ' from epi.stochsimseiivhi; the two share nothing in
                                                ' this method beyond the common checks above.
                                                Cmd_epistochsimseiivhi_r0grid()
                                            Case "epi.stochsimpatchocc1"
                                                Cmd_epistochsimpatchocc1()
                                            Case "epi.stochsimspom"
                                                Cmd_epistochsimspom()
                                            Case "epi.stochsimpatchocc1smc"
                                                Cmd_epistochsimpatchocc1smc()
                                            Case "epi.stochsimpatchocc1smc2"
                                                Cmd_epistochsimpatchocc1smc2()
                                            Case "epi.stochsimpatchocc1smc3"
                                                Cmd_epistochsimpatchocc1smc3()
                                            Case "epi.stochsimpatchocc1smc4"
                                                Cmd_epistochsimpatchocc1smc4()
                                            Case "epi.stochsimpatchocc1smc5"
                                                Cmd_epistochsimpatchocc1smc5()
                                            Case "epi.stochsimseir"
                                                Cmd_epistochsimseir()
                                            Case "epi.stochsimseir2"
                                                Cmd_epistochsimseir2()
                                            Case "epi.stochsimsir"
                                                Cmd_epistochsimsir()
                                            Case "epi.stochsimspseirv"
                                                Cmd_epistochsimspseirv()
                                            Case "epi.stochsimspseirthesis1"
                                                Cmd_epistochsimspseirthesis1()
                                            Case "epi.stochsimspseirthesis1_r0grid"
                                                Cmd_epistochsimspseirthesis1_r0grid()
                                            Case "epi.stochsimspseirthesis1_smc1"
                                                Cmd_epistochsimspseirthesis1_smc1()
                                            Case "epi.stochsimspseirthesis1_smc2"
                                                Cmd_epistochsimspseirthesis1_smc2()
                                            Case "epi.stochsimspseirthesis1_init1"
                                                Cmd_epistochsimspseirthesis1_init1()
                                            ' Both export.* names request a licence before their
                                            ' handlers run.
                                            Case "export.asciigrid"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_exportasciigrid()
                                                End If
                                            Case "export.csv"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_exportcsv()
                                                End If
                                            Case "extractedge"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_extractedge()
                                                End If
                                            Case "field.rename"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_fieldrename()
                                                End If
                                            Case "field.find"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_fieldfind()
                                                End If
                                            ' The five file.* names all run without a licence
                                            ' request.
                                            Case "file.append"
                                                Cmd_fileappend()
                                            Case "file.countlines"
                                                Cmd_filecountlines()
                                            Case "file.extractlines"
                                                Cmd_fileextractlines()
                                            Case "file.readlines"
                                                Cmd_filereadlines()
                                            Case "file.split"
                                                Cmd_filesplit()
                                            ' Every gen* name in this block requests a licence
                                            ' before its handler runs.
                                            Case "gencirclesinpolys"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_gencirclesinpolys()
                                                End If
                                            Case "gencondrandompnts"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_gencondrandompnts()
                                                End If
                                            Case "generalizeregions"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_generalizeregions()
                                                End If
                                            Case "genhexagonsinpolys"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genhexagonsinpolys()
                                                End If
                                            Case "genmcp"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genmcp()
                                                End If
                                            Case "genpointinpoly"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genpointinpoly()
                                                End If
                                            Case "genrandompnts"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genrandompnts()
                                                End If
                                            Case "genregionsampleplots"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genregionsampleplots()
                                                End If
                                            Case "genregularpntsinpolys"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genregularpntsinpolys()
                                                End If
                                            Case "genshapes"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genshapes()
                                                End If
                                            Case "genstratrandompnts"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genstratrandompnts()
                                                End If
                                            Case "genvecgrid"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_genvecgrid()
                                                End If
                                            ' All geom.* names follow the licence-then-run
                                            ' pattern.
                                            Case "geom.clip"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geomclip()
                                                End If
                                            Case "geom.extractpolygoncomponents"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geomextractpolygoncomponents()
                                                End If
                                            Case "geom.difference"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geomdifference()
                                                End If
                                            Case "geom.polygonintersections"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geompolygonintersections()
                                                End If
                                            Case "geom.polygonfetch"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geompolygonfetch()
                                                End If
                                            Case "geom.polygonfrontback"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geompolygonfrontback()
                                                End If
                                            Case "geom.splitpolysbylines"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_geomsplitpolysbylines()
                                                End If
                                            ' All graph.* names follow the licence-then-run
                                            ' pattern.
                                            Case "graph.createfrompoints"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphcreatefrompoints()
                                                End If
                                            Case "graph.createfrompolygons"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphcreatefrompolygons()
                                                End If
                                            Case "graph.generate"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphgenerate()
                                                End If
                                            Case "graph.generatefdcore"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphgeneratefdcore()
                                                End If
                                            Case "graph.genmesh"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphgenmesh()
                                                End If
                                            Case "graph.leastcostpath"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphleastcostpath()
                                                End If
                                            Case "graph.minimumspanningtree"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_graphminimumspanningtree()
                                                End If
                                            Case "hbrsf1"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_hbrsf1()
                                                End If
                                            ' All three import.* names request a licence before
                                            ' their handlers run.
                                            Case "import.asciigrid"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_importasciigrid()
                                                End If
                                            Case "import.hadisst"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_importhadisst()
                                                End If
                                            Case "import.hdfaster"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_importhdfaster()
                                                End If
                                            ' Every isect* name follows the licence-then-run
                                            ' pattern.
                                            Case "isectfeatures"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isectfeatures()
                                                End If
                                            Case "isectpntrst"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isectpntrst()
                                                End If
                                            Case "isectlinerst"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isectlinerst()
                                                End If
                                            Case "isectpntpoly"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isectpntpoly()
                                                End If
                                            Case "isectpolyrst"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isectpolyrst()
                                                End If
                                            Case "isectpolypoly"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isectpolypoly()
                                                End If
                                            Case "isopleth"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_isopleth()
                                                End If
                                            ' julian runs without a licence request, unlike the
                                            ' neighbouring juliaset, which needs one.
                                            Case "julian"
                                                Cmd_julian()
                                            ' juliaset requests a licence even though the
                                            ' similarly spelled julian above does not.
                                            Case "juliaset"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_juliaset()
                                                End If
                                            Case "kde"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_kde()
                                                End If
                                            Case "kmeans"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_kmeans()
                                                End If
                                            Case "lineofsight2d"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_lineofsight2d()
                                                End If
                                            ' Both list.* names request a licence before their
                                            ' handlers run.
                                            Case "list.raster"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_listraster()
                                                End If
                                            Case "list.vector"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_listvector()
                                                End If
                                            Case "listintersectingfeatures"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_listintersectingfeatures()
                                                End If
                                            ' All four lts.* names follow the licence-then-run
                                            ' pattern.
                                            Case "lts.genpaths"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_ltsgenpaths()
                                                End If
                                            Case "lts.genpoints"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_ltsgenpoints()
                                                End If
                                            Case "lts.import"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_ltsimport()
                                                End If
                                            Case "lts.movementparameters"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_ltsmovementparameters()
                                                End If
                                            Case "mergesampleplots"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_mergesampleplots()
                                                End If
                                            ' All movement.* names follow the licence-then-run
                                            ' pattern.
                                            Case "movement.pathmetrics"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_movementpathmetrics()
                                                End If
                                            Case "movement.simplecrw"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_movementsimplecrw()
                                                End If
                                            Case "movement.ssfsamples"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_movementssfsamples()
                                                End If
                                            Case "movement.ssfsim1"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_movementssfsim1()
                                                End If
                                            Case "movement.ssfsim2"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_movementssfsim2()
                                                End If
                                            ' British and American spellings, each with or without
                                            ' the dot, all reach Cmd_neighbourhoodstatistics.
                                            Case "neighbourhoodstatistics", "neighbourhood.statistics", "neighborhoodstatistics", "neighborhood.statistics"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_neighbourhoodstatistics()
                                                End If
                                            ' Both network.* names request a licence before their
                                            ' handlers run.
                                            Case "network.pathanalysis"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_networkpathanalysis()
                                                End If
                                            Case "network.grow"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_networkgrow()
                                                End If
                                            Case "plss.dividesections"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_plssdividesections()
                                                End If
                                            Case "pointdistances"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_pointdistances()
                                                End If
                                            ' Dotted r.* names reach this dispatch because the
                                            ' early r( test only matches "r(" with the bracket
                                            ' directly after the r.
                                            Case "r.deldir"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_Rdeldir()
                                                End If
                                            Case "r.hist"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_Rhist()
                                                End If
                                            ' r.graphsettings is dispatched without a licence
                                            ' request, unlike most r.* names.
                                            Case "r.graphsettings"
                                                Cmd_Rgraphsettings()
                                            Case "r.plotxy"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_Rplotxy()
                                                End If
                                            Case "r.loaddata"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_RLoadData()
                                                End If
                                            Case "r.sample"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_Rsample()
                                                End If
                                            ' r.setpath also runs without a licence request.
                                            Case "r.setpath"
                                                Cmd_rsetpath()
                                            Case "r.writedatatofield"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_Rwritedatatofield()
                                                End If
                                            Case "r.writedatatoraster"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_Rwritedatatoraster()
                                                End If
                                            ' All raster.* names follow the licence-then-run
                                            ' pattern.
                                            Case "raster.combinethematic"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_rastercombinethematic()
                                                End If
                                            Case "raster.create"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_rastercreate()
                                                End If
                                            Case "raster.mergepolygons"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_rastermergepolygons()
                                                End If
                                            Case "raster.profile"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_rasterprofile()
                                                End If
                                            Case "raster.shift"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_rastershift()
                                                End If
                                            Case "reclassify"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_reclassify()
                                                End If
                                            Case "reclassifyrecords"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_reclassifyrecords()
                                                End If
                                            Case "regiongroup"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_regiongroup()
                                                End If
                                            Case "reproject.raster"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_reprojectraster()
                                                End If
                                            Case "ripleysk"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_ripleysk()
                                                End If
                                            ' run is dispatched without a licence request.
                                            Case "run"
                                                Cmd_run()
                                            ' sample.empirical runs without a licence request.
                                            Case "sample.empirical"
                                                Cmd_sampleempirical()
                                            Case "sampleperppointsalonglines"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_sampleperppointsalonglines()
                                                End If
                                            ' setparameter runs here in normal mode, and it is
                                            ' also the one handler the interpret-only branch below
                                            ' still calls.
                                            Case "setparameter"
                                                Cmd_setparameter()
                                            Case "setspatialreference"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_setspatialreference()
                                                End If
                                            Case "shiftrotate"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_shiftrotate()
                                                End If
                                            Case "simplify"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_simplify()
                                                End If
                                            Case "simulation.gridspread"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_simulationgridspread()
                                                End If
                                            ' The simulation.* and simulate.* spellings are
                                            ' aliases for the same handler.
                                            Case "simulation.levinsspatial", "simulate.levinsspatial"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_simulationlevinsspatial()
                                                End If
                                            Case "simulation.metapopdy", "simulate.metapopdy"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_simulationmetapopdy()
                                                End If
                                            ' Both popdy spellings run without a licence request,
                                            ' unlike the levinsspatial and metapopdy names just
                                            ' above.
                                            Case "simulation.popdy", "simulate.popdy"
                                                Cmd_simulationpopdy()
                                            ' The three simrabies names run without a licence
                                            ' request.
                                            Case "simrabies1"
                                                Cmd_SimRabies1()
                                            Case "simrabies2"
                                                Cmd_SimRabies2()
                                            Case "simrabies3"
                                                Cmd_SimRabies3()
                                            Case "snappoints"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_snappoints()
                                                End If
                                            Case "splitdataset"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_splitdataset()
                                                End If
                                            ' spom runs without a licence request.
                                            Case "spom"
                                                Cmd_spom()
                                            Case "sumlinelengthsinpolys"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_sumlinelengthsinpolys()
                                                End If
                                            ' timer runs without a licence request.
                                            Case "timer"
                                                Cmd_timer()
                                            Case "uniquevalues"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_uniquevalues()
                                                End If
                                            Case "zonalplotsummary"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_zonalplotsummary()
                                                End If
                                            Case "zonalplotselection"
                                                If ESRILicenseConsume() = False Then
                                                    MsgLog.AddMessage("ESRI license could not be acquired", SEMessageType.mtError)
                                                    G_ERROR = True
                                                Else
                                                    Cmd_zonalplotselection()
                                                End If
                                            ' A name that passed the parameter and bracket checks
                                            ' but matches no case gets this error message. G_ERROR
                                            ' is left unchanged, so later commands still run.
                                            Case Else
                                                MsgLog.AddMessage("An invalid command was encountered: " & CmdName & ".", SEMessageType.mtError)
                                        End Select
                                    Else
                                        ' In interpret-only mode setparameter is still executed,
                                        ' while every other name is only echoed.
                                        If CmdName = "setparameter" Then
                                            Cmd_setparameter()
                                        End If
                                        ' Echoes the command with its semicolon put back, as an
                                        ' mtCommand message: "buffer(in=a)" is logged as
                                        ' "buffer(in=a);".
                                        MsgLog.AddMessage(cmdtx & ";", SEMessageType.mtCommand)
                                    End If
                                End If
                            End If
                    End Select
                    'Write all messages
                    WriteMessages(MsgLog)
                End If
            End If
        Catch ex As Exception
            ' Any exception from parsing, Shell or a handler ends up here, whatever its type.
            MsgLog.AddMessage("The command text could not be interpreted. Please check the syntax of the command.", SEMessageType.mtError)
            ' Marks the failure so that later calls skip the named-command dispatch until the flag
            ' is reset.
            G_ERROR = True
            ' Messages are flushed before rethrowing, so the log shows what was collected up to
            ' the failure.
            WriteMessages(MsgLog)
            ' A bare Throw rethrows the same exception with its stack trace intact, so callers
            ' must still handle it after the message has been logged.
            Throw
        End Try
    End Sub
#End Region


End Class
End Namespace
