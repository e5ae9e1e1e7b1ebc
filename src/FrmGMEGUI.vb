' Main window of a command-driven GIS tool. At startup it loads the command catalogue and fills
' the lists. It lets the user search and filter commands, and for the selected command it builds a
' form with one input control per parameter. Text from the command box, script files, batch files,
' the history list or the process command line all goes to UICommandInterpreter. Each parameter
' control calls back into ReportValue, which writes the value into the command at
' CurrentCommandIndex, rebuilds that command's text and raises CommandTextChanged. BuildForm must
' therefore set that index before any control reports. Load has to finish before the interpreter,
' output writer or G_CommandArray are used. Closing the form releases the ArcGIS license, and
' disposing it shuts down ArcObjects.
Imports System.IO
Imports GardaTia.RENVILIA
Imports GardaTia.RENVILIA.AOExt
Imports GardaTia.RENVILIA.Initialization
Imports GardaTia.RENVILIA.ArcObjDevEx
Imports GardaTia.RENVILIA.Utilities
Imports GardaTia.RENVILIA.UICommandsModule
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI

Public Class FrmGMEGUI

    ''' <summary>
    ''' Created in the Load handler. Every command string, whether typed, scripted, batched or
    ''' passed on the command line, ends up in its Interpret method.
    ''' </summary>
    Friend CommandInterpreter As UICommandInterpreter
    ''' <summary>
    ''' Created in the Load handler right after the interpreter. Its OutputFolder also gives the R
    ''' temp folder passed to G_RI, and it is closed in FormClosing.
    ''' </summary>
    Friend OutputWriter As UIOutputWriter

    Private sCmdTxt As String
    Friend HasFinishedNavigating As Boolean = False
    ''' <summary>
    ''' True only while InterpretText is running. The Stop Processing menu item reads it to choose
    ''' between requesting a cancel and warning that nothing is running.
    ''' </summary>
    Private bProcessStarted As Boolean = False
    ''' <summary>
    ''' Caches whether a local ArcGIS license is held, so acquisition is retried only while this is
    ''' False. It is attempted in Load and again on every command selection change, and cleared when
    ''' the license is released on close.
    ''' </summary>
    Private bHasLicense As Boolean = False

    ''' <summary>
    ''' Name of the selected command. It is taken from the list item's Tag, which holds the Name
    ''' even when the list is showing titles, so BuildForm can match it against G_CommandArray
    ''' names.
    ''' </summary>
    Private sCurrentCommand As String = ""
    ''' <summary>
    ''' Index into G_CommandArray, set by BuildForm when it finds sCurrentCommand. ReportValue and
    ''' ResetCommand act on whatever command this points at. Before any selection it is 0, the first
    ''' command.
    ''' </summary>
    Private CurrentCommandIndex As Integer
    ''' <summary>
    ''' Latest generated text of the selected command. It is always assigned before
    ''' CommandTextChanged is raised, so handlers of that event can read it.
    ''' </summary>
    Friend sCurrentCommandText As String = ""

    ''' <summary>
    ''' Chooses which fields a non-empty search compares against. The search menu items toggle
    ''' these, and names and titles are checked by default while short descriptions are not.
    ''' </summary>
    Private bSearchNames As Boolean = True
    Private bSearchTitles As Boolean = True
    Private bSearchDesc As Boolean = False

    ''' <summary>
    ''' Raised after sCurrentCommandText changes, from BuildForm, ReportValue and indirectly
    ''' ResetCommand.
    ''' </summary>
    Friend Event CommandTextChanged()
    ''' <summary>
    ''' Raised only through FieldList1Created and FieldList2Created, which let code outside the form
    ''' trigger these events, since VB raises an event only from inside its declaring class.
    ''' </summary>
    Friend Event FieldList1Changed()
    Friend Event FieldList2Changed()

    ''' <summary>
    ''' Runs after FormClosing has saved lists and released the license. It shuts down ArcObjects
    ''' COM support last, once the form no longer needs it.
    ''' </summary>
    Private Sub FrmGMEGUI_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ESRI.ArcGIS.ADF.COMSupport.AOUninitialize.Shutdown()
    End Sub

    ''' <summary>
    ''' Persists the recent lists and closes the output writer before releasing the license. The
    ''' license release is guarded because G_LM may not exist if startup failed early.
    ''' </summary>
    Private Sub FrmGMEGUI_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        WriteRecentLists()
        OutputWriter.Close()
        If G_LM IsNot Nothing Then
            G_LM.ReleaseLicense()
            bHasLicense = False
        End If
    End Sub

    ''' <summary>
    ''' Runs one block of command text and records it. bProcessStarted is raised first so the Stop
    ''' menu can request a cancel while Interpret runs. Only text that Interpret finishes without
    ''' throwing is cleared from the box and added to the history list, so failed commands are not
    ''' recorded. The Finally block runs on success and on error alike.
    ''' </summary>
    Friend Sub InterpretText(ByVal CommandText As String)
        bProcessStarted = True

        Try
            CommandInterpreter.Interpret(CommandText)
            ' Clearing the box and adding the history entry come after Interpret, so an exception
            ' skips both and leaves the text in place for editing.
            txtCmd.Clear()
            ListViewHistory.Items.Add(CommandText)

        Catch ex As Exception
            ShowErrorMessage(ex)
        Finally
            ' The global cancel flag is reset here so that a cancel requested for this command
            ' does not also stop the next one, and the "Cancelling processes..." label is hidden
            ' again.
            If G_CANCEL_ALL_PROCESSING Then
                G_CANCEL_ALL_PROCESSING = False
                ToolStripStatusLabel2.Visible = False
            End If
            bProcessStarted = False
        End Try

    End Sub

    ''' <summary>
    ''' Reads a batch file, drops comment lines and runs the rest as one text through a single
    ''' Interpret call. Each line is trimmed and lines starting with "#" are skipped. The remaining
    ''' lines are joined with nothing between them, so one statement may span several lines. For
    ''' example, the lines "  a(); ", "# note" and "b();" become "a();b();". Unlike InterpretText,
    ''' nothing is added to the history list. Errors are shown and both streams are closed in
    ''' Finally.
    ''' </summary>
    Friend Sub RunBatch(ByVal FilePath As String, Optional ByVal bStop As Boolean = True)

        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Try
            ' FileMode.Open throws if the file does not exist, and the Catch below reports it
            ' through ShowErrorMessage.
            fs = New FileStream(FilePath, FileMode.Open)
            sr = New StreamReader(fs)

            Dim sCmd As String = ""
            Dim sTmp As String = ""
            Dim sOutput As String = ""
            Dim bCmd As Boolean = True

            sTmp = ""
            sCmd = ""
            sOutput = ""
            bCmd = True

            Do Until sr.EndOfStream
                ' Trimming comes before the "#" test, so an indented comment such as "   # x" is
                ' skipped as well.
                sTmp = sr.ReadLine.Trim
                If sTmp.StartsWith("#") = False Then sCmd &= sTmp
            Loop

            bCmd = CommandInterpreter.Interpret(sCmd)

            CommandInterpreter.WriteCurrentTime("Finished processing batch file: " & FilePath)

        Catch ex As Exception
            ShowErrorMessage(ex)
        Finally
            If sr IsNot Nothing Then
                sr.Close()
                sr = Nothing
            End If
            If fs IsNot Nothing Then
                fs.Close()
                fs = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Startup sequence, run while a splash screen is visible. It initializes globals and checks
    ''' for a usable ArcGIS installation. It then creates the interpreter, output writer and G_RI,
    ''' builds the command catalogue, fills the category and stub combos, lists all commands and
    ''' tries to take a license. The splash is closed in Finally, whether or not setup succeeded.
    ''' </summary>
    Private Sub FrmGMEGUI_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim oSplash As New FrmSplash

        Try
            oSplash.Show()
            ' Refresh paints the splash immediately, because the initialization below blocks the
            ' UI thread and no paint messages would be processed until it ends.
            oSplash.Refresh()
            Initialization.Init()
            ToolStripStatusLabel1.Text = ""
            ToolStripStatusLabel2.Text = ""
            ToolStripProgressBar1.Visible = False
            ' With this set to False, WinForms no longer throws when a control is touched from a
            ' thread other than the one that created it. Status and progress updates can then be
            ' called from worker code.
            System.Windows.Forms.Control.CheckForIllegalCrossThreadCalls = False

            ' When no suitable ArcGIS is found, the user is warned and the form is closed. An
            ' empty G_ESRI_VERSION gets the not-installed message, and any other value gets the
            ' incompatible-version message that names the target major version.
            If G_HAS_ESRI_INSTALLED Then

                'Initialize various ArcObjects libraries based on required licenses (Create LicenseManager if not already created)
                Call Utilities.Init()

            Else
                If G_ESRI_VERSION = "" Then
                    MsgBox("Warning: ArcGIS is not installed on this system, but is currently required for GME to run. GME will now terminate.", MsgBoxStyle.Exclamation)
                    Close()
                Else
                    MsgBox("Warning: an incompatable version of ArcGIS is installed on this system (" & G_ESRI_VERSION & "). This version of GME is designed for major version " & G_ESRI_MAJOR_VERSION_TARGET & " of ArcGIS. Please visit the gardatia.com website to identify a version of GME that is suitable for your system. GME will now terminate.", MsgBoxStyle.Exclamation)
                    Close()
                End If
            End If

            'Initialize commands
            G_GUI_CMDFRM = Me
            ' The interpreter and output writer must exist before G_RI, because G_RI is built from
            ' the interpreter's message log and from a folder under the output folder.
            CommandInterpreter = New UICommandInterpreter
            OutputWriter = New UIOutputWriter
            ' The temp folder is the output folder with "\Rtmp" appended. For example, an output
            ' folder of "C:\out" gives "C:\out\Rtmp".
            G_RI = New R.R_Interface(CommandInterpreter.MsgLog, OutputWriter.OutputFolder & "\Rtmp")


            ' Fills G_CommandArray. The stub combo loop and FilterCommands below both read it, so
            ' it has to run first.
            GenerateCommandArray()

            'Add the combo box values
            ComboBoxCategory.Items.Add("No filter")

            Dim i As Integer

            ' GetUpperBound(0) is the last index and the loop is inclusive, so every category is
            ' added after the "No filter" entry.
            For i = 0 To G_CategoryList.GetUpperBound(0)
                ComboBoxCategory.Items.Add(G_CategoryList(i))
            Next

            ' "No filter" is the value FilterCommands treats as no category restriction.
            ComboBoxCategory.Text = "No filter"
            ' Placeholder entry. ComboStub_SelectedIndexChanged ignores it and puts it back after
            ' each insertion, so the combo behaves like a command picker rather than a stored
            ' choice.
            ComboStub.Items.Add("< Insert command stub at cursor >")
            ComboStub.Text = "< Insert command stub at cursor >"

            For i = 0 To G_CommandArray.GetUpperBound(0)
                ComboStub.Items.Add(G_CommandArray(i).Name)
            Next

            ' An empty search string lists every command enabled in the GUI.
            FilterCommands("")

            If bHasLicense = False Then bHasLicense = G_LM.AcquireLocalArcGISLicense()

            ListViewHistory.ContextMenuStrip = ContextMenuStripHistory

            Me.Activate()

        Catch ex As Exception
            ' A load failure shows a short message box first, then the full error through
            ' ShowErrorMessage.
            MessageBox.Show("Load Error: " & ex.Message)
            ShowErrorMessage(ex)
        Finally
            oSplash.Close()
            oSplash = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' "Search" is placeholder text. The first click clears it and switches to black text, and the
    ''' resulting TextChanged with "" relists all commands.
    ''' </summary>
    Private Sub TextBoxSearch_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBoxSearch.MouseClick
        If TextBoxSearch.Text = "Search" Then
            TextBoxSearch.ForeColor = Color.Black
            TextBoxSearch.Text = ""
        End If
    End Sub

    Private Sub TextBoxSearch_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TextBoxSearch.TextChanged
        ' The placeholder itself is never used as a query, so restoring or keeping it does not
        ' filter the list.
        If TextBoxSearch.Text <> "Search" Then FilterCommands(TextBoxSearch.Text)
    End Sub

    ''' <summary>
    ''' Rebuilds ListViewCommands from G_CommandArray. Only commands with EnabledInGUI set are
    ''' considered. A category filter applies unless the combo shows "No filter" or is empty. An
    ''' empty or "Search" query keeps every enabled command; otherwise a command must contain the
    ''' query in at least one field enabled by the search flags. Items show the Name or the Title
    ''' depending on RadioButtonNames, but the Tag always holds the Name. The list is sorted by its
    ''' first column afterwards.
    ''' </summary>
    Friend Sub FilterCommands(ByVal sSearchText As String)

        Try
            ' Before Load has built the catalogue, the event handlers that call this would have
            ' nothing to list, so it returns quietly.
            If G_CommandArray Is Nothing Then Exit Sub
            ' Lower-cased once here, and each compared field is lower-cased too, so matching
            ' ignores case. For example, "BUF" matches a name "Buffer".
            Dim CurrentCommand As String = sSearchText.ToLower
            Dim i As Integer
            Dim FilterByCategory As Boolean = False
            Dim TargetCategory As String = ""


            If (ComboBoxCategory.Text = "No filter") Or (ComboBoxCategory.Text = "") Then
                'No filtering
            Else
                FilterByCategory = True
                TargetCategory = ComboBoxCategory.Text
            End If

            ' The single column is created on the first call only, 21 pixels narrower than the
            ' list. Later calls reuse it.
            If ListViewCommands.Columns.Count = 0 Then ListViewCommands.Columns.Add("Command", ListViewCommands.Width - 21)
            ListViewCommands.HeaderStyle = ColumnHeaderStyle.None

            If sSearchText = "" OrElse sSearchText = "Search" Then
                ListViewCommands.Items.Clear()
                For i = 0 To G_CommandArray.GetUpperBound(0)

                    If G_CommandArray(i).EnabledInGUI Then
                        If FilterByCategory Then
                            ' The category test is a case-sensitive substring match on the
                            ' command's Category text, not an equality test.
                            If G_CommandArray(i).Category.Contains(TargetCategory) Then
                                Dim lItem As New ListViewItem
                                If RadioButtonNames.Checked Then
                                    lItem.Text = G_CommandArray(i).Name
                                Else
                                    lItem.Text = G_CommandArray(i).Title
                                End If
                                lItem.Tag = G_CommandArray(i).Name
                                ListViewCommands.Items.Add(lItem)
                            End If
                        Else
                            Dim lItem As New ListViewItem
                            If RadioButtonNames.Checked Then
                                lItem.Text = G_CommandArray(i).Name
                            Else
                                lItem.Text = G_CommandArray(i).Title
                            End If
                            lItem.Tag = G_CommandArray(i).Name
                            ListViewCommands.Items.Add(lItem)
                        End If

                    End If

                Next
            Else
                ListViewCommands.Items.Clear()
                For i = 0 To G_CommandArray.GetUpperBound(0)
                    If G_CommandArray(i).EnabledInGUI Then
                        ' A match on any enabled field jumps to Match and skips the remaining
                        ' tests. Names and titles use And, so both sides are evaluated. The
                        ' description test uses AndAlso, so ShortDescription is read only when
                        ' description search is on.
                        If bSearchNames And G_CommandArray(i).Name.ToLower.Contains(CurrentCommand) Then GoTo Match
                        If bSearchTitles And G_CommandArray(i).Title.ToLower.Contains(CurrentCommand) Then GoTo Match
                        If bSearchDesc AndAlso G_CommandArray(i).ShortDescription.ToLower.Contains(CurrentCommand) Then GoTo Match

                        ' Reached only when no enabled field contained the query, so the command
                        ' is left out.
                        Continue For
Match:
                        If FilterByCategory Then
                            If G_CommandArray(i).Category.Contains(TargetCategory) Then
                                Dim lItem As New ListViewItem
                                If RadioButtonNames.Checked Then
                                    lItem.Text = G_CommandArray(i).Name
                                Else
                                    lItem.Text = G_CommandArray(i).Title
                                End If
                                lItem.Tag = G_CommandArray(i).Name
                                ListViewCommands.Items.Add(lItem)
                            End If
                        Else
                            Dim lItem As New ListViewItem
                            If RadioButtonNames.Checked Then
                                lItem.Text = G_CommandArray(i).Name
                            Else
                                lItem.Text = G_CommandArray(i).Title
                            End If
                            lItem.Tag = G_CommandArray(i).Name
                            ListViewCommands.Items.Add(lItem)
                        End If

                    End If

                Next
            End If

            ' Create an instance of a ListView column sorter and assign it 
            ' to the ListView control.
            Me.ListViewCommands.ListViewItemSorter = New ListViewComparer(0, SortOrder.Ascending)
            ListViewCommands.Sort()
            ' AutoResize is followed by a fixed width 23 pixels less than the list, so the final
            ' width never depends on content length.
            ListViewCommands.Columns.Item(0).AutoResize(ColumnHeaderAutoResizeStyle.ColumnContent)
            ListViewCommands.Columns.Item(0).Width = ListViewCommands.Width - 23


        Catch ex As Exception
            ' G_ERROR is set in every case. In debug mode the error is shown here; otherwise it is
            ' rethrown to the caller.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Designer setup must run before the layout tweaks below, because they read control sizes. The
    ''' run button is placed 80 pixels in from the right edge of SplitContainer2.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SplitContainerCmdList.SplitterDistance = 70
        ButtonRunText.Location = New Point(SplitContainer2.Width - 80, 7)

    End Sub

    ''' <summary>
    ''' Opens the clicked link from the syntax pane with the shell's default handler for that text.
    ''' </summary>
    Private Sub SyntaxLinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkClickedEventArgs) Handles RichTextBoxSyntax.LinkClicked
        Try
            System.Diagnostics.Process.Start(e.LinkText)
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Attached in BuildForm to the help link, whose LinkData carries the address to open.
    ''' </summary>
    Private Sub OnlineHelpLinkClicked(ByVal sender As Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        Try
            System.Diagnostics.Process.Start(e.Link.LinkData)
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the search box and category combo sized to the command list panel. The column width is
    ''' adjusted only once FilterCommands has created the column.
    ''' </summary>
    Private Sub FrmGMEGUI_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        TextBoxSearch.Width = SplitContainerCmdList.Width - 20
        ComboBoxCategory.Width = SplitContainerCmdList.Width - 103
        If ListViewCommands.Columns.Count > 0 Then
            ListViewCommands.Columns.Item(0).Width = ListViewCommands.Width - 23
        End If
    End Sub

    ''' <summary>
    ''' The event also fires when an item is deselected, leaving zero selected items. That case does
    ''' nothing. Otherwise the field lists are reset before BuildForm, so controls of the new
    ''' command start without the previous command's fields.
    ''' </summary>
    Private Sub ListViewCommands_ItemSelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Forms.ListViewItemSelectionChangedEventArgs) Handles ListViewCommands.ItemSelectionChanged
        If bHasLicense = False Then bHasLicense = G_LM.AcquireLocalArcGISLicense()
        If ListViewCommands.SelectedItems.Count > 0 Then
            Cursor = Cursors.WaitCursor
            sCurrentCommand = CStr(ListViewCommands.SelectedItems.Item(0).Tag)
            ResetFormParameters()
            BuildForm()
            Cursor = Cursors.Default
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds TabPage3 for sCurrentCommand. It clears the syntax pane and disposes and removes
    ''' the old controls. It adds the bold name label and help link, then finds the command by Name
    ''' and stacks one control per parameter, each placed 3 pixels below the previous one. A run
    ''' button, the syntax description and the current command text follow, and CommandTextChanged
    ''' is raised. If no command matches, only the label and link appear and CurrentCommandIndex
    ''' keeps its old value.
    ''' </summary>
    Private Sub BuildForm()
        Dim CommandLeftPos As Integer = 3
        Dim CommandObjTopPos As Integer = 9
        Dim i As Integer, j As Integer
        Dim lblCommand As Label
        Dim linkHelp As LinkLabel
        Dim sLabel As String = ""
        RichTextBoxSyntax.Clear()

        ' Clear only removes the old panels; disposing them drops their links to this form.
        For Each oPanel As UserControl In TabPage3.Controls.OfType(Of UserControl)().ToArray()
            oPanel.Dispose()
        Next
        TabPage3.Controls.Clear()

        lblCommand = New Label
        lblCommand.Text = sCurrentCommand
        lblCommand.Font = New Drawing.Font(lblCommand.Font, FontStyle.Bold)
        lblCommand.AutoSize = True
        lblCommand.Location = New Point(CommandLeftPos, CommandObjTopPos)
        TabPage3.Controls.Add(lblCommand)

        'Add the full online help link
        linkHelp = New LinkLabel
        linkHelp.Text = "Full Online Help"
        ' The link area covers characters 0 to 15, exactly the 16 characters of "Full Online
        ' Help", so the whole label is clickable.
        linkHelp.LinkArea = New LinkArea(0, 16)
        ' The page name is the command name with every period removed plus ".htm". For example, a
        ' name "a.b.c" gives "abc.htm".
        linkHelp.Links(0).LinkData = "http://www.gme-docs.example/gme/" & sCurrentCommand.Replace(".", "") & ".htm"
        AddHandler linkHelp.LinkClicked, AddressOf OnlineHelpLinkClicked
        ' Right-aligned by placing it 120 pixels in from the tab page's right edge, on the same
        ' row as the name label.
        linkHelp.Location = New Point(TabPage3.Width - 120, CommandObjTopPos)
        TabPage3.Controls.Add(linkHelp)

        'Write the GUI FORM for command
        CommandObjTopPos += (lblCommand.Height + 3)
        ' Linear search by exact, case-sensitive Name. The first match builds the form and Exit
        ' For stops the loop.
        For i = 0 To G_CommandArray.GetUpperBound(0)
            If sCurrentCommand = G_CommandArray(i).Name Then
                CurrentCommandIndex = i

                'Write the command parameter objects to the TabPage
                For j = 0 To G_CommandArray(i).Parameters.GetUpperBound(0)
                    ' Empty parameter slots are skipped and take no vertical space.
                    If G_CommandArray(i).Parameters(j) Is Nothing = False Then

                        ' Every case follows the same pattern: create the control, wire its
                        ' UpdateParameterMethod to ReportValue so edits flow back into the
                        ' command, place it at the current top, add it and advance the top by its
                        ' height plus 3.
                        Select Case G_CommandArray(i).Parameters(j).ParameterType
                            Case GME_PARAMETER_TYPE.TYPE_BOOLEAN
                                Dim oCheckBox As New UIControlBoolean(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description)
                                oCheckBox.UpdateParameterMethod = AddressOf Me.ReportValue
                                oCheckBox.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oCheckBox)
                                CommandObjTopPos += (oCheckBox.Height + 3)

                            ' Constant parameters, like TYPE_NUMERIC and unknown types below, get
                            ' a placeholder with no callback, so they never report a value through
                            ' ReportValue.
                            Case GME_PARAMETER_TYPE.TYPE_CONSTANT
                                Dim oConstant As New UIControlUnavailable()
                                oConstant.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oConstant)
                                CommandObjTopPos += (oConstant.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_FEATURE
                                Dim oFeature As UIControlDataset
                                oFeature = New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_FEATURE)

                                ' The GetFields flags are copied to the feature, line, point,
                                ' polygon and table dataset controls and to the field-name
                                ' controls. The geodataset and raster controls do not receive
                                ' them.
                                If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oFeature.GetFields1 = True
                                If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oFeature.GetFields2 = True

                                oFeature.UpdateParameterMethod = AddressOf Me.ReportValue

                                oFeature.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oFeature)
                                CommandObjTopPos += (oFeature.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_FIELDNAME

                                ' The multi-choice option picks between a control for several
                                ' field names and one for a single field name. Both take the same
                                ' constructor arguments.
                                If G_CommandArray(i).Parameters(j).OptionFieldMultichoice Then
                                    Dim oMultiChoice As UIControlMultiChoice
                                    oMultiChoice = New UIControlMultiChoice(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter)

                                    oMultiChoice.UpdateParameterMethod = AddressOf Me.ReportValue
                                    oMultiChoice.Location = New Point(CommandLeftPos, CommandObjTopPos)

                                    If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oMultiChoice.GetFields1 = True
                                    If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oMultiChoice.GetFields2 = True

                                    TabPage3.Controls.Add(oMultiChoice)
                                    CommandObjTopPos += (oMultiChoice.Height + 3)

                                Else
                                    Dim oFieldName As UIControlFieldName
                                    oFieldName = New UIControlFieldName(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter)

                                    oFieldName.UpdateParameterMethod = AddressOf Me.ReportValue
                                    oFieldName.Location = New Point(CommandLeftPos, CommandObjTopPos)

                                    If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oFieldName.GetFields1 = True
                                    If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oFieldName.GetFields2 = True

                                    TabPage3.Controls.Add(oFieldName)
                                    CommandObjTopPos += (oFieldName.Height + 3)
                                End If

                            Case GME_PARAMETER_TYPE.TYPE_FILE
                                ' Unlike the other controls, the file control takes a fifth
                                ' argument, passed here as an empty string.
                                Dim oFileName As New UIControlFile(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, "")
                                oFileName.UpdateParameterMethod = AddressOf Me.ReportValue
                                oFileName.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oFileName)
                                CommandObjTopPos += (oFileName.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_FOLDER
                                Dim oFolderName As New UIControlFolder(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description)
                                oFolderName.UpdateParameterMethod = AddressOf Me.ReportValue
                                oFolderName.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oFolderName)
                                CommandObjTopPos += (oFolderName.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_GEODATASET
                                Dim GeoDataset As New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_GEODATASET)
                                GeoDataset.UpdateParameterMethod = AddressOf Me.ReportValue
                                GeoDataset.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(GeoDataset)
                                CommandObjTopPos += (GeoDataset.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_INTEGER
                                ' The last argument is True for TYPE_INTEGER and False for
                                ' TYPE_REAL further down. It is the only difference between those
                                ' two cases.
                                Dim IntVal = New UIControlNumeric(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, True)
                                IntVal.UpdateParameterMethod = AddressOf Me.ReportValue
                                IntVal.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(IntVal)
                                CommandObjTopPos += (IntVal.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_LINE
                                Dim oLine As New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_LINE)
                                oLine.UpdateParameterMethod = AddressOf Me.ReportValue

                                If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oLine.GetFields1 = True
                                If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oLine.GetFields2 = True

                                oLine.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oLine)
                                CommandObjTopPos += (oLine.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_NUMERIC
                                Dim oText2 As New UIControlUnavailable()
                                oText2.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oText2)
                                CommandObjTopPos += (oText2.Height + 3)

                            ' Numeric vectors are entered in the same plain text control as
                            ' TYPE_TEXT.
                            Case GME_PARAMETER_TYPE.TYPE_NUMERICVECTOR
                                Dim oText As New UIControlText(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description)
                                oText.UpdateParameterMethod = AddressOf Me.ReportValue
                                oText.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oText)
                                CommandObjTopPos += (oText.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_POINT
                                Dim oPoint As New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_POINT)
                                oPoint.UpdateParameterMethod = AddressOf Me.ReportValue

                                If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oPoint.GetFields1 = True
                                If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oPoint.GetFields2 = True


                                oPoint.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oPoint)
                                CommandObjTopPos += (oPoint.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_POLYGON
                                Dim oPoly As New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_POLYGON)
                                oPoly.UpdateParameterMethod = AddressOf Me.ReportValue

                                If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oPoly.GetFields1 = True
                                If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oPoly.GetFields2 = True

                                oPoly.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oPoly)
                                CommandObjTopPos += (oPoly.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_RASTER
                                Dim oRaster As New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_RASTER)
                                oRaster.UpdateParameterMethod = AddressOf Me.ReportValue
                                oRaster.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oRaster)
                                CommandObjTopPos += (oRaster.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_REAL
                                Dim RealVal = New UIControlNumeric(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, False)
                                RealVal.UpdateParameterMethod = AddressOf Me.ReportValue
                                RealVal.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(RealVal)
                                CommandObjTopPos += (RealVal.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_TABLE
                                Dim oTable As New UIControlDataset(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter, GME_PARAMETER_TYPE.TYPE_TABLE)
                                oTable.UpdateParameterMethod = AddressOf Me.ReportValue

                                If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oTable.GetFields1 = True
                                If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oTable.GetFields2 = True

                                oTable.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oTable)
                                CommandObjTopPos += (oTable.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_TEXT
                                Dim oText As New UIControlText(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description)
                                oText.UpdateParameterMethod = AddressOf Me.ReportValue
                                oText.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oText)
                                CommandObjTopPos += (oText.Height + 3)

                            ' UID field names always use the single-choice field control, without
                            ' checking the multi-choice option.
                            Case GME_PARAMETER_TYPE.TYPE_UIDFIELDNAME
                                Dim oFieldName As UIControlFieldName
                                oFieldName = New UIControlFieldName(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description, G_CommandArray(i).Parameters(j).InputParameter)
                                oFieldName.UpdateParameterMethod = AddressOf Me.ReportValue
                                oFieldName.Location = New Point(CommandLeftPos, CommandObjTopPos)

                                If G_CommandArray(i).Parameters(j).OptionGetFields1 Then oFieldName.GetFields1 = True
                                If G_CommandArray(i).Parameters(j).OptionGetFields2 Then oFieldName.GetFields2 = True

                                TabPage3.Controls.Add(oFieldName)
                                CommandObjTopPos += (oFieldName.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_LIST
                                Dim oList As New UIControlList(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description)
                                oList.UpdateParameterMethod = AddressOf Me.ReportValue
                                oList.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oList)
                                CommandObjTopPos += (oList.Height + 3)

                            Case GME_PARAMETER_TYPE.TYPE_EXTENT
                                Dim oExtent As New UIControlExtent(G_CommandArray(i).Parameters(j).Name, G_CommandArray(i).Parameters(j).OptionalParameter, G_CommandArray(i).Parameters(j).Description)
                                oExtent.UpdateParameterMethod = AddressOf Me.ReportValue
                                oExtent.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oExtent)
                                CommandObjTopPos += (oExtent.Height + 3)

                            ' Any parameter type not listed above gets the placeholder, so a new
                            ' enum value still lays out without error.
                            Case Else
                                Dim oText2 As New UIControlUnavailable()
                                oText2.Location = New Point(CommandLeftPos, CommandObjTopPos)
                                TabPage3.Controls.Add(oText2)
                                CommandObjTopPos += (oText2.Height + 3)
                        End Select

                    End If

                Next

                'Now add the command button for final submission
                Dim cmdRun As New UIControlRun(G_CommandArray(i).Name)
                ' The run button reports through ReportValue like the parameter controls. It is
                ' created with the command's Name.
                cmdRun.UpdateParameterMethod = AddressOf Me.ReportValue
                cmdRun.Location = New Point(CommandLeftPos, CommandObjTopPos)
                TabPage3.Controls.Add(cmdRun)
                CommandObjTopPos += (cmdRun.Height + 3)

                'Write out a description of the command and its parameters
                G_CommandArray(i).WriteRTFSyntax(RichTextBoxSyntax)

                'Write out the text for the command
                sCurrentCommandText = G_CommandArray(CurrentCommandIndex).CommandText

                'Then raise an event
                RaiseEvent CommandTextChanged()

                ' Stops at the first command whose Name matches, so the index and the built form
                ' refer to the same entry.
                Exit For

            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the HTML syntax of the command with the given name, or an empty string when none
    ''' matches. The loop has no early exit, so if several commands shared a name the last one would
    ''' win.
    ''' </summary>
    Friend Function GetSyntax(ByVal command As String) As String
        Dim s As String = ""
        Dim i As Integer
        For i = 0 To G_CommandArray.GetUpperBound(0)
            If command = G_CommandArray(i).Name Then
                s = G_CommandArray(i).HTMLSyntax
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Callback for every parameter control built by BuildForm. It stores the value under the
    ''' parameter name in the command at CurrentCommandIndex, regenerates the command text and
    ''' notifies listeners. It relies on BuildForm having set the index for the form currently
    ''' shown.
    ''' </summary>
    Friend Sub ReportValue(ByVal sName As String, ByVal value As Object)
        G_CommandArray(CurrentCommandIndex).SetParameterValue(sName, value)
        sCurrentCommandText = G_CommandArray(CurrentCommandIndex).CommandText
        RaiseEvent CommandTextChanged()
    End Sub

    ''' <summary>
    ''' Resets the current command's parameter values and rebuilds the form, so every control
    ''' reappears with the reset values. BuildForm raises CommandTextChanged again with the
    ''' refreshed text.
    ''' </summary>
    Friend Sub ResetCommand()
        G_CommandArray(CurrentCommandIndex).Reset()
        sCurrentCommandText = G_CommandArray(CurrentCommandIndex).CommandText
        BuildForm()
    End Sub

    ''' <summary>
    ''' Runs command-line arguments once the window is visible. args(0) is the program path, so
    ''' arguments start at index 1. A first argument of "-c" is dropped and makes the form close
    ''' after running. The rest are joined with a trailing space each. For example, "app.exe -c a();
    ''' b();" runs "a(); b(); " and then closes.
    ''' </summary>
    Private Sub FrmGMEGUI_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        Dim args() As String
        Dim sCmd As String = ""
        Dim i As Integer, lStart As Integer
        Dim bClose As Boolean = False

        ' check for command line arguments
        ' If any are present then new windows or forms are not created

        Try
            args = System.Environment.GetCommandLineArgs()
            lStart = 1
            If args IsNot Nothing AndAlso args.Length > 1 Then
                If args(1).Trim = "-c" Then
                    bClose = True
                    lStart = 2
                End If
                For i = lStart To args.GetUpperBound(0)
                    sCmd &= args(i) & " "
                Next
                ' Going through InterpretText means the arguments are recorded in the history and
                ' any error is reported like typed input.
                InterpretText(sCmd)

                If bClose Then Close()

            End If
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try


    End Sub

    Private Sub VisitWebsiteToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VisitWebsiteToolStripMenuItem.Click
        Try
            ' Opens the project website in the default browser. A failure is reported rather than
            ' thrown.
            Process.Start("http://www.gme-docs.example/gme")

        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the PDF manual from the install folder with the default viewer. If the file is
    ''' missing, the user is shown the exact path where it was expected.
    ''' </summary>
    Private Sub OpenHelpDocumentationPDFToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenHelpDocumentationPDFToolStripMenuItem.Click
        Try
            If File.Exists(G_GME_INSTALL_FOLDER & "\GardaTiaGME.pdf") = False Then
                MsgBox("Warning: the help documentation file was not found in the expected location. It is possible it has been moved, or was not installed to the correct location. Please ensure a copy of the PDF help documentation can be found here:" & vbCrLf & G_GME_INSTALL_FOLDER & "\GardaTiaGME.pdf", MsgBoxStyle.Exclamation)
            Else
                Process.Start(G_GME_INSTALL_FOLDER & "\GardaTiaGME.pdf")
            End If

        Catch ex As Exception
            G_ERROR = True
            ShowErrorMessage(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Callers can poll HasFinishedNavigating. It is cleared here and set again by the handlers
    ''' below, or at once by a browser without an engine (Mono's), which loads nothing.
    ''' </summary>
    Friend Sub Navigate(ByVal sURL As String)
        HasFinishedNavigating = False
        wbOP.Navigate(sURL)
        If wbOP.ReadyState = WebBrowserReadyState.Uninitialized Then HasFinishedNavigating = True
    End Sub

    ''' <summary>
    ''' Sets HasFinishedNavigating once the page has loaded.
    ''' </summary>
    Private Sub wbOP_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles wbOP.DocumentCompleted
        HasFinishedNavigating = True
    End Sub

    ''' <summary>
    ''' Navigated fires once the new page is found, before its document has finished loading, so the
    ''' flag can become True before DocumentCompleted.
    ''' </summary>
    Private Sub wbOP_Navigated(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatedEventArgs) Handles wbOP.Navigated
        HasFinishedNavigating = True
    End Sub

    ''' <summary>
    ''' Stopping only sets the global cancel flag and logs an error-level message, so running code
    ''' has to check G_CANCEL_ALL_PROCESSING to actually stop. When nothing is running, only a
    ''' warning is written to the output.
    ''' </summary>
    Private Sub StopProcessingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles StopProcessingToolStripMenuItem.Click
        If bProcessStarted = True Then
            G_CANCEL_ALL_PROCESSING = True
            ToolStripStatusLabel2.Text = "Cancelling processes..."
            ToolStripStatusLabel2.Visible = True
            CommandInterpreter.MsgLog.AddMessage("Processing cancelled by user", SEMessageType.mtError)
            ' Refresh repaints right away so the cancel label appears even while the UI thread is
            ' busy.
            Me.Refresh()
        Else
            OutputWriter.WriteWarning("No processes currently running (nothing to stop)")
        End If
    End Sub

    ''' <summary>
    ''' Shows status text and progress. A PercentDone of 0 hides the bar and any other value shows
    ''' it. The value must lie within the bar's Minimum and Maximum, or the ProgressBar throws
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Friend Sub UpdateProgress(ByVal StatusText As String, ByVal PercentDone As Integer)
        If PercentDone = 0 Then
            ToolStripProgressBar1.Visible = False
        Else
            ToolStripProgressBar1.Visible = True
        End If
        ToolStripStatusLabel1.Text = StatusText
        ToolStripProgressBar1.Value = PercentDone
        ' Repaints the status strip immediately, because this is called during long work when
        ' normal painting is held up.
        StatusStrip1.Refresh()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ExitToolStripMenuItem.Click
        Me.Close()
    End Sub

    Private Sub CitationToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CitationToolStripMenuItem1.Click
        ' Fixed commands go straight to the interpreter, bypassing InterpretText. They are not
        ' added to the history, and an exception is not caught in this handler.
        CommandInterpreter.Interpret("citation();")
    End Sub

    Private Sub LicenseStatusToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LicenseStatusToolStripMenuItem.Click
        CommandInterpreter.Interpret("licensestatus();")
    End Sub

    ''' <summary>
    ''' Refilters so the list switches between names and titles. The placeholder "Search" is turned
    ''' into an empty query, which lists everything.
    ''' </summary>
    Private Sub RadioButtonNames_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButtonNames.CheckedChanged
        If TextBoxSearch.Text <> "Search" Then
            FilterCommands(TextBoxSearch.Text)
        Else
            FilterCommands("")
        End If
    End Sub

    Private Sub AboutGMEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutGMEToolStripMenuItem.Click
        My.Forms.AboutBox1.ShowDialog()
    End Sub

    ''' <summary>
    ''' Empty text is ignored. The box is cleared here even when InterpretText failed and kept the
    ''' text.
    ''' </summary>
    Private Sub ButtonRunText_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonRunText.Click
        If txtCmd.Text <> "" Then
            InterpretText(txtCmd.Text)
            txtCmd.Text = ""
        End If

    End Sub

    ''' <summary>
    ''' Runs a whole script file through InterpretText, so the entire script becomes one history
    ''' entry. Unlike RunBatch, "#" lines are not stripped here; the full text goes to the
    ''' interpreter. The chosen folder is remembered for the next file dialogs.
    ''' </summary>
    Private Sub RunGMEScriptToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles RunGMEScriptToolStripMenuItem.Click
        Dim fs As FileStream = Nothing
        Dim sr As StreamReader = Nothing
        Dim sScriptText As String = ""

        OpenFileDialogMain.InitialDirectory = G_GUI_CURRENTFOLDER
        OpenFileDialogMain.Title = "Select script file"
        OpenFileDialogMain.CheckFileExists = True
        OpenFileDialogMain.CheckPathExists = True
        OpenFileDialogMain.Multiselect = False
        OpenFileDialogMain.FileName = ""
        If OpenFileDialogMain.ShowDialog() = Windows.Forms.DialogResult.OK Then
            'Get path for future dialogs
            ' Keeps the folder for later dialogs. For example, "/data/s.txt" gives "/data".
            G_GUI_CURRENTFOLDER = Path.GetDirectoryName(OpenFileDialogMain.FileName)

            'Read script file and run it
            fs = New FileStream(OpenFileDialogMain.FileName, FileMode.Open)
            sr = New StreamReader(fs)
            ' The whole file is read into memory, and both streams are closed before interpreting,
            ' so the file is not held open while the script runs.
            sScriptText = sr.ReadToEnd()
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            InterpretText(sScriptText)
        End If

    End Sub

    Private Sub CommandNamesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandNamesToolStripMenuItem.Click
        ' The menu item's checked state becomes the search flag, and the list is refiltered with
        ' the current query.
        bSearchNames = CommandNamesToolStripMenuItem.Checked
        FilterCommands(TextBoxSearch.Text)
    End Sub

    Private Sub CommandTitlesToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandTitlesToolStripMenuItem.Click
        bSearchTitles = CommandTitlesToolStripMenuItem.Checked
        FilterCommands(TextBoxSearch.Text)
    End Sub

    Private Sub CommandDescriptionToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CommandDescriptionToolStripMenuItem.Click
        bSearchDesc = CommandDescriptionToolStripMenuItem.Checked
        FilterCommands(TextBoxSearch.Text)
    End Sub

    Private Sub ToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        ' Reruns the selected history entry through the form's InterpretText. A successful rerun
        ' adds the entry to the history again.
        If ListViewHistory.SelectedItems.Count = 0 Then Exit Sub
        G_GUI_CMDFRM.InterpretText(ListViewHistory.SelectedItems(0).Text)
    End Sub

    Private Sub ToolStripMenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem2.Click
        If ListViewHistory.SelectedItems.Count = 0 Then Exit Sub
        ' Copies the selected history entry to the clipboard. The guard above avoids indexing an
        ' empty selection.
        Clipboard.SetText(ListViewHistory.SelectedItems(0).Text)
    End Sub

    Private Sub ToolStripMenuItem3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem3.Click
        If ListViewHistory.SelectedItems.Count = 0 Then Exit Sub
        ' Loads the entry into the command box for editing and switches TabControl2 to its third
        ' tab, index 2.
        G_GUI_CMDFRM.txtCmd.Text = ListViewHistory.SelectedItems(0).Text
        G_GUI_CMDFRM.TabControl2.SelectedIndex = 2
    End Sub

    Private Sub ClearRecentFilesHistoryToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ClearRecentFilesHistoryToolStripMenuItem.Click
        ClearRecentHistory()
    End Sub

    ''' <summary>
    ''' New String(0) {} is a one-element array holding Nothing, so both field lists hold a single
    ''' empty slot until a dataset control fills them.
    ''' </summary>
    Private Sub ResetFormParameters()
        G_GUI_CURRENTFIELDS1 = New String(0) {}
        G_GUI_CURRENTFIELDS2 = New String(0) {}
    End Sub

    ''' <summary>
    ''' Lets code outside the form raise FieldList1Changed, for example after a dataset control has
    ''' filled G_GUI_CURRENTFIELDS1.
    ''' </summary>
    Friend Sub FieldList1Created()
        RaiseEvent FieldList1Changed()
    End Sub

    Friend Sub FieldList2Created()
        RaiseEvent FieldList2Changed()
    End Sub

    ''' <summary>
    ''' Writes the history as a script file, overwriting an existing file of that name. The first
    ''' line starts with "#" plus the current date and time, so RunBatch skips it when the file is
    ''' run back. Each history entry then goes on its own line, in list order.
    ''' </summary>
    Private Sub SaveCommandHistoryAsScriptFileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveCommandHistoryAsScriptFileToolStripMenuItem.Click
        Dim fs As FileStream
        Dim sw As StreamWriter
        Dim i As Integer

        SaveFileDialogMain.InitialDirectory = G_GUI_CURRENTFOLDER
        SaveFileDialogMain.Title = "Save script file as..."
        SaveFileDialogMain.CheckFileExists = False
        SaveFileDialogMain.CheckPathExists = True
        SaveFileDialogMain.FileName = "gmescript.txt"
        If SaveFileDialogMain.ShowDialog() = Windows.Forms.DialogResult.OK Then
            fs = New FileStream(SaveFileDialogMain.FileName, FileMode.Create)
            sw = New StreamWriter(fs)

            sw.WriteLine("#GME Script File generated from command history " & Now())

            For i = 0 To ListViewHistory.Items.Count - 1
                sw.WriteLine(ListViewHistory.Items(i).Text)
            Next

            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing
            MsgBox("The script file has been written.", MsgBoxStyle.Information)

        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one dataset in the ArcGIS catalog dialog, filtered to datasets, and
    ''' inserts its quoted path into the command box. The path depends on the catalog category. A
    ''' shapefile gives workspace\name.shp, a geodatabase gives workspace!name, and dBASE gives
    ''' workspace\name.dbf. Anything else joins workspace and name directly. For example, workspace
    ''' "C:\d" and shapefile "roads" give "C:\d\roads.shp".
    ''' </summary>
    Private Sub ButtonGetDataPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonGetDataPath.Click

        Dim bResult As Boolean
        Dim cursorLocation As Integer
        Dim oGxObject As ESRI.ArcGIS.Catalog.IGxObject
        Dim selectedDataset As ESRI.ArcGIS.Catalog.IGxDataset
        Dim ObjFilter As ESRI.ArcGIS.Catalog.IGxObjectFilter
        Dim dialog As ESRI.ArcGIS.CatalogUI.IGxDialog
        dialog = New ESRI.ArcGIS.CatalogUI.GxDialogClass
        Dim objEnumGxObject As ESRI.ArcGIS.Catalog.IEnumGxObject = Nothing
        Dim sDataset As String = ""
        ObjFilter = New ESRI.ArcGIS.Catalog.GxFilterDatasetsClass

        With dialog
            .AllowMultiSelect = False
            .ButtonCaption = "Select"
            .Title = "Select dataset"
            .ObjectFilter = ObjFilter
            bResult = .DoModalOpen(G_GUI_CMDFRM.Handle, objEnumGxObject)
        End With

        If bResult = True Then
            If bResult = False Then
                Exit Sub
            Else
                ' With multi-select off only the first returned object is used. An empty
                ' enumeration leaves the box unchanged.
                oGxObject = objEnumGxObject.Next
                If oGxObject Is Nothing Then
                    Exit Sub
                Else
                    ' The implicit conversion works only when the selected object implements
                    ' IGxDataset. The dataset filter on the dialog limits the choice to such
                    ' objects.
                    selectedDataset = oGxObject
                End If
            End If


            If selectedDataset.DatasetName.Category.StartsWith("Shapefile") Then
                sDataset = selectedDataset.DatasetName.WorkspaceName.PathName & "\" & selectedDataset.DatasetName.Name & ".shp"
            ElseIf selectedDataset.DatasetName.Category.IndexOf("Geodatabase") > 0 Then
                sDataset = selectedDataset.DatasetName.WorkspaceName.PathName & "!" & selectedDataset.DatasetName.Name
            ElseIf selectedDataset.DatasetName.Category.StartsWith("dBASE") Then
                sDataset = selectedDataset.DatasetName.WorkspaceName.PathName & "\" & selectedDataset.DatasetName.Name & ".dbf"
            Else
                sDataset = selectedDataset.DatasetName.WorkspaceName.PathName & selectedDataset.DatasetName.Name
            End If

            If txtCmd.Text = "" Then
                txtCmd.Text = Chr(34) & sDataset & Chr(34)
            Else
                ' The path is inserted at SelectionStart. When text is selected, the selection is
                ' kept and the path goes in front of it.
                cursorLocation = txtCmd.SelectionStart 'This is the position in the text string of the cursor
                Dim newText As String = ""
                newText = txtCmd.Text.Substring(0, cursorLocation) & Chr(34) & sDataset & Chr(34) & txtCmd.Text.Substring(cursorLocation)
                txtCmd.Text = newText
            End If

        End If

    End Sub

    ''' <summary>
    ''' Changing the category refilters with the current search text. The placeholder text counts as
    ''' an empty query.
    ''' </summary>
    Private Sub ComboBoxCategory_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBoxCategory.SelectedIndexChanged
        FilterCommands(TextBoxSearch.Text)
    End Sub

    ''' <summary>
    ''' Inserts the chosen command's stub into the command box. Resetting the combo text to the
    ''' placeholder afterwards ends up back here, and the first check ignores it. An empty box takes
    ''' the stub alone. At position 0 the stub and a newline go in front. After a ";" a newline, the
    ''' stub and a newline are inserted; elsewhere the stub and a newline. For example, "a();" with
    ''' the cursor at 4 gives "a();" plus newline, stub, newline.
    ''' </summary>
    Private Sub ComboStub_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboStub.SelectedIndexChanged
        If ComboStub.Text <> "< Insert command stub at cursor >" Then
            Dim i As Integer

            For i = 0 To G_CommandArray.GetUpperBound(0)
                If ComboStub.Text = G_CommandArray(i).Name Then
                    If txtCmd.Text = "" Then
                        txtCmd.Text = G_CommandArray(i).Stub
                    Else
                        'Find the cursor position in the text box (if any)
                        Dim cursorLocation As Integer = txtCmd.SelectionStart 'This is the position in the text string of the cursor
                        Dim newText As String = ""

                        If cursorLocation = 0 Then
                            'Insert at beginning
                            newText = txtCmd.Text.Substring(0, cursorLocation) & G_CommandArray(i).Stub & vbCrLf & txtCmd.Text.Substring(cursorLocation)
                        Else
                            ' Reads the single character just before the cursor. The cursor-0
                            ' branch above keeps this from reading index -1.
                            If txtCmd.Text.Substring(cursorLocation - 1, 1) = ";" Then
                                newText = txtCmd.Text.Substring(0, cursorLocation) & vbCrLf & G_CommandArray(i).Stub & vbCrLf & txtCmd.Text.Substring(cursorLocation)
                            Else
                                newText = txtCmd.Text.Substring(0, cursorLocation) & G_CommandArray(i).Stub & vbCrLf & txtCmd.Text.Substring(cursorLocation)
                            End If
                        End If
                        txtCmd.Text = newText
                    End If
                    ComboStub.Text = "< Insert command stub at cursor >"
                    Exit For
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Shows the current R location, then lets the user pick a new Rscript.exe. The file dialog
    ''' opens at the current folder, or "C:\" when none is set. Only a file name ending in
    ''' "Rscript.exe" is accepted, and the test is case-sensitive. The version is logged before and
    ''' after the change, and the new folder is set before G_RI is initialized again. Any other file
    ''' leaves the setting unchanged.
    ''' </summary>
    Private Sub SelectRExecutableFolderToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SelectRExecutableFolderToolStripMenuItem.Click
        Dim sCurrentFolder As String
        Dim sMsg As String


        sCurrentFolder = G_RI.RExecutableDirectory
        Dim sShownFolder As String = sCurrentFolder
        ' Only the displayed text uses "(undefined)". sCurrentFolder stays empty, which the checks
        ' below rely on.
        If sShownFolder = "" Then
            sShownFolder = "(undefined)"
        End If
        sMsg = "GME is currently using this location for R: " & vbCrLf & sShownFolder & vbCrLf & "You can have multiple copies of R installed on your system, and this version of GME should work with any of them from version R-2.12 onwards (perhaps even earlier). Note that you must ensure the libraries GME requires are installed for that particular version of R (the libraries must be installed for each version of R you wish to use)."
        MsgBox(sMsg, MsgBoxStyle.Information)

        If sCurrentFolder = "" Then
            OpenFileDialogMain.InitialDirectory = "C:\"
        Else
            OpenFileDialogMain.InitialDirectory = sCurrentFolder
        End If
        OpenFileDialogMain.Title = "Select the Rscript.exe file you want GME to use"
        OpenFileDialogMain.CheckFileExists = True
        OpenFileDialogMain.CheckPathExists = True
        OpenFileDialogMain.Multiselect = False
        OpenFileDialogMain.FileName = ""
        If OpenFileDialogMain.ShowDialog() = Windows.Forms.DialogResult.OK Then
            If OpenFileDialogMain.FileName.EndsWith("Rscript.exe") Then
                ' The old version is logged only when a folder was set before the change.
                If sCurrentFolder <> "" Then CommandInterpreter.MsgLog.AddMessage("R version change from: " & G_RI.GetCurrentVersion(), SEMessageType.mtInformation)
                ' For example, "/x/y/Rscript.exe" gives "/x/y".
                sCurrentFolder = Path.GetDirectoryName(OpenFileDialogMain.FileName)
                ' The folder is assigned, then Initialize runs, then the version is read. The
                ' second log line is therefore read after the new folder is in place.
                G_RI.RExecutableDirectory = sCurrentFolder
                G_RI.Initialize()
                If sCurrentFolder <> "" Then CommandInterpreter.MsgLog.AddMessage("R version change to: " & G_RI.GetCurrentVersion(), SEMessageType.mtInformation)
                MsgBox("The R executable folder used by GME has been changed to: " & vbCrLf & sCurrentFolder, MsgBoxStyle.Information)

            Else
                MsgBox("You have not selected a Rscript.exe file. You must select this file if you wish to change the R executable folder (no changes have been made).", MsgBoxStyle.Exclamation)
            End If
        End If

    End Sub

End Class
