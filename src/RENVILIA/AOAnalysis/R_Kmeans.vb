' Runs k-means clustering in R over chosen numeric fields of a feature class and writes each
' record's cluster number back into an integer field. The properties supply the input, the field
' names, the cluster count, the iteration limit, the output field name and an optional summary
' file, and Calculate then does all the work. It reads every row through a cursor into per-field
' arrays kept in step with an array of object IDs, passes each field to R, runs kmeans, and reads
' back the cluster assignments, centres, within-cluster sums of squares and sizes. It can write
' one summary line per cluster, then walks an update cursor in editing and load-only mode,
' matching each row's OID to the stored list to set its cluster. Most failures log a message, set
' ErrorCode and leave early, and the shared R interface G_RI and the flag G_CANCEL_ALL_PROCESSING
' are used throughout.
Imports System.IO
Imports GardaTia.RENVILIA.R

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' R_Kmeans class.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class R_Kmeans

        Inherits BTProgressMonitor

        ''' <summary>
        ''' Source of both the read cursor and the update cursor; while Nothing, Calculate stops
        ''' with ErrorCode 2.
        ''' </summary>
        Private FCIIn As UTFeatureClassInterface
        ''' <summary>
        ''' Filled only through ClusterFields, which also sets NFlds, so the two always describe the
        ''' same array.
        ''' </summary>
        Private Flds() As String
        Private sOutFile As String = ""
        ''' <summary>
        ''' Passed straight into the kmeans call as the number of centres and also bounds the
        ''' summary-file loop.
        ''' </summary>
        Private NClusters As Integer = 10
        Private MaxIters As Integer = 10
        Private NFlds As Integer
        ''' <summary>
        ''' Name of the field that receives cluster numbers; the setter takes any string without
        ''' checking it.
        ''' </summary>
        Private sCFld As String = "CLUSTER"

        Friend Sub New()
            ' G_RI is the R interface every step of Calculate relies on; ErrorCode 1 records that
            ' it was absent at construction.
            If (G_RI Is Nothing) Then Me.ErrorCode = 1
        End Sub

        ''' <summary>
        ''' Set the input feature class interface.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(Value As UTFeatureClassInterface)
                ' Assigning Nothing is ignored, so a previously set input is kept.
                If (Value IsNot Nothing) Then FCIIn = Value
            End Set
        End Property

        ''' <summary>
        ''' The maximum number of cluster iterations (default is 10).
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property MaximumIterations() As Integer
            Get
                Return Me.MaxIters
            End Get
            Set(value As Integer)
                ' Values below 1 are silently dropped, e.g. setting 0 leaves the default 10 in
                ' place.
                If (value >= 1) Then Me.MaxIters = value
            End Set
        End Property

        ''' <summary>
        ''' The number of clusters.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property NumberOfClusters() As Integer
            Get
                Return Me.NClusters
            End Get
            Set(value As Integer)
                ' Values below 1 are ignored; an upper limit is only enforced later in Calculate
                ' against the record count.
                If (value >= 1) Then Me.NClusters = value
            End Set
        End Property

        ''' <summary>
        ''' The name of the cluster field (default is 'CLUSTER').
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property ClusterFieldName() As String
            Get
                Return Me.sCFld
            End Get
            Set(value As String)
                Me.sCFld = value
            End Set
        End Property

        ''' <summary>
        ''' The optional output file containing summary cluster data.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Friend Property OutputFileFullPath() As String
            Get
                Return Me.sOutFile
            End Get
            Set(value As String)
                Me.sOutFile = value
            End Set
        End Property

        ''' <summary>
        ''' An array of cluster field names.
        ''' </summary>
        ''' <value></value>
        ''' <remarks></remarks>
        Friend WriteOnly Property ClusterFields() As Array
            Set(Value As Array)
                ' CType throws if the array is not a String array, and a Nothing value fails at
                ' GetUpperBound on the next line.
                Me.Flds = CType(Value, String())
                ' Count of names from the upper bound, e.g. three names with bounds 0..2 give
                ' NFlds = 3.
                Me.NFlds = Me.Flds.GetUpperBound(0) + 1
            End Set
        End Property

        ''' <summary>
        ''' Calculate k-means clusters and assign the cluster of each record.
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Calculate()

            If (Me.FCIIn Is Nothing) Then
                MsgLog.AddMessage("The input feature class has not been set.", SEMessageType.mtError)
                Me.ErrorCode = 2
                Exit Sub
            End If

            ' NFlds stays 0 when ClusterFields was never set.
            If (Me.NFlds = 0) Then
                MsgLog.AddMessage("The cluster fields have not been specified.", SEMessageType.mtError)
                Me.ErrorCode = 3
                Exit Sub
            End If

            ' The OID is required because results are written back by matching object IDs, not by
            ' row order.
            If (Not Me.FCIIn.FeatureClass.HasOID) Then
                MsgLog.AddMessage("The input feature class does not have a unique object ID field. An OID field is required for this tool.", SEMessageType.mtError)
                Me.ErrorCode = 4
                Exit Sub
            End If

            Dim i As Integer
            Dim e As Integer
            Dim cnt As Integer
            Dim oidfld As Integer
            Dim oid As Integer
            Dim oids() As Integer
            Dim iClusterFld As Integer
            Dim bEditing As Boolean = False
            Dim bLoadOnly As Boolean = False

            Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IRow = Nothing

            Dim vals(0)() As Double
            Dim iclus(0) As Integer
            Dim a(0) As Double
            Dim b(0, 0) As Double
            Dim str As String = ""
            Dim withinss() As Double = {0}
            Dim sz() As Integer = {0}

            Dim fStream As System.IO.FileStream
            Dim s As StreamWriter

            Try

                Me.StatusMessage = "Clustering..."
                Me.InformProgress(5)

                'find the OID field
                '
                oidfld = FCIIn.FeatureClass.FindField(FCIIn.FeatureClass.OIDFieldName)

                'get the feature interface feature cursor to loop through records
                '
                pCursor = CType(Me.FCIIn.GetFeatureCursor(Nothing), ESRI.ArcGIS.Geodatabase.ICursor)
                cnt = Me.FCIIn.FeatureCount
                ' Sized before the count checks; with cnt = 0 this yields an empty array and the
                ' check below exits.
                ReDim oids(cnt - 1)

                If (cnt = 0) Then
                    MsgLog.AddMessage("There are no records in the specified input source.", SEMessageType.mtError)
                    Me.ErrorCode = 4 : Exit Sub
                ElseIf (cnt = 1) Then
                    MsgLog.AddMessage("There is only a single record in the specified input source (no calculation possible).", SEMessageType.mtError)
                    Me.ErrorCode = 5 : Exit Sub
                End If

                ' Each centre needs a record, e.g. 8 records with the default 10 clusters stops
                ' with ErrorCode 6, the same code used for a missing cursor.
                If (cnt < Me.NClusters) Then
                    MsgLog.AddMessage("The number of clusters is greater than the number of records.", SEMessageType.mtError)
                    Me.ErrorCode = 6 : Exit Sub
                End If

                'read in cluster fields from the dataset
                '
                ReDim vals(Me.NFlds - 1)
                For e = 0 To (Me.NFlds - 1)
                    ' Jagged array: one row per field, each cnt long, so vals(e)(i) and oids(i)
                    ' describe the same record.
                    ReDim vals(e)(cnt - 1)
                Next

                Dim fldIndices(Me.NFlds - 1) As Integer
                If (pCursor Is Nothing) Then
                    MsgLog.AddMessage("Could not obtain the input data (no cursor).", SEMessageType.mtError)
                    Me.ErrorCode = 6 : Exit Sub
                End If

                'get field indices
                '
                For e = 0 To (Me.NFlds - 1)
                    ' FindField returns -1 for an unknown name, which stops the run with ErrorCode
                    ' 7.
                    fldIndices(e) = FCIIn.FeatureClass.FindField(Me.Flds(e))
                    If (fldIndices(e) = -1) Then
                        MsgLog.AddMessage("Could not find the specified field in the input source: " & Me.Flds(e), SEMessageType.mtError)
                        Me.ErrorCode = 7 : Exit Sub
                    End If
                Next

                'loop through records and read points
                '
                i = 0
                pFeature = pCursor.NextRow()
                While (Not pFeature Is Nothing)
                    For e = 0 To (Me.NFlds - 1)
                        ' CDbl throws on a null field value, which lands in the Catch block and
                        ' aborts the whole run.
                        vals(e)(i) = CDbl(pFeature.Value(fldIndices(e)))
                        ' The OID is rewritten once per field with the same value; index i must
                        ' stay below cnt or the arrays overflow.
                        oids(i) = CInt(pFeature.Value(oidfld))
                    Next
                    i += 1
                    pFeature = pCursor.NextRow()
                End While

                'release
                ReleaseCOMObject(pCursor)
                Me.InformProgress(10)

                'check for data symbols
                '
                For e = 0 To (Me.NFlds - 1)
                    ' Each field becomes the R vector x0, x1, and so on. A failure here exits
                    ' with ErrorCode 8.
                    If (Not G_RI.SetSymbol("x" & CStr(e), vals(e), "")) Then
                        MsgLog.AddMessage("The clustering data could not be passed to R.", SEMessageType.mtError)
                        Me.ErrorCode = 8 : Exit Sub
                    End If
                Next

                'create full clustering data string
                '
                str = "x0"
                ' Builds the column list, e.g. three fields give "x0, x1, x2".
                For e = 1 To (Me.NFlds - 1)
                    str &= ", x" & CStr(e)
                Next
                Me.InformProgress(15)

                ' cbind makes each field a column so each record is a row; R's kmeans starts from
                ' randomly chosen centres, so assignments can differ between runs.
                If (Not G_RI.EvaluateNoReturn("kmdata <- cbind(" & str & ");" & _
                                              "km <- kmeans(kmdata, " & Me.NClusters & ", iter.max=" & Me.MaxIters & ")")) Then
                    MsgLog.AddMessage("The k-means calculation could not be run in R.", SEMessageType.mtError)
                    Me.ErrorCode = 8
                    Exit Sub
                End If
                Me.InformProgress(50)

                'get cluster data 
                '
                iclus = G_RI.Evaluate_VectorInt32("km$cluster")
                ' The centres are a matrix with a column per field; with one field it is read
                ' as the plain vector a.
                G_RI.EvaluateNoReturn("tmp <- " & If(Me.NFlds = 1, "as.vector(km$centers)", "km$centers"))

                'get cluster centers
                ' (read as doubles: whole-number centres would otherwise come back as integers)
                If (Me.NFlds = 1) Then
                    ' A failed read returns with no ErrorCode, no summary file and no field
                    ' update.
                    If (Not G_RI.GetSymbol("tmp", a, True)) Then Exit Sub
                Else
                    If (Not G_RI.GetSymbol("tmp", b, True)) Then Exit Sub
                End If

                ' withinss and sz hold one entry per cluster, indexed 0 to NClusters-1 in the file
                ' loop below.
                withinss = G_RI.Evaluate_VectorDouble("km$withinss")
                sz = G_RI.Evaluate_VectorInt32("km$size")
                Me.InformProgress(55)

                'write cluster data file
                '
                If (sOutFile <> "") Then
                    ' FileMode.Create overwrites any existing file at this path.
                    fStream = New System.IO.FileStream(sOutFile, IO.FileMode.Create)
                    s = New System.IO.StreamWriter(fStream)

                    'write header
                    str = "CLUSTER,SIZE,WITHINSS"
                    ' Appends CENTER1..CENTERn after the fixed header, e.g. two fields add CENTER1
                    ' and CENTER2; the fixed part uses literal commas while later columns use
                    ' G_DELIMITER.
                    For e = 1 To Me.NFlds
                        str &= G_DELIMITER & "CENTER" & CStr(e)
                    Next
                    s.WriteLine(str)

                    'write each cluster's info
                    '
                    For i = 0 To (Me.NClusters - 1)
                        ' Cluster numbers are written 1-based, matching the values R returns in
                        ' km$cluster.
                        str = CStr(i + 1) & G_DELIMITER & CStr(sz(i)) & G_DELIMITER & CStr(withinss(i))

                        If (Me.NFlds = 1) Then
                            str &= G_DELIMITER & CStr(a(i))
                        Else
                            For e = 0 To (Me.NFlds - 1)
                                ' b(i, e) is row i (cluster) and column e (field) of the centres
                                ' matrix.
                                str &= G_DELIMITER & CStr(b(i, e))
                            Next
                        End If

                        s.WriteLine(str)

                    Next

                    'clean up file stream
                    '
                    s.Close()
                    s = Nothing
                    fStream.Close()
                    fStream = Nothing

                End If
                Me.InformProgress(60)

                'if the cluster field already exists, use it, otherwise create it
                '
                iClusterFld = Me.FCIIn.FeatureClass.FindField(Me.sCFld)
                If (iClusterFld = -1) Then
                    ' A small integer field holds both the cluster numbers and the -999 marker.
                    iClusterFld = AddNewField(Me.sCFld, Me.FCIIn, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger, 0, 0)
                    If (iClusterFld = -1) Then
                        MsgLog.AddMessage("The new output field could not be created.", SEMessageType.mtError)
                        Exit Sub
                    End If
                End If

                'get cursor for update
                '
                pCursor = CType(Me.FCIIn.GetUpdateCursor(Nothing), ESRI.ArcGIS.Geodatabase.ICursor)
                ' Each flag is set right after its mode starts so the Finally block stops only the
                ' modes actually entered.
                FCIIn.StartEditing()
                bEditing = True
                FCIIn.StartLoadOnlyMode()
                bLoadOnly = True

                ' Cancellation is checked before the first row and after each update; rows not yet
                ' reached keep their previous value.
                If (Not G_CANCEL_ALL_PROCESSING) Then
                    pFeature = pCursor.NextRow()
                    While (Not pFeature Is Nothing)
                        oid = CInt(pFeature.Value(oidfld))

                        'assign cluster value to the correct record
                        '
                        For i = 0 To (cnt - 1)
                            If (oids(i) = oid) Then
                                pFeature.Value(iClusterFld) = iclus(i)
                                Exit For
                            End If
                        Next

                        'assign no-WA value
                        '
                        If (i = cnt) Then
                            ' i equals cnt only when the loop ran out without Exit For, meaning
                            ' this row's OID was not seen during the read pass.
                            pFeature.Value(iClusterFld) = -999
                        End If

                        'update and get next record
                        '
                        pCursor.UpdateRow(pFeature)
                        pFeature = pCursor.NextRow()
                        If (G_CANCEL_ALL_PROCESSING) Then Exit While
                    End While
                End If
                ' Flags are cleared before stopping so the Finally block does not stop the same
                ' mode a second time.
                bLoadOnly = False
                FCIIn.StopLoadOnlyMode()
                bEditing = False
                FCIIn.StopEditing()

            Catch ex As Exception
                ' G_ERROR marks the failure globally; in debug mode the error is shown and
                ' swallowed, otherwise it is rethrown after Finally runs.
                G_ERROR = True
                If (G_DEBUG) Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' pCursor holds the update cursor if that stage was reached, otherwise the earlier
                ' read cursor.
                ReleaseCOMObject(pCursor)
                If (bLoadOnly) Then FCIIn.StopLoadOnlyMode()
                If (bEditing) Then FCIIn.StopEditing()
                Me.StatusMessage = ""
                ' Progress and status are reset on every exit path, including the early returns
                ' inside the Try block.
                Me.InformProgress(0)
            End Try

        End Sub

    End Class

End Namespace
