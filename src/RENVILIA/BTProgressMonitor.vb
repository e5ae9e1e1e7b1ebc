' Reports the progress of long-running work to a delegate supplied by the caller, and gives
' derived analysis classes a shared message log, error code and status text. A caller first
' registers the delegate, optionally with an ISynchronizeInvoke owner; until then InformProgress
' does nothing. Derived classes set StatusMessage and call InformProgress, which coarsens, clamps
' and de-duplicates the percentage before notifying.
#Region "Imports"
Imports System.ComponentModel
#End Region

Namespace RENVILIA
    Friend Class BTProgressMonitor

#Region "Module Variables"
        '----------------------------------------------------------------------------
        Private m_NotifyDelegate As NotifyProgress
        Private m_SynchronizingObject As System.ComponentModel.ISynchronizeInvoke
        Private PercentDone As Integer = 0
        Protected StatusMessage As String = ""
        Private PreviousPercentDone As Integer = 0
        Private bMonitorProgress As Boolean = False
        Friend MsgLog As UTMessageLog = New UTMessageLog
        Friend ErrorCode As Integer = 0

#End Region '-------------------------------------------------------------------------


#Region "Module Events and Delegates"
        '----------------------------------------------------------------------------
        Friend Delegate Sub NotifyProgress(ByVal Message As String, ByVal PercentComplete As Integer)

#End Region '-------------------------------------------------------------------------


#Region "Module Sub and Function Procedures"
        '----------------------------------------------------------------------------
        Friend Sub SetProgressMonitorDelegate(ByVal SynchronizingObject As ISynchronizeInvoke, ByVal NotifyDelegate As NotifyProgress)
            m_SynchronizingObject = SynchronizingObject
            m_NotifyDelegate = NotifyDelegate
            bMonitorProgress = True
            ' Set to -1 so the first InformProgress call, even at 0 percent, differs from the
            ' previous value and is delivered.
            PreviousPercentDone = -1
        End Sub

        Protected Sub InformProgress(ByVal Percent As Integer)
            Dim Args(1) As Object
            ' Leaves before touching the delegate when silent or when no delegate has been
            ' registered.
            If G_SILENT = True Or bMonitorProgress = False Then Exit Sub

            '   -   If the caller provided a valid SynchronizeInvoke object when setting up
            '       progress monitoring, use this to call the delegate on the ISynchronizeInvoke
            '       owner's thread.  Otherwise, call the delegate directly on this thread.

            '
            '	Round off small percentages to greater reliability in the 
            ' update notification.
            '
            If Percent > 5 Then
                ' Values above 5 are rounded down to a multiple of 5, e.g. 37 becomes Int(7.4)*5 =
                ' 35, so most small steps repeat the previous value and are suppressed.
                PercentDone = Int(Percent / 5) * 5
            Else
                PercentDone = Percent
            End If

            '   -   Make sure percentage won't go over 100%
            If PercentDone > 100 Then
                PercentDone = 100
            End If

            If PercentDone < 0 Then
                PercentDone = 0
            End If

            ' Repeated values are skipped, except 1 to 4 percent, which are reported on every
            ' call.
            If (PercentDone <> PreviousPercentDone) Or _
                    (PercentDone > 0 And PercentDone < 5) Then
                Args(0) = Me.StatusMessage
                Args(1) = PercentDone

                '
                '	Invoke the delegate that was passed to BTProgressMonitor
                '
                If m_SynchronizingObject Is Nothing Then
                    m_NotifyDelegate.Invoke(Me.StatusMessage, PercentDone)
                Else
                    ' Runs the delegate on the owner's thread; Args holds the message then the
                    ' percentage, matching the delegate's parameters.
                    m_SynchronizingObject.Invoke(m_NotifyDelegate, Args)
                End If
                PreviousPercentDone = PercentDone
            End If
        End Sub

#End Region '-------------------------------------------------------------------------

    End Class
End Namespace
