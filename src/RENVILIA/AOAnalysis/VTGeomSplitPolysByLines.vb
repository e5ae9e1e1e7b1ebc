' Splits polygons along the lines of a second feature class. Calculate works in two passes: it
' first walks every line and records the OIDs of the polygons that line intersects, then splits
' only those polygons. For each recorded polygon, all lines that intersect it are merged into one
' polyline, and a simplified copy of the polygon is cut with that polyline; only parts with
' positive area are kept. With ModifySourceInputFCI the parts replace the original polygon inside
' the source class. Otherwise every polygon, split or not, is written to the output class with
' attributes mapped by CopyFCFieldsToNewFC. Both passes report progress and poll for cancellation.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Math

Namespace RENVILIA.AOAnalysis

Friend Class VTGeomSplitPolysByLines
    Inherits BTProgressMonitor

    Private FCIP As UTFeatureClassInterface
    Private FCIL As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    ''' <summary>
    ''' Chooses between editing the polygon class in place and writing to a separate output class;
    ''' it is False unless set.
    ''' </summary>
    Private bModifySource As Boolean = False
    Private pSR As ESRI.ArcGIS.Geometry.ISpatialReference

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal NewFCI As UTFeatureClassInterface)
            If Not NewFCI Is Nothing Then
                ' Setting an output class clears bModifySource, so ModifySourceInputFCI must be
                ' set after this property to edit in place; in the reverse order the flag ends up
                ' False.
                FCIOut = NewFCI
                bModifySource = False
            End If
        End Set
    End Property

    Friend WriteOnly Property PolygonFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal FCI As UTFeatureClassInterface)
            If Not FCI Is Nothing Then
                FCIP = FCI
            End If
        End Set
    End Property

    Friend WriteOnly Property LineFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal FCI As UTFeatureClassInterface)
            If Not FCI Is Nothing Then
                FCIL = FCI
            End If
        End Set
    End Property

    Friend WriteOnly Property ModifySourceInputFCI() As Boolean
        Set(ByVal NewValue As Boolean)
            bModifySource = NewValue
        End Set
    End Property

    ''' <summary>
    ''' The returned count depends on the mode: in-place mode returns the number of line features,
    ''' because Count is not reassigned after the first pass, while output mode returns the number
    ''' of polygon features; validation failures return 0.
    ''' </summary>
    Friend Function Calculate() As Integer
        Dim Count As Integer = 0
        Dim FM As New UTFieldManager(MsgLog)
        Dim Nparts As Integer
        Dim ifld As Integer
        Dim i As Integer
        Dim j As Integer
        Dim pArea As ESRI.ArcGIS.Geometry.IArea
        Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFB As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        Dim pInsertFC As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFeatlineCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pFeaturepolyCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        pFeatlineCursor = Nothing
        Dim pFeatLine As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFeatPoly As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pGeomColl As ESRI.ArcGIS.Geometry.IGeometryCollection
        Dim ptkPolyline As ESRI.ArcGIS.Geometry.IPolyline
        Dim pOtherPolyline As ESRI.ArcGIS.Geometry.IPolyline
        Dim pPolygon As ESRI.ArcGIS.Geometry.IPolygon = Nothing
        pGeomColl = Nothing
        Dim pOutPolygon As ESRI.ArcGIS.Geometry.IPolygon
        Dim pSpatFilter As ESRI.ArcGIS.Geodatabase.ISpatialFilter = Nothing
        Try
            If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
                Me.ErrorCode = 1
                Me.MsgLog.AddMessage("The input polygon feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            ElseIf FCIL Is Nothing OrElse FCIL.FeatureClass Is Nothing Then
                Me.ErrorCode = 1
                Me.MsgLog.AddMessage("The input line feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            ElseIf bModifySource = False AndAlso _
            (FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing) Then
                Me.ErrorCode = 1
                Me.MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            Else
                Me.StatusMessage = "Processing..."
                Dim bCopyInputFields As Boolean = False
                Dim aFieldIndexes(,) As Integer = Nothing
                Dim uplim As Integer
                If bModifySource = False Then
                    bCopyInputFields = False
                    ' Row k of the returned array pairs a source field index (k,0) with an output
                    ' field index (k,1), and every output write below uses it; Nothing means no
                    ' attributes are copied and only shapes are written.
                    aFieldIndexes = ModVectorTools.CopyFCFieldsToNewFC(Me.FCIP, Me.FCIOut)
                    If Not aFieldIndexes Is Nothing Then
                        bCopyInputFields = True
                        uplim = aFieldIndexes.GetUpperBound(0)
                        MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the clipped features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
                    End If
                End If
                Dim aUIDs As New UTUIDTracker
                ' Index of the OID field, used to record polygons in the first pass and to find
                ' them again in the second.
                Dim OToffset As Integer = Me.FCIP.FeatureClass.FindField(Me.FCIP.FeatureClass.OIDFieldName)

                i = 1
                Me.StatusMessage = "Splitting (step 1 of 2)..."
                Count = FCIL.FeatureCount
                pFeatlineCursor = FCIL.GetFeatureCursor(Nothing)
                pFeatLine = pFeatlineCursor.NextFeature
                ' First pass: a polygon crossed by several lines is passed to Add once for each of
                ' those lines.
                Do While Not pFeatLine Is Nothing
                    ' i starts at 1, so with 4 lines the reported progress is 25, 50, 75 and 100.
                    Me.InformProgress(Int((i * 100) / Count))
                    pSpatFilter = New SpatialFilter
                    pSpatFilter.Geometry = pFeatLine.ShapeCopy
                    ' Intersects returns every polygon that the line crosses or touches, and only
                    ' these become candidates for cutting.
                    pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pFeaturepolyCursor = Me.FCIP.FeatureClass.Search(pSpatFilter, False)
                    pFeatPoly = pFeaturepolyCursor.NextFeature
                    Do While Not pFeatPoly Is Nothing

                        aUIDs.Add(pFeatPoly.Value(OToffset))

                        ReleaseCOMObject(pFeatPoly)
                        pFeatPoly = pFeaturepolyCursor.NextFeature
                    Loop
                    ReleaseCOMObject(pFeaturepolyCursor)

                    ReleaseCOMObject(pFeatLine)
                    pFeatLine = pFeatlineCursor.NextFeature
                    i += 1
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling exits only this loop; processing goes on to step 2 with the OIDs
                    ' gathered so far.
                    If G_CANCEL_ALL_PROCESSING Then
                        Exit Do
                    End If
                Loop
                ReleaseCOMObject(pFeatlineCursor)
                ' In-place branch: it returns from inside this block and never opens the output
                ' insert cursor.
                If bModifySource = True Then
                    Dim myQF As ESRI.ArcGIS.Geodatabase.IQueryFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter()
                    For j = 0 To aUIDs.Count - 1
                        StatusMessage = "Splitting (step 2 of 2)..."
                        Me.InformProgress(Int((j * 100) / aUIDs.Count))
                        ' Selects one polygon by OID: for OID 42 the clause is the OID field's
                        ' name followed by "=42".
                        myQF.WhereClause = Me.FCIP.FeatureClass.Fields.Field(OToffset).Name + "=" + CStr(aUIDs.GetValue(j))
                        pFeaturepolyCursor = Me.FCIP.FeatureClass.Update(myQF, False)
                        pFeatPoly = pFeaturepolyCursor.NextFeature
                        Me.FCIP.StartEditing()
                        If Not pFeatPoly Is Nothing Then
                            pSpatFilter = New SpatialFilter
                            pSpatFilter.Geometry = pFeatPoly.ShapeCopy
                            pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            ' Lines are searched again by the polygon's shape, so every line
                            ' crossing the polygon adds to the cut, not only the line that found
                            ' it in pass 1.
                            pFeatlineCursor = Me.FCIL.GetFeatureCursor(pSpatFilter)
                            pFeatLine = pFeatlineCursor.NextFeature
                            If Not pFeatLine Is Nothing Then
                                Dim ITO As ESRI.ArcGIS.Geometry.ITopologicalOperator
                                ptkPolyline = pFeatLine.ShapeCopy
                                ' Each further line is unioned into the accumulated polyline, so
                                ' Cut2 gets a single cutter; with lines A, B and C the result is
                                ' C∪(B∪A).
                                pFeatLine = pFeatlineCursor.NextFeature
                                Do While Not pFeatLine Is Nothing
                                    pOtherPolyline = pFeatLine.ShapeCopy
                                    ITO = pOtherPolyline
                                    ptkPolyline = ITO.Union(ptkPolyline)
                                    ReleaseCOMObject(pFeatLine)
                                    pFeatLine = pFeatlineCursor.NextFeature
                                Loop

                                pPolygon = pFeatPoly.ShapeCopy
                                ' The cut works on a simplified copy, and the stored polygon stays
                                ' unchanged until it is deleted.
                                pPolygon.SimplifyPreserveFromTo()

                                'cut polygon
                                Dim pPolyTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator4
                                pPolyTopoOp = pPolygon
                                Try
                                    ' When Cut2 throws, pGeomColl becomes Nothing, and in this
                                    ' branch the original polygon is kept as it is and is not
                                    ' deleted.
                                    pGeomColl = pPolyTopoOp.Cut2(ptkPolyline)
                                Catch ex As System.Exception
                                    pGeomColl = Nothing
                                End Try

                                If Not pGeomColl Is Nothing Then

                                    ' Each part with positive area becomes a new feature in the
                                    ' same class; a polygon crossed fully by one line, for
                                    ' example, yields two parts and two new features.
                                    For Nparts = 0 To pGeomColl.GeometryCount - 1
                                        pOutPolygon = pGeomColl.Geometry(Nparts)
                                        pArea = pOutPolygon
                                        If pArea.Area > 0 Then

                                            pFeature = Me.FCIP.FeatureClass.CreateFeature
                                            pFeature.Shape = pOutPolygon
                                            ' Attributes are copied by position, since the source
                                            ' and new feature share one class; geometry, OID, GUID
                                            ' and GlobalID fields are skipped.
                                            For ifld = 0 To pFeatPoly.Fields.FieldCount - 1
                                                If pFeatPoly.Fields.Field(ifld).Type <> esriFieldType.esriFieldTypeGeometry AndAlso _
                                                pFeatPoly.Fields.Field(ifld).Type <> esriFieldType.esriFieldTypeOID AndAlso _
                                                pFeatPoly.Fields.Field(ifld).Type <> esriFieldType.esriFieldTypeGUID And _
                                                pFeatPoly.Fields.Field(ifld).Type <> esriFieldType.esriFieldTypeGlobalID Then
                                                    pFeature.Value(ifld) = pFeatPoly.Value(ifld)
                                                End If
                                            Next
                                            pFeature.Store()
                                            ReleaseCOMObject(pFeature)
                                        End If
                                        pArea = Nothing
                                    Next

                                    ' The original is deleted only after all its parts are stored,
                                    ' and only when Cut2 returned a collection.
                                    pFeatPoly.Delete()
                                End If
                            End If
                            ReleaseCOMObject(pFeatLine)
                            ReleaseCOMObject(pFeatlineCursor)
                        End If
                        ReleaseCOMObject(pFeatPoly)
                        ReleaseCOMObject(pFeaturepolyCursor)
                    Next
                    Me.FCIP.StopEditing()
                    Return Count
                End If

                ' Output mode uses a buffered insert cursor and one reused feature buffer; the
                ' Flush after the loop writes the remaining rows.
                pInsertFC = FCIOut.FeatureClass.Insert(True)
                pFB = FCIOut.FeatureClass.CreateFeatureBuffer
                FCIOut.StartEditing()
                Me.FCIOut.StartLoadOnlyMode()


                Me.StatusMessage = "Splitting (step 2 of 2)..."
                Me.InformProgress(0)
                i = 1
                ' Count is reset to the polygon count, which drives progress here and becomes the
                ' return value.
                Count = FCIP.FeatureCount
                pFeaturepolyCursor = Me.FCIP.GetFeatureCursor(Nothing)
                pFeatPoly = pFeaturepolyCursor.NextFeature
                Do While Not pFeatPoly Is Nothing
                    Me.InformProgress(Int((i * 100) / Count))
                    ' Only polygons recorded in pass 1 are cut; all others are copied to the
                    ' output unchanged in the Else branch.
                    If aUIDs.IsUIDListed(pFeatPoly.Value(OToffset)) Then

                        pSpatFilter = New SpatialFilter
                        pSpatFilter.Geometry = pFeatPoly.ShapeCopy
                        pSpatFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                        pFeatlineCursor = Me.FCIL.GetFeatureCursor(pSpatFilter)

                        pFeatLine = pFeatlineCursor.NextFeature
                        ' If the second search finds no line, nothing is written for this polygon.
                        If Not pFeatLine Is Nothing Then
                            Dim ITO As ESRI.ArcGIS.Geometry.ITopologicalOperator
                            ptkPolyline = pFeatLine.ShapeCopy
                            pFeatLine = pFeatlineCursor.NextFeature
                            Do While Not pFeatLine Is Nothing
                                pOtherPolyline = pFeatLine.ShapeCopy
                                ITO = pOtherPolyline
                                ptkPolyline = ITO.Union(ptkPolyline)
                                ReleaseCOMObject(pFeatLine)
                                pFeatLine = pFeatlineCursor.NextFeature
                            Loop

                            pPolygon = pFeatPoly.ShapeCopy
                            pPolygon.SimplifyPreserveFromTo()

                            'cut polygon
                            Dim pPolyTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator4
                            pPolyTopoOp = pPolygon
                            Try
                                pGeomColl = pPolyTopoOp.Cut2(ptkPolyline)
                            Catch ex As System.Exception
                                ' If the cut fails, the whole original polygon is inserted with
                                ' its mapped attributes, and the Nothing collection skips the
                                ' parts loop below.
                                pGeomColl = Nothing
                                pFB.Shape = pFeatPoly.ShapeCopy
                                If bCopyInputFields Then
                                    For ifld = 0 To uplim
                                        pFB.Value(aFieldIndexes(ifld, 1)) = pFeatPoly.Value(aFieldIndexes(ifld, 0))
                                    Next
                                End If
                                pInsertFC.InsertFeature(pFB)
                            End Try
                            If Not pGeomColl Is Nothing Then

                                For Nparts = 0 To pGeomColl.GeometryCount - 1
                                    pOutPolygon = pGeomColl.Geometry(Nparts)
                                    pArea = pOutPolygon
                                    ' Parts with zero area are dropped; every kept part receives
                                    ' the same attribute values from the original, which is why
                                    ' the warning about copied fields is logged.
                                    If pArea.Area > 0 Then
                                        pFB.Shape = pOutPolygon
                                        If bCopyInputFields Then
                                            For ifld = 0 To uplim
                                                pFB.Value(aFieldIndexes(ifld, 1)) = pFeatPoly.Value(aFieldIndexes(ifld, 0))
                                            Next
                                        End If
                                        pInsertFC.InsertFeature(pFB)
                                    End If
                                    pArea = Nothing
                                Next
                            End If
                        End If
                        ReleaseCOMObject(pFeatlineCursor)
                    Else
                        pFB.Shape = pFeatPoly.ShapeCopy
                        If bCopyInputFields Then
                            For ifld = 0 To uplim
                                pFB.Value(aFieldIndexes(ifld, 1)) = pFeatPoly.Value(aFieldIndexes(ifld, 0))
                            Next
                        End If
                        pInsertFC.InsertFeature(pFB)
                    End If
                    ReleaseCOMObject(pFeatPoly)
                    pFeatPoly = pFeaturepolyCursor.NextFeature
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling stops the loop, but the Flush and StopEditing after it still run,
                    ' so rows inserted so far are kept.
                    If G_CANCEL_ALL_PROCESSING Then
                        Exit Do
                    End If
                    i += 1
                Loop
                ' The Flush comes before load-only mode and editing end, so buffered rows are
                ' written inside the session.
                pInsertFC.Flush()
                Me.FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()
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

            ' Runs on every exit, including the in-place Return, and releases the buffer and all
            ' cursors.
            ReleaseCOMObject(pFB)
            ReleaseCOMObject(pInsertFC)
            ReleaseCOMObject(pFeatlineCursor)
            ReleaseCOMObject(pFeaturepolyCursor)
            Me.StatusMessage = ""
            Me.InformProgress(0)
        End Try
        Return Count
    End Function
End Class
End Namespace
