' Opens or creates one table and hands out search and update cursors over it, with optional
' where-clause or selection filtering. A path string is split into folder, geodatabase name and
' table name, and format flags are set. OpenTable then opens the matching workspace: a dBASE
' folder, a personal geodatabase, a file geodatabase or an Access database through OLE DB. When
' needed, it first creates the folder or file geodatabase and a table that holds only an object ID
' field. Two more overloads take a table object that is already open. RowCount is refreshed by
' WhereClause, UseSelectedRowsOnly and each cursor call.
Option Strict On
Option Explicit On

Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB

Namespace RENVILIA.AOAnalysis

        Friend Class UTTableInterface

#Region "Class Member Variables"

            ''' <summary>
            ''' Set only by the IStandaloneTable overload. While it is Nothing, selection-based
            ''' counts and cursors fall back to the whole table.
            ''' </summary>
            Private pSAT As IStandaloneTable
            Private pCur As ICursor
            Private pR As IRow
            Private pWSF As IWorkspaceFactory
            Private pWS As IWorkspace
            Private pFWS As IFeatureWorkspace = Nothing
            Private pWSN As IName
            Private pPropertySet As IPropertySet
            ''' <summary>
            ''' Edit handle for the workspace. The path overload never sets it for dBASE folders,
            ''' which is why StartEditing and StopEditing skip work when bSAT is True.
            ''' </summary>
            Private pWSEdit As IWorkspaceEdit
            Private pEnumDSName As IEnumDatasetName
            Private pDSName As IDatasetName
            Private pFeatureClassLoad As IFeatureClassLoad
            Private pDS As IDataset
            Private pQF As IQueryFilter
            Private pSchLock As ISchemaLock

            ''' <summary>
            ''' Filled by ParseFullPath: the folder, the table name without extension, the
            ''' extension, and the geodatabase name in front of the "!" separator.
            ''' </summary>
            Private sDir As String
            Private sName As String
            Private sExt As String
            Private sGDBName As String

            ''' <summary>
            ''' bSAT marks a path without "!", and bDBF or bText then refine it. For "!" paths
            ''' exactly one of bPGDB, bAccessDB and bFileGDB is set.
            ''' </summary>
            Private bSAT As Boolean
            Private bDBF As Boolean
            Private bText As Boolean
            Private bPGDB As Boolean
            Private bFileGDB As Boolean
            Private bAccessDB As Boolean
            ''' <summary>
            ''' bWSExists means the folder, .mdb, .accdb or .gdb was found. bTExists means the table
            ''' itself is already there.
            ''' </summary>
            Private bWSExists As Boolean
            Private bTExists As Boolean
            ''' <summary>
            ''' Lets StopEditing close only a session that this object started.
            ''' </summary>
            Private bEditing As Boolean = False
            Private bClosed As Boolean = False
            Private bLoadOnly As Boolean = False

            ''' <summary>
            ''' Last computed row count. Which rows it counts depends on the active where clause or
            ''' selection.
            ''' </summary>
            Private RCnt As Integer = 0
            Private bUseSelected As Boolean = False
            Private sWhereClause As String = ""
            Private bUseQF As Boolean = False

            Friend Table As ITable

            Friend MsgLog As New UTMessageLog
            ''' <summary>
            ''' Set to 1 when the workspace is missing in OpenOnly mode and to 2 when a folder
            ''' cannot be created. It keeps its last value across later calls.
            ''' </summary>
            Friend ErrorStatus As Integer = 0

#End Region

            Friend ReadOnly Property RowCount() As Integer
                Get
                    RowCount = RCnt
                End Get
            End Property

            ''' <summary>
            ''' Returns 0 on success, 1 for a text or unrecognised table format, and ErrorStatus for
            ''' a missing workspace or folder. Table holds the opened or newly created table
            ''' afterwards.
            ''' </summary>
            Friend Function OpenTable(ByVal sFullPath As String, Optional ByVal OpenOnly As Boolean = False) As Integer
                Try
                    ' Cleared first, so an early exit leaves Table as Nothing instead of a table
                    ' opened by an earlier call.
                    Table = Nothing
                    ParseFullPath(sFullPath)
                    If bWSExists Then
                        'Case 1
                        'Workspace exists
                        If bSAT Then
                            If bDBF Then
                                pWSF = New ShapefileWorkspaceFactory
                                pWS = pWSF.OpenFromFile(sDir, 0)
                                pFWS = CType(pWS, IFeatureWorkspace)
                            ElseIf bText Then
                                MsgLog.AddMessage("Text files are not currently supported by this tool. Please convert the table to a DBF or database format.", SEMessageType.mtWarning)
                                ' The global G_ERROR flag is raised alongside the return code 1.
                                G_ERROR = True
                                OpenTable = 1
                                Exit Function
                            Else
                                MsgLog.AddMessage("The table format was not recognized. Please convert the table to a DBF or supported database format.", SEMessageType.mtWarning)
                                G_ERROR = True
                                OpenTable = 1
                                Exit Function
                            End If
                        Else
                            If bPGDB Then
                                pWSF = New AccessWorkspaceFactory
                                pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".mdb", 0)
                                pFWS = CType(pWS, IFeatureWorkspace)
                                pWSEdit = CType(pFWS, IWorkspaceEdit)
                                'Check to see if the table exists
                                pEnumDSName = pWS.DatasetNames(esriDatasetType.esriDTTable)
                                ' ParseFullPath never sets bTExists for geodatabase paths. The
                                ' table's presence is found here by walking the workspace's table
                                ' names until one equals sName.
                                pDSName = pEnumDSName.Next
                                Do Until pDSName Is Nothing
                                    If sName = pDSName.Name Then
                                        bTExists = True
                                        Exit Do
                                    End If
                                    pDSName = pEnumDSName.Next
                                Loop
                                pDSName = Nothing
                                pEnumDSName = Nothing
                            ElseIf bFileGDB Then
                                pWSF = New FileGDBWorkspaceFactoryClass
                                pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                                pFWS = CType(pWS, IFeatureWorkspace)
                                pWSEdit = CType(pFWS, IWorkspaceEdit)
                                'Check to see if the table exists
                                pEnumDSName = pWS.DatasetNames(esriDatasetType.esriDTTable)
                                ' Same existence scan as in the personal geodatabase branch.
                                pDSName = pEnumDSName.Next
                                Do Until pDSName Is Nothing
                                    If sName = pDSName.Name Then
                                        bTExists = True
                                        Exit Do
                                    End If
                                    pDSName = pEnumDSName.Next
                                Loop
                                pDSName = Nothing
                                pEnumDSName = Nothing
                            ElseIf bAccessDB Then
                                pWSF = New OLEDBWorkspaceFactory
                                Dim pPropSet As IPropertySet = New PropertySet
                                ' The .accdb file is opened through the ACE OLE DB provider. The
                                ' connection string goes into a property set rather than a file
                                ' path.
                                Dim sCon As String = "Provider=Microsoft.ACE.OLEDB.12.0; Data Source=" & sDir & "\" & sGDBName & ".accdb; Persist Security Info=False"
                                pPropSet.SetProperty("CONNECTSTRING", sCon)
                                pWS = pWSF.Open(pPropSet, 0)
                                pFWS = CType(pWS, IFeatureWorkspace)
                                pWSEdit = CType(pFWS, IWorkspaceEdit)
                                'Check to see if the table exists
                                pEnumDSName = pWS.DatasetNames(esriDatasetType.esriDTTable)
                                ' Same existence scan as in the personal geodatabase branch.
                                pDSName = pEnumDSName.Next
                                Do Until pDSName Is Nothing
                                    If sName = pDSName.Name Then
                                        bTExists = True
                                        Exit Do
                                    End If
                                    pDSName = pEnumDSName.Next
                                Loop
                                pDSName = Nothing
                                pEnumDSName = Nothing
                            End If
                        End If
                    Else
                        'Case 2
                        'Workspace does not exist
                        If OpenOnly Then
                            'Only opening the table
                            ErrorStatus = 1
                            ' In OpenOnly mode nothing is created, and the call returns 1.
                            MsgLog.AddMessage("The specified workspace does not exist. Cannot open dataset: " & sFullPath, SEMessageType.mtError)
                            OpenTable = ErrorStatus
                            Exit Function
                        ElseIf bSAT Then
                            'Creating the table
                            'For the shapefile format, the directory will be created if not already present
                            System.IO.Directory.CreateDirectory(sDir)
                            ' CreateDirectory also creates missing parent folders. Error code 2 is
                            ' returned if the folder is still absent afterwards.
                            If System.IO.Directory.Exists(sDir) = False Then
                                ErrorStatus = 2
                                MsgLog.AddMessage("Could not automatically create this directory: " & sDir, SEMessageType.mtError)
                                OpenTable = ErrorStatus
                                Exit Function
                            Else
                                pWSF = New ShapefileWorkspaceFactory
                                ' Only pFWS is needed to create the table below. pWS and pWSEdit
                                ' stay unset on this path, which StartEditing tolerates because
                                ' bSAT is True.
                                pFWS = CType(pWSF.OpenFromFile(sDir, 0), IFeatureWorkspace)
                            End If
                        Else 'File Geodatabase
                            'Create the File Geodatabase
                            'Check for the workspace directory
                            If IO.Directory.Exists(sDir) = False Then
                                System.IO.Directory.CreateDirectory(sDir)
                                If System.IO.Directory.Exists(sDir) = False Then
                                    ErrorStatus = 2
                                    MsgLog.AddMessage("Could not automatically create this directory: " & sDir, SEMessageType.mtError)
                                    OpenTable = ErrorStatus
                                    Exit Function
                                End If
                            End If
                            'Create the file geodatabase
                            pPropertySet = New PropertySet
                            ' Every "!" path without an existing .mdb or .accdb ends up here. A
                            ' missing geodatabase is therefore always created as sGDBName.gdb
                            ' inside sDir.
                            pWSF = New FileGDBWorkspaceFactory
                            ' Create returns a name object for the new workspace; the workspace
                            ' itself is then opened from its path.
                            pWSN = CType(pWSF.Create(sDir, sGDBName, pPropertySet, 0), IName)
                            pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                            pFWS = CType(pWS, IFeatureWorkspace)
                            pWSEdit = CType(pFWS, IWorkspaceEdit)
                        End If
                    End If

                    'Make sure that all required workspaces are open
                    If bTExists Then
                        'Open the existing table
                        Table = pFWS.OpenTable(sName)
                        ' This is the unfiltered count, even if WhereClause or UseSelectedRowsOnly
                        ' was set before.
                        RCnt = Table.RowCount(Nothing)
                        OpenTable = 0
                        Exit Function
                    Else
                        'Create a blank table
                        Dim pFields As IFields
                        Dim pFieldsEdit As IFieldsEdit
                        Dim pField As IField
                        Dim pFieldEdit As IFieldEdit
                        pFields = New Fields
                        pFieldsEdit = CType(pFields, IFieldsEdit)
                        ' The new table gets one field, an object ID. It is named OID in a dBASE
                        ' folder and OBJECTID in a geodatabase.
                        pFieldsEdit.FieldCount = 1
                        pField = New ESRI.ArcGIS.Geodatabase.Field
                        If bSAT Then
                            pFieldEdit = CType(pField, IFieldEdit)
                            With pFieldEdit
                                .Name = "OID"
                                .Type = esriFieldType.esriFieldTypeOID
                                .AliasName = "Object ID"
                                .IsNullable = False
                            End With
                            pFieldsEdit.Field(0) = pField
                            ' sName has no extension here, so the folder workspace adds its own.
                            ' RCnt is not updated for a new table and keeps its previous value,
                            ' which is 0 on a fresh object.
                            Table = pFWS.CreateTable(sName, pFields, Nothing, Nothing, "")
                            OpenTable = 0
                            Exit Function
                        Else
                            pFieldEdit = CType(pField, IFieldEdit)
                            With pFieldEdit
                                .Name = "OBJECTID"
                                .Type = esriFieldType.esriFieldTypeOID
                                .AliasName = "Object ID"
                                .IsNullable = False
                            End With
                            pFieldsEdit.Field(0) = pField
                            Table = pFWS.CreateTable(sName, pFields, Nothing, Nothing, "")
                            OpenTable = 0
                            Exit Function
                        End If
                    End If
                Catch ex As Exception
                    ' Sets G_ERROR on every error. With G_DEBUG set, the error is shown and not
                    ' rethrown; otherwise Throw rethrows it with its original stack trace.
                    G_ERROR = True
                    If G_DEBUG = True Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                End Try
            End Function

            ''' <summary>
            ''' Keeps pSAT so that selection-based counts and cursors can use it. pWSEdit is set
            ''' from the table's workspace, which StartEditing relies on.
            ''' </summary>
            Friend Function OpenTable(ByVal StandAloneTable As IStandaloneTable, Optional ByVal OpenOnly As Boolean = False) As Integer
                Try
                    pSAT = StandAloneTable
                    Table = pSAT.Table
                    RCnt = Table.RowCount(Nothing)
                    ' The format flags are not reset here and keep whatever an earlier path-based
                    ' call set. On a fresh object bSAT is False, so StartEditing uses this edit
                    ' handle. bFileGDB is also False, so StartLoadOnlyMode does nothing.
                    pWSEdit = CType(CType(Table, IDataset).Workspace, IWorkspaceEdit)
                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG = True Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                End Try
            End Function

            ''' <summary>
            ''' pSAT is left untouched, so UseSelectedRowsOnly has no effect unless the standalone
            ''' overload set it earlier.
            ''' </summary>
            Friend Function OpenTable(ByVal pTable As ITable, Optional ByVal OpenOnly As Boolean = False) As Integer
                Try
                    Table = pTable
                    RCnt = Table.RowCount(Nothing)
                    Dim pDS As IDataset = CType(pTable, IDataset)
                    pWSEdit = CType(pDS.Workspace, IWorkspaceEdit)
                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG = True Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                End Try
            End Function

            ''' <summary>
            ''' Setting True recounts. Setting False leaves RCnt at the selection count until the
            ''' next WhereClause change or cursor call.
            ''' </summary>
            Friend Property UseSelectedRowsOnly() As Boolean
                Get
                    UseSelectedRowsOnly = bUseSelected
                End Get
                Set(ByVal value As Boolean)
                    bUseSelected = value
                    If bUseSelected Then
                        UpdateRCnt()
                    End If
                End Set
            End Property

            ''' <summary>
            ''' An empty string clears the filter, and any other text builds a new QueryFilter. The
            ''' count is refreshed either way, so Table must already be open.
            ''' </summary>
            Friend Property WhereClause() As String
                Get
                    WhereClause = sWhereClause
                End Get
                Set(ByVal value As String)
                    sWhereClause = value
                    If sWhereClause = "" Then
                        pQF = Nothing
                        bUseQF = False
                    Else
                        pQF = New QueryFilter
                        pQF.WhereClause = sWhereClause
                        bUseQF = True
                    End If
                    UpdateRCnt()
                End Set
            End Property

            ''' <summary>
            ''' The where clause comes first, then the selection (only when pSAT is set), then the
            ''' whole table. For example, with WhereClause "AREA &gt; 5" and UseSelectedRowsOnly
            ''' True, RCnt counts rows matching the clause and ignores the selection.
            ''' </summary>
            Private Sub UpdateRCnt()
                If bUseQF Then
                    RCnt = Table.RowCount(pQF)
                ElseIf bUseSelected And Not pSAT Is Nothing Then
                    Dim pSel As ITableSelection = CType(pSAT, ITableSelection)
                    RCnt = pSel.SelectionSet.Count
                Else
                    RCnt = Table.RowCount(Nothing)
                End If
            End Sub

            ''' <summary>
            ''' Example: "C:\out\Results!Stats" gives sDir "C:\out", sGDBName "Results" and sName
            ''' "Stats". If C:\out\Results.mdb exists, the path is a personal geodatabase. Otherwise
            ''' it is a file geodatabase, and bWSExists depends on whether the folder
            ''' C:\out\Results.gdb exists.
            ''' </summary>
            Private Sub ParseFullPath(ByVal sFullpath As String)
                'Class level variables that can be set:
                '    sDir, sExt, sName, sGDBName, bWSExists, bTExists
                '    bSAT, bPGDB, bFileGDB
                Try
                    sDir = ""
                    sName = ""
                    sExt = ""
                    sGDBName = ""
                    bWSExists = False
                    bTExists = False
                    bSAT = False
                    bPGDB = False
                    bFileGDB = False
                    bAccessDB = False
                    bDBF = False
                    bText = False

                    ' The path must contain a backslash or "/", otherwise Substring throws.
                    ' "C:\data\soils.dbf" gives sDir "C:\data" and sName "soils.dbf".
                    sDir = sFullpath.Substring(0, sFullpath.LastIndexOfAny("\/".ToCharArray))
                    sName = sFullpath.Substring(sFullpath.LastIndexOfAny("\/".ToCharArray) + 1)
                    ' Requiring an index above 0 means a name that starts with "!" is treated as a
                    ' plain table name, not a geodatabase path.
                    If sName.IndexOf("!") > 0 Then 'If geodatabase
                        sGDBName = sName.Substring(0, sName.IndexOf("!"))
                        sName = sName.Substring(sName.IndexOf("!") + 1)
                        ' The .mdb file is checked before .accdb, and both before .gdb. An
                        ' existing file wins even if a .gdb folder with the same name is present.
                        If IO.File.Exists(sDir & "\" & sGDBName & ".mdb") Then
                            bPGDB = True
                            bWSExists = True
                            Exit Sub
                        ElseIf IO.File.Exists(sDir & "\" & sGDBName & ".accdb") Then
                            bAccessDB = True
                            bWSExists = True
                            Exit Sub
                        End If
                        bFileGDB = True
                        If IO.Directory.Exists(sDir & "\" & sGDBName & ".gdb") Then
                            bWSExists = True
                        End If
                    Else ' it is a shapefile format
                        bSAT = True
                        ' A dot at position 0, as in ".dbf", counts as no extension. Without an
                        ' extension bWSExists stays False, so OpenTable takes its create path.
                        If sName.LastIndexOf(".") > 0 Then 'File extension was provided
                            sExt = sName.Substring(sName.LastIndexOf(".") + 1)
                            sName = sName.Substring(0, sName.LastIndexOf("."))
                            If IO.Directory.Exists(sDir) Then bWSExists = True
                            If IO.File.Exists(sDir & "\" & sName & "." & sExt) Then bTExists = True
                            If sExt = "dbf" Or sExt = "shp" Then
                                bDBF = True
                            ElseIf sExt = "txt" Or sExt = "csv" Then
                                bText = True
                            End If
                        End If
                    End If

                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG = True Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                End Try
            End Sub

            ''' <summary>
            ''' Only runs for geodatabases and for tables opened as objects, and must follow a
            ''' successful OpenTable. The session starts without undo/redo and opens one edit
            ''' operation. If the workspace is already being edited, nothing starts and bEditing
            ''' stays False, so StopEditing later leaves that session alone.
            ''' </summary>
            Friend Sub StartEditing()
                'Class-level variables:
                'bEditing
                'pWSEdit
                If bSAT = False Then
                    If pWSEdit.IsBeingEdited = False Then
                        pWSEdit.StartEditing(False)
                        pWSEdit.StartEditOperation()
                        bEditing = True
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Takes an exclusive schema lock before switching load-only mode on, and keeps the
            ''' lock in pSchLock for StopLoadOnlyMode. bLoadOnly makes a repeated call do nothing.
            ''' </summary>
            Friend Sub StartLoadOnlyMode()
                'Class-level variables:
                'bFileGDB
                'bLoadOnly
                'pFeatureClassLoad
                'pSchLock
                'Note: This only applies to file geodatabases
                If bFileGDB = True Then
                    If bLoadOnly = False Then
                        pSchLock = CType(Table, ISchemaLock)
                        pSchLock.ChangeSchemaLock(esriSchemaLock.esriExclusiveSchemaLock)
                        pFeatureClassLoad = CType(Table, IFeatureClassLoad)
                        pFeatureClassLoad.LoadOnlyMode = True
                        bLoadOnly = True
                    End If
                End If
            End Sub

            Friend Sub StopLoadOnlyMode()
                'Class-level variables:
                'bFileGDB
                'bLoadOnly
                'pFeatureClassLoad
                'pSchLock
                If bFileGDB = True Then
                    If bLoadOnly = True Then
                        ' bLoadOnly can only be True after StartLoadOnlyMode has run, so pSchLock
                        ' is set at this point.
                        pFeatureClassLoad = CType(Table, IFeatureClassLoad)
                        ' The lock is downgraded to shared after load-only mode is switched off.
                        pFeatureClassLoad.LoadOnlyMode = False
                        pSchLock.ChangeSchemaLock(esriSchemaLock.esriSharedSchemaLock)
                        bLoadOnly = False
                    End If
                End If
            End Sub

            ''' <summary>
            ''' Acts only on a session that this object started. It closes the edit operation first
            ''' and then ends the session, saving the edits.
            ''' </summary>
            Friend Sub StopEditing()
                'Class-level variables:
                'bSat
                'bEditing
                'pWSEdit
                Try
                    If bSAT = False Then
                        If bEditing = True Then
                            If Not pWSEdit Is Nothing Then
                                pWSEdit.StopEditOperation()
                                If pWSEdit.IsBeingEdited = True Then
                                    pWSEdit.StopEditing(True)
                                End If
                                bEditing = False
                            End If
                        End If
                    End If
                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG = True Then
                        ShowErrorMessage(ex)
                    Else
                        Throw
                    End If
                End Try
            End Sub

            ''' <summary>
            ''' Cursor selection follows the same priority as UpdateRCnt, and RCnt is recomputed to
            ''' match the returned cursor. A non-empty WhereClause argument replaces the stored
            ''' clause instead of combining with it: with "A = 1" stored and "B = 2" passed, only "B
            ''' = 2" is used. False requests a non-recycling cursor.
            ''' </summary>
            Friend Function GetCursor(Optional ByVal WhereClause As String = "") As ICursor
                'Class-level variables
                'bUseQF
                'bUseSelected
                'Table
                'pQF
                'pSAT
                'RCnt
                GetCursor = Nothing
                Dim pCurQF As IQueryFilter = pQF
                If WhereClause <> "" Then
                    pCurQF = New QueryFilter
                    pCurQF.WhereClause = WhereClause
                End If
                If bUseQF = False And WhereClause = "" Then
                    If bUseSelected And Not pSAT Is Nothing Then
                        Dim pSel As ITableSelection = CType(pSAT, ITableSelection)
                        ' Search fills the ByRef cursor argument directly instead of returning it.
                        pSel.SelectionSet.Search(Nothing, False, GetCursor)
                        RCnt = pSel.SelectionSet.Count
                    Else
                        RCnt = Table.RowCount(Nothing)
                        GetCursor = Table.Search(Nothing, False)
                    End If
                Else
                    RCnt = Table.RowCount(pCurQF)
                    GetCursor = Table.Search(pCurQF, False)
                End If
            End Function

            ''' <summary>
            ''' Follows the same filter rules as GetCursor but returns an update cursor. For
            ''' selections it goes through ISelectionSet2.Update.
            ''' </summary>
            Friend Function GetUpdateCursor(Optional ByVal WhereClause As String = "") As ICursor
                'Class-level variables
                'bUseQF
                'bUseSelected
                'Table
                'pQF
                'pSAT
                'RCnt
                GetUpdateCursor = Nothing
                Dim pCurQF As IQueryFilter = pQF
                If WhereClause <> "" Then
                    pCurQF = New QueryFilter
                    pCurQF.WhereClause = WhereClause
                End If
                If bUseQF = False And WhereClause = "" Then
                    If bUseSelected And Not pSAT Is Nothing Then
                        Dim pSel As ITableSelection
                        Dim pSSet As ISelectionSet2
                        pSel = CType(pSAT, ITableSelection)
                        pSSet = CType(pSel.SelectionSet, ISelectionSet2)
                        pSSet.Update(Nothing, False, GetUpdateCursor)
                        RCnt = pSSet.Count
                    Else
                        RCnt = Table.RowCount(Nothing)
                        GetUpdateCursor = Table.Update(Nothing, False)
                    End If
                Else
                    RCnt = Table.RowCount(pCurQF)
                    GetUpdateCursor = Table.Update(pCurQF, False)
                End If
            End Function

            ''' <summary>
            ''' Ends any edit session this object started and drops the edit and workspace
            ''' references. Table and the other COM objects are still held until ReleaseCOMObjects.
            ''' </summary>
            Friend Sub Close()
                'Class level variables:
                'bClosed
                'pFWS
                StopEditing()
                pWSEdit = Nothing
                If Not pFWS Is Nothing Then pFWS = Nothing
                bClosed = True
            End Sub

            ''' <summary>
            ''' Releases Table too, so the public Table field should not be used after this call.
            ''' </summary>
            Friend Sub ReleaseCOMObjects()
                ReleaseCOMObject(pSchLock)
                ReleaseCOMObject(Table)
                ReleaseCOMObject(pSAT)
                ReleaseCOMObject(pCur)
                ReleaseCOMObject(pR)
                ReleaseCOMObject(pWSF)
                ReleaseCOMObject(pWS)
                ReleaseCOMObject(pFWS)
                ReleaseCOMObject(pWSN)
                ReleaseCOMObject(pPropertySet)
                ReleaseCOMObject(pWSEdit)
                ReleaseCOMObject(pEnumDSName)
                ReleaseCOMObject(pDSName)
                ReleaseCOMObject(pFeatureClassLoad)
                ReleaseCOMObject(pDS)
                ReleaseCOMObject(pQF)
            End Sub

        End Class

End Namespace
