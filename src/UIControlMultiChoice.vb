' A user control for a parameter that takes several choices from a checked list. The checked items
' become one string: empty, a single quoted value, or an R-style c("a", "b") vector. That string
' is passed with the parameter name to UpdateParameterMethod. The list is filled from the global
' field arrays when the shared main form raises FieldList1Changed or FieldList2Changed, and only
' when the matching GetFields flag is set by the host.
Imports GardaTia.RENVILIA

Public Class UIControlMultiChoice
    Dim PName As String = ""
    Dim TipText As String = ""

    Friend Delegate Sub UpdateParameter(ByVal ParameterName As String, ByVal value As Object)
    Friend UpdateParameterMethod As UpdateParameter
    ''' <summary>
    ''' Declared WithEvents so that the Handles clauses below can bind to the main form's field-list
    ''' events.
    ''' </summary>
    Private WithEvents CmdFrm As FrmGMEGUI
    Friend Property GetFields1() As Boolean
        Get
            Return Me.bGetFields1
        End Get
        Set(ByVal Value As Boolean)
            Me.bGetFields1 = Value
        End Set
    End Property
    Private bGetFields1 As Boolean = False

    Friend Property GetFields2() As Boolean
        Get
            Return bGetFields2
        End Get
        Set(ByVal Value As Boolean)
            bGetFields2 = Value
        End Set
    End Property
    Private bGetFields2 As Boolean = False
    Public Sub New(ByVal sName As String, ByVal bOptional As Boolean, ByVal sTipText As String, ByVal bInput As Boolean)
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        CmdFrm = G_GUI_CMDFRM

        PName = sName
        If (bOptional = True) Then
            Me.GroupBox.Text = "Optional: " & sName
        Else
            Me.GroupBox.Text = sName
        End If

        If sTipText.Length > 75 Then
            TipText = SplitToolTip(sTipText)
        Else
            TipText = sTipText
        End If

        ' Initialize ToolTips
        With ToolTipParam
            .ShowAlways = True
            .InitialDelay = 10
            .AutoPopDelay = 32767
        End With
        ToolTipParam.SetToolTip(LabelTip, TipText)
        ToolTipParam.Active = True
    End Sub
    Private Sub LabelTip_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles LabelTip.MouseClick
        ToolTipParam.Show(TipText, LabelTip)
    End Sub
    Private Sub UIControlMultiChoice_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Clearing a WithEvents field detaches its handlers from the main form's events.
        CmdFrm = Nothing
    End Sub
    Private Sub CheckedListBox1_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CheckedListBox1.ItemCheck
        ' ItemCheck fires before the check state changes, so the string is built later on the UI
        ' thread, once CheckedItems holds the new state.
        Me.BeginInvoke(New MethodInvoker(AddressOf CheckedListChanged))
    End Sub
    Private Sub CheckedListChanged()
        'Function to add the selected fields to the tool string
        Dim S As String = ""
        ' Checking "age" alone gives "age" in quotes; checking "age" and then "sex" gives c("age",
        ' "sex"), in list order.
        If CheckedListBox1.CheckedItems.Count = 0 Then
            S = ""
        ElseIf CheckedListBox1.CheckedItems.Count = 1 Then
            S = CStr("""" & CheckedListBox1.CheckedItems(0) & """")
        Else
            S = CStr("c(""" & CheckedListBox1.CheckedItems(0) & """")
            Dim i As Integer
            For i = 1 To CheckedListBox1.CheckedItems.Count - 1
                S = S & CStr(", """ & CheckedListBox1.CheckedItems(i) & """")
            Next
            S = S + ")"
        End If
        UpdateParameterMethod.Invoke(PName, S)
    End Sub
    Private Sub UpdateFields1() Handles CmdFrm.FieldList1Changed
        ' If both flags are set, whichever event fires last decides the list. Clearing the items
        ' also drops any earlier checks.
        If bGetFields1 = True Then
            CheckedListBox1.Items.Clear()
            For i As Integer = 0 To G_GUI_CURRENTFIELDS1.GetUpperBound(0)
                CheckedListBox1.Items.Add(G_GUI_CURRENTFIELDS1(i))
            Next
        End If
    End Sub
    Private Sub UpdateFields2() Handles CmdFrm.FieldList2Changed
        If bGetFields2 = True Then
            CheckedListBox1.Items.Clear()

            For i As Integer = 0 To G_GUI_CURRENTFIELDS2.GetUpperBound(0)
                CheckedListBox1.Items.Add(G_GUI_CURRENTFIELDS2(i))
            Next
        End If
    End Sub
End Class
