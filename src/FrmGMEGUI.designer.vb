Imports GardaTia.RENVILIA.AOExt

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmGMEGUI
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FrmGMEGUI))
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.FileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.RunGMEScriptToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator
        Me.ClearRecentFilesHistoryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveCommandHistoryAsScriptFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SearchToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CommandNamesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CommandTitlesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CommandDescriptionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.OpenHelpDocumentationPDFToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.VisitWebsiteToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CitationToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.LicenseStatusToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AboutGMEToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.ToolStripDropDownButton1 = New System.Windows.Forms.ToolStripDropDownButton
        Me.StopProcessingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripStatusLabel1 = New System.Windows.Forms.ToolStripStatusLabel
        Me.ToolStripProgressBar1 = New System.Windows.Forms.ToolStripProgressBar
        Me.ToolStripStatusLabel2 = New System.Windows.Forms.ToolStripStatusLabel
        Me.TabControl1 = New System.Windows.Forms.TabControl
        Me.TabPage1 = New System.Windows.Forms.TabPage
        Me.SplitContainerCmdsTab = New System.Windows.Forms.SplitContainer
        Me.SplitContainerCmdList = New System.Windows.Forms.SplitContainer
        Me.ComboBoxCategory = New System.Windows.Forms.ComboBox
        Me.Label3 = New System.Windows.Forms.Label
        Me.RadioButtonTitles = New System.Windows.Forms.RadioButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.RadioButtonNames = New System.Windows.Forms.RadioButton
        Me.TextBoxSearch = New System.Windows.Forms.TextBox
        Me.ListViewCommands = New System.Windows.Forms.ListView
        Me.TabControl2 = New System.Windows.Forms.TabControl
        Me.TabPage3 = New System.Windows.Forms.TabPage
        Me.PictureBox1 = New System.Windows.Forms.PictureBox
        Me.TabPage4 = New System.Windows.Forms.TabPage
        Me.RichTextBoxSyntax = New System.Windows.Forms.RichTextBox
        Me.TabPage5 = New System.Windows.Forms.TabPage
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.txtCmd = New System.Windows.Forms.TextBox
        Me.ComboStub = New System.Windows.Forms.ComboBox
        Me.ButtonGetDataPath = New System.Windows.Forms.Button
        Me.ButtonRunText = New System.Windows.Forms.Button
        Me.TabPage6 = New System.Windows.Forms.TabPage
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.Label1 = New System.Windows.Forms.Label
        Me.ListViewHistory = New System.Windows.Forms.ListView
        Me.TabPage2 = New System.Windows.Forms.TabPage
        Me.wbOP = New System.Windows.Forms.WebBrowser
        Me.OpenFileDialogMain = New System.Windows.Forms.OpenFileDialog
        Me.ContextMenuStripHistory = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ToolStripMenuItem1 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem2 = New System.Windows.Forms.ToolStripMenuItem
        Me.ToolStripMenuItem3 = New System.Windows.Forms.ToolStripMenuItem
        Me.SaveFileDialogMain = New System.Windows.Forms.SaveFileDialog
        Me.SelectRExecutableFolderToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.TabControl1.SuspendLayout()
        Me.TabPage1.SuspendLayout()
        Me.SplitContainerCmdsTab.Panel1.SuspendLayout()
        Me.SplitContainerCmdsTab.Panel2.SuspendLayout()
        Me.SplitContainerCmdsTab.SuspendLayout()
        Me.SplitContainerCmdList.Panel1.SuspendLayout()
        Me.SplitContainerCmdList.Panel2.SuspendLayout()
        Me.SplitContainerCmdList.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabPage3.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabPage4.SuspendLayout()
        Me.TabPage5.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.TabPage6.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabPage2.SuspendLayout()
        Me.ContextMenuStripHistory.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.FileToolStripMenuItem, Me.SearchToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(744, 24)
        Me.MenuStrip1.TabIndex = 0
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'FileToolStripMenuItem
        '
        Me.FileToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.RunGMEScriptToolStripMenuItem, Me.ToolStripSeparator2, Me.SelectRExecutableFolderToolStripMenuItem, Me.ClearRecentFilesHistoryToolStripMenuItem, Me.SaveCommandHistoryAsScriptFileToolStripMenuItem, Me.ToolStripSeparator1, Me.ExitToolStripMenuItem})
        Me.FileToolStripMenuItem.Name = "FileToolStripMenuItem"
        Me.FileToolStripMenuItem.Size = New System.Drawing.Size(37, 20)
        Me.FileToolStripMenuItem.Text = "File"
        '
        'RunGMEScriptToolStripMenuItem
        '
        Me.RunGMEScriptToolStripMenuItem.Name = "RunGMEScriptToolStripMenuItem"
        Me.RunGMEScriptToolStripMenuItem.Size = New System.Drawing.Size(260, 22)
        Me.RunGMEScriptToolStripMenuItem.Text = "Run GME script"
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(257, 6)
        '
        'ClearRecentFilesHistoryToolStripMenuItem
        '
        Me.ClearRecentFilesHistoryToolStripMenuItem.Name = "ClearRecentFilesHistoryToolStripMenuItem"
        Me.ClearRecentFilesHistoryToolStripMenuItem.Size = New System.Drawing.Size(260, 22)
        Me.ClearRecentFilesHistoryToolStripMenuItem.Text = "Clear recent files history"
        '
        'SaveCommandHistoryAsScriptFileToolStripMenuItem
        '
        Me.SaveCommandHistoryAsScriptFileToolStripMenuItem.Name = "SaveCommandHistoryAsScriptFileToolStripMenuItem"
        Me.SaveCommandHistoryAsScriptFileToolStripMenuItem.Size = New System.Drawing.Size(260, 22)
        Me.SaveCommandHistoryAsScriptFileToolStripMenuItem.Text = "Save command history as script file"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(257, 6)
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Size = New System.Drawing.Size(260, 22)
        Me.ExitToolStripMenuItem.Text = "Exit"
        '
        'SearchToolStripMenuItem
        '
        Me.SearchToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CommandNamesToolStripMenuItem, Me.CommandTitlesToolStripMenuItem, Me.CommandDescriptionToolStripMenuItem})
        Me.SearchToolStripMenuItem.Name = "SearchToolStripMenuItem"
        Me.SearchToolStripMenuItem.Size = New System.Drawing.Size(97, 20)
        Me.SearchToolStripMenuItem.Text = "Search options"
        '
        'CommandNamesToolStripMenuItem
        '
        Me.CommandNamesToolStripMenuItem.Checked = True
        Me.CommandNamesToolStripMenuItem.CheckOnClick = True
        Me.CommandNamesToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CommandNamesToolStripMenuItem.Name = "CommandNamesToolStripMenuItem"
        Me.CommandNamesToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.CommandNamesToolStripMenuItem.Text = "Command names"
        '
        'CommandTitlesToolStripMenuItem
        '
        Me.CommandTitlesToolStripMenuItem.Checked = True
        Me.CommandTitlesToolStripMenuItem.CheckOnClick = True
        Me.CommandTitlesToolStripMenuItem.CheckState = System.Windows.Forms.CheckState.Checked
        Me.CommandTitlesToolStripMenuItem.Name = "CommandTitlesToolStripMenuItem"
        Me.CommandTitlesToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.CommandTitlesToolStripMenuItem.Text = "Command titles"
        '
        'CommandDescriptionToolStripMenuItem
        '
        Me.CommandDescriptionToolStripMenuItem.CheckOnClick = True
        Me.CommandDescriptionToolStripMenuItem.Name = "CommandDescriptionToolStripMenuItem"
        Me.CommandDescriptionToolStripMenuItem.Size = New System.Drawing.Size(193, 22)
        Me.CommandDescriptionToolStripMenuItem.Text = "Command description"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenHelpDocumentationPDFToolStripMenuItem, Me.VisitWebsiteToolStripMenuItem, Me.CitationToolStripMenuItem1, Me.LicenseStatusToolStripMenuItem, Me.AboutGMEToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'OpenHelpDocumentationPDFToolStripMenuItem
        '
        Me.OpenHelpDocumentationPDFToolStripMenuItem.Name = "OpenHelpDocumentationPDFToolStripMenuItem"
        Me.OpenHelpDocumentationPDFToolStripMenuItem.Size = New System.Drawing.Size(241, 22)
        Me.OpenHelpDocumentationPDFToolStripMenuItem.Text = "Open Help Documentation PDF"
        '
        'VisitWebsiteToolStripMenuItem
        '
        Me.VisitWebsiteToolStripMenuItem.Name = "VisitWebsiteToolStripMenuItem"
        Me.VisitWebsiteToolStripMenuItem.Size = New System.Drawing.Size(241, 22)
        Me.VisitWebsiteToolStripMenuItem.Text = "Visit Website"
        '
        'CitationToolStripMenuItem1
        '
        Me.CitationToolStripMenuItem1.Name = "CitationToolStripMenuItem1"
        Me.CitationToolStripMenuItem1.Size = New System.Drawing.Size(241, 22)
        Me.CitationToolStripMenuItem1.Text = "Citation"
        '
        'LicenseStatusToolStripMenuItem
        '
        Me.LicenseStatusToolStripMenuItem.Name = "LicenseStatusToolStripMenuItem"
        Me.LicenseStatusToolStripMenuItem.Size = New System.Drawing.Size(241, 22)
        Me.LicenseStatusToolStripMenuItem.Text = "License Status"
        '
        'AboutGMEToolStripMenuItem
        '
        Me.AboutGMEToolStripMenuItem.Name = "AboutGMEToolStripMenuItem"
        Me.AboutGMEToolStripMenuItem.Size = New System.Drawing.Size(241, 22)
        Me.AboutGMEToolStripMenuItem.Text = "About GME"
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripDropDownButton1, Me.ToolStripStatusLabel1, Me.ToolStripProgressBar1, Me.ToolStripStatusLabel2})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 484)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(744, 22)
        Me.StatusStrip1.TabIndex = 1
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'ToolStripDropDownButton1
        '
        Me.ToolStripDropDownButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ToolStripDropDownButton1.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.StopProcessingToolStripMenuItem})
        Me.ToolStripDropDownButton1.Image = CType(resources.GetObject("ToolStripDropDownButton1.Image"), System.Drawing.Image)
        Me.ToolStripDropDownButton1.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ToolStripDropDownButton1.Name = "ToolStripDropDownButton1"
        Me.ToolStripDropDownButton1.Size = New System.Drawing.Size(29, 20)
        Me.ToolStripDropDownButton1.Text = "ToolStripDropDownButton1"
        '
        'StopProcessingToolStripMenuItem
        '
        Me.StopProcessingToolStripMenuItem.Name = "StopProcessingToolStripMenuItem"
        Me.StopProcessingToolStripMenuItem.Size = New System.Drawing.Size(158, 22)
        Me.StopProcessingToolStripMenuItem.Text = "Stop Processing"
        '
        'ToolStripStatusLabel1
        '
        Me.ToolStripStatusLabel1.Name = "ToolStripStatusLabel1"
        Me.ToolStripStatusLabel1.Size = New System.Drawing.Size(121, 17)
        Me.ToolStripStatusLabel1.Text = "ToolStripStatusLabel1"
        '
        'ToolStripProgressBar1
        '
        Me.ToolStripProgressBar1.Name = "ToolStripProgressBar1"
        Me.ToolStripProgressBar1.Size = New System.Drawing.Size(200, 16)
        '
        'ToolStripStatusLabel2
        '
        Me.ToolStripStatusLabel2.Name = "ToolStripStatusLabel2"
        Me.ToolStripStatusLabel2.Size = New System.Drawing.Size(121, 17)
        Me.ToolStripStatusLabel2.Text = "ToolStripStatusLabel2"
        '
        'TabControl1
        '
        Me.TabControl1.Controls.Add(Me.TabPage1)
        Me.TabControl1.Controls.Add(Me.TabPage2)
        Me.TabControl1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl1.Location = New System.Drawing.Point(0, 24)
        Me.TabControl1.Name = "TabControl1"
        Me.TabControl1.SelectedIndex = 0
        Me.TabControl1.Size = New System.Drawing.Size(744, 460)
        Me.TabControl1.TabIndex = 2
        '
        'TabPage1
        '
        Me.TabPage1.AutoScroll = True
        Me.TabPage1.Controls.Add(Me.SplitContainerCmdsTab)
        Me.TabPage1.Location = New System.Drawing.Point(4, 22)
        Me.TabPage1.Name = "TabPage1"
        Me.TabPage1.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage1.Size = New System.Drawing.Size(736, 434)
        Me.TabPage1.TabIndex = 0
        Me.TabPage1.Text = "Commands"
        Me.TabPage1.UseVisualStyleBackColor = True
        '
        'SplitContainerCmdsTab
        '
        Me.SplitContainerCmdsTab.BackColor = System.Drawing.Color.White
        Me.SplitContainerCmdsTab.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerCmdsTab.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainerCmdsTab.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainerCmdsTab.Name = "SplitContainerCmdsTab"
        '
        'SplitContainerCmdsTab.Panel1
        '
        Me.SplitContainerCmdsTab.Panel1.Controls.Add(Me.SplitContainerCmdList)
        '
        'SplitContainerCmdsTab.Panel2
        '
        Me.SplitContainerCmdsTab.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainerCmdsTab.Panel2.Controls.Add(Me.TabControl2)
        Me.SplitContainerCmdsTab.Size = New System.Drawing.Size(730, 428)
        Me.SplitContainerCmdsTab.SplitterDistance = 233
        Me.SplitContainerCmdsTab.TabIndex = 0
        '
        'SplitContainerCmdList
        '
        Me.SplitContainerCmdList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainerCmdList.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainerCmdList.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainerCmdList.Name = "SplitContainerCmdList"
        Me.SplitContainerCmdList.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainerCmdList.Panel1
        '
        Me.SplitContainerCmdList.Panel1.BackColor = System.Drawing.Color.Transparent
        Me.SplitContainerCmdList.Panel1.Controls.Add(Me.ComboBoxCategory)
        Me.SplitContainerCmdList.Panel1.Controls.Add(Me.Label3)
        Me.SplitContainerCmdList.Panel1.Controls.Add(Me.RadioButtonTitles)
        Me.SplitContainerCmdList.Panel1.Controls.Add(Me.Label2)
        Me.SplitContainerCmdList.Panel1.Controls.Add(Me.RadioButtonNames)
        Me.SplitContainerCmdList.Panel1.Controls.Add(Me.TextBoxSearch)
        '
        'SplitContainerCmdList.Panel2
        '
        Me.SplitContainerCmdList.Panel2.Controls.Add(Me.ListViewCommands)
        Me.SplitContainerCmdList.Size = New System.Drawing.Size(233, 428)
        Me.SplitContainerCmdList.SplitterDistance = 214
        Me.SplitContainerCmdList.TabIndex = 0
        '
        'ComboBoxCategory
        '
        Me.ComboBoxCategory.FormattingEnabled = True
        Me.ComboBoxCategory.Location = New System.Drawing.Point(85, 47)
        Me.ComboBoxCategory.Name = "ComboBoxCategory"
        Me.ComboBoxCategory.Size = New System.Drawing.Size(130, 21)
        Me.ComboBoxCategory.TabIndex = 8
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 50)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(74, 13)
        Me.Label3.TabIndex = 7
        Me.Label3.Text = "Category filter:"
        '
        'RadioButtonTitles
        '
        Me.RadioButtonTitles.AutoSize = True
        Me.RadioButtonTitles.Location = New System.Drawing.Point(156, 27)
        Me.RadioButtonTitles.Name = "RadioButtonTitles"
        Me.RadioButtonTitles.Size = New System.Drawing.Size(46, 17)
        Me.RadioButtonTitles.TabIndex = 6
        Me.RadioButtonTitles.Text = "titles"
        Me.RadioButtonTitles.UseVisualStyleBackColor = True
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.Color.Transparent
        Me.Label2.Location = New System.Drawing.Point(5, 29)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(83, 13)
        Me.Label2.TabIndex = 5
        Me.Label2.Text = "Show command"
        '
        'RadioButtonNames
        '
        Me.RadioButtonNames.AutoSize = True
        Me.RadioButtonNames.Checked = True
        Me.RadioButtonNames.Location = New System.Drawing.Point(94, 27)
        Me.RadioButtonNames.Name = "RadioButtonNames"
        Me.RadioButtonNames.Size = New System.Drawing.Size(56, 17)
        Me.RadioButtonNames.TabIndex = 4
        Me.RadioButtonNames.TabStop = True
        Me.RadioButtonNames.Text = "names"
        Me.RadioButtonNames.UseVisualStyleBackColor = True
        '
        'TextBoxSearch
        '
        Me.TextBoxSearch.ForeColor = System.Drawing.Color.Silver
        Me.TextBoxSearch.Location = New System.Drawing.Point(2, 3)
        Me.TextBoxSearch.Name = "TextBoxSearch"
        Me.TextBoxSearch.Size = New System.Drawing.Size(213, 20)
        Me.TextBoxSearch.TabIndex = 3
        Me.TextBoxSearch.Text = "Search"
        '
        'ListViewCommands
        '
        Me.ListViewCommands.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewCommands.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ListViewCommands.FullRowSelect = True
        Me.ListViewCommands.Location = New System.Drawing.Point(0, 0)
        Me.ListViewCommands.MultiSelect = False
        Me.ListViewCommands.Name = "ListViewCommands"
        Me.ListViewCommands.Size = New System.Drawing.Size(233, 210)
        Me.ListViewCommands.TabIndex = 3
        Me.ListViewCommands.UseCompatibleStateImageBehavior = False
        Me.ListViewCommands.View = System.Windows.Forms.View.Details
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabPage3)
        Me.TabControl2.Controls.Add(Me.TabPage4)
        Me.TabControl2.Controls.Add(Me.TabPage5)
        Me.TabControl2.Controls.Add(Me.TabPage6)
        Me.TabControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl2.Location = New System.Drawing.Point(0, 0)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(493, 428)
        Me.TabControl2.TabIndex = 2
        '
        'TabPage3
        '
        Me.TabPage3.AutoScroll = True
        Me.TabPage3.BackColor = System.Drawing.SystemColors.Control
        Me.TabPage3.Controls.Add(Me.PictureBox1)
        Me.TabPage3.Location = New System.Drawing.Point(4, 22)
        Me.TabPage3.Name = "TabPage3"
        Me.TabPage3.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage3.Size = New System.Drawing.Size(485, 402)
        Me.TabPage3.TabIndex = 0
        Me.TabPage3.Text = "Command Builder"
        '
        'PictureBox1
        '
        Me.PictureBox1.ErrorImage = Nothing
        Me.PictureBox1.Image = CType(resources.GetObject("PictureBox1.Image"), System.Drawing.Image)
        Me.PictureBox1.Location = New System.Drawing.Point(26, 25)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(404, 354)
        Me.PictureBox1.TabIndex = 0
        Me.PictureBox1.TabStop = False
        '
        'TabPage4
        '
        Me.TabPage4.Controls.Add(Me.RichTextBoxSyntax)
        Me.TabPage4.Location = New System.Drawing.Point(4, 22)
        Me.TabPage4.Name = "TabPage4"
        Me.TabPage4.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage4.Size = New System.Drawing.Size(485, 402)
        Me.TabPage4.TabIndex = 1
        Me.TabPage4.Text = "Description"
        Me.TabPage4.UseVisualStyleBackColor = True
        '
        'RichTextBoxSyntax
        '
        Me.RichTextBoxSyntax.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RichTextBoxSyntax.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RichTextBoxSyntax.ForeColor = System.Drawing.Color.Purple
        Me.RichTextBoxSyntax.Location = New System.Drawing.Point(3, 3)
        Me.RichTextBoxSyntax.Name = "RichTextBoxSyntax"
        Me.RichTextBoxSyntax.Size = New System.Drawing.Size(479, 396)
        Me.RichTextBoxSyntax.TabIndex = 0
        Me.RichTextBoxSyntax.Text = ""
        '
        'TabPage5
        '
        Me.TabPage5.Controls.Add(Me.SplitContainer2)
        Me.TabPage5.Location = New System.Drawing.Point(4, 22)
        Me.TabPage5.Name = "TabPage5"
        Me.TabPage5.Size = New System.Drawing.Size(485, 402)
        Me.TabPage5.TabIndex = 2
        Me.TabPage5.Text = "Command Text"
        Me.TabPage5.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.FixedPanel = System.Windows.Forms.FixedPanel.Panel2
        Me.SplitContainer2.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.txtCmd)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.BackColor = System.Drawing.SystemColors.Control
        Me.SplitContainer2.Panel2.Controls.Add(Me.ComboStub)
        Me.SplitContainer2.Panel2.Controls.Add(Me.ButtonGetDataPath)
        Me.SplitContainer2.Panel2.Controls.Add(Me.ButtonRunText)
        Me.SplitContainer2.Size = New System.Drawing.Size(485, 402)
        Me.SplitContainer2.SplitterDistance = 359
        Me.SplitContainer2.TabIndex = 2
        '
        'txtCmd
        '
        Me.txtCmd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCmd.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtCmd.Location = New System.Drawing.Point(0, 0)
        Me.txtCmd.Multiline = True
        Me.txtCmd.Name = "txtCmd"
        Me.txtCmd.Size = New System.Drawing.Size(485, 359)
        Me.txtCmd.TabIndex = 0
        '
        'ComboStub
        '
        Me.ComboStub.FormattingEnabled = True
        Me.ComboStub.Location = New System.Drawing.Point(142, 10)
        Me.ComboStub.Name = "ComboStub"
        Me.ComboStub.Size = New System.Drawing.Size(239, 21)
        Me.ComboStub.TabIndex = 16
        '
        'ButtonGetDataPath
        '
        Me.ButtonGetDataPath.Location = New System.Drawing.Point(12, 7)
        Me.ButtonGetDataPath.Name = "ButtonGetDataPath"
        Me.ButtonGetDataPath.Size = New System.Drawing.Size(124, 25)
        Me.ButtonGetDataPath.TabIndex = 15
        Me.ButtonGetDataPath.Text = "Insert Path to Dataset"
        Me.ButtonGetDataPath.UseVisualStyleBackColor = True
        '
        'ButtonRunText
        '
        Me.ButtonRunText.Location = New System.Drawing.Point(399, 7)
        Me.ButtonRunText.Name = "ButtonRunText"
        Me.ButtonRunText.Size = New System.Drawing.Size(76, 25)
        Me.ButtonRunText.TabIndex = 14
        Me.ButtonRunText.Text = "Run"
        Me.ButtonRunText.UseVisualStyleBackColor = True
        '
        'TabPage6
        '
        Me.TabPage6.Controls.Add(Me.SplitContainer1)
        Me.TabPage6.Location = New System.Drawing.Point(4, 22)
        Me.TabPage6.Name = "TabPage6"
        Me.TabPage6.Size = New System.Drawing.Size(485, 402)
        Me.TabPage6.TabIndex = 3
        Me.TabPage6.Text = "Command History"
        Me.TabPage6.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel1
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 0)
        Me.SplitContainer1.Name = "SplitContainer1"
        Me.SplitContainer1.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.ListViewHistory)
        Me.SplitContainer1.Size = New System.Drawing.Size(485, 402)
        Me.SplitContainer1.SplitterDistance = 31
        Me.SplitContainer1.TabIndex = 0
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(3, 9)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(248, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Select one or more command, right-click for options"
        '
        'ListViewHistory
        '
        Me.ListViewHistory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListViewHistory.Location = New System.Drawing.Point(0, 0)
        Me.ListViewHistory.Name = "ListViewHistory"
        Me.ListViewHistory.Size = New System.Drawing.Size(485, 367)
        Me.ListViewHistory.TabIndex = 0
        Me.ListViewHistory.UseCompatibleStateImageBehavior = False
        Me.ListViewHistory.View = System.Windows.Forms.View.List
        '
        'TabPage2
        '
        Me.TabPage2.Controls.Add(Me.wbOP)
        Me.TabPage2.Location = New System.Drawing.Point(4, 22)
        Me.TabPage2.Name = "TabPage2"
        Me.TabPage2.Padding = New System.Windows.Forms.Padding(3)
        Me.TabPage2.Size = New System.Drawing.Size(736, 434)
        Me.TabPage2.TabIndex = 1
        Me.TabPage2.Text = "Output"
        Me.TabPage2.UseVisualStyleBackColor = True
        '
        'wbOP
        '
        Me.wbOP.Dock = System.Windows.Forms.DockStyle.Fill
        Me.wbOP.Location = New System.Drawing.Point(3, 3)
        Me.wbOP.MinimumSize = New System.Drawing.Size(20, 20)
        Me.wbOP.Name = "wbOP"
        Me.wbOP.Size = New System.Drawing.Size(730, 428)
        Me.wbOP.TabIndex = 0
        '
        'OpenFileDialogMain
        '
        Me.OpenFileDialogMain.FileName = "OpenFileDialog1"
        '
        'ContextMenuStripHistory
        '
        Me.ContextMenuStripHistory.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripMenuItem1, Me.ToolStripMenuItem2, Me.ToolStripMenuItem3})
        Me.ContextMenuStripHistory.Name = "ContextMenuStripHistory"
        Me.ContextMenuStripHistory.Size = New System.Drawing.Size(247, 70)
        '
        'ToolStripMenuItem1
        '
        Me.ToolStripMenuItem1.Name = "ToolStripMenuItem1"
        Me.ToolStripMenuItem1.Size = New System.Drawing.Size(246, 22)
        Me.ToolStripMenuItem1.Text = "Run again"
        '
        'ToolStripMenuItem2
        '
        Me.ToolStripMenuItem2.Name = "ToolStripMenuItem2"
        Me.ToolStripMenuItem2.Size = New System.Drawing.Size(246, 22)
        Me.ToolStripMenuItem2.Text = "Copy to clipboard"
        '
        'ToolStripMenuItem3
        '
        Me.ToolStripMenuItem3.Name = "ToolStripMenuItem3"
        Me.ToolStripMenuItem3.Size = New System.Drawing.Size(246, 22)
        Me.ToolStripMenuItem3.Text = "Copy to Command Text window"
        '
        'SelectRExecutableFolderToolStripMenuItem
        '
        Me.SelectRExecutableFolderToolStripMenuItem.Name = "SelectRExecutableFolderToolStripMenuItem"
        Me.SelectRExecutableFolderToolStripMenuItem.Size = New System.Drawing.Size(260, 22)
        Me.SelectRExecutableFolderToolStripMenuItem.Text = "Select R executable folder"
        '
        'FrmGMEGUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(744, 506)
        Me.Controls.Add(Me.TabControl1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MinimumSize = New System.Drawing.Size(750, 36)
        Me.Name = "FrmGMEGUI"
        Me.Text = "Geospatial Modelling Environment | GardaTia.com"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.TabControl1.ResumeLayout(False)
        Me.TabPage1.ResumeLayout(False)
        Me.SplitContainerCmdsTab.Panel1.ResumeLayout(False)
        Me.SplitContainerCmdsTab.Panel2.ResumeLayout(False)
        Me.SplitContainerCmdsTab.ResumeLayout(False)
        Me.SplitContainerCmdList.Panel1.ResumeLayout(False)
        Me.SplitContainerCmdList.Panel1.PerformLayout()
        Me.SplitContainerCmdList.Panel2.ResumeLayout(False)
        Me.SplitContainerCmdList.ResumeLayout(False)
        Me.TabControl2.ResumeLayout(False)
        Me.TabPage3.ResumeLayout(False)
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabPage4.ResumeLayout(False)
        Me.TabPage5.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel1.PerformLayout()
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.TabPage6.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabPage2.ResumeLayout(False)
        Me.ContextMenuStripHistory.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents FileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage1 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainerCmdsTab As System.Windows.Forms.SplitContainer
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents wbOP As System.Windows.Forms.WebBrowser
    Friend WithEvents SplitContainerCmdList As System.Windows.Forms.SplitContainer
    Friend WithEvents RadioButtonNames As System.Windows.Forms.RadioButton
    Friend WithEvents TextBoxSearch As System.Windows.Forms.TextBox
    Friend WithEvents ListViewCommands As System.Windows.Forms.ListView
    Friend WithEvents RadioButtonTitles As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SearchToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabControl2 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents txtCmd As System.Windows.Forms.TextBox
    Friend WithEvents ButtonRunText As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenHelpDocumentationPDFToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VisitWebsiteToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutGMEToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripStatusLabel1 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripProgressBar1 As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents ToolStripStatusLabel2 As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents ToolStripDropDownButton1 As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents StopProcessingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CitationToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LicenseStatusToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents RichTextBoxSyntax As System.Windows.Forms.RichTextBox
    Friend WithEvents RunGMEScriptToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents OpenFileDialogMain As System.Windows.Forms.OpenFileDialog
    Friend WithEvents CommandNamesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CommandTitlesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CommandDescriptionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents ListViewHistory As System.Windows.Forms.ListView
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents ContextMenuStripHistory As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ClearRecentFilesHistoryToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveCommandHistoryAsScriptFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SaveFileDialogMain As System.Windows.Forms.SaveFileDialog
    Friend WithEvents ButtonGetDataPath As System.Windows.Forms.Button
    Friend WithEvents ComboBoxCategory As System.Windows.Forms.ComboBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents ComboStub As System.Windows.Forms.ComboBox
    Friend WithEvents SelectRExecutableFolderToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
