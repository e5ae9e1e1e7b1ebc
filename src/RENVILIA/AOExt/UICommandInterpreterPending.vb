' Placeholders for the handlers not yet written (see shared DESIGN.md): each one says the command is not available yet.

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Placeholders"

    Private Sub Cmd_graphcreatefrompoints()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_graphcreatefrompolygons()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_graphgenerate()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_graphgeneratefdcore()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_graphgenmesh()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_graphleastcostpath()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_graphminimumspanningtree()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_ltsgenpaths()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_ltsgenpoints()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_ltsimport()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_ltsmovementparameters()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_movementpathmetrics()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_movementsimplecrw()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_movementssfsamples()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_movementssfsim1()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_movementssfsim2()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_networkgrow()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

    Private Sub Cmd_networkpathanalysis()
        MsgLog.AddMessage("This command is not available yet.", SEMessageType.mtError)
        G_ERROR = True
    End Sub

#End Region

End Class
End Namespace
