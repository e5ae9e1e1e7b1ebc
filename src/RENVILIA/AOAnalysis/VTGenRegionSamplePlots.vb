' Builds a regular grid of sample plot polygons over an extent, optionally with a coarser grid of
' zone polygons, and then reworks both layers in one long Calculate call. Callers configure the
' instance first through the write-only properties and Set methods. These store inputs in private
' fields and raise the flags (bZones, bSuitability, bBP, bBL, Opt) that decide which stages
' Calculate runs. Calculate then passes the same output feature classes through a fixed sequence:
' grid generation, zone-ID linking, barrier clipping and splitting, merging of small fragments
' into neighbours, zone reshaping, area fields, suitability proportions from a raster, and
' deletion of unsuitable plots and empty zones. Messages from each helper object are copied into
' this object's MsgLog, and each stage reports progress through StatusMessage and InformProgress.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Every stage of Calculate reports its progress through the instance members StatusMessage and
    ''' InformProgress, which the Finally block resets.
    ''' </summary>
    Friend Class VTGenRegionSamplePlots
        Inherits BTProgressMonitor

        'Variables
        Private pRegPoly As IPolygon            'Extent polygon
        ''' <summary>
        ''' Setting this also switches Opt to 1. Calculate pushes sWhere onto it and hands it to
        ''' both grid generators as reference and as overlap test layer.
        ''' </summary>
        Private RefFCI As UTFeatureClassInterface            'Reference polygon feature class
        Private FCIOut As UTFeatureClassInterface            'Output plot polygons
        ''' <summary>
        ''' Only read when bZones is True, which its setter turns on together with storing the
        ''' class.
        ''' </summary>
        Private FCIZn As UTFeatureClassInterface             'Output zone polygons
        Private FCIOverlap As UTFeatureClassInterface        'Feature class to test for overlaps
        ''' <summary>
        ''' Only read when bSuitability is True; its XMin/XMax/YMin/YMax bounds decide which
        ''' polygons are sampled and which get the Double.MinValue sentinel.
        ''' </summary>
        Private RRS As RTRasterReader           'Suitability grid
        Private FCIBP As UTFeatureClassInterface             'Barrier polygon feature class
        Private FCIBL As UTFeatureClassInterface             'Barrier line feature class
        ''' <summary>
        ''' These flags are only ever raised by the matching setters and are never cleared, so an
        ''' instance keeps using barriers once they have been given.
        ''' </summary>
        Private bBP As Boolean = False          'Bool to identify if barrier polygons are used
        Private bBL As Boolean = False          'Bool to identify if barrier lines are used

        ''' <summary>
        ''' Both plot dimensions must be nonzero or Calculate stops at once; their product is the
        ''' full plot area that fragment areas are compared against.
        ''' </summary>
        Private dX As Double = 0                'Grid X dimension
        Private dY As Double = 0                'Grid Y dimension
        ''' <summary>
        ''' Passed straight to the zone grid generator without any check in this class.
        ''' </summary>
        Private dZX As Double = 0               'Zone dimension X
        Private dZY As Double = 0               'Zone dimension Y
        Private bSnap As Boolean = False        'Snap lowerleft extent to major coordinate?
        Private dRoundValue As Double           'Rounding value for extent minimum coordinate
        Private MinX As Double                  'Minimum X extent value (if given)
        Private MinY As Double                  'Minimum Y extent value (if given)
        Private MaxX As Double                  'Maximum X extent value (if given)
        Private MaxY As Double                  'Maximum Y extent value (if given)
        ''' <summary>
        ''' ReferenceFeatureClassInterface and SetExtentCoordinates each overwrite Opt, so whichever
        ''' of them is called last decides the extent source.
        ''' </summary>
        Private Opt As Integer = 0              '0: no extent, 1: reference map layer, 2: extent given - use min/max X/Y
        Private FILX, FILY As Integer           'Extent vals
        Private FIUX, FIUY As Integer           'Extent vals
        Private FICX, FICY As Integer           'Center vals
        ''' <summary>
        ''' Scratch field index reused for every field lookup in Calculate (MinX…CenterY, PLOTAREA,
        ''' ZONEAREA); -1 means the field was not found.
        ''' </summary>
        Private FIID As Integer
        ''' <summary>
        ''' An empty string means no filter is pushed onto the reference feature class.
        ''' </summary>
        Private sWhere As String = ""
        Private bZones As Boolean = False
        Private bSuitability As Boolean = False
        ''' <summary>
        ''' Fragments whose area divided by dX*dY falls below this are merged into a neighbour; e.g.
        ''' with 50 x 50 plots (2500) a 1500 fragment gives 0.6 &lt; 0.8 and is merged.
        ''' </summary>
        Private dMinAreaProp As Double = 0.8
        ''' <summary>
        ''' Distance used to shrink a merged shape before the barrier-line test, and to grow
        ''' isolated fragments before the neighbour test.
        ''' </summary>
        Private dTol As Double = 1.0

        ''' <summary>
        ''' Output plot polygon feature class. Polygons are clipped to the reference.
        ''' </summary>
        Friend WriteOnly Property OutputPlotFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' A Nothing value is ignored and the earlier assignment stays, so the output
                ' cannot be cleared once set.
                If Not Value Is Nothing Then
                    FCIOut = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Output zone polygon feature class.
        ''' </summary>
        Friend WriteOnly Property OutputZoneFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' A non-Nothing value turns on every zone stage in Calculate: zone grid, linking,
                ' zone reshaping, ZONEAREA, zone suitability and empty-zone filtering.
                If Not Value Is Nothing Then
                    FCIZn = Value
                    bZones = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Input suitability (habitat/non-habitat) raster
        ''' </summary>
        Friend WriteOnly Property SuitabilityRaster() As RTRasterReader
            Set(ByVal Value As RTRasterReader)
                ' Only a non-Nothing raster enables the suitability pass and the later PrSuitHab =
                ' 0 plot filter.
                If Not Value Is Nothing Then
                    RRS = Value
                    bSuitability = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Feature class to base output on (obtain extents, etc.).
        ''' Output will be clipped to this feature class's extent.
        ''' </summary>
        Friend WriteOnly Property ReferenceFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Opt = 1 makes both grids take their extent from this class, unless
                ' SetExtentCoordinates is called afterwards.
                If Not Value Is Nothing Then
                    RefFCI = Value
                    Opt = 1
                End If
            End Set
        End Property

        ''' <summary>
        ''' Input barrier polygon feature class
        ''' </summary>
        Friend WriteOnly Property BarrierPolygonFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Enables the Difference pass against the plot layer and, through it, the
                ' fragment-merging stage.
                If Not Value Is Nothing Then
                    FCIBP = Value
                    bBP = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' Input barrier line feature class
        ''' </summary>
        Friend WriteOnly Property BarrierLineFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Enables the split pass; the same lines later veto any merge whose shrunken union
                ' crosses one of them.
                If Not Value Is Nothing Then
                    FCIBL = Value
                    bBL = True
                End If
            End Set
        End Property

        ''' <summary>
        ''' String to be used to limit input features
        ''' </summary>
        Friend Property WhereClause() As String
            Get
                ' Only a non-empty value is copied onto the reference class, at the start of
                ' Calculate.
                WhereClause = sWhere
            End Get
            Set(ByVal Value As String)
                sWhere = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored without checks; Calculate rejects a zero in either dimension and uses dX*dY as
        ''' the full plot area.
        ''' </summary>
        Friend Sub SetDimensionsPlots(ByVal CellWidth As Double, ByVal CellHeight As Double)
            dX = CellWidth
            dY = CellHeight
        End Sub

        ''' <summary>
        ''' No validation here; a zero zone size is passed unchanged to the zone grid generator.
        ''' </summary>
        Friend Sub SetDimensionsZones(ByVal CellWidth As Double, ByVal CellHeight As Double)
            dZX = CellWidth
            dZY = CellHeight
        End Sub

        Friend Sub SnapToMajorCoord(ByVal value As Double)
            ' A value of zero or less is ignored, which leaves snapping off and dRoundValue unset.
            If value > 0 Then
                bSnap = True
                dRoundValue = value
            End If
        End Sub

        ''' <summary>
        ''' The default output extent (if no reference or not specified here) is the unioned extent
        ''' of the input features (before clipping).
        ''' </summary>
        Friend Sub SetExtentCoordinates(ByVal MinimumX As Double, ByVal MaximumX As Double, ByVal MinimumY As Double, ByVal MaximumY As Double)
            ' Arguments come in the order MinX, MaxX, MinY, MaxY, unlike the field order; Opt = 2
            ' is overridden if a reference class is assigned later.
            MinX = MinimumX
            MinY = MinimumY
            MaxX = MaximumX
            MaxY = MaximumY
            Opt = 2
        End Sub

        Friend WriteOnly Property Tolerance() As Double
            Set(ByVal value As Double)
                ' Negative values are ignored, so the tolerance keeps its previous value (1.0 by
                ' default).
                If value >= 0 Then dTol = value
            End Set
        End Property

        Friend WriteOnly Property MinimumAreaThreshold() As Double
            Set(ByVal value As Double)
                ' Negative values are ignored; a value of 0 means no fragment is ever below the
                ' threshold, so none are merged.
                If value >= 0 Then dMinAreaProp = value
            End Set
        End Property

        ''' <summary>
        ''' Performs the actual plot generation.
        ''' </summary>
        Friend Function Calculate() As Integer
            'Local variables
            Dim i, j, k, l, disIter, pCount As Integer
            ' Index of the ZoneID field in the plot layer; it is only assigned when bZones is
            ' True.
            Dim nZoneFld As Integer
            ' Stays 0 when no zone layer is given, so the per-zone loops later run no iterations.
            Dim nZones As Integer
            Dim FI As VTDeleteFeatures
            Dim GVG As VTGenVectorGrid
            Dim m As Integer
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pFeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor
            Dim pFeatCurZn As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim pFeatCurOverlap As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim pFeat2 As ESRI.ArcGIS.Geodatabase.IFeature
            Dim pPoly As ESRI.ArcGIS.Geometry.IPolygon
            Dim pFConstraint As ESRI.ArcGIS.Geodatabase.IQueryFilter
            Dim pFConstraint2 As ESRI.ArcGIS.Geodatabase.ISpatialFilter
            Dim pTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator
            Dim pRReader As RTClipRaster
            ' Number reported by the plot grid generator, used only for the "plots created"
            ' message.
            Dim nMax As Integer = 0

            pFeatCur = Nothing
            ' Created before the Try so the suitability stage can bind the raster to it later.
            pRReader = New RTClipRaster
            Try
                ' Returning False from this Integer function hands the caller 0, the same value as
                ' an empty result.
                If dX = 0 Or dY = 0 Then
                    MsgLog.AddMessage("Plot dimensions are not valid (x, y): " & dX & ", " & dY, SEMessageType.mtError)
                    Return False
                End If

                ' ErrorCode = 1 marks a missing or unusable output plot class.
                If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output plot feature class has not been correctly specified.", SEMessageType.mtError)
                    Return False
                End If

                ' The filter is applied to RefFCI before either grid is built, so both generators
                ' see only the selected reference features.
                If sWhere <> "" Then
                    RefFCI.WhereClause = sWhere
                End If

                'Generate zones
                StatusMessage = "Generating zones..."
                InformProgress(5)
                ' The zone grid is built first so its ZoneID values exist before plots are linked
                ' to them.
                If bZones Then
                    GVG = New VTGenVectorGrid
                    GVG.OutputFeatureClassInterface = FCIZn
                    GVG.SetDimensions(dZX, dZY)
                    ' With Opt 0 neither branch runs and the generator gets no extent from this
                    ' class.
                    If Opt = 1 Then
                        GVG.ReferenceFeatureClassInterface = RefFCI
                    ElseIf Opt = 2 Then
                        GVG.SetExtentCoordinates(MinX, MaxX, MinY, MaxY)
                    End If
                    GVG.SetIDFieldName("ZoneID")
                    If bSnap Then GVG.SnapToMajorCoord(dRoundValue)
                    ' The reference class is handed over as overlap test layer for every Opt, even
                    ' when the extent comes from coordinates.
                    GVG.TestOverlapFeatureClassInterface = RefFCI
                    ' The returned value is treated as the number of zones created; it later
                    ' bounds the ZoneID loops.
                    nZones = GVG.Calculate("POLYGON", False)
                    ' The helper's own log is merged into this object's MsgLog so the caller sees
                    ' one message list.
                    For i = 0 To GVG.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(GVG.MsgLog.MessageText(i), GVG.MsgLog.MessageType(i))
                    Next
                    GVG = Nothing

                    'Delete the features that aren't needed in the output zone layer
                    FCIZn.StartEditing()
                    ' Removes the extent and centre attribute fields, when present, so that only
                    ' the ZoneID and geometry stay in the zone layer; FindField returns -1 for a
                    ' missing field.
                    FIID = FCIZn.FeatureClass.FindField("MinX")
                    If FIID > -1 Then
                        FCIZn.FeatureClass.DeleteField(FCIZn.FeatureClass.Fields.Field(FIID))
                    End If
                    FIID = FCIZn.FeatureClass.FindField("MaxX")
                    If FIID > -1 Then
                        FCIZn.FeatureClass.DeleteField(FCIZn.FeatureClass.Fields.Field(FIID))
                    End If
                    FIID = FCIZn.FeatureClass.FindField("MinY")
                    If FIID > -1 Then
                        FCIZn.FeatureClass.DeleteField(FCIZn.FeatureClass.Fields.Field(FIID))
                    End If
                    FIID = FCIZn.FeatureClass.FindField("MaxY")
                    If FIID > -1 Then
                        FCIZn.FeatureClass.DeleteField(FCIZn.FeatureClass.Fields.Field(FIID))
                    End If
                    FIID = FCIZn.FeatureClass.FindField("CenterX")
                    If FIID > -1 Then
                        FCIZn.FeatureClass.DeleteField(FCIZn.FeatureClass.Fields.Field(FIID))
                    End If
                    FIID = FCIZn.FeatureClass.FindField("CenterY")
                    If FIID > -1 Then
                        FCIZn.FeatureClass.DeleteField(FCIZn.FeatureClass.Fields.Field(FIID))
                    End If
                    FCIZn.StopEditing()
                    MsgLog.AddMessage(nZones & " zones created", SEMessageType.mtPlainText)
                End If

                ' G_ERROR is checked after each helper stage so a failure inside a helper stops
                ' the pipeline.
                If G_ERROR Then
                    Return False
                End If

                'Generate plot grid
                StatusMessage = "Generating plots..."
                InformProgress(10)
                ' Same procedure as the zone grid, but with the plot size and a PlotID field,
                ' writing into FCIOut.
                GVG = New VTGenVectorGrid
                GVG.OutputFeatureClassInterface = FCIOut
                GVG.SetDimensions(dX, dY)
                If Opt = 1 Then
                    GVG.ReferenceFeatureClassInterface = RefFCI
                ElseIf Opt = 2 Then
                    GVG.SetExtentCoordinates(MinX, MaxX, MinY, MaxY)
                End If
                GVG.SetIDFieldName("PlotID")
                If bSnap Then GVG.SnapToMajorCoord(dRoundValue)
                GVG.TestOverlapFeatureClassInterface = RefFCI
                nMax = GVG.Calculate("POLYGON", False)
                For i = 0 To GVG.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(GVG.MsgLog.MessageText(i), GVG.MsgLog.MessageType(i))
                Next
                GVG = Nothing

                If G_ERROR Then
                    Return False
                End If
                MsgLog.AddMessage(nMax & " plots created", SEMessageType.mtPlainText)

                'Delete the features that aren't needed in the output plot layer
                FCIOut.StartEditing()
                ' Strips the same extent and centre fields from the plot layer.
                FIID = FCIOut.FeatureClass.FindField("MinX")
                If FIID > -1 Then
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(FIID))
                End If
                FIID = FCIOut.FeatureClass.FindField("MaxX")
                If FIID > -1 Then
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(FIID))
                End If
                FIID = FCIOut.FeatureClass.FindField("MinY")
                If FIID > -1 Then
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(FIID))
                End If
                FIID = FCIOut.FeatureClass.FindField("MaxY")
                If FIID > -1 Then
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(FIID))
                End If
                FIID = FCIOut.FeatureClass.FindField("CenterX")
                If FIID > -1 Then
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(FIID))
                End If
                FIID = FCIOut.FeatureClass.FindField("CenterY")
                If FIID > -1 Then
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(FIID))
                End If
                FCIOut.StopEditing()

                'Link the zones to the plots (add zone IDs to plots layer)
                StatusMessage = "Linking..."
                InformProgress(15)
                ' Zone IDs are copied onto plots before any barrier work, so every fragment made
                ' later carries its parent plot's ZoneID.
                If bZones Then
                    pFeatCurZn = FCIZn.GetFeatureCursor(Nothing)
                    pFeat2 = pFeatCurZn.NextFeature

                    ' Index of ZoneID in the zone layer, read from each zone feature below.
                    j = FCIZn.FeatureClass.Fields.FindField("ZoneID")

                    Dim pFM As New UTFieldManager(MsgLog)
                    pFM.FeatureClassInterface = FCIOut
                    ' Integer ZoneID field in the plot layer, fetched through the field manager;
                    ' its index is kept in nZoneFld for the fragment and zone stages.
                    nZoneFld = pFM.GetFieldIndex("ZoneID", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, "", 30)
                    FCIOut.StartEditing()
                    While Not pFeat2 Is Nothing
                        pFConstraint2 = New SpatialFilter
                        pFConstraint2.Geometry = pFeat2.Shape
                        ' Contains with the zone as query geometry selects only plots lying wholly
                        ' inside the zone; a plot straddling a zone boundary gets no ZoneID.
                        pFConstraint2.SpatialRel = esriSpatialRelEnum.esriSpatialRelContains
                        pFeatCurOverlap = FCIOut.FeatureClass.Update(pFConstraint2, False)
                        pFeat = pFeatCurOverlap.NextFeature
                        While Not pFeat Is Nothing
                            pFeat.Value(nZoneFld) = pFeat2.Value(j)
                            pFeatCurOverlap.UpdateFeature(pFeat)
                            ReleaseCOMObject(pFeat)
                            pFeat = pFeatCurOverlap.NextFeature
                        End While
                        ' Flush writes the buffered updates before the cursor is released and the
                        ' next zone is processed.
                        pFeatCurOverlap.Flush()
                        ReleaseCOMObject(pFeatCurOverlap)
                        pFeatCurOverlap = Nothing
                        ReleaseCOMObject(pFeat2)
                        pFeat2 = pFeatCurZn.NextFeature
                    End While
                    ReleaseCOMObject(pFeat2)
                    ReleaseCOMObject(pFeatCurZn)
                    FCIOut.StopEditing()
                    pFeatCurZn = Nothing
                    pFM = Nothing
                    MsgLog.AddMessage("Plots updated with zone ID's", SEMessageType.mtPlainText)
                End If

                If G_ERROR Then
                    Return False
                End If

                ' The numeric codes in TempFrag line up by index with the fragments held in UPC.
                Dim UIDTrackerZn As New UTUIDTracker
                Dim UIDTracker As New UTUIDTracker
                Dim nTempZn As Integer
                ' Holds each removed fragment's geometry and original PlotID, addressed by index i
                ' in the merge passes.
                Dim UPC As New UTPolygonCollection
                Dim TempFrag(100) As Integer

                'If barrier polygons are given, clip the plots to it.
                If bBP Then
                    StatusMessage = "Barrier polygons..."
                    InformProgress(20)
                    ' Runs the clip helper in place on the plot layer, with the barrier polygons
                    ' as clip layer and single-part output requested.
                    Dim GPC As VTGeomPolygonClip = New VTGeomPolygonClip
                    GPC.SourceFeatureClassInterface = FCIOut
                    GPC.ClipFeatureClassInterface = FCIBP
                    GPC.ForceSingepartGeometry = True
                    GPC.Difference()

                    For i = 0 To GPC.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(GPC.MsgLog.MessageText(i), GPC.MsgLog.MessageType(i))
                    Next

                    GPC = Nothing
                End If

                If bBL Then
                    'If barrier lines are given, split the plots by them
                    StatusMessage = "Barrier lines..."
                    InformProgress(30)
                    ' ModifySourceInputFCI = True makes the split write back into FCIOut itself,
                    ' so the later stages see the split pieces.
                    Dim SPBL As VTGeomSplitPolysByLines = New VTGeomSplitPolysByLines
                    SPBL.PolygonFeatureClassInterface = FCIOut
                    SPBL.LineFeatureClassInterface = FCIBL
                    SPBL.ModifySourceInputFCI = True
                    SPBL.Calculate()

                    For i = 0 To SPBL.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(SPBL.MsgLog.MessageText(i), SPBL.MsgLog.MessageType(i))
                    Next

                    SPBL = Nothing
                End If

                ' Barriers can leave slivers, so every plot piece that is too small is removed and
                ' merged into a neighbouring plot.
                If bBP Or bBL Then
                    StatusMessage = "Identifying fragments..."
                    InformProgress(35)

                    ' TMPUID gives each current plot feature its own value, so a merge target can
                    ' be fetched with a one-row query; the field is deleted after the zone stage.
                    l = AddNewUIDFieldToFCI(FCIOut, "TMPUID")

                    Dim tmpID As Integer = FCIOut.FeatureClass.FindField("PlotID")
                    Dim dPerim As Double
                    Dim dArea As Double

                    ' First pass: every plot below the area threshold is deleted from the layer
                    ' and queued in UPC, e.g. dX = dY = 100 and an area of 7000 give 0.7 < 0.8, so
                    ' the piece is queued.
                    pFeatCur = FCIOut.GetUpdateCursor(Nothing)
                    pFeat = pFeatCur.NextFeature
                    FCIOut.StartEditing()
                    Dim tmpPoly As IArea
                    Dim tmpP As IPolygon4
                    While Not pFeat Is Nothing
                        tmpP = pFeat.ShapeCopy
                        ' Simplifying the copy before measuring keeps a badly formed split result
                        ' from giving a false area.
                        tmpP.SimplifyPreserveFromTo()
                        tmpPoly = tmpP
                        If tmpPoly.Area / (dX * dY) < dMinAreaProp Then
                            If bZones Then
                                UIDTrackerZn.Add(pFeat.Value(nZoneFld))
                            End If
                            ' The shape and PlotID are captured before Delete because the feature
                            ' is gone afterwards.
                            UPC.Add(pFeat.ShapeCopy, pFeat.Value(tmpID))
                            pFeat.Delete()
                        End If
                        ReleaseCOMObject(pFeat)
                        pFeat = pFeatCur.NextFeature
                    End While

                    ReleaseCOMObject(pFeatCur)
                    FCIOut.StopEditing()
                    MsgLog.AddMessage("Tolerance: " & dTol, SEMessageType.mtPlainText)
                    MsgLog.AddMessage("Area threshol (proportion): " & dMinAreaProp, SEMessageType.mtPlainText)
                    MsgLog.AddMessage(UPC.Count & " fragments identified for merging", SEMessageType.mtPlainText)

                    ' Each pass picks a target for every unresolved fragment and then merges. A
                    ' fragment that touches only other queued fragments finds no plot at first,
                    ' but can succeed once its neighbours have been merged back into the layer.
                    Do
                        StatusMessage = "Assigning merges..."
                        InformProgress(38 + disIter)
                        If UPC.Count = 0 Then Exit Do
                        ' Codes per fragment: Integer.MinValue means already placed, -999 means no
                        ' valid neighbour yet, any other value is the TMPUID of the chosen
                        ' neighbour.
                        ReDim TempFrag(UPC.Count - 1)
                        For i = 0 To UPC.Count - 1
                            If UPC.GetPolygon(i) Is Nothing Then
                                TempFrag(i) = Integer.MinValue
                            Else
                                TempFrag(i) = -999
                                dPerim = 0
                                dArea = 0
                                ' Candidates are the plots in the layer that intersect the
                                ' fragment; queued fragments are not in the layer, so they cannot
                                ' be chosen.
                                pFConstraint2 = New SpatialFilter
                                pFConstraint2.Geometry = UPC.GetPolygon(i)
                                pFConstraint2.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                pFeatCur = FCIOut.FeatureClass.Search(pFConstraint2, False)
                                pFeat = pFeatCur.NextFeature
                                While Not pFeat Is Nothing
                                    ' Pieces with the fragment's own PlotID are skipped, so a
                                    ' fragment is never merged back into another piece of the same
                                    ' original plot.
                                    If Not (pFeat.Value(tmpID) = UPC.GetID(i)) Then
                                        tmpP = pFeat.ShapeCopy
                                        ' Despite its name, dArea holds the shared border length
                                        ' here, and dPerim is the longest accepted border so far;
                                        ' the neighbour with the longest shared edge wins.
                                        dArea = LengthOfSharedPolygonBorder(tmpP, UPC.GetPolygon(i))
                                        If dArea > dPerim Then
                                            pTopo = tmpP
                                            tmpP = pTopo.Union(UPC.GetPolygon(i))
                                            tmpP.SimplifyPreserveFromTo()
                                            pTopo = tmpP
                                            ' The union is shrunk inward by dTol so that a barrier
                                            ' line only touching its outer edge is not counted;
                                            ' only a line crossing the interior, such as one along
                                            ' the shared border, blocks the merge.
                                            tmpP = pTopo.Buffer(-dTol)
                                            tmpP.SimplifyPreserveFromTo()

                                            Dim barFound As Boolean = False
                                            If bBL Then
                                                pFConstraint2 = New SpatialFilter
                                                pFConstraint2.Geometry = tmpP
                                                pFConstraint2.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                                pCount = FCIBL.FeatureClass.FeatureCount(pFConstraint2)
                                                If pCount > 0 Then
                                                    barFound = True
                                                End If
                                            End If
                                            ' A blocked candidate is passed over without updating
                                            ' dPerim, so a neighbour with a shorter border but no
                                            ' barrier between them can still be chosen.
                                            If Not barFound Then
                                                dPerim = dArea
                                                ' The neighbour's TMPUID (field l), not its PlotID,
                                                ' is recorded so the merge step finds exactly this
                                                ' feature.
                                                TempFrag(i) = pFeat.Value(l)
                                            End If
                                        End If
                                    End If
                                    ReleaseCOMObject(pFeat)
                                    pFeat = pFeatCur.NextFeature
                                End While

                                ReleaseCOMObject(pFeat)
                                ReleaseCOMObject(pFeatCur)
                            End If
                        Next i

                        StatusMessage = "Merging..."
                        InformProgress(38 + disIter + 1)
                        ' Fragments still at -999 are counted as failures, and any failure sends
                        ' the Do loop into another pass.
                        Dim failCounter As Integer = 0
                        For i = 0 To UPC.Count - 1
                            If TempFrag(i) = -999 Then
                                failCounter += 1
                            Else
                                pFConstraint = New QueryFilter
                                pFConstraint.WhereClause = "TMPUID=" & TempFrag(i)
                                pFeatCur = FCIOut.FeatureClass.Update(pFConstraint, False)
                                FCIOut.StartEditing()
                                pFeat = pFeatCur.NextFeature
                                If Not pFeat Is Nothing Then
                                    'Merge the details of these two plots

                                    pTopo = pFeat.ShapeCopy
                                    ' Only the neighbour's shape changes, so the merged plot keeps
                                    ' its own PlotID and ZoneID and the fragment's PlotID is
                                    ' dropped.
                                    pPoly = pTopo.Union(CType(UPC.GetPolygon(i), IGeometry))

                                    pFeat.Shape = pPoly
                                    pFeat.Store()
                                    If bZones Then
                                        UIDTrackerZn.Add(pFeat.Value(nZoneFld))
                                    End If
                                End If
                                ReleaseCOMObject(pFeat)
                                FCIOut.StopEditing()
                                ReleaseCOMObject(pFeat)
                                ReleaseCOMObject(pFeatCur)

                                ' Marking the polygon Nothing makes the next pass code it
                                ' Integer.MinValue and skip the search for it.
                                UPC.SetPolygonToNothing(i)
                            End If
                        Next i

                        ' On the fourth pass (disIter 3), unresolved fragments with no plot within
                        ' dTol are treated as isolated and written back as their own features with
                        ' their original PlotID.
                        If disIter = 3 Then
                            'Add remaining fragments back in without merging (if we still have them)
                            For i = 0 To UPC.Count - 1
                                If TempFrag(i) = -999 Then
                                    pTopo = UPC.GetPolygon(i)
                                    tmpP = pTopo.Buffer(dTol)
                                    tmpP.SimplifyPreserveFromTo()
                                    pFConstraint2 = New SpatialFilter
                                    pFConstraint2.Geometry = tmpP
                                    pFConstraint2.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                    ' The fragment is grown by dTol first, so a plot separated
                                    ' from it by a gap up to the tolerance still counts as a
                                    ' neighbour and the fragment stays queued.
                                    pCount = FCIOut.FeatureClass.FeatureCount(pFConstraint2)
                                    If pCount = 0 Then
                                        pFeat = FCIOut.FeatureClass.CreateFeature
                                        pFeat.Shape = UPC.GetPolygon(i)
                                        pFeat.Value(tmpID) = UPC.GetID(i)
                                        pFeat.Store()
                                        ' The fragment still counted as a failure in this pass
                                        ' because failCounter was already computed; the next pass
                                        ' sees it as placed.
                                        UPC.SetPolygonToNothing(i)
                                        MsgLog.AddMessage("Isolated plot fragment found and retained in plot output without merging.", SEMessageType.mtWarning)
                                    End If
                                End If
                            Next i
                        End If

                        MsgLog.AddMessage("Merge attempt iteration " & disIter & ": " & failCounter & " orphans", SEMessageType.mtPlainText)
                        If failCounter = 0 Then
                            Exit Do
                        Else
                            disIter += 1
                        End If

                        ' disIter is raised only after a pass with failures, so it reaches 10
                        ' after passes 0 through 9 have all left orphans, and the loop then stops.
                        If disIter = 10 Then
                            MsgLog.AddMessage("Unable to resolve all plot fragment merges after several attempts. This may indicate the complexity of the barrier data is too great. Please check the plot data carefully.", SEMessageType.mtWarning)
                            Dim rStg As String = "Orphan locations:<br>"
                            For i = 0 To UPC.Count - 1
                                If TempFrag(i) = -999 Then
                                    ' Each orphan is reported by the centre of its envelope, e.g.
                                    ' XMin 100 and XMax 140 give X 120, with entries separated by
                                    ' <br> for the message display.
                                    rStg &= (UPC.GetPolygon(i).Envelope.XMax + UPC.GetPolygon(i).Envelope.XMin) / 2.0 & ", " & (UPC.GetPolygon(i).Envelope.YMax + UPC.GetPolygon(i).Envelope.YMin) / 2.0 & "<br>"
                                End If
                            Next i
                            MsgLog.AddMessage(rStg, SEMessageType.mtPlainText)
                            For i = 0 To UPC.Count - 1
                                If TempFrag(i) = -999 And Not UPC.GetPolygon(i) Is Nothing Then
                                    pFeat = FCIOut.FeatureClass.CreateFeature
                                    pFeat.Shape = UPC.GetPolygon(i)
                                    ' Remaining orphans go back into the layer with PlotID -999 so
                                    ' they can be found and checked by hand.
                                    pFeat.Value(tmpID) = -999
                                    pFeat.Store()
                                End If
                            Next
                            MsgLog.AddMessage("Orhpaned fragments have been added back to the plot layer with PlotID -999", SEMessageType.mtWarning)
                            Exit Do
                        End If
                    Loop

                    UPC = Nothing

                    StatusMessage = "Barrier zones..."
                    InformProgress(50)
                    ' Each zone is reshaped to the union of its remaining plots, so zones follow
                    ' the barrier-trimmed plot outlines; a zone left with no plots is deleted.
                    For i = 1 To nZones
                        pFConstraint = New QueryFilter
                        pFConstraint.WhereClause = "ZoneID=" & i
                        pFeatCur = FCIOut.FeatureClass.Search(pFConstraint, False)

                        pFeat = pFeatCur.NextFeature
                        If pFeat Is Nothing Then
                            ' The same ZoneID filter is reused against the zone layer to delete
                            ' the empty zone.
                            pFeatCurZn = FCIZn.FeatureClass.Update(pFConstraint, False)
                            FCIZn.StartEditing()
                            pFeat2 = pFeatCurZn.NextFeature
                            If Not pFeat2 Is Nothing Then
                                pFeat2.Delete()
                            End If
                            FCIZn.StopEditing()
                            ReleaseCOMObject(pFeatCurZn)
                            ReleaseCOMObject(pFeatCur)
                        Else
                            pPoly = pFeat.ShapeCopy
                            pFeat = pFeatCur.NextFeature
                            While Not pFeat Is Nothing
                                pTopo = pFeat.ShapeCopy
                                ' The union is built up one plot at a time, starting from the
                                ' first plot's shape.
                                pPoly = pTopo.Union(pPoly)
                                ReleaseCOMObject(pFeat)
                                pFeat = pFeatCur.NextFeature
                            End While
                            ReleaseCOMObject(pFeatCur)

                            pFConstraint = New QueryFilter
                            pFConstraint.WhereClause = "ZoneID=" & i
                            pFeatCurZn = FCIZn.FeatureClass.Update(pFConstraint, False)
                            FCIZn.StartEditing()
                            pFeat2 = pFeatCurZn.NextFeature
                            If Not pFeat2 Is Nothing Then
                                pFeat2.Shape = pPoly
                                pFeat2.Store()
                            End If
                            ReleaseCOMObject(pFeat2)
                            FCIZn.StopEditing()
                            ReleaseCOMObject(pFeatCurZn)
                        End If

                        ReleaseCOMObject(pFeat)
                        ReleaseCOMObject(pFeatCur)
                    Next
                    ' The temporary TMPUID field is dropped once no later step needs
                    ' single-feature lookups.
                    FCIOut.FeatureClass.DeleteField(FCIOut.FeatureClass.Fields.Field(l))
                End If

                StatusMessage = "Updating tables..."
                InformProgress(55)

                ' PLOTAREA is computed after every geometry change so it reflects final plot
                ' shapes; the suitability stage multiplies by it.
                Dim AAP As TTAddAreaPerim = New TTAddAreaPerim
                AAP.InputFeatureClassInterface = FCIOut
                AAP.AreaField = "PLOTAREA"
                AAP.Calculate()

                For i = 0 To AAP.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(AAP.MsgLog.MessageText(i), AAP.MsgLog.MessageType(i))
                Next

                AAP = Nothing

                If bZones Then
                    AAP = New TTAddAreaPerim
                    AAP.InputFeatureClassInterface = FCIZn
                    AAP.AreaField = "ZONEAREA"
                    AAP.Calculate()

                    For i = 0 To AAP.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(AAP.MsgLog.MessageText(i), AAP.MsgLog.MessageType(i))
                    Next

                    AAP = Nothing
                End If

                ' Proportion and area of suitable habitat per plot, and per zone when zones exist,
                ' are computed from raster cells under each polygon.
                If bSuitability Then
                    Dim bOverlap As Boolean = False
                    Try
                        '*** AREA SUITABILITY ***
                        StatusMessage = "Suitability (plots)..."
                        InformProgress(60)
                        Dim pFM As New UTFieldManager(MsgLog)
                        pFM.FeatureClassInterface = FCIOut
                        ' i is reused here as the PrSuitHab field index and arF as the ArSuitHab
                        ' index.
                        i = pFM.GetFieldIndex("PrSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                        Dim arF As Integer = pFM.GetFieldIndex("ArSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)

                        i = pFM.GetFieldIndex("PrSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                        arF = pFM.GetFieldIndex("ArSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)

                        ' The area field is required because ArSuitHab is proportion times
                        ' PLOTAREA; if it is missing the function returns -1.
                        FIID = FCIOut.FeatureClass.FindField("PLOTAREA")
                        If FIID = -1 Then
                            MsgLog.AddMessage("Could not find PlotArea field in plot layer. It is possible the layer is locked.", SEMessageType.mtError)
                            Return -1
                        End If
                        '2) Calculate suitability 
                        pRReader.SetInputRaster(RRS)
                        Dim pVals() As Double

                        'Begin walking through the features
                        pFeatCur = FCIOut.GetUpdateCursor(Nothing)
                        FCIOut.StartEditing()
                        ' Load-only mode is switched on for the bulk attribute updates and is
                        ' switched off again both after the loop and in the Catch block.
                        FCIOut.StartLoadOnlyMode()
                        pFeat = pFeatCur.NextFeature
                        While Not pFeat Is Nothing
                            If Not pFeat.Shape Is Nothing AndAlso Not pFeat.Shape.IsEmpty Then 'A null shape for a particular feature puts the whole routine in an infinite loop
                                pPoly = pFeat.Shape
                                'Check that each geometry lays entirely within the raster perimeter and if not, exit the subroutine
                                If pPoly.Envelope.XMax < RRS.XMin Then
                                    pFeat.Value(i) = System.Double.MinValue
                                    pFeat.Value(arF) = System.Double.MinValue
                                    GoTo NxtFeat
                                End If
                                If pPoly.Envelope.XMin > RRS.XMax Then
                                    pFeat.Value(i) = System.Double.MinValue
                                    pFeat.Value(arF) = System.Double.MinValue
                                    GoTo NxtFeat
                                End If
                                If pPoly.Envelope.YMax < RRS.YMin Then
                                    pFeat.Value(i) = System.Double.MinValue
                                    pFeat.Value(arF) = System.Double.MinValue
                                    GoTo NxtFeat
                                End If
                                If pPoly.Envelope.YMin > RRS.YMax Then
                                    pFeat.Value(i) = System.Double.MinValue
                                    pFeat.Value(arF) = System.Double.MinValue
                                    GoTo NxtFeat
                                End If

                                ' Partial overlap only raises the warning flag; such a plot is
                                ' still sampled from whatever cells it covers.
                                If pPoly.Envelope.XMin < RRS.XMin Then bOverlap = True
                                If pPoly.Envelope.XMax > RRS.XMax Then bOverlap = True
                                If pPoly.Envelope.YMin < RRS.YMin Then bOverlap = True
                                If pPoly.Envelope.YMax > RRS.YMax Then bOverlap = True

                                pVals = pRReader.GetPolygonCellValues(pPoly, 0)
                                ' A cancel request ends the loop; the features not yet processed
                                ' keep their previous field values.
                                If G_CANCEL_ALL_PROCESSING Then
                                    Exit While
                                End If
                                If pVals Is Nothing OrElse pVals.GetUpperBound(0) < 0 Then
                                    pFeat.Value(i) = System.Double.MinValue
                                    pFeat.Value(arF) = System.Double.MinValue
                                Else
                                    ' Cells equal to 1 count as suitable (j) and any other value
                                    ' as unsuitable (k); e.g. 12 of 30 cells give PrSuitHab 0.4,
                                    ' and with PLOTAREA 2500 ArSuitHab is 1000.
                                    j = 0 : k = 0
                                    For m = 0 To pVals.GetUpperBound(0)
                                        If pVals(m) = 1 Then
                                            j += 1
                                        Else
                                            k += 1
                                        End If
                                    Next

                                    pFeat.Value(i) = j / (j + k)

                                    pFeat.Value(arF) = (j / (j + k)) * pFeat.Value(FIID)
                                End If
NxtFeat:
                                ' Every path, including the out-of-raster GoTo jumps, lands here
                                ' so the sentinel values are saved as well.
                                pFeatCur.UpdateFeature(pFeat)
                            End If
                            ReleaseCOMObject(pFeat)
                            pFeat = pFeatCur.NextFeature
                            If G_CANCEL_ALL_PROCESSING Then
                                Exit While
                            End If

                            ' Window messages are pumped between features so the form stays
                            ' responsive during the long loop.
                            Application.DoEvents()
                        End While
                        FCIOut.StopLoadOnlyMode()
                        FCIOut.StopEditing()
                        ReleaseCOMObject(pFeat)
                        ReleaseCOMObject(pFeatCur)
                        pFM = Nothing
                        If bOverlap Then MsgLog.AddMessage("One or more plots were detected with partial overlap of the suitability raster. The proportion of suitable habitat calculation may, therefore, be incorrect for these polygons. It is recommended that you supply a suitability raster that covers all of the zones and plots.", SEMessageType.mtWarning)

                        '*** AREA SUITABILITY ***
                        If bZones Then
                            bOverlap = False
                            StatusMessage = "Suitability (zones)..."
                            InformProgress(70)
                            pFM = New UTFieldManager(MsgLog)
                            pFM.FeatureClassInterface = FCIZn
                            i = pFM.GetFieldIndex("PrSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                            arF = pFM.GetFieldIndex("ArSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)

                            i = pFM.GetFieldIndex("PrSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)
                            arF = pFM.GetFieldIndex("ArSuitHab", ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, "", 30)

                            FIID = FCIZn.FeatureClass.FindField("ZONEAREA")
                            If FIID = -1 Then
                                MsgLog.AddMessage("Could not find ZoneArea field in plot layer. It is possible the layer is locked.", SEMessageType.mtError)
                                Return -1
                            End If
                            '2) Calculate suitability 

                            'Begin walking through the features
                            pFeatCur = FCIZn.GetUpdateCursor(Nothing)
                            FCIZn.StartEditing()
                            FCIZn.StartLoadOnlyMode()
                            pFeat = pFeatCur.NextFeature
                            While Not pFeat Is Nothing
                                ' The same sampling rules as for plots apply here, including the
                                ' Double.MinValue sentinel for zones outside the raster.
                                If Not pFeat.Shape Is Nothing AndAlso Not pFeat.Shape.IsEmpty Then 'A null shape for a particular feature puts the whole routine in an infinite loop
                                    pPoly = pFeat.Shape
                                    'Check that each geometry lays entirely within the raster perimeter and if not, exit the subroutine
                                    If pPoly.Envelope.XMax < RRS.XMin Then
                                        pFeat.Value(i) = System.Double.MinValue
                                        pFeat.Value(arF) = System.Double.MinValue
                                        GoTo NxtFeat2
                                    End If
                                    If pPoly.Envelope.XMin > RRS.XMax Then
                                        pFeat.Value(i) = System.Double.MinValue
                                        pFeat.Value(arF) = System.Double.MinValue
                                        GoTo NxtFeat2
                                    End If
                                    If pPoly.Envelope.YMax < RRS.YMin Then
                                        pFeat.Value(i) = System.Double.MinValue
                                        pFeat.Value(arF) = System.Double.MinValue
                                        GoTo NxtFeat2
                                    End If
                                    If pPoly.Envelope.YMin > RRS.YMax Then
                                        pFeat.Value(i) = System.Double.MinValue
                                        pFeat.Value(arF) = System.Double.MinValue
                                        GoTo NxtFeat2
                                    End If

                                    If pPoly.Envelope.XMin < RRS.XMin Then bOverlap = True
                                    If pPoly.Envelope.XMax > RRS.XMax Then bOverlap = True
                                    If pPoly.Envelope.YMin < RRS.YMin Then bOverlap = True
                                    If pPoly.Envelope.YMax > RRS.YMax Then bOverlap = True

                                    pVals = pRReader.GetPolygonCellValues(pPoly, 0)
                                    If G_CANCEL_ALL_PROCESSING Then
                                        Exit While
                                    End If
                                    If pVals Is Nothing OrElse pVals.GetUpperBound(0) < 0 Then
                                        pFeat.Value(i) = System.Double.MinValue
                                        pFeat.Value(arF) = System.Double.MinValue
                                    Else
                                        j = 0 : k = 0
                                        For m = 0 To pVals.GetUpperBound(0)
                                            If pVals(m) = 1 Then
                                                j += 1
                                            Else
                                                k += 1
                                            End If
                                        Next

                                        pFeat.Value(i) = j / (j + k)

                                        pFeat.Value(arF) = (j / (j + k)) * pFeat.Value(FIID)
                                    End If
NxtFeat2:
                                    pFeatCur.UpdateFeature(pFeat)
                                End If
                                ReleaseCOMObject(pFeat)
                                pFeat = pFeatCur.NextFeature
                                If G_CANCEL_ALL_PROCESSING Then
                                    Exit While
                                End If

                                Application.DoEvents()
                            End While
                            FCIZn.StopLoadOnlyMode()
                            FCIZn.StopEditing()
                            ReleaseCOMObject(pFeat)
                            ReleaseCOMObject(pFeatCur)
                            pFM = Nothing
                            If bOverlap Then MsgLog.AddMessage("One or more zones were detected with partial overlap of the suitability raster. The proportion of suitable habitat calculation may, therefore, be incorrect for these polygons. It is recommended that you supply a suitability raster that covers all of the zones and plots.", SEMessageType.mtWarning)
                        End If
                        '3) Clean up
                        pRReader = Nothing
                    Catch ex As Exception
                        ReleaseCOMObject(pFeatCur)
                        FCIOut.StopLoadOnlyMode()
                        FCIOut.StopEditing()
                        If bZones Then
                            FCIZn.StopLoadOnlyMode()
                            FCIZn.StopEditing()
                        End If
                        Throw
                    End Try
                    MsgLog.AddMessage("Obtained suitability data", SEMessageType.mtPlainText)

                    '***EDIT DATA AFTER SUITABILITY ANALYSIS***

                    '1. Delete plots with zero suitability
                    StatusMessage = "Filtering plots..."
                    InformProgress(80)
                    FI = New VTDeleteFeatures
                    FI.InputFeatureClassInterface = FCIOut
                    ' Only exact zeros are deleted; plots with the Double.MinValue sentinel
                    ' (outside the raster or without cell values) are kept.
                    FI.WhereClause = "PrSuitHab = 0"
                    MsgLog.AddMessage(FI.Calculate() & " plots filtered based on suitability", SEMessageType.mtPlainText)

                    For i = 0 To FI.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(FI.MsgLog.MessageText(i), FI.MsgLog.MessageType(i))
                    Next

                    FI = Nothing

                    'Delete zones where all of the plots have been filtered out a the previous step
                    If bZones Then
                        StatusMessage = "Filtering zones..."
                        InformProgress(90)
                        pFConstraint = New QueryFilter
                        FI = New VTDeleteFeatures
                        FI.InputFeatureClassInterface = FCIZn
                        nTempZn = 0
                        ' Only ZoneID values 1 through nZones are checked; each of them with no
                        ' plot left in the plot layer is deleted from the zone layer.
                        For i = 0 To (nZones - 1)
                            pFConstraint.WhereClause = "ZoneID=" & i + 1
                            If FCIOut.FeatureClass.FeatureCount(pFConstraint) = 0 Then
                                FI.WhereClause = "ZoneID=" & i + 1
                                nTempZn = nTempZn + FI.Calculate()
                            End If
                        Next i

                        MsgLog.AddMessage(nTempZn & " zones filtered because they contained no plots", SEMessageType.mtPlainText)

                        For i = 0 To FI.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(FI.MsgLog.MessageText(i), FI.MsgLog.MessageType(i))
                        Next

                        FI = Nothing
                    End If
                End If

                ' The filter is cleared so the returned count covers every plot in the output
                ' layer.
                FCIOut.WhereClause = ""

                ' The function's result is the final number of plot features.
                Return FCIOut.FeatureClass.FeatureCount(Nothing)
            Catch pError As Exception
                ' With G_DEBUG set the error is shown and the function returns 0; otherwise
                ' G_ERROR is still set before the exception propagates.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(pError)
                Else
                    Throw
                End If
            Finally
                ' The status text and progress are reset on every exit path, including the early
                ' returns.
                Me.StatusMessage = ""
                Me.InformProgress(0)
            End Try
        End Function
    End Class
End Namespace
