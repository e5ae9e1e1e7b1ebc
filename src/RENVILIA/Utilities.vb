Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Namespace RENVILIA
Partial Public Module Utilities
#Region " Module Variables "
    ''' <summary>
    ''' Geoprocessor shared by every listing call in this module. ListDatasets creates it on first
    ''' use and keeps it, so its "workspace" environment persists between calls, and each listing
    ''' sets it again before enumerating.
    ''' </summary>
    Friend G_GP As ESRI.ArcGIS.Geoprocessing.GeoProcessor = Nothing
#End Region

#Region " Vector and Raster Layer Management "

    ''' <summary>
    ''' Lists datasets in one workspace (a folder, a .gdb folder or an .mdb file) through the
    ''' geoprocessor and returns full paths. GDB entries take the form workspace!name and folder
    ''' entries workspace\name. It returns Nothing when the workspace cannot be resolved, and a
    ''' zero-length array when it resolves but nothing matches. The argument order here (type before
    ''' pattern) differs from the public wrappers.
    ''' </summary>
    Private Function ListDatasets(ByVal sWorkspace As String, ByVal DSType As Initialization.SE_LAYER_TYPE, ByVal sMatch As String) As String()
        Dim IsGDB As Boolean = False
        Dim bIsVector As Boolean = False
        Dim i As Integer
        Dim DStypeText As String = "ALL"
        Dim IsVector As Boolean = False
        Dim Datasets As ESRI.ArcGIS.Geoprocessing.IGpEnumList = Nothing
        Dim memlist As String() = Nothing
        Try
            If G_GP Is Nothing Then G_GP = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            'check to see if it is a GDB
            If System.IO.Directory.Exists(sWorkspace) = False Then
                ' An .mdb path whose file is missing leaves bIsVector False, so nothing is listed
                ' and Nothing is returned.
                If sWorkspace.ToLower.EndsWith(".mdb") Then
                    If System.IO.File.Exists(sWorkspace) Then
                        IsGDB = True
                        bIsVector = True
                    End If
                ElseIf System.IO.Directory.Exists(sWorkspace & ".gdb") Then
                    sWorkspace = sWorkspace & ".gdb"
                    IsGDB = True
                    bIsVector = True
                ElseIf System.IO.File.Exists(sWorkspace & ".mdb") Then
                    sWorkspace = sWorkspace & ".mdb"
                    IsGDB = True
                    bIsVector = True
                Else
                    Return Nothing
                End If
            Else
                ' An existing folder is always listed; it is treated as a geodatabase only when
                ' its name ends in .mdb or .gdb.
                bIsVector = True
                If sWorkspace.ToLower.EndsWith(".mdb") Or sWorkspace.ToLower.EndsWith(".gdb") Then
                    IsGDB = True
                End If
            End If
            If bIsVector Then
                ' Maps the layer type to the geoprocessor's type filter. Vector types set IsVector
                ' so ListFeatureClasses filters by geometry, while raster and the combined types
                ' go through ListDatasets.
                Select Case DSType
                    Case SE_LAYER_TYPE.RASTER : DStypeText = "RASTER"
                    Case SE_LAYER_TYPE.UNDEFINED : DStypeText = "ALL"
                    Case SE_LAYER_TYPE.VECTOR_AND_RASTER : DStypeText = "ALL"
                    Case SE_LAYER_TYPE.VECTOR_ANY : DStypeText = "ALL" : IsVector = True
                    Case SE_LAYER_TYPE.VECTOR_LINE : DStypeText = "POLYLINE" : IsVector = True
                    Case SE_LAYER_TYPE.VECTOR_POINT : DStypeText = "POINT" : IsVector = True
                    Case SE_LAYER_TYPE.VECTOR_POLYGON : DStypeText = "POLYGON" : IsVector = True
                End Select
                ' The result starts with 100 slots and grows by 100 whenever the next index passes
                ' the upper bound. The final ReDim trims it to the count: for example, 150 names
                ' grow it to 200 slots and are then trimmed to 150.
                ReDim memlist(99)
                ' Must come before the list calls, since the geoprocessor enumerates whatever
                ' workspace is set in its environment.
                G_GP.SetEnvironmentValue("workspace", sWorkspace)
                If IsGDB Then
                    If IsVector Then
                        Datasets = G_GP.ListFeatureClasses(sMatch, DStypeText, "")
                    Else
                        Datasets = G_GP.ListDatasets(sMatch, DStypeText)
                    End If
                    ' The enumerator signals its end with an empty string, which ends the loop.
                    Dim sDSName As String = Datasets.Next
                    While sDSName <> ""
                        If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                        If IsGDB Then
                            memlist(i) = sWorkspace & "!" & sDSName
                        Else
                            memlist(i) = sWorkspace & "\" & sDSName
                        End If
                        i += 1
                        sDSName = Datasets.Next
                    End While
                    ' Second pass: ListDatasets with empty filters enumerates the geodatabase's
                    ' root datasets, and each becomes the workspace in turn so classes nested
                    ' inside feature datasets are also collected. These entries still put the
                    ' geodatabase path, not the dataset path, before the "!".
                    Dim FeatureWorkspaces As ESRI.ArcGIS.Geoprocessing.IGpEnumList = G_GP.ListDatasets("", "")
                    Dim FW As String = FeatureWorkspaces.Next
                    While FW <> ""
                        ' The previous enumerator is released before being replaced, so only the
                        ' latest one is left for the Finally block.
                        If Datasets Is Nothing = False Then ReleaseCOMObject(Datasets) : Datasets = Nothing
                        G_GP.SetEnvironmentValue("workspace", sWorkspace & "\" & FW)
                        If IsVector Then
                            Datasets = G_GP.ListFeatureClasses(sMatch, DStypeText, "")
                        Else
                            Datasets = G_GP.ListDatasets(sMatch, DStypeText)
                        End If
                        sDSName = Datasets.Next
                        While sDSName <> ""
                            If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                            If IsGDB Then
                                memlist(i) = sWorkspace & "!" & sDSName
                            Else
                                memlist(i) = sWorkspace & "\" & sDSName
                            End If
                            i += 1
                            sDSName = Datasets.Next
                        End While
                        FW = FeatureWorkspaces.Next
                    End While
                    ReleaseCOMObject(FeatureWorkspaces)
                    ' With no names at all this gives ReDim memlist(-1), a zero-length array
                    ' rather than Nothing.
                    ReDim Preserve memlist(i - 1)
                Else
                    If IsVector Then
                        Datasets = G_GP.ListFeatureClasses(sMatch, DStypeText, "")
                    Else
                        Datasets = G_GP.ListDatasets(sMatch, DStypeText)
                    End If
                    Dim sDSName As String = Datasets.Next
                    While sDSName <> ""
                        If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                        If IsGDB Then
                            memlist(i) = sWorkspace & "!" & sDSName
                        Else
                            memlist(i) = sWorkspace & "\" & sDSName
                        End If
                        i += 1
                        sDSName = Datasets.Next
                    End While
                    ReDim Preserve memlist(i - 1)
                End If
            End If
        Catch ex As System.Exception
            ' Sets the global error flag. In debug mode the error is shown and the partly filled
            ' array is returned; otherwise the exception propagates to the caller.
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ' Runs on both success and failure, releasing the last enumerator still held.
            If Datasets Is Nothing = False Then ReleaseCOMObject(Datasets)
        End Try
        Return memlist
    End Function

    ''' <summary>
    ''' Collects raster paths under a folder: .img and .tif files, grid folders and, when
    ''' bSearchGDBs is set, rasters inside .mdb files and .gdb folders. bSearchSubfolders makes it
    ''' recurse. It returns Nothing when the folder does not exist.
    ''' </summary>
    Friend Function ListRasterDatasets(ByVal sWorkspace As String, ByVal sMatch As String, ByVal bSearchSubfolders As Boolean, Optional ByVal bSearchGDBs As Boolean = False) As String()
        Dim IsMDB As Boolean = False
        Dim bIsVector As Boolean = False
        Dim memlist As String() = Nothing
        Try
            If System.IO.Directory.Exists(sWorkspace) Then
                ReDim memlist(99)
                Dim sFiles() As String
                Dim sFile As String
                Dim sType As String
                Dim i As Integer
                ' An empty or "*" pattern lists every file. Any other pattern is a file-name
                ' wildcard passed to GetFiles and is also reused as the dataset pattern inside
                ' geodatabases.
                If sMatch = "" Or sMatch = "*" Then
                    sFiles = System.IO.Directory.GetFiles(sWorkspace)
                Else
                    sFiles = System.IO.Directory.GetFiles(sWorkspace, sMatch)
                End If
                Dim i2 As Integer

                For i2 = 0 To sFiles.GetUpperBound(0)
                    sFile = sFiles(i2)
                    If sFile <> "" Then
                        ' The extension is the text after the last dot. With no dot, LastIndexOf
                        ' gives -1, so the whole path is compared instead.
                        sType = sFile.Substring(sFile.LastIndexOf(".") + 1).ToUpper
                        If sType = "IMG" Or sType = "TIF" Then
                            If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                            memlist(i) = sFile : i += 1
                        ElseIf sType = "MDB" Then
                            If bSearchGDBs Then
                                ' Each .mdb file is expanded into its raster datasets; a database
                                ' that cannot be resolved returns Nothing and adds nothing.
                                Dim TablesInGDB() As String = ListDatasets(sFile, SE_LAYER_TYPE.RASTER, sMatch)
                                Dim j As Integer
                                If TablesInGDB Is Nothing = False Then
                                    For j = 0 To TablesInGDB.GetUpperBound(0)
                                        ' Comparing with "" also skips Nothing slots, so an
                                        ' untrimmed array returned after a caught error adds no
                                        ' blanks.
                                        If TablesInGDB(j) <> "" Then
                                            If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                                            memlist(i) = TablesInGDB(j)
                                            i += 1
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next i2
                Dim sDirs() As String
                If sMatch = "" Or sMatch = "*" Then
                    sDirs = System.IO.Directory.GetDirectories(sWorkspace)
                Else
                    sDirs = System.IO.Directory.GetDirectories(sWorkspace, sMatch)
                End If
                Dim i3 As Integer
                Dim j2 As Integer

                For i3 = 0 To sDirs.GetUpperBound(0)
                    ' A folder counts as a grid when it holds both hdr.adf and sta.adf and is not
                    ' a .gdb; the folder path itself is the raster entry. Candidate folders are
                    ' filtered by sMatch here, but the recursion below scans every folder.
                    If sDirs(i3) <> "" AndAlso Not sDirs(i3).ToLower.EndsWith(".gdb") _
                    AndAlso System.IO.File.Exists(sDirs(i3) & "\hdr.adf") _
                    AndAlso System.IO.File.Exists(sDirs(i3) & "\sta.adf") Then
                        If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                        memlist(i) = sDirs(i3) : i += 1
                    End If
                Next i3

                'loop through directories in current ws
                ' if subfolders selected, recursively call ListRasterDatasets
                If bSearchSubfolders Then
                    sDirs = System.IO.Directory.GetDirectories(sWorkspace)
                    For i3 = 0 To sDirs.GetUpperBound(0)
                        If sDirs(i3) <> "" Then
                            ' .gdb folders are not recursed into. Their rasters come only through
                            ' ListDatasets, and only when bSearchGDBs is set.
                            If sDirs(i3).ToLower.EndsWith(".gdb") Then
                                If bSearchGDBs Then
                                    Dim TablesInGDB() As String = ListDatasets(sDirs(i3), SE_LAYER_TYPE.RASTER, sMatch)
                                    If TablesInGDB Is Nothing = False Then
                                        For j2 = 0 To TablesInGDB.GetUpperBound(0)
                                            If TablesInGDB(j2) <> "" Then
                                                If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                                                memlist(i) = TablesInGDB(j2)
                                                i += 1
                                            End If
                                        Next
                                    End If
                                End If
                            Else
                                ' Only folders with at most two .adf files are descended
                                ' (GetUpperBound is -1 when there are none). Folders with three or
                                ' more are not searched further.
                                sFiles = System.IO.Directory.GetFiles(sDirs(i3), "*.adf")
                                If sFiles.GetUpperBound(0) <= 1 Then
                                    If bSearchSubfolders Then
                                        'if adf hdr does not exist in current workspace, 
                                        'call ListRasterDataset recursively
                                        Dim Layers() As String = ListRasterDatasets(sDirs(i3), sMatch, True, bSearchGDBs)
                                        If Layers Is Nothing = False Then
                                            For j2 = 0 To Layers.GetUpperBound(0)
                                                If Layers(j2) <> "" Then
                                                    If i > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                                                    memlist(i) = Layers(j2)
                                                    i += 1
                                                End If
                                            Next j2
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next i3

                End If
                ' Trims to the count; zero matches give a zero-length array.
                ReDim Preserve memlist(i - 1)

            End If
        Catch ex As System.Exception
            ' Same error rule as ListDatasets: debug mode shows the error and returns what was
            ' gathered, otherwise it rethrows.
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally

        End Try
        Return memlist
    End Function

    ''' <summary>
    ''' Collects vector dataset paths under a workspace, filtered by sMatch and by DSType's
    ''' geometry. ListDatasets does the listing, and this wrapper decides where to look and when to
    ''' recurse.
    ''' </summary>
    Friend Function ListVectorDatasets(ByVal sWorkspace As String, ByVal sMatch As String, ByVal DSType As Initialization.SE_LAYER_TYPE, ByVal bSearchSubfolders As Boolean) As String()
        Dim IsMDB As Boolean = False
        Dim bIsVector As Boolean = False
        Dim memlist As String() = Nothing
        Try
            If System.IO.Directory.Exists(sWorkspace) Then
                ' A .gdb folder, or a coverage folder marked by ARC.adf, PAL.adf or LAB.adf, is
                ' passed to ListDatasets once and is not searched below.
                If sWorkspace.ToLower.EndsWith(".gdb") Then
                    memlist = ListDatasets(sWorkspace, DSType, sMatch)
                ElseIf System.IO.File.Exists(sWorkspace & "\ARC.adf") _
                OrElse System.IO.File.Exists(sWorkspace & "\PAL.adf") _
                OrElse System.IO.File.Exists(sWorkspace & "\LAB.adf") Then
                    'treat this workspace as a whole. no info from subfolders is collected
                    memlist = ListDatasets(sWorkspace, DSType, sMatch)
                Else
                    'first look in current ws root for rasters and feature datasets
                    memlist = ListDatasets(sWorkspace, DSType, sMatch)

                    'loop through directories in current ws
                    ' if subfolders selected, recursively call ListVectorDatasets
                    If bSearchSubfolders Then
                        Dim sDirs() As String
                        Dim i As Integer
                        Dim j As Integer
                        ' New entries are appended after the root listing. Because ListDatasets
                        ' returns a trimmed array, its length is the next free index; for example,
                        ' 3 root entries start j at 3.
                        If memlist Is Nothing = False AndAlso memlist.Length > 0 Then
                            j = memlist.GetUpperBound(0) + 1
                        Else
                            ReDim memlist(99)
                            j = 0
                        End If
                        sDirs = System.IO.Directory.GetDirectories(sWorkspace)
                        For i = 0 To sDirs.GetUpperBound(0)
                            ' Subfolders holding ARC.adf, PAL.adf, LAB.adf or HDR.adf are skipped,
                            ' so coverage and grid folders are not recursed. Every other folder,
                            ' .gdb folders included, is searched by a recursive call.
                            If System.IO.File.Exists(sDirs(i) & "\ARC.adf") = False _
                            AndAlso System.IO.File.Exists(sDirs(i) & "\PAL.adf") = False _
                            AndAlso System.IO.File.Exists(sDirs(i) & "\LAB.adf") = False _
                            AndAlso System.IO.File.Exists(sDirs(i) & "\HDR.adf") = False Then
                                Dim Layers() As String = ListVectorDatasets(sDirs(i), sMatch, DSType, True)
                                If Layers Is Nothing = False Then
                                    Dim i2 As Integer
                                    For i2 = 0 To Layers.GetUpperBound(0)
                                        If Layers(i2) <> "" Then
                                            If j > memlist.GetUpperBound(0) Then ReDim Preserve memlist(memlist.GetUpperBound(0) + 100)
                                            memlist(j) = Layers(i2)
                                            j += 1
                                        End If
                                    Next i2
                                End If
                            End If
                        Next i
                        ' Trims the grown array; with no root entries and no subfolder results
                        ' this leaves a zero-length array.
                        ReDim Preserve memlist(j - 1)
                    End If
                End If
            Else
                ' A path that is not a folder is listed only when it names an .mdb file; anything
                ' else returns Nothing.
                If sWorkspace.ToLower.EndsWith(".mdb") Then
                    memlist = ListDatasets(sWorkspace, DSType, sMatch)
                End If
            End If
        Catch ex As System.Exception
            G_ERROR = True : If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally

        End Try
        Return memlist
    End Function

#End Region

End Module
End Namespace
