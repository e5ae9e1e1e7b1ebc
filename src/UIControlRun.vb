' A panel that shows the command being built on the shared command form and lets the user run it,
' move it into the form's command box, or copy it. The constructor subscribes to the form's
' CommandTextChanged event and the Disposed handler unsubscribes, so the text box mirrors
' sCurrentCommandText only while the panel exists.
Imports GardaTia.RENVILIA

Public Class UIControlRun

    Private PName As String = ""
    Private TipText As String = ""

    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter

    Public Sub New(ByVal sName As String)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        PName = sName
        ' The shared form's event keeps a reference to this panel while the handler stays
        ' attached, until the panel is disposed.
        AddHandler Initialization.G_GUI_CMDFRM.CommandTextChanged, AddressOf Me.UpdateCurrentCommandText

    End Sub

    Private Sub UIControlRun_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' This detaches the same handler added in New, so the form no longer calls into a disposed
        ' panel.
        RemoveHandler Initialization.G_GUI_CMDFRM.CommandTextChanged, AddressOf Me.UpdateCurrentCommandText
    End Sub

    Private Sub ButtonMove_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonMove.Click

        Initialization.G_GUI_CMDFRM.txtCmd.Text = Me.TextBoxConstructedCmd.Text
        ' After txtCmd is filled, the form's TabControl2 is switched to its third tab, at index 2.
        Initialization.G_GUI_CMDFRM.TabControl2.SelectedIndex = 2
        Return

    End Sub

    Private Sub ButtonRun_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonRun.Click

        Initialization.G_GUI_CMDFRM.InterpretText(Me.TextBoxConstructedCmd.Text)
        ' The text is interpreted first and the form's command is reset only afterwards.
        Initialization.G_GUI_CMDFRM.ResetCommand()
        Return

    End Sub


    Private Sub UpdateCurrentCommandText()

        Me.TextBoxConstructedCmd.Text = Initialization.G_GUI_CMDFRM.sCurrentCommandText

    End Sub


    Private Sub ButtonCopy_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCopy.Click
        ' Clipboard.SetText throws on a null or empty string, so an empty command is ignored.
        If String.IsNullOrEmpty(Me.TextBoxConstructedCmd.Text) Then Return
        System.Windows.Forms.Clipboard.SetText(Me.TextBoxConstructedCmd.Text)
    End Sub

End Class
