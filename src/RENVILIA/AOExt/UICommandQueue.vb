' Holds command strings first in, first out, in an array of 101 slots that grows by 100 whenever
' it is full. NextCommand removes and returns the oldest one, or an empty string when none is
' queued.
Option Explicit On
Option Strict On

Namespace RENVILIA.AOExt
Class UICommandQueue

    Private Cmds() As String
    Private CmdCnt As Integer = 0
    Private bHasPendingCmds As Boolean = False

    Friend Sub New()
        ReDim Cmds(0 To 100)
    End Sub

    Friend ReadOnly Property HasPendingCommands() As Boolean
        Get
            Return bHasPendingCmds
        End Get
    End Property

    Friend Sub AddCommand(ByVal CmdText As String)
        If CmdCnt > Cmds.GetUpperBound(0) Then ReDim Preserve Cmds(0 To Cmds.GetUpperBound(0) + 100)
        Cmds(CmdCnt) = CmdText
        CmdCnt = CmdCnt + 1
        bHasPendingCmds = True
    End Sub

    Friend Function NextCommand() As String
        Dim res As String
        Dim i As Integer

        If CmdCnt = 0 Then
            NextCommand = ""
            Exit Function
        End If

        res = Cmds(0)
        ' Shifts the rest down one slot so that Cmds(0) always holds the oldest command.
        For i = 0 To CmdCnt - 2
            Cmds(i) = Cmds(i + 1)
        Next
        CmdCnt = CmdCnt - 1

        If CmdCnt = 0 Then bHasPendingCmds = False

        NextCommand = res

    End Function

End Class
End Namespace
