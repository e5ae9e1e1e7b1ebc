' Shows one named parameter as an editable combo box and reports every text change to the owner
' through UpdateParameterMethod, tagged with the parameter name. A help label carries the
' parameter's tip text as a tooltip. The control also listens to the shared command form for field
' list changes. If its GetFields1 or GetFields2 flag is on, it refills its choices from the
' matching global field array. The owner must assign UpdateParameterMethod before any text change
' reaches ComboBox1_TextChanged.
Imports GardaTia.RENVILIA

Public Class UIControlFieldName
    Private PName As String = ""
    Private TipText As String = ""
    Friend UpdateParameterMethod As UpdateParameter
    Private WithEvents CmdFrm As FrmGMEGUI
    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)

    Friend Property GetFields1() As Boolean
        Get
            Return bGetFields1
        End Get
        Set(ByVal value As Boolean)
            bGetFields1 = value
        End Set
    End Property
    Private bGetFields1 As Boolean = False
    Friend Property GetFields2() As Boolean
        Get
            Return bGetFields2
        End Get
        Set(ByVal value As Boolean)
            bGetFields2 = value
        End Set
    End Property
    Private bGetFields2 As Boolean = False

    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String, ByVal bInput As Boolean)

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        CmdFrm = G_GUI_CMDFRM
        PName = sName
        If bOptional Then
            GroupBox.Text = "Optional: " & sName
        Else
            GroupBox.Text = sName
        End If
        ' Tips longer than 75 characters go through SplitToolTip; shorter ones are used unchanged.
        If sTipText.Length > 75 Then
            TipText = SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If
        ' Only non-input parameters show LabelLength.
        If bInput Then
            Me.LabelLength.Visible = False
        Else
            Me.LabelLength.Visible = True
        End If
        ''set tooltip
        ToolTipParam.ShowAlways = True
        ToolTipParam.InitialDelay = 10
        ' 32767 milliseconds is the largest delay allowed, so the tip stays up about 32.7 seconds.
        ToolTipParam.AutoPopDelay = 32767
        ToolTipParam.SetToolTip(LabelTip, TipText)
        ToolTipParam.Active = True

    End Sub
    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ' A click shows the tip on demand, even after the hover popup has closed.
        ToolTipParam.Show(TipText, LabelTip)

    End Sub

    Private Sub ComboBox1_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox1.TextChanged
        Me.UpdateParameterMethod.Invoke(PName, Me.ComboBox1.Text)
    End Sub
    Private Sub UIControlFieldName_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Clearing a WithEvents field removes its Handles bindings, so a disposed control no
        ' longer reacts to the form's field list events.
        CmdFrm = Nothing
    End Sub
    Private Sub UpdateFields1() Handles CmdFrm.FieldList1Changed
        ' If both flags are set, each event replaces the items, so the list reflects whichever
        ' event was raised last.
        If Me.bGetFields1 Then
            Me.ComboBox1.Items.Clear()
            ' An array with upper bound -1 adds nothing and leaves the list empty.
            For nFieldIndex As Integer = 0 To G_GUI_CURRENTFIELDS1.GetUpperBound(0)
                Me.ComboBox1.Items.Add(G_GUI_CURRENTFIELDS1(nFieldIndex))
            Next
        End If
    End Sub
    Private Sub UpdateFields2() Handles CmdFrm.FieldList2Changed
        If Me.bGetFields2 Then
            Me.ComboBox1.Items.Clear()
            For nFieldIndex As Integer = 0 To G_GUI_CURRENTFIELDS2.GetUpperBound(0)
                Me.ComboBox1.Items.Add(G_GUI_CURRENTFIELDS2(nFieldIndex))
            Next
        End If
    End Sub
End Class
