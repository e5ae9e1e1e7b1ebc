' Keeps an ordered log of non-empty messages with their type and the time each was added. The
' three arrays are parallel and grow in steps of ten. MessageCount bounds the valid indexes, and
' reads at or beyond it return fallback values instead of failing.
Option Explicit On
Option Strict On

Namespace RENVILIA
#Region "UTMessageLog"
    ' *****************************************************************************
    ' *** UTMessageLog - Message log class
    ' *****************************************************************************
    Friend Class UTMessageLog
        ''' <summary>
        ''' The arrays start with 11 slots, indexes 0 to 10.
        ''' </summary>
        Private MsgText As String() = New String(10) {}                     ' --- Array of message texts
        Private MsgType As SEMessageType() = New SEMessageType(10) {}       ' --- Type of message
        Private MsgTime As Date() = New Date(10) {}                         ' --- Time when message was added
        Private MsgCnt As Integer = 0                                       ' --- Message count
        Friend ReadOnly Property MessageCount() As Integer
            Get
                Return MsgCnt
            End Get
        End Property
        Friend Sub AddMessage(ByVal MessageText As String, Optional ByVal MessageType As SEMessageType = SEMessageType.mtMessage)
            ' Empty texts are dropped and are not counted.
            If MessageText.Length > 0 Then
                ' The arrays grow only when the count has passed the last index of the text array.
                If MsgCnt > MsgText.GetUpperBound(0) Then
                    ReDim Preserve MsgText(MsgText.GetUpperBound(0) + 10)
                    ReDim Preserve MsgType(MsgText.GetUpperBound(0) + 10)
                    ReDim Preserve MsgTime(MsgText.GetUpperBound(0) + 10)
                End If
                MsgText(MsgCnt) = MessageText : MsgType(MsgCnt) = MessageType : MsgTime(MsgCnt) = Now()
                MsgCnt += 1
            End If
        End Sub
        Friend Function MessageText(ByVal i As Integer) As String
            ' For an index at or above the count, this returns an empty string.
            If i < MsgCnt Then Return MsgText(i) Else Return ""
        End Function
        Friend Function MessageType(ByVal i As Integer) As SEMessageType
            If i < MsgCnt Then Return MsgType(i) Else Return SEMessageType.mtPlainText
        End Function
        Friend Function MessageTime(ByVal i As Integer) As Date
            If i < MsgCnt Then Return MsgTime(i) Else Return Now()
        End Function
        ''' <summary>
        ''' Discards every message and restores the starting capacity of 11 slots.
        ''' </summary>
        Friend Sub Reset()
            ReDim MsgText(10)
            ReDim MsgType(10)
            ReDim MsgTime(10)
            MsgCnt = 0
        End Sub
    End Class
#End Region
End Namespace
