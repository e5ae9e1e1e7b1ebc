' Expands a loop body into a flat list of script lines to run. Callers set LoopStart, LoopEnd and
' VariableName, add the body with AddCommand, then read Item, which resolves the loop on its first
' call. ResolveLoop repeats the body once for each loop value and passes every line, with
' VariableName and the value, to UICommandUtilities.ReplaceVariableWithValue. A nested for header
' becomes a child UICommandForLoop built from the lines between its matching braces. The child is
' resolved recursively, and each of its lines then goes through the same replacement for the outer
' variable.
Option Explicit On
Option Strict On
Namespace RENVILIA.AOExt
Friend Class UICommandForLoop

#Region "Private members"

    ''' <summary>
    ''' Raw body lines in the order they were added; only the first CmdCnt slots are filled. New
    ''' gives 51 slots (bounds 0 to 50), and AddCommand grows the array by 100 when it is full.
    ''' </summary>
    Private Cmds() As String
    Private CmdCnt As Integer = 0

    ''' <summary>
    ''' Expanded output lines. ResolveLoop refills the array from index 0 each time it runs and
    ''' grows it by 100 slots as needed.
    ''' </summary>
    Private Execs() As String
    Private ExecCnt As Integer

    ''' <summary>
    ''' Both bounds are inclusive, so a 3-line body run from 1 to 4 yields 12 lines. When LoopStart
    ''' is greater than LoopEnd, the For runs zero times and nothing is produced.
    ''' </summary>
    Private FromValue As Integer
    Private ToValue As Integer
    Private Var As String = ""

    ''' <summary>
    ''' Set only when ResolveLoop finishes without error, so after a failure the next Item call
    ''' tries to resolve again.
    ''' </summary>
    Private bHasResolvedLoop As Boolean = False

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Count does not resolve the loop, so it stays 0 until ResolveLoop or Item has run; the nested
    ''' case therefore calls ResolveLoop before reading Count.
    ''' </summary>
    Friend ReadOnly Property Count() As Integer
        Get
            Return ExecCnt
        End Get
    End Property

    Friend Sub New()
        ReDim Cmds(50)
        ReDim Execs(50)
    End Sub

    Friend Property LoopStart() As Integer
        Get
            Return FromValue
        End Get
        Set(ByVal value As Integer)
            FromValue = value
        End Set
    End Property

    Friend Property LoopEnd() As Integer
        Get
            Return ToValue
        End Get
        Set(ByVal value As Integer)
            ToValue = value
        End Set
    End Property

    Friend Property VariableName() As String
        Get
            Return Var
        End Get
        Set(ByVal value As String)
            Var = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' An out-of-range index returns an empty string instead of raising, and so does any index when
    ''' the loop produced no lines.
    ''' </summary>
    Friend Function Item(ByVal index As Integer) As String
        If bHasResolvedLoop = False Then
            ResolveLoop()
        End If

        If index < ExecCnt And index >= 0 Then
            Return Execs(index)
        End If

        Return ""
    End Function

    Friend Sub AddCommand(ByVal CmdText As String)
        If CmdCnt > Cmds.GetUpperBound(0) Then
            ReDim Preserve Cmds(Cmds.GetUpperBound(0) + 100)
        End If
        Cmds(CmdCnt) = CmdText
        CmdCnt = CmdCnt + 1
    End Sub

#End Region

#Region "Private Methods"

    Friend Sub ResolveLoop()
        Dim i As Integer, j As Integer
        Dim nextCmd As String = "", CmdLhs As String = "", CmdRhs As String = ""
        Dim lTemp As Integer
        Dim iTemp As Integer
        Dim iCnt As Integer

        Try
            ExecCnt = 0

            ' The whole body, including nested headers, is parsed again for every outer value.
            For lTemp = FromValue To ToValue
                For i = 0 To CmdCnt - 1
                    nextCmd = Cmds(i).Trim
                    ' A nested header reads like for(j in 2:5): the text before " in " is the
                    ' variable j, the text up to ":" is the start 2, and the text up to ")" is the
                    ' end 5. CInt must convert both bounds; if it cannot, the exception goes to
                    ' the Catch below.
                    If nextCmd.StartsWith("for(") Or nextCmd.StartsWith("for (") Then
                        'Nested for loop

                        Dim NestedForCmd As UICommandForLoop = New UICommandForLoop()
                        'parse the command line
                        If nextCmd.StartsWith("for(") Then
                            CmdLhs = nextCmd.Substring(4)
                        Else
                            CmdLhs = nextCmd.Substring(5)
                        End If

                        CmdRhs = CmdLhs.Substring(0, CmdLhs.IndexOf(" in ")).Trim

                        NestedForCmd.VariableName = CmdRhs

                        CmdLhs = CmdLhs.Substring(CmdLhs.IndexOf(" in ") + 4).Trim
                        CmdRhs = CmdLhs.Substring(0, CmdLhs.IndexOf(":")).Trim

                        iTemp = CInt(CmdRhs)

                        NestedForCmd.LoopStart = iTemp

                        CmdLhs = CmdLhs.Substring(CmdLhs.IndexOf(":") + 1).Trim
                        CmdRhs = CmdLhs.Substring(0, CmdLhs.IndexOf(")")).Trim

                        iTemp = CInt(CmdRhs)

                        NestedForCmd.LoopEnd = iTemp

                        i = i + 1

                        If i > CmdCnt - 1 Then
                        End If

                        ' Brace lines are compared untrimmed, so "{" and "}" must each stand alone
                        ' on a line with no spaces.
                        If Cmds(i) <> "{" Then
                            'this is an error since the next line is not a starting brace.
                            Throw New System.Exception("Expected ""{"" after the for loop header: " & nextCmd)
                        End If

                        ' iCnt counts open braces. It returns to 0 at the matching closing brace,
                        ' which leaves it ready for the next nested header.
                        iCnt = iCnt + 1

                        Do
                            i = i + 1
                            If i > CmdCnt - 1 Then
                            End If

                            ' Inner braces go to the child with their lines so the child can match
                            ' its own nested loops. The closing brace of this block is never
                            ' added, because the loop exits first; empty lines are dropped.
                            If Cmds(i) = "{" Then
                                iCnt = iCnt + 1
                            ElseIf Cmds(i) = "}" Then
                                iCnt = iCnt - 1
                            End If

                            If iCnt = 0 Then
                                Exit Do
                            End If

                            If Cmds(i) <> "" Then
                                NestedForCmd.AddCommand(Cmds(i))
                            End If
                        Loop

                        NestedForCmd.ResolveLoop()

                        ' An outer loop from 1 to 2 around a one-line child from 0 to 2 adds 6
                        ' lines here.
                        For j = 0 To NestedForCmd.Count - 1
                            If ExecCnt > Execs.GetUpperBound(0) Then
                                ReDim Preserve Execs(Execs.GetUpperBound(0) + 100)
                            End If

                            Execs(ExecCnt) = UICommandUtilities.ReplaceVariableWithValue(NestedForCmd.Item(j), Var, lTemp)
                            ExecCnt = ExecCnt + 1
                        Next j
                    Else
                        nextCmd = UICommandUtilities.ReplaceVariableWithValue(nextCmd, Var, lTemp)

                        If ExecCnt > Execs.GetUpperBound(0) Then
                            ReDim Preserve Execs(Execs.GetUpperBound(0) + 100)
                        End If

                        Execs(ExecCnt) = nextCmd
                        ExecCnt = ExecCnt + 1
                    End If
                Next i
            Next
            bHasResolvedLoop = True
        Catch ex As System.Exception
            ' G_ERROR is set in both cases. In debug mode the error is shown and swallowed, and
            ' whatever lines were already built stay in Execs; otherwise the error is rethrown to
            ' the caller.
            G_ERROR = True
            If G_DEBUG Then
                Call ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

#End Region

End Class
End Namespace
