' Generates a regular lattice of points, lines or rectangular cells in an output feature class,
' and can keep only those that intersect features of a second feature class. Callers set up the
' instance through the properties and setter methods, which store the output, the extent source,
' the cell size, snapping, the ID field name and the starting ID in class fields. They then call
' Calculate with the geometry kind. Calculate checks that state and takes the extent either from a
' reference feature class or from explicit coordinates. It can widen that extent outward by a snap
' step, then writes features through a buffered insert cursor inside an edit session, flushing
' every 500 inserts. Progress, status text and cancellation go through the inherited
' BTProgressMonitor members and the global cancel flag.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Settings persist between calls. Opt stays 0 until ReferenceFeatureClassInterface sets it to
    ''' 1 or SetExtentCoordinates sets it to 2, and whichever of these runs last picks the extent
    ''' mode. Calculate never resets ID, so a second run on the same instance carries on numbering
    ''' where the first run stopped.
    ''' </summary>
    Class VTGenVectorGrid
        Inherits BTProgressMonitor
#Region "Class level declarations"
        ''' /// <summary>Diminsioned, reusable variables</summary>
        Private pRefPoly As IPolygon, pRefFL As IFeatureLayer
        ''' /// <summary>Reference feature class interface</summary>
        Private RefFCI As UTFeatureClassInterface, FCIOut As UTFeatureClassInterface, FCIOverlap As UTFeatureClassInterface
        ''' <summary>
        ''' dX and dY default to 0, so Calculate refuses to run until SetDimensions supplies nonzero
        ''' values. bSnap and dRoundValue are only set together, by SnapToMajorCoord.
        ''' </summary>
        Private pSR As ISpatialReference, dRoundValue As Double, bUseSelected As Boolean = False, dX As Double = 0, dY As Double = 0, bSnap As Boolean = False, bTestOverlap As Boolean = False
        ''' /// <summary>Diminsioned values used for calculations</summary>
        Private MinX As Double, MinY As Double, MaxX As Double, MaxY As Double, Opt As Integer = 0, sID As String = "CELLID", ID As Integer = 1
        ''' /// <summary>Field indices</summary>
        Private FILX As Integer, FILY As Integer, FIUX As Integer, FIUY As Integer, FICX As Integer, FICY As Integer, FIID As Integer
#End Region

#Region "Classes to access this class"
        ''' /// <summary>Sets the feature class to opperate on</summary>
        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Nothing is ignored, so passing Nothing does not clear an output that was set
                ' earlier.
                If Not Value Is Nothing Then
                    FCIOut = Value
                End If
            End Set
        End Property
        ''' /// <summary>Sets the reference feature class to use to define the extent for the vector grid</summary>
        Friend WriteOnly Property ReferenceFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    RefFCI = Value
                    ' Switches Calculate to taking its extent from this feature class, overriding
                    ' any earlier SetExtentCoordinates call.
                    Opt = 1
                End If
            End Set
        End Property
        ''' /// <summary>Sets the reference feature class to test overlap with</summary>
        Friend WriteOnly Property TestOverlapFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIOverlap = Value
                    ' Once enabled, overlap testing stays on for later Calculate calls on this
                    ' instance, because nothing in the class sets the flag back to False while
                    ' FCIOverlap is assigned.
                    bTestOverlap = True
                End If
            End Set
        End Property
        ''' /// <summary>Defines whether or not to create the vector grid only for selected features on the reference feature class</summary>
        Friend Property UseSelectedFeaturesOnly() As Boolean
            Get
                Return bUseSelected
            End Get
            Set(ByVal Value As Boolean)
                ' Only read when the extent comes from the reference feature class. With explicit
                ' coordinates, selection has no effect.
                bUseSelected = Value
            End Set
        End Property
        ''' /// <summary>Defines the minimum and maximum extents for the area to enveope the vector grid</summary>
        Friend Sub SetExtentCoordinates(ByVal MinimumX As Double, ByVal MaximumX As Double, ByVal MinimumY As Double, ByVal MaximumY As Double)
            ' The parameter order is min X, max X, min Y, max Y, which differs from the order of
            ' the fields. Values are stored as given, and Calculate only rejects an extent whose
            ' minimum equals its maximum.
            MinX = MinimumX : MinY = MinimumY : MaxX = MaximumX : MaxY = MaximumY
            Opt = 2
        End Sub
        ''' /// <summary>Sets the dimensions for the grid cell size</summary>
        Friend Sub SetDimensions(ByVal CellWidth As Double, ByVal CellHeight As Double)
            ' A zero for either dimension makes Calculate log an error and return 0.
            dX = CellWidth : dY = CellHeight
        End Sub
        ''' /// <summary>Sets the value to round to for snapping refernces feature class extent to nearest V</summary>
        Friend Sub SnapToMajorCoord(ByVal value As Double)
            ' A zero or negative step is ignored and leaves any earlier snap setting in place, so
            ' this method cannot turn snapping off.
            If value > 0 Then
                bSnap = True : dRoundValue = value
            End If
        End Sub
        ''' /// <summary>Field name for the output table</summary>
        Friend Sub SetIDFieldName(ByVal sName As String)
            ' This name is used for the integer ID field on all three geometry kinds.
            sID = sName
        End Sub
        ''' /// <summary>First ID to set</summary>
        Friend Sub SetFirstIDNumber(ByVal value As Integer)
            ' Each inserted feature takes the current value and then increments it, and the
            ' counter carries over to later runs.
            ID = value
        End Sub
#End Region

#Region "Main method to build the vector grid"
        '''\brief Build vector lattice/grid
        '''
        '''Builds the vector grid (lattice) and stores it in the FCIOut feature class. The lattice is either a line, point or polygon coverage cosisting of rows and columns and is often referred to as a fish net. 
        '''If overlap testing is supplied then only those lattice grid cells overlapping will be added.
        Friend Function Calculate(ByVal sGeom As String, Optional ByVal bOffsetRows As Boolean = False) As Integer

            Dim fld As UTFieldManager, pFeat As IFeature, fBuf As IFeatureBuffer = Nothing, fCur As IFeatureCursor = Nothing, gDS As IGeoDataset = Nothing
            Dim p1 As IPoint = Nothing, p2 As IPoint = Nothing, p3 As IPoint = Nothing, p4 As IPoint = Nothing, PC As IPointCollection = Nothing, PC2 As IPolygon = Nothing, pRel As IRelationalOperator = Nothing, sFilt As ISpatialFilter = Nothing

            ' The result is the number of features inserted. Every validation failure returns 0,
            ' so a 0 alone does not tell an error apart from a run where nothing overlapped.
            Calculate = 0
            ' The field manager reports through the same message log as this class.
            fld = New UTFieldManager(MsgLog)

            Try

                Dim i As Integer, j As Integer, nPX As Integer, nPY As Integer, nPOut As Integer, dXX As Double, dXY As Double, bInsert As Boolean, pl As IPolyline

                ' Opt 0 means neither a reference feature class nor explicit coordinates were
                ' supplied.
                If (Opt = 0) Then
                    MsgLog.AddMessage("Insufficient parameters have been supplied to run the tool.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If

                If (dX = 0 Or dY = 0) Then
                    MsgLog.AddMessage("Dimensions are not valid (x, y): " & dX & ", " & dY, SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If

                ' ErrorCode is set only for this failure; the other checks just log and return.
                If (FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing) Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                Else
                    ' The output shape type must match the requested geometry. Any other string
                    ' passes these checks but matches no later case, so nothing is written and 0
                    ' is returned.
                    Select Case sGeom.ToUpper
                        Case "POINT"
                            If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                                MsgLog.AddMessage("Output feature class is not a point feature class.", SEMessageType.mtError)
                                Calculate = 0 : Exit Function
                            End If
                        Case "LINE"
                            If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                                MsgLog.AddMessage("Output feature class is not a line feature class.", SEMessageType.mtError)
                                Calculate = 0 : Exit Function
                            End If
                        Case "POLYGON"
                            If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                                MsgLog.AddMessage("Output feature class is not a polygon feature class.", SEMessageType.mtError)
                                Calculate = 0 : Exit Function
                            End If
                    End Select
                End If

                If (Opt = 1) Then
                    If (RefFCI Is Nothing OrElse RefFCI.FeatureClass Is Nothing) Then
                        MsgLog.AddMessage("Reference feature class is not correctly defined.", SEMessageType.mtError)
                        Calculate = 0 : Exit Function
                    End If
                End If

                ' Overlap testing needs an overlap feature class; without one it is switched off.
                If FCIOverlap Is Nothing Then bTestOverlap = False

                Select Case Opt
                    Case 1
                        ' Restricts the reference cursor to the current selection. The flag is set
                        ' on RefFCI and is still set after Calculate returns.
                        If bUseSelected = True Then
                            RefFCI.UseSelectedFeaturesOnly = True
                            fCur = RefFCI.GetFeatureCursor(Nothing)
                            ' The count is checked after the cursor is opened. With an empty
                            ' selection, the method warns and returns 0.
                            If (RefFCI.FeatureCount = 0) Then
                                MsgLog.AddMessage("No selected features were found.", SEMessageType.mtWarning)
                                Calculate = 0 : Exit Function
                            End If
                            pFeat = fCur.NextFeature
                            ' Leading features with no shape are skipped so that the first
                            ' envelope comes from a real geometry. If every remaining feature
                            ' lacks a shape, a warning is logged and 0 is returned.
                            If (pFeat.Shape Is Nothing) Then
                                Do While pFeat.Shape Is Nothing
                                    ReleaseCOMObject(pFeat)
                                    pFeat = fCur.NextFeature
                                    If (pFeat Is Nothing) Then
                                        MsgLog.AddMessage("No valid selected features were found.", SEMessageType.mtWarning)
                                        Calculate = 0 : Exit Function
                                    End If
                                Loop
                            End If
                            ' The first valid feature seeds the extent and later features only
                            ' widen it. For example, envelopes (0,0)-(5,5) and (3,-2)-(8,4) give
                            ' MinX 0, MinY -2, MaxX 8 and MaxY 5.
                            MinX = pFeat.Extent.Envelope.LowerLeft.X
                            MinY = pFeat.Extent.Envelope.LowerLeft.Y
                            MaxX = pFeat.Extent.Envelope.UpperRight.X
                            MaxY = pFeat.Extent.Envelope.UpperRight.Y
                            ReleaseCOMObject(pFeat)
                            pFeat = fCur.NextFeature
                            Do While (Not pFeat Is Nothing)
                                If (Not pFeat.Shape Is Nothing) Then
                                    If (pFeat.Extent.Envelope.LowerLeft.X < MinX) Then MinX = pFeat.Extent.Envelope.LowerLeft.X
                                    If (pFeat.Extent.Envelope.LowerLeft.Y < MinY) Then MinY = pFeat.Extent.Envelope.LowerLeft.Y
                                    If (pFeat.Extent.Envelope.UpperRight.X > MaxX) Then MaxX = pFeat.Extent.Envelope.UpperRight.X
                                    If (pFeat.Extent.Envelope.UpperRight.Y > MaxY) Then MaxY = pFeat.Extent.Envelope.UpperRight.Y
                                End If
                                ReleaseCOMObject(pFeat)
                                pFeat = fCur.NextFeature
                            Loop
                            ' The reference cursor is released here because the same variable is
                            ' reused for the insert cursor later.
                            ReleaseCOMObject(fCur)
                        Else
                            ' Without the selection flag, the extent is that of the whole feature
                            ' class as an IGeoDataset.
                            gDS = RefFCI.FeatureClass
                            MinX = gDS.Extent.LowerLeft.X
                            MinY = gDS.Extent.LowerLeft.Y
                            MaxX = gDS.Extent.UpperRight.X
                            MaxY = gDS.Extent.UpperRight.Y
                        End If
                        ' Each bound is first passed to SERound and then stepped by dRoundValue
                        ' away from the data until it no longer lies inside the original extent.
                        ' Minimum bounds end at or below their old value and maximum bounds at or
                        ' above it. For example, if SERound gave 1300 for MinX 1234 with step 100,
                        ' one step down yields 1200; if it gave 1200 for MaxX 1234, one step up
                        ' yields 1300.
                        If (bSnap) Then
                            dXX = SERound(MinX, dRoundValue)
                            Do While dXX > MinX
                                dXX = dXX - dRoundValue
                            Loop
                            MinX = dXX
                            dXX = SERound(MinY, dRoundValue)
                            Do While dXX > MinY
                                dXX = dXX - dRoundValue
                            Loop
                            MinY = dXX
                            dXX = SERound(MaxX, dRoundValue)
                            Do While dXX < MaxX
                                dXX = dXX + dRoundValue
                            Loop
                            MaxX = dXX
                            dXX = SERound(MaxY, dRoundValue)
                            Do While dXX < MaxY
                                dXX = dXX + dRoundValue
                            Loop
                            MaxY = dXX
                        End If
                    ' Explicit coordinates are snapped with the same outward stepping as the
                    ' reference extent.
                    Case 2
                        If (bSnap) Then
                            dXY = SERound(MinX, dRoundValue)
                            Do While dXY > MinX
                                dXY = dXY - dRoundValue
                            Loop
                            MinX = dXY
                            dXY = SERound(MinY, dRoundValue)
                            Do While dXY > MinY
                                dXY = dXY - dRoundValue
                            Loop
                            MinY = dXY
                            dXY = SERound(MaxX, dRoundValue)
                            Do While dXY < MaxX
                                dXY = dXY + dRoundValue
                            Loop
                            MaxX = dXY
                            dXY = SERound(MaxY, dRoundValue)
                            Do While dXY < MaxY
                                dXY = dXY + dRoundValue
                            Loop
                            MaxY = dXY
                        End If
                End Select
                ' Runs after snapping and rejects an extent with zero width or zero height.
                If (MinX = MaxX Or MinY = MaxY) Then
                    MsgLog.AddMessage("Spatial extent is not valid (min x, max x, min y, max y): " & MinX & ", " & MaxX & ", " & MinY & ", " & MaxY, SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If

                StatusMessage = "Processing..."

                ' Resolves the output field indices through the field manager by name and type.
                ' Points use X and Y; lines use FromX, FromY, ToX and ToY; polygons use MinX,
                ' MaxX, MinY, MaxY, CenterX and CenterY. Every kind also uses the ID field.
                Select Case sGeom.ToUpper
                    Case "POINT"
                        fld.FeatureClassInterface = FCIOut
                        FIID = fld.GetFieldIndex(sID, esriFieldType.esriFieldTypeInteger, "", 30)
                        FILX = fld.GetFieldIndex("X", esriFieldType.esriFieldTypeDouble, "", 30)
                        FILY = fld.GetFieldIndex("Y", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIID = fld.GetFieldIndex(sID, esriFieldType.esriFieldTypeInteger, "", 30)
                        FILX = fld.GetFieldIndex("X", esriFieldType.esriFieldTypeDouble, "", 30)
                        FILY = fld.GetFieldIndex("Y", esriFieldType.esriFieldTypeDouble, "", 30)
                    Case "LINE"
                        FIID = fld.GetFieldIndex(sID, esriFieldType.esriFieldTypeInteger, "", 30)
                        fld.FeatureClassInterface = FCIOut
                        FILX = fld.GetFieldIndex("FromX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FILY = fld.GetFieldIndex("FromY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUX = fld.GetFieldIndex("ToX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUY = fld.GetFieldIndex("ToY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIID = fld.GetFieldIndex(sID, esriFieldType.esriFieldTypeInteger, "", 30)
                        FILX = fld.GetFieldIndex("FromX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FILY = fld.GetFieldIndex("FromY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUX = fld.GetFieldIndex("ToX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUY = fld.GetFieldIndex("ToY", esriFieldType.esriFieldTypeDouble, "", 30)
                    Case "POLYGON"
                        fld.FeatureClassInterface = FCIOut
                        FIID = fld.GetFieldIndex(sID, esriFieldType.esriFieldTypeInteger, "", 30)
                        FILX = fld.GetFieldIndex("MinX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUX = fld.GetFieldIndex("MaxX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FILY = fld.GetFieldIndex("MinY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUY = fld.GetFieldIndex("MaxY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FICX = fld.GetFieldIndex("CenterX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FICY = fld.GetFieldIndex("CenterY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIID = fld.GetFieldIndex(sID, esriFieldType.esriFieldTypeInteger, "", 30)
                        FILX = fld.GetFieldIndex("MinX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUX = fld.GetFieldIndex("MaxX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FILY = fld.GetFieldIndex("MinY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FIUY = fld.GetFieldIndex("MaxY", esriFieldType.esriFieldTypeDouble, "", 30)
                        FICX = fld.GetFieldIndex("CenterX", esriFieldType.esriFieldTypeDouble, "", 30)
                        FICY = fld.GetFieldIndex("CenterY", esriFieldType.esriFieldTypeDouble, "", 30)
                End Select

                ' bInsert starts True and only the overlap test changes it, so without overlap
                ' testing every generated feature is written.
                bInsert = True
                ' A single filter is reused for every candidate, and only its geometry changes.
                ' The overlap class's where clause also limits which features count as
                ' overlapping.
                If (bTestOverlap) Then
                    sFilt = New SpatialFilter
                    sFilt.GeometryField = FCIOut.FeatureClass.ShapeFieldName
                    sFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    sFilt.WhereClause = FCIOverlap.WhereClause
                End If

                ' Insert(True) asks for a buffered insert cursor. One feature buffer is reused for
                ' every feature, with its shape and values overwritten before each insert.
                fCur = FCIOut.FeatureClass.Insert(True)
                fBuf = FCIOut.FeatureClass.CreateFeatureBuffer
                ' The edit session and load-only mode are opened before any writes and closed
                ' after the final flush at the end of the Try block.
                FCIOut.StartEditing()
                FCIOut.StartLoadOnlyMode()

                Select Case sGeom.ToUpper
                    Case "POINT"
                        ' Points sit on the lattice intersections, counting both ends. For
                        ' example, MinX 0, MaxX 9 and dX 3 give Int(3)+1 = 4 columns at 0, 3, 6
                        ' and 9. With MaxX 10 there are still 4 columns, since 0+4*3 = 12 is not
                        ' below 10, so the last column stays at 9.
                        nPX = (Int((MaxX - MinX) / dX)) + 1
                        If (MinX + (nPX * dX) < MaxX) Then nPX = nPX + 1
                        nPY = (Int((MaxY - MinY) / dY)) + 1
                        If (MinY + (nPY * dY) < MaxY) Then nPY = nPY + 1
                        p1 = New Point
                        nPOut = 0
                        ' Rows run downward from MaxY, with row j at MaxY - j*dY. The top edge
                        ' always gets a row, while the bottom row can stop above MinY: for MinY
                        ' -1, MaxY 9 and dY 3 the rows are at 9, 6, 3 and 0.
                        For j = 0 To nPY - 1
                            ' Progress is the share of rows started, out of 100.
                            InformProgress(Int((j * 100) / nPY))
                            ' Yielding to the message loop keeps the interface responsive and lets
                            ' the cancel flag be set while the loops run.
                            Application.DoEvents()
                            For i = 0 To nPX - 1
                                ' With offset rows, the even rows (j = 0, 2, ...) shift right by
                                ' half a cell to give a staggered pattern. Shifted points can pass
                                ' MaxX: with 4 columns from 0 at dX 3, the last even-row point
                                ' lands at 10.5.
                                If (bOffsetRows) Then
                                    If (j Mod 2 = 0) Then
                                        p1.X = MinX + (i * dX) + dX * 0.5
                                    Else
                                        p1.X = MinX + (i * dX)
                                    End If
                                Else
                                    p1.X = MinX + (i * dX)
                                End If
                                p1.Y = MaxY - (j * dY)
                                If (bTestOverlap) Then
                                    sFilt.Geometry = p1
                                    If (FCIOverlap.FeatureClass.FeatureCount(sFilt) > 0) Then bInsert = True Else bInsert = False
                                End If
                                ' In offset mode this drops points beyond MaxX and otherwise keeps
                                ' the overlap result, or True when overlap testing is off. Because
                                ' bInsert is reassigned for every point, a dropped point does not
                                ' suppress the next one.
                                If (bOffsetRows) Then
                                    bInsert = (p1.X <= MaxX) AndAlso (bInsert OrElse Not bTestOverlap)
                                End If
                                If (bInsert) Then
                                    fBuf.Shape = p1
                                    fBuf.Value(FIID) = ID
                                    fBuf.Value(FILX) = p1.X
                                    fBuf.Value(FILY) = p1.Y
                                    fCur.InsertFeature(fBuf)
                                    Calculate = Calculate + 1
                                    ID = ID + 1
                                    nPOut = nPOut + 1
                                    ' The buffered cursor is flushed every 500 inserts, and the
                                    ' counter restarts after each flush.
                                    If (nPOut = 500) Then
                                        fCur.Flush()
                                        nPOut = 0
                                    End If
                                End If
                                ' Cancellation is checked after each point and ends both loops.
                                ' The flush and the end of editing below still run, so the
                                ' features already inserted are kept and their count is returned.
                                If G_CANCEL_ALL_PROCESSING Then Exit For
                            Next
                            If G_CANCEL_ALL_PROCESSING Then Exit For
                        Next
                    ' Writes nPY horizontal lines across the full width, then nPX vertical lines
                    ' over the full height. These use the same counts and positions as the
                    ' non-offset points, so the lines cross at every point position.
                    Case "LINE"
                        nPX = (Int((MaxX - MinX) / dX)) + 1
                        If (MinX + (nPX * dX) < MaxX) Then nPX = nPX + 1
                        nPY = (Int((MaxY - MinY) / dY)) + 1
                        If (MinY + (nPY * dY) < MaxY) Then nPY = nPY + 1
                        p1 = New Point
                        p2 = New Point
                        nPOut = 0
                        For j = 0 To nPY - 1
                            ' The denominator covers both loops. After the horizontal loop
                            ' finishes, j equals nPY, so the vertical loop's progress continues
                            ' from there.
                            InformProgress(Int((j * 100) / (nPY + nPX)))
                            Application.DoEvents()
                            p1.X = MinX : p1.Y = MaxY - (j * dY)
                            p2.X = MaxX : p2.Y = MaxY - (j * dY)
                            ' A new polyline is built for each feature, while p1 and p2 are reused
                            ' with their coordinates overwritten.
                            pl = New Polyline
                            pl.FromPoint = p1 : pl.ToPoint = p2
                            If (bTestOverlap) Then
                                sFilt.Geometry = pl
                                If (FCIOverlap.FeatureClass.FeatureCount(sFilt) > 0) Then bInsert = True Else bInsert = False
                            End If
                            If (bInsert) Then
                                fBuf.Shape = pl
                                fBuf.Value(FIID) = ID
                                fBuf.Value(FILX) = p1.X
                                fBuf.Value(FILY) = p1.Y
                                fBuf.Value(FIUX) = p2.X
                                fBuf.Value(FIUY) = p2.Y
                                fCur.InsertFeature(fBuf)
                                Calculate = Calculate + 1
                                ID = ID + 1
                                nPOut = nPOut + 1
                                If (nPOut = 500) Then
                                    fCur.Flush()
                                    nPOut = 0
                                End If
                            End If
                            If G_CANCEL_ALL_PROCESSING Then Exit For
                        Next
                        For i = 0 To nPX - 1
                            ' Adding j, which is nPY once the first loop has completed, makes the
                            ' percentage keep rising through the vertical lines.
                            InformProgress(Int((i + j) * 100 / (nPY + nPX)))
                            Application.DoEvents()
                            ' Vertical lines run from MinY to MaxY at each column, matching the
                            ' point columns MinX + i*dX.
                            p1.X = MinX + (i * dX) : p1.Y = MinY
                            p2.X = MinX + (i * dX) : p2.Y = MaxY
                            pl = New Polyline
                            pl.FromPoint = p1 : pl.ToPoint = p2
                            If (bTestOverlap) Then
                                sFilt.Geometry = pl
                                If (FCIOverlap.FeatureClass.FeatureCount(sFilt) > 0) Then bInsert = True Else bInsert = False
                            End If
                            If (bInsert) Then
                                fBuf.Shape = pl
                                fBuf.Value(FIID) = ID
                                fBuf.Value(FILX) = p1.X
                                fBuf.Value(FILY) = p1.Y
                                fBuf.Value(FIUX) = p2.X
                                fBuf.Value(FIUY) = p2.Y
                                fCur.InsertFeature(fBuf)
                                Calculate = Calculate + 1
                                ID = ID + 1
                                nPOut = nPOut + 1
                                If (nPOut = 500) Then
                                    fCur.Flush()
                                    nPOut = 0
                                End If
                            End If
                            If G_CANCEL_ALL_PROCESSING Then Exit For
                        Next
                    Case "POLYGON"
                        ' Cells fill the intervals between lattice lines, so there is no +1 here;
                        ' one cell is added when the division leaves a remainder. For example,
                        ' MinX 0, MaxX 10 and dX 3 give Int = 3, and since 9 < 10 there are 4
                        ' cells covering 0 to 12. With MaxX 9 there are exactly 3 cells. Cells can
                        ' therefore extend past MaxX and below MinY.
                        nPX = Int((MaxX - MinX) / dX)
                        If (MinX + (nPX * dX) < MaxX) Then nPX = nPX + 1
                        nPY = Int((MaxY - MinY) / dY)
                        If (MinY + (nPY * dY) < MaxY) Then nPY = nPY + 1
                        p1 = New Point
                        p2 = New Point
                        p3 = New Point
                        p4 = New Point
                        nPOut = 0
                        For j = 0 To nPY - 1
                            InformProgress(Int((j * 100) / nPY))
                            Application.DoEvents()
                            For i = 0 To nPX - 1
                                ' For column i and row j, counted down from MaxY: p1 is the
                                ' lower-right corner, p2 the upper-right, p3 the upper-left and p4
                                ' the lower-left. The ring is closed by adding p1 again.
                                p1.X = MinX + ((i + 1) * dX) : p1.Y = MaxY - ((j + 1) * dY)
                                p2.X = MinX + ((i + 1) * dX) : p2.Y = MaxY - (j * dY)
                                p3.X = MinX + (i * dX) : p3.Y = MaxY - (j * dY)
                                p4.X = MinX + (i * dX) : p4.Y = MaxY - ((j + 1) * dY)
                                PC2 = New Polygon
                                PC = PC2
                                PC.AddPoint(p1)
                                PC.AddPoint(p2)
                                PC.AddPoint(p3)
                                PC.AddPoint(p4)
                                PC.AddPoint(p1)
                                ' Simplifies the new polygon while keeping its start point, so the
                                ' ring is a proper closed shape before it is tested or stored.
                                PC2.SimplifyPreserveFromTo()
                                If (bTestOverlap) Then
                                    sFilt.Geometry = PC2
                                    If (FCIOverlap.FeatureClass.FeatureCount(sFilt) > 0) Then bInsert = True Else bInsert = False
                                End If
                                If (bInsert) Then
                                    fBuf.Shape = PC2
                                    fBuf.Value(FIID) = ID
                                    ' The attributes come from the corners: p3 gives the minimum X
                                    ' and the maximum Y, p1 gives the maximum X and the minimum Y,
                                    ' and the center is their average. For example, cell i=0, j=0
                                    ' with MinX 0, MaxY 9 and dX = dY = 3 stores MinX 0, MaxX 3,
                                    ' MinY 6, MaxY 9 and center (1.5, 7.5).
                                    fBuf.Value(FILX) = p3.X
                                    fBuf.Value(FIUX) = p1.X
                                    fBuf.Value(FILY) = p1.Y
                                    fBuf.Value(FIUY) = p3.Y
                                    fBuf.Value(FICX) = (p3.X + p1.X) / 2
                                    fBuf.Value(FICY) = (p3.Y + p1.Y) / 2
                                    fCur.InsertFeature(fBuf)
                                    Calculate = Calculate + 1
                                    ID = ID + 1
                                    nPOut = nPOut + 1
                                    If (nPOut = 500) Then
                                        fCur.Flush()
                                        nPOut = 0
                                    End If
                                End If
                                If G_CANCEL_ALL_PROCESSING Then Exit For
                            Next
                            If G_CANCEL_ALL_PROCESSING Then Exit For
                        Next
                End Select
                ' The final flush writes any remainder of fewer than 500 features. Load-only mode
                ' and the edit session then close in reverse order of opening.
                fCur.Flush()
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()
            Catch ex As Exception
                ' The global error flag is set. In debug mode the error is shown and swallowed, so
                ' Calculate returns the count reached so far; otherwise the exception is rethrown.
                G_ERROR = True : If G_DEBUG Then Call ShowErrorMessage(ex) Else Throw
            Finally
                ' Runs on every exit, including the early Exit Function returns from validation.
                ' It releases the buffer and cursor, clears the status text and resets progress to
                ' 0.
                ReleaseCOMObject(fBuf)
                ReleaseCOMObject(fCur)
                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function
#End Region
    End Class
End Namespace
