' Measures wall-clock time between two Now() readings and formats start, end and elapsed time
' either as HTML with <br> breaks or as plain text. StartTimer, or the constructor with True,
' records the start; StopTimer records the end and builds the duration string. Either message
' getter stops the timer first if it is still running, so asking for a message ends the
' measurement.
Namespace RENVILIA
Friend Class UIProcessTimer
    Private dtStart As Date
    Private dtEnd As Date
    Private Msg As String = ""
    Private Dur As String = ""
    Private bEnded As Boolean = False

    ''' <summary>
    ''' Without bStartNow the start time stays unset until StartTimer runs, which must happen before
    ''' a message is requested.
    ''' </summary>
    Friend Sub New(Optional ByVal bStartNow As Boolean = False)
        If bStartNow = True Then
            dtStart = Now()
            dtEnd = dtStart
        End If
    End Sub

    Friend ReadOnly Property StartTime() As Date
        Get
            Return dtStart
        End Get
    End Property
    Friend ReadOnly Property EndTime() As Date
        Get
            Return dtEnd
        End Get
    End Property

    Friend Sub StartTimer()
        dtStart = Now()
        dtEnd = dtStart
        bEnded = False
    End Sub
    Friend Sub StopTimer()
        dtEnd = Now()
        CalculateDuration()
        bEnded = True
    End Sub
    ''' <summary>
    ''' Only the first request stops the timer; later requests reuse the same end time and duration.
    ''' </summary>
    Friend Function GetHTMLMessage() As String
        If bEnded = False Then StopTimer()
        Msg = "Start time: " & dtStart.ToString("ddd d MMMM yy HH:mm:ss") & _
            "<br>End time: " & dtEnd.ToString("ddd d MMMM yy HH:mm:ss") & _
            "<br>Process duration: " & Dur
        Return Msg
    End Function
    Friend Function GetTextMessage() As String
        If bEnded = False Then StopTimer()
        Msg = "Start time: " & dtStart.ToString("ddd d MMMM yy HH:mm:ss") & _
            vbNewLine & "End time: " & dtEnd.ToString("ddd d MMMM yy HH:mm:ss") & _
            vbNewLine & "Process duration: " & Dur
        Return Msg
    End Function

    ''' <summary>
    ''' Splits the whole-second difference into days, hours, minutes and seconds, padding all but
    ''' days to two digits; e.g. 93784 s gives 1 day (86400), 2 h (7200), 3 min (180) and 4 s, so "1
    ''' day, 02:03:04", while 59 s gives "00:00:59".
    ''' </summary>
    Private Sub CalculateDuration()
        Dur = ""
        Dim iSec As Integer = DateDiff(DateInterval.Second, dtStart, dtEnd)
        Dim hours As Integer
        If iSec >= 86400 Then
            hours = Int(iSec / 86400)
            iSec -= (hours * 86400)
            If hours = 1 Then
                Dur = "1 day, "
            Else
                Dur = hours & " days, "
            End If
        End If
        If iSec >= 3600 Then
            hours = Int(iSec / 3600)
            iSec -= (hours * 3600)
            If hours < 10 Then
                Dur += "0" & hours & ":"
            Else
                Dur += hours & ":"
            End If
        Else
            Dur += "00:"
        End If
        If iSec >= 60 Then
            hours = Int(iSec / 60)
            iSec -= (hours * 60)
            If hours < 10 Then
                Dur += "0" & hours & ":"
            Else
                Dur += hours & ":"
            End If
        Else
            Dur += "00:"
        End If
        If iSec < 10 Then
            Dur += "0" & iSec
        Else
            Dur &= iSec
        End If

    End Sub

End Class
End Namespace
