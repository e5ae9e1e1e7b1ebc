''' <summary>
''' Message window: callers append lines with AddMessageText before showing the form, and on load
''' the accumulated text fills the text box and focus moves to the exit button.
''' </summary>
Public Class FrmMsg

#Region "Class Level Variables"
  Private Msg As String
#End Region

  Private Sub btnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnExit.Click
    Me.Close()
  End Sub
  Private Sub frmMsg_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    ' Len of an unset string is 0, so when nothing was added the text box keeps its designer text.
    If Len(Msg) > 0 Then txtMsg.Text = Msg
    btnExit.Focus()
  End Sub

  Friend Sub AddMessageText(ByVal Message As String, Optional ByVal NewLineCnt As Integer = 1)
    Msg = Msg & Message
    For i As Integer = 0 To NewLineCnt - 1
      Msg = Msg & ControlChars.NewLine
    Next
  End Sub

  Private Sub frmMsg_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Resize
    ' The fixed offsets keep the text box and button at the same distances from the form's right
    ' and bottom edges as the form is resized.
    Me.txtMsg.Width = Me.Width - 38 : Me.txtMsg.Height = Me.Height - 85
    Dim newpt As System.Drawing.Point
    newpt.X = Me.Width - 88 : newpt.Y = Me.Height - 67
    Me.btnExit.Location = newpt
  End Sub

End Class
