' Copies polygon or polyline features to an output feature class while thinning each part's
' vertices against a distance tolerance. Calculate first checks that both sources share a shape
' type and spatial reference factory code, and optionally copies the attribute fields. It then
' reads every input feature, rebuilds each ring or path from the vertices that
' SimplifyLineDouglasPeucker leaves marked as kept, and inserts the result inside one edit
' session. The vertex totals before and after simplification are summed in fields and exposed
' through two read-only properties once Calculate has run.
Namespace RENVILIA.AOAnalysis

Friend Class VTSimplify
    Inherits BTProgressMonitor
    Dim FCI As UTFeatureClassInterface
    Dim FCIOut As UTFeatureClassInterface
    Dim bCopyFlds As Boolean = False
    Dim dTol As Double
    ''' <summary>
    ''' Running totals over every part processed; Calculate adds to them and never resets them.
    ''' </summary>
    Dim VertexCount, NewVertexCount As Integer
    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing = False Then
                FCI = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing = False Then
                FCIOut = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property Tolerance() As Double
        Set(ByVal Value As Double)
            dTol = Value
        End Set
    End Property
    Friend WriteOnly Property CopyFields() As Boolean
        Set(ByVal Value As Boolean)
            bCopyFlds = Value
        End Set
    End Property
    Friend ReadOnly Property VertexCountOriginal() As Integer
        Get
            Return VertexCount
        End Get
    End Property
    Friend ReadOnly Property VertexCountSimplified() As Integer
        Get
            Return NewVertexCount
        End Get
    End Property
    ''' <summary>
    ''' Returns the number of input features visited, including those with empty shapes, or 0 when
    ''' validation fails. Input of a shape type other than polygon or polyline passes validation but
    ''' writes nothing and returns 0.
    ''' </summary>
    Friend Function Calculate() As Integer
        Dim iPart, iNode, iFld, FldCnt As Integer
        Dim iCount As Integer
        Dim FCurs As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim FBuff As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
        Dim InCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        FCurs = Nothing
        Dim bEditing As Boolean = False
        Dim bLoadOnly As Boolean = False
        Try
            If FCI Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature source has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            ' The shape types must match because rebuilt geometries are stored straight into the
            ' output shape field.
            If FCIOut.FeatureClass.ShapeType <> FCI.FeatureClass.ShapeType Then
                MsgLog.AddMessage("The input and output feature data sources are not of the same type.", SEMessageType.mtError)
                Return 0
            End If
            ' Only the factory codes are compared, so two spatial references with the same code
            ' count as identical here.
            If FCI.SpatialReference.FactoryCode <> FCIOut.SpatialReference.FactoryCode Then
                MsgLog.AddMessage("The projections of the input and output data sources must be identical for this tool.", SEMessageType.mtError)
                Return 0
            End If
            If dTol <= 0 Then
                MsgLog.AddMessage("The tolerance must be larger than zero.", SEMessageType.mtError)
                Return 0
            End If

            Dim FldLst(,) As Integer = Nothing
            Dim f As ESRI.ArcGIS.Geodatabase.IFields
            ' bCopyFlds is cleared first and set again only if CopyFCFieldsToNewFC returns a
            ' mapping, so a failed copy turns field transfer off instead of stopping the run.
            If bCopyFlds = True Then
                f = FCI.FeatureClass.Fields()
                bCopyFlds = False
                FldLst = CopyFCFieldsToNewFC(FCI, FCIOut)
                If FldLst Is Nothing = False Then
                    bCopyFlds = True
                    ' FldLst holds one row per copied field, with the input index in column 0 and
                    ' the output index in column 1; FldCnt is the last row index, so the copy
                    ' loops include it.
                    FldCnt = FldLst.GetUpperBound(0)
                    MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the adjusted features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
                End If
            End If

            StatusMessage = "Simplifying..."
            FCurs = FCI.GetFeatureCursor(Nothing)
            Dim FeatOrg As ESRI.ArcGIS.Geodatabase.IFeature
            FeatOrg = FCurs.NextFeature()
            Dim NumFeats As Integer = FCI.FeatureCount

            ' One buffered insert cursor and one feature buffer serve every output feature.
            InCursor = FCIOut.FeatureClass.Insert(True)
            FBuff = FCIOut.FeatureClass.CreateFeatureBuffer

            ' The flags let Finally stop load-only mode and the edit session only if they were
            ' started.
            FCIOut.StartEditing()
            bEditing = True
            FCIOut.StartLoadOnlyMode()
            bLoadOnly = True
            Dim iFlushCount As Integer = 0
            iCount = 1

            If FCI.FeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                Dim OutPoly As ESRI.ArcGIS.Geometry.IPolygon4
                Dim OutPg As ESRI.ArcGIS.Geometry.IGeometryCollection
                Dim Ply As ESRI.ArcGIS.Geometry.IPolygon4
                Dim PlyGm As ESRI.ArcGIS.Geometry.IGeometryCollection
                Dim Pth As ESRI.ArcGIS.Geometry.IRing
                Dim aryPts As ESRI.ArcGIS.Geometry.IPointCollection
                Dim tPt As ESRI.ArcGIS.Geometry.IPoint
                Dim GeomColl As ESRI.ArcGIS.Geometry.IPointCollection
                Do Until FeatOrg Is Nothing
                    ' Progress is based on features read so far, including skipped ones.
                    InformProgress(CInt(Int((iCount * 100) / NumFeats)))
                    If FeatOrg.Shape Is Nothing = False AndAlso FeatOrg.Shape.IsEmpty = False Then
                        Ply = FeatOrg.Shape
                        PlyGm = Ply
                        OutPoly = New ESRI.ArcGIS.Geometry.Polygon
                        OutPg = OutPoly

                        ' Each ring of the polygon is simplified on its own.
                        For iPart = 0 To PlyGm.GeometryCount - 1
                            Pth = New ESRI.ArcGIS.Geometry.Ring
                            aryPts = Pth
                            GeomColl = PlyGm.Geometry(iPart)
                            ' The original vertex count of the part is added before
                            ' simplification.
                            VertexCount = VertexCount + GeomColl.PointCount
                            Dim Nodes(,) As Double
                            ReDim Nodes(GeomColl.PointCount - 1, 1)
                            For iNode = 0 To GeomColl.PointCount - 1
                                tPt = GeomColl.Point(iNode)
                                Nodes(iNode, 0) = tPt.X
                                Nodes(iNode, 1) = tPt.Y
                            Next iNode
                            ' The first and last vertices are always kept; the simplifier fills in
                            ' which vertices between them survive.
                            Dim bKeeper(Nodes.GetUpperBound(0)) As Boolean
                            bKeeper(0) = True
                            bKeeper(bKeeper.GetUpperBound(0)) = True
                            SimplifyLineDouglasPeucker(Nodes, bKeeper, dTol, 0, bKeeper.GetUpperBound(0))
                            For iNode = 0 To GeomColl.PointCount - 1
                                If bKeeper(iNode) = True Then
                                    tPt = New ESRI.ArcGIS.Geometry.Point
                                    tPt.PutCoords(Nodes(iNode, 0), Nodes(iNode, 1))
                                    aryPts.AddPoint(tPt)
                                End If
                            Next iNode
                            ' Kept vertices are counted before the ring-size check, so the points
                            ' of a dropped ring still add to the simplified total.
                            NewVertexCount = NewVertexCount + aryPts.PointCount
                            ' A ring reduced to two or fewer points is dropped instead of added.
                            If aryPts.PointCount > 2 Then
                                Pth = aryPts
                                OutPg.AddGeometry(Pth)
                            End If
                            Application.DoEvents()
                        Next iPart
                        OutPoly = OutPg
                        ' SimplifyPreserveFromTo is applied to the rebuilt polygon so that its
                        ' rings form valid polygon topology before it is stored.
                        OutPoly.SimplifyPreserveFromTo()
                        FBuff.Shape = OutPoly
                        ' Attribute values are copied unchanged from the source feature;
                        ' simplification does not recompute them.
                        If bCopyFlds = True Then
                            For iFld = 0 To FldCnt
                                FBuff.Value(FldLst(iFld, 1)) = FeatOrg.Value(FldLst(iFld, 0))
                            Next iFld
                        End If
                        InCursor.InsertFeature(FBuff)
                        ' The counter is tested before it is incremented, so the first flush comes
                        ' after 501 inserts and later flushes come every 500.
                        If iFlushCount = 500 Then
                            InCursor.Flush()
                            iFlushCount = 0
                        End If
                        iFlushCount = iFlushCount + 1
                    End If
                    iCount = iCount + 1
                    ' A cancel is checked only between features, and whatever was inserted is
                    ' still flushed at the end.
                    ReleaseCOMObject(FeatOrg)
                    FeatOrg = FCurs.NextFeature
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                    Application.DoEvents()
                Loop
            ElseIf FCI.FeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline Then
                Dim OutLine As ESRI.ArcGIS.Geometry.IPolyline
                Dim OutPg As ESRI.ArcGIS.Geometry.IGeometryCollection
                Dim LnGm As ESRI.ArcGIS.Geometry.IGeometryCollection
                Dim Pth As ESRI.ArcGIS.Geometry.IPath
                Dim aryPts As ESRI.ArcGIS.Geometry.IPointCollection
                Dim tPt As ESRI.ArcGIS.Geometry.IPoint
                Dim GeomColl As ESRI.ArcGIS.Geometry.IPointCollection
                Do Until FeatOrg Is Nothing
                    InformProgress(CInt(Int((iCount * 100) / NumFeats)))
                    If FeatOrg.Shape Is Nothing = False AndAlso FeatOrg.Shape.IsEmpty = False Then
                        LnGm = FeatOrg.Shape
                        OutLine = New ESRI.ArcGIS.Geometry.Polyline
                        OutPg = OutLine

                        ' Paths are handled like polygon rings, except that each path is kept
                        ' however few points remain.
                        For iPart = 0 To LnGm.GeometryCount - 1
                            Pth = New ESRI.ArcGIS.Geometry.Path
                            aryPts = Pth
                            GeomColl = LnGm.Geometry(iPart)
                            VertexCount = VertexCount + GeomColl.PointCount
                            Dim Nodes(,) As Double
                            ReDim Nodes(GeomColl.PointCount - 1, 1)
                            For iNode = 0 To GeomColl.PointCount - 1
                                tPt = GeomColl.Point(iNode)
                                Nodes(iNode, 0) = tPt.X
                                Nodes(iNode, 1) = tPt.Y
                            Next iNode
                            Dim bKeeper(Nodes.GetUpperBound(0)) As Boolean
                            bKeeper(0) = True
                            bKeeper(bKeeper.GetUpperBound(0)) = True
                            SimplifyLineDouglasPeucker(Nodes, bKeeper, dTol, 0, bKeeper.GetUpperBound(0))
                            For iNode = 0 To GeomColl.PointCount - 1
                                If bKeeper(iNode) = True Then
                                    tPt = New ESRI.ArcGIS.Geometry.Point
                                    tPt.PutCoords(Nodes(iNode, 0), Nodes(iNode, 1))
                                    aryPts.AddPoint(tPt)
                                End If
                            Next iNode
                            NewVertexCount = NewVertexCount + aryPts.PointCount
                            Pth = aryPts
                            OutPg.AddGeometry(Pth)
                            Application.DoEvents()
                        Next iPart
                        ' Unlike the polygon branch, no topology step is applied before storing.
                        OutLine = OutPg
                        FBuff.Shape = OutLine
                        If bCopyFlds = True Then
                            For iFld = 0 To FldCnt
                                FBuff.Value(FldLst(iFld, 1)) = FeatOrg.Value(FldLst(iFld, 0))
                            Next iFld
                        End If
                        InCursor.InsertFeature(FBuff)
                        If iFlushCount = 500 Then
                            InCursor.Flush()
                            iFlushCount = 0
                        End If
                        iFlushCount = iFlushCount + 1
                        OutLine = Nothing
                    End If
                    iCount = iCount + 1
                    ReleaseCOMObject(FeatOrg)
                    FeatOrg = FCurs.NextFeature
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                    Application.DoEvents()
                Loop
            End If
            ' On a normal finish, the cursor is flushed, load-only mode and the edit session are
            ' stopped, and the flags are cleared so Finally does not repeat them.
            InCursor.Flush()
            FCIOut.StopLoadOnlyMode()
            bLoadOnly = False
            FCIOut.StopEditing()
            bEditing = False
        Catch e As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(e)
            Else
                Throw
            End If
        Finally
            If bLoadOnly Then FCIOut.StopLoadOnlyMode()
            If bEditing Then FCIOut.StopEditing()
            ReleaseCOMObject(FCurs)
            ReleaseCOMObject(FBuff)
            ReleaseCOMObject(InCursor)
            StatusMessage = ""
            InformProgress(0)
        End Try
        ' iCount started at 1 and grew once per feature read, so this is the count of features
        ' visited.
        Return iCount - 1
    End Function
End Class
End Namespace
