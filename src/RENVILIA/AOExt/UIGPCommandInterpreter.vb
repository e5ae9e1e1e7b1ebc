Namespace RENVILIA.AOExt
''' <summary>
''' One interpreter instance, and so one message log, serves every command run through this wrapper.
''' </summary>
Friend Class UIGPCommandInterpreter

    Dim CI As UICommandInterpreter

    Friend Sub New()
        CI = New UICommandInterpreter
    End Sub


    Friend Function ExecuteCommand(ByVal sCommand As String) As Boolean

        '*******************************************************************************
        'CLASS:       ExecuteCommand
        'OBJECT:      Friend class UIGPCommandInterpreter
        'USED AS:     Execute a GP command with a string passed in
        'PURPOSE:     Execute a GP command with a string passed in
        '*******************************************************************************

        Dim bReturn As Boolean

        bReturn = CI.Interpret(sCommand)

        Return bReturn

    End Function


    ''' <summary>
    ''' Joins the logged messages one per line, then clears the log, so each message is returned
    ''' once. Messages "A" and "B" give "A" CrLf "B" CrLf.
    ''' </summary>
    Friend Function GetMessageText() As String
        Dim sMsgText As String = ""
        For i As Int32 = 0 To Me.CI.MsgLog.MessageCount - 1
            sMsgText &= Me.CI.MsgLog.MessageText(i) & ControlChars.CrLf
        Next
        Me.CI.MsgLog.Reset()
        Return sMsgText
    End Function

End Class
End Namespace
