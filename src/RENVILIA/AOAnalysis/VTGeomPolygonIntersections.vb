' Finds the overlap between each pair of polygons in a source feature class and writes every
' overlap with positive area to an output feature class. Calculate first checks that the source
' class, the output class and the UID field are all present. It then loads every source shape and
' its UID into parallel arrays, so the pairwise comparison runs in memory rather than through
' repeated cursors. Each unordered pair is tested once, first by envelope and then by a 2D
' intersection, and each result is tagged with both UIDs. The insert cursor and edit session are
' opened only after loading, and Finally closes them on any exit after that.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

''' <summary>
''' Progress, status text, the message log and ErrorCode come from the BTProgressMonitor base;
''' callers set the three write-only properties before calling Calculate.
''' </summary>
Friend Class VTGeomPolygonIntersections
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    ''' <summary>
    ''' Set through FieldUID; Calculate looks it up in the source class with FindField and stops
    ''' with an error if it is not found.
    ''' </summary>
    Private sUID As String = ""
    Private pSR As ESRI.ArcGIS.Geometry.ISpatialReference

    ''' <summary>
    ''' A Nothing value is ignored, so it cannot clear an output class that was already set;
    ''' SourceFeatureClassInterface behaves the same way.
    ''' </summary>
    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Not Value Is Nothing Then
                FCIOut = Value
            End If
        End Set
    End Property

    Friend WriteOnly Property SourceFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Not Value Is Nothing Then
                FCI = Value
            End If
        End Set
    End Property

    Friend WriteOnly Property FieldUID() As String
        Set(ByVal Value As String)
            sUID = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the number of source features read, not the number of overlaps written, and returns
    ''' 0 when validation fails, the UID field is missing or the user cancels.
    ''' </summary>
    Friend Function Calculate() As Integer
        Dim Count As Integer = 0
        Dim FCindex As Integer
        Dim FM As New UTFieldManager(MsgLog)
        Dim o As Integer
        Dim i As Integer
        Dim j As Integer
        Dim iRef As Integer
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        Dim pFB As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        Dim pInsertFC As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pIGeometry As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPolygon4() As ESRI.ArcGIS.Geometry.IPolygon4
        Dim pSpatFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = Nothing
        Dim bEditing As Boolean = False
        Try
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                Me.ErrorCode = 1
                Me.MsgLog.AddMessage("The input source feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            ElseIf FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                Me.ErrorCode = 1
                Me.MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            Else
                Me.StatusMessage = "Processing..."

                FCindex = FCI.FeatureClass.FindField(sUID)
                If FCindex = -1 Then
                    MsgLog.AddMessage("Could not find UID field.", SEMessageType.mtError)
                    Return 0
                End If

                FM.FeatureClassInterface = FCIOut
                ' REFUID and CLIPUID in the output take the type of the source UID field; a string
                ' UID keeps its source length, and any other type is passed a length of 30.
                If FCI.FeatureClass.Fields.Field(FCindex).Type = esriFieldType.esriFieldTypeString Then
                    iRef = FM.GetFieldIndex("REFUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", FCI.FeatureClass.Fields.Field(FCindex).Length)
                Else
                    iRef = FM.GetFieldIndex("REFUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", 30)
                End If
                If FCI.FeatureClass.Fields.Field(FCindex).Type = esriFieldType.esriFieldTypeString Then
                    j = FM.GetFieldIndex("CLIPUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", FCI.FeatureClass.Fields.Field(FCindex).Length)
                Else
                    j = FM.GetFieldIndex("CLIPUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", 30)
                End If
                If FCI.FeatureClass.Fields.Field(FCindex).Type = esriFieldType.esriFieldTypeString Then
                    iRef = FM.GetFieldIndex("REFUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", FCI.FeatureClass.Fields.Field(FCindex).Length)
                Else
                    iRef = FM.GetFieldIndex("REFUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", 30)
                End If
                If FCI.FeatureClass.Fields.Field(FCindex).Type = esriFieldType.esriFieldTypeString Then
                    j = FM.GetFieldIndex("CLIPUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", FCI.FeatureClass.Fields.Field(FCindex).Length)
                Else
                    j = FM.GetFieldIndex("CLIPUID", FCI.FeatureClass.Fields.Field(FCindex).Type, "", 30)
                End If

                ' Checked after the field-index calls, so a failure flagged through G_ERROR stops
                ' the run before any data is read or edited.
                If G_ERROR = True Then
                    Return 0
                End If

                ' Both arrays are sized from the feature count and filled in cursor order, so
                ' index o holds the shape and UID of the same feature; with zero features both
                ' arrays are empty and the pair loop never runs.
                Count = FCI.FeatureCount
                pFC = FCI.GetFeatureCursor(Nothing)
                pFeature = pFC.NextFeature
                ReDim pPolygon4(Count - 1)
                Dim sUIDArray(Count - 1) As String
                o = 0
                Do While Not pFeature Is Nothing

                    ' ShapeCopy keeps the stored feature untouched, and SimplifyPreserveFromTo
                    ' makes the copy topologically correct for Intersect while keeping its from
                    ' and to points.
                    pPolygon4(o) = CType(pFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon4)
                    pPolygon4(o).SimplifyPreserveFromTo()
                    ' A null UID is stored as Nothing; any other value is converted with CStr, so
                    ' numeric UIDs are carried as text.
                    sUIDArray(o) = If(IsDBNull(pFeature.Value(FCindex)), Nothing, CStr(pFeature.Value(FCindex)))
                    o += 1
                    pFeature = pFC.NextFeature
                Loop
                ReleaseCOMObject(pFC)
                ' The cursor is buffered, so rows reach the store only on Flush; the final Flush,
                ' or the one in Finally, writes the last batch.
                pInsertFC = FCIOut.FeatureClass.Insert(True)
                pFB = FCIOut.FeatureClass.CreateFeatureBuffer
                FCIOut.StartEditing()
                Me.FCIOut.StartLoadOnlyMode()
                ' Tells Finally that the edit session and load-only mode are open and must be
                ' closed.
                bEditing = True
                Me.StatusMessage = "Intersecting geometries..."
                Dim cnt As Integer = 0
                ' Because i always starts above o, each unordered pair is tested once: with Count
                ' = 4 the pairs are (0,1), (0,2), (0,3), (1,2), (1,3) and (2,3), which is 6 =
                ' 4*3/2. REFUID therefore always holds the lower-index UID.
                For o = 0 To Count - 2
                    ' With Count = 4 and o = 2 this reports Int(200/4) = 50; the last outer pass
                    ' reports 75, never 100.
                    Me.InformProgress(Int((o * 100) / Count))
                    Dim ITO As ESRI.ArcGIS.Geometry.ITopologicalOperator
                    ITO = pPolygon4(o)
                    For i = o + 1 To Count - 1
                        ' This cheap envelope test skips the costly Intersect when the boxes
                        ' cannot overlap; the strict comparisons also skip envelopes that only
                        ' touch along an edge.
                        If ((pPolygon4(o).Envelope.XMin < pPolygon4(i).Envelope.XMax) AndAlso _
                            (pPolygon4(o).Envelope.XMax > pPolygon4(i).Envelope.XMin)) AndAlso _
                            ((pPolygon4(o).Envelope.YMin < pPolygon4(i).Envelope.YMax) AndAlso _
                            (pPolygon4(o).Envelope.YMax > pPolygon4(i).Envelope.YMin)) Then
                            ' Asking for a 2-dimension result keeps only shared area, so an edge
                            ' or point contact comes back empty or with zero area and is dropped
                            ' below.
                            pIGeometry = ITO.Intersect(pPolygon4(i), esriGeometryDimension.esriGeometry2Dimension)
                            If Not pIGeometry Is Nothing AndAlso Not pIGeometry.IsEmpty Then
                                pArea = pIGeometry
                                If pArea.Area > 0 Then

                                    ' One buffer is reused for every insert; the shape and both
                                    ' UID values are overwritten each time before InsertFeature.
                                    pFB.Shape = pIGeometry
                                    pFB.Value(iRef) = sUIDArray(o)
                                    pFB.Value(j) = sUIDArray(i)
                                    pInsertFC.InsertFeature(pFB)
                                    cnt += 1
                                    ' Flushing every 500 inserts bounds the number of buffered
                                    ' rows, and resetting cnt starts the next batch of 500.
                                    If cnt = 500 Then pInsertFC.Flush() : cnt = 0
                                End If
                            End If
                        End If

                        ' DoEvents lets the UI run, including whatever sets
                        ' G_CANCEL_ALL_PROCESSING, which is checked after every pair; returning
                        ' here still runs Finally, which flushes and stops editing.
                        System.Windows.Forms.Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING Then
                            Return 0
                        End If
                    Next
                Next

                ' Flush happens before load-only mode and editing end, so the buffered rows are
                ' written inside the session; clearing bEditing stops Finally from closing the
                ' session again.
                pInsertFC.Flush()
                Me.FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()
                bEditing = False
            End If
        Catch ex As System.Exception
            ' With G_DEBUG on, the error is shown and swallowed and Count is returned; otherwise
            ' it is rethrown after Finally runs.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If bEditing Then
                Try
                    ' The nested Try makes StopLoadOnlyMode and StopEditing run even if this Flush
                    ' throws.
                    pInsertFC.Flush()
                Finally
                    Me.FCIOut.StopLoadOnlyMode()
                    FCIOut.StopEditing()
                End Try
            End If

            ReleaseCOMObject(pFB)
            ReleaseCOMObject(pInsertFC)
            ReleaseCOMObject(pFC)
            Me.StatusMessage = ""
            Me.InformProgress(0)
        End Try
        Return Count

    End Function
End Class
End Namespace
