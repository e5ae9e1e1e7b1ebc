Option Explicit On
Option Strict On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Divides each polygon of the input class into sixteen quarter-quarter-section polygons in the
    ''' output class. ProcessSection takes no arguments and works through the fields Coords,
    ''' EnvXMin..EnvYMax, VX/VY and OutPolys, so Calculate must set them before each call, and one
    ''' instance handles one section at a time.
    ''' </summary>
    Friend Class VTPLSSDivider
        Inherits BTProgressMonitor

        Private FCI As UTFeatureClassInterface              'This is the Section feature class interface
        Private FCIOut As UTFeatureClassInterface           'This is the Quarter-Section feature class interface
        Private bCopyFlds As Boolean = False                'Indicates whether the attributes of the original target should be copied to the new features contained by the output 
        Private bQS As Boolean = False                      'Indicates whether the output feature class is a collection of quarter-section polygons
        Private bQQS As Boolean = False                     'Indicates whether the output feature class is a collection of quarter-quarter-section polygons
        Private Coords(,) As Double                         'Boundary coordinates for the polygon being processed
        ''' <summary>
        ''' Rim vertex positions: 0 is the SW corner, 1-3 the west splits south to north, 4 the NW
        ''' corner, 5-7 the north splits west to east, 8 the NE corner, 9-11 the east splits north
        ''' to south, 12 the SE corner, and 13-15 the south splits east to west.
        ''' </summary>
        Private VX() As Double
        Private VY() As Double
        ''' <summary>
        ''' Indexes 0-11 are the rim pieces numbered clockwise from the SW corner, and 12-15 are the
        ''' four interior pieces. Calculate reads them out of order so that the output follows the
        ''' label order.
        ''' </summary>
        Private OutPolys() As ESRI.ArcGIS.Geometry.IPolygon
        Private OutPntColl() As ESRI.ArcGIS.Geometry.IPointCollection
        ''' <summary>
        ''' The edge walks divide each edge length by a literal 4.0 but stop after NParts - 1
        ''' splits, so changing this value alone changes the count without changing the spacing.
        ''' </summary>
        Private NParts As Integer = 4                       'The number of parts each edge of the section is divided into
        Private EnvXMin As Double                           'The XMin property of the envelope containing the input polygon
        Private EnvXMax As Double                           'The XMax property of the envelope containing the input polygon
        Private EnvYMin As Double                           'The YMin property of the envelope containing the input polygon
        Private EnvYMax As Double                           'The YMax property of the envelope containing the input polygon

        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                ' Nothing is ignored, so the interface set earlier stays in place.
                If value Is Nothing Then Exit Property

                FCI = value
            End Set
        End Property

        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If value Is Nothing Then Exit Property

                FCIOut = value
            End Set
        End Property

        Friend WriteOnly Property CopyAttributeFields() As Boolean
            Set(ByVal value As Boolean)
                bCopyFlds = value
            End Set
        End Property

        Friend WriteOnly Property OutputQuarterSections() As Boolean
            Set(ByVal value As Boolean)
                bQS = value

                ' The two output modes exclude each other and the last setter wins. With neither
                ' set, both flags are False and the quarter-quarter path runs.
                bQQS = Not bQS
            End Set
        End Property

        Friend WriteOnly Property OutputQuarterQuarterSections() As Boolean
            Set(ByVal value As Boolean)
                bQQS = value

                bQS = Not bQQS
            End Set
        End Property

        Friend Function Calculate() As Integer
            'Returns the number of features divided
            'Returns -1 if an error is encountered

            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                ' A missing class returns 0 with ErrorCode 1; a non-polygon class below returns
                ' -1.
                ErrorCode = 1
                MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgLog.AddMessage("The input feature class is not a polygon feature class.", SEMessageType.mtError)
                Return -1
            End If
            If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgLog.AddMessage("The output feature class is not a point feature class.", SEMessageType.mtError)
                Return -1
            End If

            Dim IFCur As IFeatureCursor = Nothing
            Dim IFCurs As IFeatureCursor = Nothing
            Dim IFeat As IFeature
            Dim IGeomBag As IGeometryBag
            Dim IGeomColl As IGeometryCollection
            Dim IFBuff As IFeatureBuffer = Nothing

            Dim lRecCount, i, iCnt As Integer
            Dim lOutCnt As Integer = 0
            Dim lOutField As Integer
            Dim lOutFieldArea As Integer
            Dim lFeatCntr As Integer

            Dim bIsInnerRing As Boolean = False
            Dim bEmptyPoly As Boolean = False
            Dim bEditing As Boolean = False
            Dim bLoadOnly As Boolean = False

            Dim lFldMap(,) As Integer = Nothing
            Dim lFldUbound As Integer
            Dim j As Integer
            Try
                IFCur = FCI.GetFeatureCursor(Nothing)
                lRecCount = FCI.FeatureCount
                If lRecCount = 0 Then
                    Return 0
                End If

                'Copy fields from the Target Feature to the output polygon fc
                If bCopyFlds Then
                    ' If the field copy returns no map, copying stays off for this run and for
                    ' later calls on this instance.
                    bCopyFlds = False
                    lFldMap = ModVectorTools.CopyFCFieldsToNewFC(FCI, FCIOut)
                    If Not lFldMap Is Nothing Then
                        bCopyFlds = True
                        lFldUbound = lFldMap.GetUpperBound(0)
                        MsgLog.AddMessage("The values in the copied fields may not accurately reflect the characteristics associated with that point location. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
                    End If
                End If

                'Add fields to the output feature class
                If bQS Then
                    ' The ID field width of 4 fits the four-letter codes such as "SWSW".
                    lOutField = Utilities.AddNewField("QSID", FCIOut, esriFieldType.esriFieldTypeString, 4, 0)
                    lOutFieldArea = Utilities.AddNewField("QSAREA", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                Else
                    lOutField = Utilities.AddNewField("QQSID", FCIOut, esriFieldType.esriFieldTypeString, 4, 0)
                    lOutFieldArea = Utilities.AddNewField("QQSAREA", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If

                ' The insert cursor buffers rows until Flush. IFBuff is reused, and each
                ' InsertFeature writes the buffer's current values.
                IFCurs = FCIOut.FeatureClass.Insert(True)
                IFBuff = FCIOut.FeatureClass.CreateFeatureBuffer()

                FCIOut.StartEditing()
                bEditing = True
                FCIOut.StartLoadOnlyMode()
                bLoadOnly = True

                IFeat = IFCur.NextFeature()
                StatusMessage = "Dividing sections..."

                lFeatCntr = 0
                lOutCnt = 1
                iCnt = 0
                Do Until IFeat Is Nothing
                    ' lOutCnt starts at 1 and counts every input feature, skipped ones included.
                    ' Example: the 50th of 200 reports 25.
                    InformProgress(CInt(lOutCnt * 100 / lRecCount))

                    If Not IFeat.Shape Is Nothing Then
                        If Not IFeat.Shape.IsEmpty Then
                            Dim pPoly As IPolygon4 = CType(IFeat.Shape, IPolygon4)
                            ' Simplifying first gives consistent ring orientation, so
                            ' ExteriorRingBag classifies rings correctly. The envelope read next
                            ' is taken after simplification.
                            pPoly.SimplifyPreserveFromTo()

                            EnvXMin = pPoly.Envelope.XMin
                            EnvXMax = pPoly.Envelope.XMax
                            EnvYMin = pPoly.Envelope.YMin
                            EnvYMax = pPoly.Envelope.YMax

                            IGeomBag = pPoly.ExteriorRingBag
                            IGeomColl = CType(IGeomBag, IGeometryCollection)
                            ' A polygon with no exterior ring or with several exterior rings is
                            ' not divided. Holes in a single-ring polygon are ignored because only
                            ' the exterior ring is read.
                            If IGeomColl.GeometryCount = 0 Then
                                bEmptyPoly = True
                            ElseIf IGeomColl.GeometryCount > 1 Then
                                bIsInnerRing = True
                            Else
                                Dim IPnts As ESRI.ArcGIS.Geometry.IRing = CType(IGeomColl.Geometry(0), ESRI.ArcGIS.Geometry.IRing)
                                Coords = ModVectorTools.GetCoordinateArray(IPnts)
                                ' ProcessSection reads Coords and the envelope values set just
                                ' above.
                                If ProcessSection() Then
                                    'Insert the subdivided polygons

                                    Dim pArea As IArea = DirectCast(OutPolys(0), IArea)
                                    ' Each section yields sixteen inserts in label order, one
                                    ' quarter at a time (SW, NW, NE, SE). That is why the OutPolys
                                    ' indexes jump.
                                    IFBuff.Shape = OutPolys(0)
                                    IFBuff.Value(lOutField) = "SWSW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        ' Column 0 of lFldMap is the input field index and column
                                        ' 1 the output field index. All sixteen pieces get the
                                        ' same section values.
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(1), IArea)
                                    IFBuff.Shape = OutPolys(1)
                                    IFBuff.Value(lOutField) = "NWSW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(12), IArea)
                                    IFBuff.Shape = OutPolys(12)
                                    IFBuff.Value(lOutField) = "NESW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(11), IArea)
                                    IFBuff.Shape = OutPolys(11)
                                    IFBuff.Value(lOutField) = "SESW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(2), IArea)
                                    IFBuff.Shape = OutPolys(2)
                                    IFBuff.Value(lOutField) = "SWNW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(3), IArea)
                                    IFBuff.Shape = OutPolys(3)
                                    IFBuff.Value(lOutField) = "NWNW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(4), IArea)
                                    IFBuff.Shape = OutPolys(4)
                                    IFBuff.Value(lOutField) = "NENW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(13), IArea)
                                    IFBuff.Shape = OutPolys(13)
                                    IFBuff.Value(lOutField) = "SENW"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(14), IArea)
                                    IFBuff.Shape = OutPolys(14)
                                    IFBuff.Value(lOutField) = "SWNE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(5), IArea)
                                    IFBuff.Shape = OutPolys(5)
                                    IFBuff.Value(lOutField) = "NWNE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(6), IArea)
                                    IFBuff.Shape = OutPolys(6)
                                    IFBuff.Value(lOutField) = "NENE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(7), IArea)
                                    IFBuff.Shape = OutPolys(7)
                                    IFBuff.Value(lOutField) = "SENE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(10), IArea)
                                    IFBuff.Shape = OutPolys(10)
                                    IFBuff.Value(lOutField) = "SWSE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(15), IArea)
                                    IFBuff.Shape = OutPolys(15)
                                    IFBuff.Value(lOutField) = "NWSE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(8), IArea)
                                    IFBuff.Shape = OutPolys(8)
                                    IFBuff.Value(lOutField) = "NESE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    pArea = CType(OutPolys(9), IArea)
                                    IFBuff.Shape = OutPolys(9)
                                    IFBuff.Value(lOutField) = "SESE"
                                    IFBuff.Value(lOutFieldArea) = pArea.Area
                                    If bCopyFlds Then
                                        For j = 0 To lFldUbound
                                            IFBuff.Value(lFldMap(j, 1)) = IFeat.Value(lFldMap(j, 0))
                                        Next
                                    End If
                                    IFCurs.InsertFeature(IFBuff)

                                    ' i counts sections, not features, so a flush happens every
                                    ' 500 sections, which is 8000 features.
                                    i += 1
                                    If i = 500 Then
                                        IFCurs.Flush()
                                        i = 0
                                    End If
                                    ' Lets the form repaint and lets the cancel flag checked below
                                    ' be set.
                                    System.Windows.Forms.Application.DoEvents()
                                    lFeatCntr += 1
                                    iCnt += 1

                                End If      'If ProcessSection() Then
                            End If
                        End If
                    End If

                    ' Each feature is released before the next one is fetched, so only one COM
                    ' reference is held at a time.
                    ReleaseCOMObject(IFeat)
                    IFeat = IFCur.NextFeature
                    lOutCnt += 1


                    ' On cancel the loop exits normally, so the remaining rows are flushed,
                    ' editing stops, and the count so far is returned.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                Loop
                IFCurs.Flush()

                ' Load-only mode ends before the edit session, the reverse of the order in which
                ' they were started.
                FCIOut.StopLoadOnlyMode()
                bLoadOnly = False
                FCIOut.StopEditing()
                bEditing = False

                ' This counts sections divided, not features written, which is sixteen per
                ' section. Skipped sections are not counted.
                Return iCnt
            Catch ex As Exception
                G_ERROR = True
                ' In debug mode the error is shown and the function ends without a Return, which
                ' yields 0.
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                If bLoadOnly Then FCIOut.StopLoadOnlyMode()
                If bEditing Then FCIOut.StopEditing()
                ReleaseCOMObject(IFCurs)
                ReleaseCOMObject(IFBuff)
                ReleaseCOMObject(IFCur)

                StatusMessage = ""

                ' This runs on every exit, including the early Return 0 when the input is empty.
                InformProgress(0)
            End Try

        End Function

        ''' <summary>
        ''' Assumes a four-cornered section whose edges run roughly west, north, east and south. Any
        ''' exception inside, such as a corner index left at -1, ends in False and is not
        ''' propagated.
        ''' </summary>
        Private Function ProcessSection() As Boolean
            'Divides the section held in Coords() into the sixteen quarter-quarter-section polygons of OutPolys()
            'Occasionally the coordinate array results in a situation where a single vertex is identified as more than
            '   one corner of the section.  If the corners cannot be made unique the function returns FALSE to indicate
            '   the processing could not be completed.
            'Occasionally the segments splitting the Section into its components will intersect outside the envelope
            '   of the Section.  In such an instance the function also returns FALSE.

            Dim dCentroidX, dCentroidY As Double
            Dim j, i As Integer
            Dim dPrevX As Double
            Dim lisY, lisX, lingY, lingX As Integer         'Indexes of the corners of the section within Coords()
            Dim liseNW, liseNE, liseSE As Integer           'Indexes of the corners of the section within NewQPnts()
            Dim lMinX, lMaxX, lMinY, lMaxY As Integer       'Indexes of the vertexes with the extreme X and Y values
            Dim bIsClockwise As Boolean
            Dim s0 As Integer
            Dim dStartX, dStartY As Double

            Dim dXs() As Double

            Dim GIntersection As GardaTia.RENVILIA.Geometry.CGSegmentIntersection
            Dim vertColl As UTCoordinateCollection
            Dim NewQPnts(,) As Double                       'Stores the coordinates of the section rim in order
            Dim iT As Integer
            Dim dPt As Double
            Dim pPnt As IPoint

            Dim NewPnts As Integer
            Dim TmpX, TmpY As Double
            Dim lPlyCntr As Integer
            Dim dQuarterDiv As Double

            Try
                'Initialize the intersection class
                GIntersection = New GardaTia.RENVILIA.Geometry.CGSegmentIntersection

                ' Collects the south-edge tail of the SWSW piece during the south walk.
                vertColl = New UTCoordinateCollection(False, 1000)

                'Find the centroid for the Section
                '   ...this formula is not ideal, but acceptable because only a centroid location estimate is needed.
                For i = 0 To Coords.GetUpperBound(0) - 1
                    dCentroidX += Coords(i, 0)    'Sum the x Coordinates
                    dCentroidY += Coords(i, 1)    'Sum the y Coordinates
                Next i
                ' The sum skips the last row of Coords and divides by its upper bound. Example: 5
                ' rows, where the last repeats the first, average the 4 distinct vertexes.
                dCentroidX = dCentroidX / (Coords.GetUpperBound(0))
                dCentroidY = dCentroidY / (Coords.GetUpperBound(0))

                'find the distance FROM centroid FOR all coords
                ReDim dXs(Coords.GetUpperBound(0) - 1)
                For i = 0 To Coords.GetUpperBound(0) - 1
                    ' The farthest vertex from the centroid within each quadrant is taken as that
                    ' quadrant's corner.
                    dXs(i) = ModVectorTools.DistanceBetweenCoords(dCentroidX, dCentroidY, Coords(i, 0), Coords(i, 1))
                Next i

                'Find the four corner points of the section
                lisY = -1
                lingY = -1
                lisX = -1
                lingX = -1
                For i = 0 To Coords.GetUpperBound(0) - 1
                    ' Comparisons are strict, so a vertex lying exactly on the centroid's x or y
                    ' is never taken as a corner.
                    If Coords(i, 0) < dCentroidX AndAlso Coords(i, 1) < dCentroidY Then     'Find Southwest point
                        If lisY = -1 Then
                            lisY = i
                        Else
                            If dXs(i) > dXs(lisY) Then lisY = i
                        End If
                    ElseIf Coords(i, 0) < dCentroidX AndAlso Coords(i, 1) > dCentroidY Then 'Find Northwest point
                        If lisX = -1 Then
                            lisX = i
                        Else
                            If dXs(i) > dXs(lisX) Then lisX = i
                        End If
                    ElseIf Coords(i, 0) > dCentroidX AndAlso Coords(i, 1) > dCentroidY Then 'Find Northeast point
                        If lingY = -1 Then
                            lingY = i
                        Else
                            If dXs(i) > dXs(lingY) Then lingY = i
                        End If
                    ElseIf Coords(i, 0) > dCentroidX AndAlso Coords(i, 1) < dCentroidY Then 'Find the Southeast point
                        If lingX = -1 Then
                            lingX = i
                        Else
                            If dXs(i) > dXs(lingX) Then lingX = i
                        End If
                    End If
                Next

                ' This also fires when two quadrants held no vertex, since both indexes are still
                ' -1.
                If lisY = lingY OrElse lisY = lisX OrElse lisY = lingX OrElse lingY = lisX OrElse lingY = lingX OrElse lisX = lingX Then
                    'It is possible to get the same corner defined twice or even three times.
                    'This indicates that the curvature of the section is extreme AND/OR the centroid
                    '   of the section is significantly removed from the true centerline of the section
                    'In this case, an alternative must be found from the products and ratios of the coordinates...

                    Dim dX() As Double      'Stores correlated x*y values
                    Dim dZ() As Double      'Stores correlated x/y values
                    ReDim dX(Coords.GetUpperBound(0))
                    ReDim dZ(Coords.GetUpperBound(0))
                    For i = 0 To Coords.GetUpperBound(0)
                        ' x * y grows toward the north-east and x / y grows toward the south-east
                        ' only while all coordinates are positive, so this ranking rests on that.
                        dX(i) = Coords(i, 0) * Coords(i, 1) : dZ(i) = Coords(i, 0) / Coords(i, 1)
                    Next i

                    Dim dMin, dMax, dMin2, dMax2 As Double  'Stores min, max values
                    dMin = dX(0) : dMax = dX(0)     'Initialize dMin and dMax to 0th index
                    dMin2 = dZ(0) : dMax2 = dZ(0)   'Initialize dMin2 and dMax2 to 0th index
                    For i = 1 To Coords.GetUpperBound(0)
                        If dX(i) < dMin Then
                            dMin = dX(i)        'Overwrite with this value
                            lisY = i            'THIS PT CORRESPONDS TO THE SW CORNER
                        ElseIf dX(i) > dMax Then
                            dMax = dX(i)        'Overwrite with this value
                            lingY = i           'THIS Pt CORRESPONDS TO THE NE CORNER
                        End If
                        If dZ(i) < dMin2 Then
                            dMin2 = dZ(i)       'Overwrite with this value
                            lisX = i            'THIS Pt CORRESPONDS TO THE NW CORNER
                        ElseIf dZ(i) > dMax2 Then
                            dMax2 = dZ(i)       'Overwrite with this value
                            lingX = i           'THIS Pt CORRESPONDS TO THE SE CORNER
                        End If
                    Next
                End If

                If lisY = lingY OrElse lisY = lisX OrElse lisY = lingX OrElse lingY = lisX OrElse lingY = lingX OrElse lisX = lingX Then
                    'Still not unique: use the vertexes with the extreme X and Y values
                    Dim dMinX, dMaxX, dMinY, dMaxY As Double
                    dMinX = Coords(0, 0)
                    dMaxX = Coords(0, 0)
                    dMinY = Coords(0, 1)
                    dMaxY = Coords(0, 1)
                    ' The index variables start at 0, so if vertex 0 is already the extreme it
                    ' keeps index 0.
                    For i = 1 To Coords.GetUpperBound(0)
                        If Coords(i, 0) < dMinX Then
                            dMinX = Coords(i, 0)
                            lMinX = i
                        ElseIf Coords(i, 0) > dMaxX Then
                            dMaxX = Coords(i, 0)
                            lMaxX = i
                        End If
                        If Coords(i, 1) < dMinY Then
                            dMinY = Coords(i, 1)
                            lMinY = i
                        ElseIf Coords(i, 1) > dMaxY Then
                            dMaxY = Coords(i, 1)
                            lMaxY = i
                        End If
                    Next
                    ' The westmost vertex becomes lisY, the eastmost lingY, the northmost lisX and
                    ' the southmost lingX.
                    lisY = lMinX
                    lingY = lMaxX
                    lisX = lMaxY
                    lingX = lMinY
                End If

                ' After both repairs the four corners must still be distinct; otherwise the
                ' section is left undivided.
                If lisY = lingY OrElse lisY = lisX OrElse lisY = lingX OrElse lingY = lisX OrElse lingY = lingX OrElse lisX = lingX Then
                    'If the repairs failed to bring each vertex to a unique index value then
                    '   the polygon must be ill-formed and the process ends...
                    Return False   'Section cannot be divided
                End If

                '*****--'****--'*****
                'Robustify the polygon such that the order is clockwise
                'before subdividing the Section.
                bIsClockwise = ModVectorTools.IsPolygonClockwise(Coords)
                ' Row 0 holds the SW corner, rows 1 to UBound hold the walk, and the last row
                ' repeats the SW corner to close the rim. Example: Coords with UBound 4 gives
                ' NewQPnts rows 0 to 5.
                ReDim NewQPnts(Coords.GetUpperBound(0) + 1, 1)
                NewQPnts(0, 0) = Coords(lisY, 0)
                NewQPnts(0, 1) = Coords(lisY, 1)
                j = 1
                s0 = 0

                ' NewQPnts is always filled clockwise from the SW corner, whatever the input
                ' ring's direction. This way the edge walks below always meet west, north, east
                ' and south in that order.
                If bIsClockwise Then
                    i = lisY + 1
                    ' Wraps past the last row back to row 0, so the walk may start at any vertex.
                    If i > Coords.GetUpperBound(0) Then i = 0
                    Do While j <= (Coords.GetUpperBound(0) + 1)
                        NewQPnts(j, 0) = Coords(i, 0)
                        NewQPnts(j, 1) = Coords(i, 1)
                        If i = lisX Then liseNW = j         'Record where the NW corner will be
                        If i = lingY Then liseNE = j        'Record where the NE corner will be
                        If i = lingX Then liseSE = j        'Record where the SE corner will be
                        j += 1
                        If j > Coords.GetUpperBound(0) Then Exit Do
                        i += 1
                        If i > Coords.GetUpperBound(0) Then i = 0
                    Loop
                Else
                    i = lisY - 1
                    If i < 0 Then i = Coords.GetUpperBound(0)
                    Do While j <= (Coords.GetUpperBound(0) + 1)
                        NewQPnts(j, 0) = Coords(i, 0)
                        NewQPnts(j, 1) = Coords(i, 1)
                        If i = lisX Then liseNW = j         'Record where the NW corner will be
                        If i = lingY Then liseNE = j        'Record where the NE corner will be
                        If i = lingX Then liseSE = j        'Record where the SE corner will be
                        j += 1
                        If j > Coords.GetUpperBound(0) Then Exit Do
                        i -= 1
                        If i < 0 Then i = Coords.GetUpperBound(0)
                    Loop
                End If

                'Join the rim polygon back up
                dStartX = NewQPnts(0, 0)
                dStartY = NewQPnts(0, 1)
                NewQPnts(NewQPnts.GetUpperBound(0), 0) = dStartX
                NewQPnts(NewQPnts.GetUpperBound(0), 1) = dStartY

                ' These are rebuilt for every section, which drops the previous section's pieces.
                ReDim VX(24)
                ReDim VY(24)
                ReDim OutPolys(15)
                ReDim OutPntColl(15)

                'Section components now found in order
                If Not bQS Then   'Forming here only if the desired output is quarter-quarter sections...
                    For lPlyCntr = 0 To 15
                        OutPolys(lPlyCntr) = New ESRI.ArcGIS.Geometry.PolygonClass
                        OutPntColl(lPlyCntr) = DirectCast(OutPolys(lPlyCntr), IPointCollection)
                    Next lPlyCntr

                    Dim AreaTot As Double

                    'Set first point to the SW corner
                    lPlyCntr = 0
                    VX(0) = NewQPnts(0, 0)
                    VY(0) = NewQPnts(0, 1)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(VX(0), VY(0))

                    'Add vertex to the OutPntColl
                    OutPntColl(lPlyCntr).AddPoint(pPnt)

                    j = 1

                    'Calculate points along the west edge...
                    AreaTot = 0
                    For i = s0 To liseNW - 1
                        AreaTot += ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Next i
                    ' AreaTot holds edge length here, not area; each quarter is one fourth of the
                    ' rim length between the two corners.
                    dQuarterDiv = AreaTot / 4.0

                    'Captures length of polygon to each point and finds an associated point
                    dPrevX = 0.0 : NewPnts = 0
                    i = s0
                    dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Do
                        ' Using >= places a split that lands exactly on a vertex at the end of the
                        ' current segment.
                        If dPrevX + dPt >= dQuarterDiv Then
                            'split the segment here
                            TmpX = NewQPnts(i + 1, 0) - NewQPnts(i, 0)
                            TmpY = NewQPnts(i + 1, 1) - NewQPnts(i, 1)
                            ' Worked example: a 1320-unit edge in one segment has dQuarterDiv 330,
                            ' so the first split lies at 330/1320 of the segment. After the
                            ' overwrite, the next split lies at 330/990 of what is left, and so
                            ' on.
                            VX(j) = NewQPnts(i, 0) + ((dQuarterDiv - dPrevX) / dPt) * TmpX
                            VY(j) = NewQPnts(i, 1) + ((dQuarterDiv - dPrevX) / dPt) * TmpY

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Move the segment counter to the next polygon
                            lPlyCntr += 1

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Store the new point in the NewQPnts array at index i
                            NewQPnts(i, 0) = VX(j)
                            NewQPnts(i, 1) = VY(j)
                            'Reference segment potion of the array to the next value
                            j += 1
                            NewPnts += 1
                            ' Only NParts - 1 splits are made per edge. The corner itself is added
                            ' after the loop, so the walk never needs to reach the corner row.
                            If NewPnts = NParts - 1 Then Exit Do    'Exit once all the points along this path of the array are found
                            'Reset distance traveled on old segment and set to additional distance
                            '   traveled on new segment
                            dPt = dPt - (dQuarterDiv - dPrevX)
                            dPrevX = 0
                            Continue Do
                        End If

                        ' No split falls in this segment, so its end vertex belongs to the current
                        ' piece and its full length counts toward the next quarter.
                        dPrevX = dPrevX + dPt

                        pPnt = New ESRI.ArcGIS.Geometry.PointClass
                        pPnt.PutCoords(NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                        OutPntColl(lPlyCntr).AddPoint(pPnt)

                        i += 1

                        dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))

                    Loop

                    '---End Calculations for the West Rim---
                    'add the NW corner vertex
                    VX(j) = NewQPnts(liseNW, 0)
                    VY(j) = NewQPnts(liseNW, 1)

                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(VX(j), VY(j))
                    OutPntColl(lPlyCntr).AddPoint(pPnt)

                    j += 1

                    'Calculate points along the north edge of the Section
                    AreaTot = 0.0   'Reset variable
                    For i = liseNW To liseNE - 1
                        AreaTot += ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Next i
                    'Calculates section division based on quarters
                    dQuarterDiv = AreaTot / 4.0

                    'Captures length of polygon to each point and finds an associated point
                    dPrevX = 0.0 : NewPnts = 0
                    i = liseNW
                    dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Do
                        If dPrevX + dPt >= dQuarterDiv Then
                            'split the segment here
                            TmpX = NewQPnts(i + 1, 0) - NewQPnts(i, 0)
                            TmpY = NewQPnts(i + 1, 1) - NewQPnts(i, 1)
                            VX(j) = NewQPnts(i, 0) + ((dQuarterDiv - dPrevX) / dPt) * TmpX
                            VY(j) = NewQPnts(i, 1) + ((dQuarterDiv - dPrevX) / dPt) * TmpY

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Move the segment counter to the next polygon
                            lPlyCntr += 1

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Store the new point in the NewQPnts array at index i
                            NewQPnts(i, 0) = VX(j)
                            NewQPnts(i, 1) = VY(j)
                            'Reference segment potion of the array to the next value
                            j += 1
                            NewPnts += 1
                            If NewPnts = NParts - 1 Then Exit Do    'Exit once all the points along this path of the array are found
                            'Reset distance traveled on old segment and set to additional distance
                            '   traveled on new segment
                            dPt = dPt - (dQuarterDiv - dPrevX)
                            dPrevX = 0
                            Continue Do
                        End If

                        dPrevX = dPrevX + dPt

                        pPnt = New ESRI.ArcGIS.Geometry.PointClass
                        pPnt.PutCoords(NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                        OutPntColl(lPlyCntr).AddPoint(pPnt)

                        i += 1

                        dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Loop

                    '---Complete Calculations for the North Rim---
                    'add the NE corner vertex to end the North Rim
                    VX(j) = NewQPnts(liseNE, 0)
                    VY(j) = NewQPnts(liseNE, 1)

                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(VX(j), VY(j))
                    OutPntColl(lPlyCntr).AddPoint(pPnt)

                    j += 1

                    'Calculate points along the east edge of the Section
                    '   Determine distance traveled in the path segment
                    AreaTot = 0
                    For i = liseNE To liseSE - 1
                        AreaTot += ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Next i
                    'Length of each segment of the Section edge
                    dQuarterDiv = AreaTot / 4.0

                    'Captures length of polygon to each point and finds an associated point
                    dPrevX = 0.0 : NewPnts = 0
                    i = liseNE
                    dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Do
                        If dPrevX + dPt >= dQuarterDiv Then
                            'split the segment here
                            TmpX = NewQPnts(i + 1, 0) - NewQPnts(i, 0)
                            TmpY = NewQPnts(i + 1, 1) - NewQPnts(i, 1)
                            VX(j) = NewQPnts(i, 0) + ((dQuarterDiv - dPrevX) / dPt) * TmpX
                            VY(j) = NewQPnts(i, 1) + ((dQuarterDiv - dPrevX) / dPt) * TmpY

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Move the segment counter to the next polygon
                            lPlyCntr += 1

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Store the new point in the NewQPnts array at index i
                            NewQPnts(i, 0) = VX(j)
                            NewQPnts(i, 1) = VY(j)
                            'Reference segment potion of the array to the next value
                            j += 1
                            NewPnts += 1
                            If NewPnts = NParts - 1 Then Exit Do    'Exit once all the points along this path of the array are found
                            'Reset distance traveled on old segment and set to additional distance
                            '   traveled on new segment
                            dPt = dPt - (dQuarterDiv - dPrevX)
                            dPrevX = 0
                            Continue Do
                        End If

                        dPrevX = dPrevX + dPt

                        pPnt = New ESRI.ArcGIS.Geometry.PointClass
                        pPnt.PutCoords(NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                        OutPntColl(lPlyCntr).AddPoint(pPnt)

                        i += 1

                        dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Loop

                    '---End Calculations for the East Rim---
                    'add the SE corner vertex
                    VX(j) = NewQPnts(liseSE, 0)
                    VY(j) = NewQPnts(liseSE, 1)

                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(VX(j), VY(j))
                    OutPntColl(lPlyCntr).AddPoint(pPnt)

                    j += 1

                    'Calculate points along the south edge of the Section
                    '   Determine distance traveled in the path segment
                    AreaTot = 0
                    For i = liseSE To NewQPnts.GetUpperBound(0) - 1
                        AreaTot += ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Next i

                    'Length of each segment of the Section edge
                    dQuarterDiv = AreaTot / 4.0
                    'Captures length of polygon to each point and finds an associated point
                    dPrevX = 0.0 : NewPnts = 0

                    i = liseSE
                    dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Do
                        If dPrevX + dPt >= dQuarterDiv Then
                            'split the segment here
                            TmpX = NewQPnts(i + 1, 0) - NewQPnts(i, 0)
                            TmpY = NewQPnts(i + 1, 1) - NewQPnts(i, 1)
                            VX(j) = NewQPnts(i, 0) + ((dQuarterDiv - dPrevX) / dPt) * TmpX
                            VY(j) = NewQPnts(i, 1) + ((dQuarterDiv - dPrevX) / dPt) * TmpY

                            pPnt = New ESRI.ArcGIS.Geometry.PointClass
                            pPnt.PutCoords(VX(j), VY(j))
                            OutPntColl(lPlyCntr).AddPoint(pPnt)

                            'Move the segment counter to the next polygon
                            lPlyCntr += 1
                            ' After the third south split the piece wraps back to polygon 0
                            ' (SWSW), which already holds its west side. Its south tail is kept in
                            ' vertColl and appended after the interior point, once that point is
                            ' known.
                            If lPlyCntr >= 12 Then
                                Call vertColl.AddCoordinate(VX(j), VY(j), 1.0)
                            Else
                                pPnt = New ESRI.ArcGIS.Geometry.PointClass
                                pPnt.PutCoords(VX(j), VY(j))
                                OutPntColl(lPlyCntr).AddPoint(pPnt)
                            End If

                            'Store the new point in the NewQPnts array at index i
                            NewQPnts(i, 0) = VX(j)
                            NewQPnts(i, 1) = VY(j)
                            'Reference segment potion of the array to the next value
                            j += 1
                            NewPnts += 1
                            If NewPnts = NParts - 1 Then Exit Do    'Exit once all the points along this path of the array are found
                            'Reset distance traveled on old segment and set to additional distance
                            '   traveled on new segment
                            dPt = dPt - (dQuarterDiv - dPrevX)
                            dPrevX = 0
                            Continue Do
                        End If

                        dPrevX = dPrevX + dPt

                        pPnt = New ESRI.ArcGIS.Geometry.PointClass
                        pPnt.PutCoords(NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                        OutPntColl(lPlyCntr).AddPoint(pPnt)

                        i += 1
                        'Stop when the end of the rim array is reached
                        If i = NewQPnts.GetUpperBound(0) Then Exit Do

                        dPt = ModVectorTools.DistanceBetweenCoords(NewQPnts(i, 0), NewQPnts(i, 1), NewQPnts(i + 1, 0), NewQPnts(i + 1, 1))
                    Loop

                    '---Complete the addition of the remaining coordinates for the last rim
                    For iT = i + 1 To NewQPnts.GetUpperBound(0) - 1
                        Call vertColl.AddCoordinate(NewQPnts(iT, 0), NewQPnts(iT, 1), 1.0)
                    Next iT

                    '---Start Quarter-Quarter Sections---
                    'Calculate the nine interior points from the points along the rim
                    Dim dIntPtX() As Double
                    Dim dIntPtY() As Double
                    ReDim dIntPtX(8)
                    ReDim dIntPtY(8)

                    ' Each call crosses an east-west line (VX 1-11, 2-10, 3-9, south to north)
                    ' with a north-south line (VX 5-15, 6-14, 7-13, west to east). This gives the
                    ' grid index 3 * column + row: 0 is the SW interior point, 2 NW, 4 the centre,
                    ' 6 SE and 8 NE.
                    GIntersection.IntersectSegments(VX(1), VY(1), VX(11), VY(11), VX(5), VY(5), VX(15), VY(15))
                    dIntPtX(0) = GIntersection.PointX : dIntPtY(0) = GIntersection.PointY
                    GIntersection.IntersectSegments(VX(2), VY(2), VX(10), VY(10), VX(5), VY(5), VX(15), VY(15))
                    dIntPtX(1) = GIntersection.PointX : dIntPtY(1) = GIntersection.PointY
                    GIntersection.IntersectSegments(VX(3), VY(3), VX(9), VY(9), VX(5), VY(5), VX(15), VY(15))
                    dIntPtX(2) = GIntersection.PointX : dIntPtY(2) = GIntersection.PointY

                    GIntersection.IntersectSegments(VX(1), VY(1), VX(11), VY(11), VX(6), VY(6), VX(14), VY(14))
                    dIntPtX(3) = GIntersection.PointX : dIntPtY(3) = GIntersection.PointY
                    GIntersection.IntersectSegments(VX(2), VY(2), VX(10), VY(10), VX(6), VY(6), VX(14), VY(14))
                    dIntPtX(4) = GIntersection.PointX : dIntPtY(4) = GIntersection.PointY
                    GIntersection.IntersectSegments(VX(3), VY(3), VX(9), VY(9), VX(6), VY(6), VX(14), VY(14))
                    dIntPtX(5) = GIntersection.PointX : dIntPtY(5) = GIntersection.PointY

                    GIntersection.IntersectSegments(VX(1), VY(1), VX(11), VY(11), VX(7), VY(7), VX(13), VY(13))
                    dIntPtX(6) = GIntersection.PointX : dIntPtY(6) = GIntersection.PointY
                    GIntersection.IntersectSegments(VX(2), VY(2), VX(10), VY(10), VX(7), VY(7), VX(13), VY(13))
                    dIntPtX(7) = GIntersection.PointX : dIntPtY(7) = GIntersection.PointY
                    GIntersection.IntersectSegments(VX(3), VY(3), VX(9), VY(9), VX(7), VY(7), VX(13), VY(13))
                    dIntPtX(8) = GIntersection.PointX : dIntPtY(8) = GIntersection.PointY

                    'Now, before moving forward ensure that none of the intersections falls outside
                    '   the envelope of the polygon being processed.
                    For i = 0 To dIntPtX.GetUpperBound(0)
                        ' Lines that cross far from the section, for example nearly parallel ones,
                        ' give points outside the envelope, and the whole section is rejected.
                        If dIntPtX(i) < EnvXMin Or dIntPtX(i) > EnvXMax Or dIntPtY(i) < EnvYMin Or dIntPtY(i) > EnvYMax Then
                            Return False    'Terminate process immediately
                        End If
                    Next i

                    'SW-SW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(0), dIntPtY(0))
                    OutPntColl(0).AddPoint(pPnt)
                    ' The south tail runs westward from the last south split, so the ring closes
                    ' back onto the SW corner.
                    For lPlyCntr = 0 To vertColl.Count - 1
                        pPnt = New ESRI.ArcGIS.Geometry.PointClass
                        pPnt.PutCoords(vertColl.ItemX(lPlyCntr), vertColl.ItemY(lPlyCntr))
                        OutPntColl(0).AddPoint(pPnt)
                    Next lPlyCntr

                    'NW-SW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(1), dIntPtY(1))
                    OutPntColl(1).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(0), dIntPtY(0))
                    OutPntColl(1).AddPoint(pPnt)

                    'SW-NW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(2), dIntPtY(2))
                    OutPntColl(2).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(1), dIntPtY(1))
                    OutPntColl(2).AddPoint(pPnt)

                    'NW-NW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    ' The corner pieces 3, 6 and 9 need only one interior point because their rim
                    ' run already turns the corner.
                    pPnt.PutCoords(dIntPtX(2), dIntPtY(2))
                    OutPntColl(3).AddPoint(pPnt)

                    'NE-NW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(5), dIntPtY(5))
                    OutPntColl(4).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(2), dIntPtY(2))
                    OutPntColl(4).AddPoint(pPnt)

                    'NW-NE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(8), dIntPtY(8))
                    OutPntColl(5).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(5), dIntPtY(5))
                    OutPntColl(5).AddPoint(pPnt)

                    'NE-NE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(8), dIntPtY(8))
                    OutPntColl(6).AddPoint(pPnt)

                    'SE-NE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(7), dIntPtY(7))
                    OutPntColl(7).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(8), dIntPtY(8))
                    OutPntColl(7).AddPoint(pPnt)

                    'NE-SE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(6), dIntPtY(6))
                    OutPntColl(8).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(7), dIntPtY(7))
                    OutPntColl(8).AddPoint(pPnt)

                    'SE-SE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(6), dIntPtY(6))
                    OutPntColl(9).AddPoint(pPnt)

                    'SW-SE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(3), dIntPtY(3))
                    OutPntColl(10).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(6), dIntPtY(6))
                    OutPntColl(10).AddPoint(pPnt)

                    'SE-SW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(0), dIntPtY(0))
                    OutPntColl(11).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(3), dIntPtY(3))
                    OutPntColl(11).AddPoint(pPnt)

                    'NE-SW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(0), dIntPtY(0))
                    OutPntColl(12).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(1), dIntPtY(1))
                    OutPntColl(12).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(4), dIntPtY(4))
                    OutPntColl(12).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(3), dIntPtY(3))
                    OutPntColl(12).AddPoint(pPnt)

                    'SE-NW Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(1), dIntPtY(1))
                    OutPntColl(13).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(2), dIntPtY(2))
                    OutPntColl(13).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(5), dIntPtY(5))
                    OutPntColl(13).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(4), dIntPtY(4))
                    OutPntColl(13).AddPoint(pPnt)

                    'SW-NE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(4), dIntPtY(4))
                    OutPntColl(14).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(5), dIntPtY(5))
                    OutPntColl(14).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(8), dIntPtY(8))
                    OutPntColl(14).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(7), dIntPtY(7))
                    OutPntColl(14).AddPoint(pPnt)

                    'NW-SE Quarter-Quarter Section
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(3), dIntPtY(3))
                    OutPntColl(15).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(4), dIntPtY(4))
                    OutPntColl(15).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(7), dIntPtY(7))
                    OutPntColl(15).AddPoint(pPnt)
                    pPnt = New ESRI.ArcGIS.Geometry.PointClass
                    pPnt.PutCoords(dIntPtX(6), dIntPtY(6))
                    OutPntColl(15).AddPoint(pPnt)

                    ' Every piece was built clockwise: rim points first, then interior points
                    ' leading back toward its start.
                    For lPlyCntr = 0 To 15
                        ' Close the polygon rings
                        OutPolys(lPlyCntr).Close()

                        'Finally simplify, marking each ring appropriately
                        OutPolys(lPlyCntr).SimplifyPreserveFromTo()
                    Next lPlyCntr
                End If
            Catch ex As Exception
                Return False
            End Try
            'Function returns TRUE because processing completed
            Return True
        End Function


    End Class
End Namespace
