' Opens the Access database named by the "file" parameter through a DB.UTADO connection and posts
' its DBSummary text to the command log. After the summary, every message UTADO logged is copied
' across, and G_ERROR is raised if any of them is an error. An empty name also fails the
' File.Exists test, so both error messages are logged.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports GardaTia.RENVILIA.DB
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Analysis commands"

    Private Sub Cmd_accesssummary()
        Dim sInFile As String = ""
        Dim i As Integer
        Dim UTADO As DB.UTADO

        'Get the parameters
        For i = 0 To Parameters.GetUpperBound(0)

            Select Case Parameters(i)

                Case "file"
                    sInFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)

                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)

            End Select
        Next i

        If sInFile = "" Then
            MsgLog.AddMessage("The input file has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If Not File.Exists(sInFile) Then
            MsgLog.AddMessage("The input file does not exist.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If Not G_ERROR Then

            UTADO = New DB.UTADO
            ' Nothing here inspects the connection result directly. Any failure shows up only
            ' through UTADO's own message log, which the loop below scans.
            UTADO.ConnectAccess(sInFile)

            ' The summary is posted before UTADO's messages, so warnings or errors from connecting
            ' appear after it in the log.
            MsgLog.AddMessage(UTADO.DBSummary, SEMessageType.mtMessage)
            For i = 0 To UTADO.MsgLog.MessageCount - 1
                MsgLog.AddMessage(UTADO.MsgLog.MessageText(i), UTADO.MsgLog.MessageType(i))
                If UTADO.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next i

            ' Dropping the reference ends the command's use of the connection object. Nothing else
            ' holds it.
            UTADO = Nothing

        End If

    End Sub

#End Region


End Class
End Namespace
