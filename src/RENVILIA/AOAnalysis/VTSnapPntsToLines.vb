' Writes a copy of each input point that has a geometry to a separate output point feature class.
' A point is moved onto the nearest part of a snap feature when that feature is within the snap
' tolerance, and keeps its original position otherwise. The three feature class interfaces and the
' tolerance are set through write-only properties, and all of them must be in place before
' Calculate runs. Calculate copies matching attribute fields and adds a SNAPDST distance field. It
' then searches per point when the snap source holds more than one feature, or measures to a
' single snap geometry otherwise. Each output row records the snap distance, and -999 marks a
' point left unmoved because it was too far away.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Math
Imports System.Runtime.InteropServices.Marshal

Namespace RENVILIA.AOAnalysis
    Friend Class VTSnapPntsToLines
        Inherits BTProgressMonitor

        'A tool for snapping point features to the closest line features within a tolerance

#Region "internal variables"
        ''' <summary>
        ''' Source of the points to snap; Calculate reads every feature through a cursor and copies
        ''' its attribute values to the output.
        ''' </summary>
        Private FCIP As UTFeatureClassInterface
        ''' <summary>
        ''' Features the points are snapped to; its spatial reference must share the point source's
        ''' factory code, and its feature count decides which snapping path Calculate takes.
        ''' </summary>
        Private FCIS As UTFeatureClassInterface
        ''' <summary>
        ''' Receives one new point per processed input point, plus the copied fields and the snap
        ''' distance field that Calculate adds.
        ''' </summary>
        Private FCIOut As UTFeatureClassInterface
        ''' <summary>
        ''' Maximum snap distance in the units of the shared spatial reference; it stays 0 until a
        ''' positive value is assigned, and Calculate refuses to run at 0.
        ''' </summary>
        Private dTol As Double
#End Region

#Region "constructor/destructor"
        Friend Sub New()

        End Sub

#End Region

#Region "properties"

        Friend WriteOnly Property PointFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' A Nothing assignment is ignored, so an interface assigned earlier stays in
                ' place.
                If Not Value Is Nothing Then
                    FCIP = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property SnapFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIS = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIOut = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property SnapTolerance() As Double
            Set(ByVal Value As Double)
                ' Zero and negative tolerances are dropped silently, leaving the previous value,
                ' which starts at 0.
                If Value > 0 Then
                    dTol = Value
                End If
            End Set
        End Property

#End Region

#Region "methods"

        ''' <summary>
        ''' Returns the number of rows written to the output, or 0 when validation fails or an error
        ''' is shown in debug mode; a cancel stops reading points but still flushes and closes the
        ''' edit session, returning the count written so far.
        ''' </summary>
        Friend Function Calculate() As Integer

            'Function that snaps each point to the closest snap feature within the tolerance

            Dim aFlds(,) As Integer
            Dim bFldsPresent As Boolean
            Dim dDist, dNewDist As Double
            Dim i, j As Integer
            Dim iBuffer As IFeatureBuffer = Nothing
            Dim iCount As Integer
            Dim iCur As IFeatureCursor = Nothing
            Dim iCurSearch As IFeatureCursor = Nothing
            Dim iCurSnap As IFeatureCursor = Nothing
            Dim ici As Integer
            Dim ifi As Integer
            Dim ifiDst As Integer
            Dim iFeat As IFeature
            Dim igeom As IGeometry
            Dim iNewGeom As IPoint
            Dim iPolySeed As IPoint
            Dim iProx As IProximityOperator
            Dim iSpatFilt As ISpatialFilter
            Dim iSnapFeat As IFeature
            Dim iSnapRect As IEnvelope
            Dim lFeatCount As Integer
            Dim lPntCount As Integer
            Dim lFeatSnap As Integer
            Dim Hz As Integer

            'set up cursors to null
            iCur = Nothing

            Try

                'check the input
                If FCIP Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input point source has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIP.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                    MsgLog.AddMessage("The input feature class is not a point feature class.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                    MsgLog.AddMessage("The output feature class is not a point feature class.", SEMessageType.mtError)
                    Return 0
                ElseIf dTol = 0 Then
                    MsgLog.AddMessage("The snap tolerance has not been defined.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIP.SpatialReference.FactoryCode <> FCIS.SpatialReference.FactoryCode Then
                    MsgLog.AddMessage("The projections of the input points and the snap features must be identical for this tool.", SEMessageType.mtError)
                    Return 0
                End If

                'copy the relevant fields into the output feature class
                bFldsPresent = False
                ' Each row of the returned array pairs an input field index (column 0) with its
                ' output field index (column 1); Nothing means no fields were copied, and every
                ' value-copy loop below is then skipped.
                aFlds = CopyFCFieldsToNewFC(FCIP, FCIOut)
                If Not aFlds Is Nothing Then
                    bFldsPresent = True
                    iCount = aFlds.GetUpperBound(0)
                    MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the snapped features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)

                    'couple of fields that are a bit misleading
                    For i = 0 To iCount
                        ' Coordinate-like field names get an extra warning because a snapped point
                        ' keeps its original X/Y attribute values while its shape moves.
                        Select Case FCIP.FeatureClass.Fields.Field(aFlds(i, 0)).Name.ToUpper
                            Case "X", "UTMX", "LON", "XCOORD"
                                MsgLog.AddMessage("A field called " & FCIP.FeatureClass.Fields.Field(aFlds(i, 0)).Name & " has been copied to the output data source that reflects the value from the original dataset. This value may need to be updated.", SEMessageType.mtWarning)
                            Case "Y", "UTMY", "LAT", "YCOORD"
                                MsgLog.AddMessage("A field called " & FCIP.FeatureClass.Fields.Field(aFlds(i, 0)).Name & " has been copied to the output data source that reflects the value from the original dataset. This value may need to be updated.", SEMessageType.mtWarning)
                        End Select
                    Next i

                End If

                'check if the snap distance field exists in the output and add a new one if not
                ifiDst = FCIOut.FeatureClass.FindField("SNAPDST")
                ' An existing SNAPDST is never overwritten; numbered names are tried instead, e.g.
                ' with SNAPDST and SNAPDST1 present, SNAPDST1 is found (Hz becomes 2), SNAPDST2 is
                ' not (Hz becomes 3), and stepping Hz back gives SNAPDST2.
                If ifiDst > -1 Then
                    Hz = 1
                    Do While ifiDst <> -1
                        ifiDst = FCIOut.FeatureClass.FindField("SNAPDST" & Hz)
                        Hz = Hz + 1
                    Loop
                    Hz = Hz - 1
                    ifiDst = AddNewField("SNAPDST" & Hz, FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                Else
                    ifiDst = AddNewField("SNAPDST", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If

                'set initial values before beginning snapping routine
                lFeatSnap = 0
                i = 0
                StatusMessage = "Snapping..."

                'if there is more than one feature then we need to run a spatial search instead of selecting a feature
                lFeatCount = FCIS.FeatureCount
                lPntCount = FCIP.FeatureCount
                ' Only a count above 1 uses the spatial search path; a snap source with one
                ' feature or none goes to the single-geometry path, which reports an error when it
                ' cannot obtain a snap feature.
                If lFeatCount > 1 Then

                    'set up the spatial filter to evaluate ONLY intersecting features
                    lFeatSnap = 0
                    iSpatFilt = New SpatialFilter
                    iSpatFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                    'set up insert cursor, first, and begin editing
                    iCurSearch = FCIOut.FeatureClass.Insert(True)
                    iBuffer = FCIOut.FeatureClass.CreateFeatureBuffer
                    FCIOut.StartEditing()
                    FCIOut.StartLoadOnlyMode()

                    'Open input feature class cursor
                    iCur = FCIP.GetFeatureCursor(Nothing)

                    'start at the beginning and initialize cursor
                    iFeat = iCur.NextFeature
                    ' j counts rows since the last flush; starting it at 1 makes the first flush
                    ' come after 499 points and each later one after 500.
                    j = 1
                    Do Until iFeat Is Nothing
                        ' Progress is the number of rows written so far (ifi) against the total
                        ' input point count.
                        InformProgress(Int(ifi * 100 / lPntCount))

                        'get geometry, extent, and set up spatial filter
                        If Not iFeat.Shape Is Nothing Then
                            iPolySeed = iFeat.Shape
                            iSpatFilt.Geometry = iPolySeed

                            'if characteristic is beyond snap distance of the closest point, carry on
                            'create an envelope from the centroid to the snap point +/- the snap distance
                            'if no features contained within then don't conduct enough processing to ignore it
                            'note that request for zero snapdistance is filtered out above
                            If FCIS.FeatureClass.FeatureCount(iSpatFilt) = 0 Then
                                iSnapRect = New EnvelopeClass
                                ' The square reaches dTol on each side, e.g. a point at (100, 100)
                                ' with tolerance 10 searches (90, 90) to (110, 110); its corners
                                ' lie beyond the tolerance, so candidates are rechecked by true
                                ' distance below.
                                iSnapRect.PutCoords(iPolySeed.X - dTol, iPolySeed.Y - dTol, iPolySeed.X + dTol, iPolySeed.Y + dTol)
                                iSpatFilt.Geometry = iSnapRect
                                iCurSnap = FCIS.FeatureClass.Search(iSpatFilt, False)
                                iSnapFeat = iCurSnap.NextFeature
                                ' With no snap feature inside the square, the point is beyond
                                ' tolerance; it is written at its original spot, flagged -999 and
                                ' counted as not moved.
                                If iSnapFeat Is Nothing Then
                                    lFeatSnap = lFeatSnap + 1
                                    iBuffer.Shape = iPolySeed
                                    If bFldsPresent = True Then
                                        For ici = 0 To iCount
                                            iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                        Next ici
                                    End If
                                    iBuffer.Value(ifiDst) = -999
                                    iCurSearch.InsertFeature(iBuffer)
                                    ifi = ifi + 1
                                Else
                                    Application.DoEvents()
                                    iProx = iSnapFeat.Shape
                                    dDist = iProx.ReturnDistance(iPolySeed)
                                    ' The first candidate seeds the running minimum, and its
                                    ' nearest point on the snap geometry, without extending
                                    ' segments, becomes the provisional snapped location.
                                    iNewGeom = iProx.ReturnNearestPoint(iPolySeed, esriSegmentExtension.esriNoExtension)
                                    iProx = Nothing
                                    iSnapFeat = iCurSnap.NextFeature
                                    Do Until iSnapFeat Is Nothing
                                        'set up proximity analysis object for each point feature that may meet the criteria
                                        iProx = iSnapFeat.Shape
                                        dNewDist = iProx.ReturnDistance(iPolySeed)
                                        ' The strict comparison keeps the earlier candidate when
                                        ' two are equally close.
                                        If dNewDist < dDist Then
                                            dDist = dNewDist
                                            iNewGeom = iProx.ReturnNearestPoint(iPolySeed, esriSegmentExtension.esriNoExtension)
                                        End If
                                        ReleaseCOMObject(iSnapFeat)
                                        iSnapFeat = iCurSnap.NextFeature
                                    Loop
                                    ReleaseCOMObject(iCurSnap)
                                    ' A candidate found only through a corner of the square can
                                    ' still be farther than dTol, e.g. about 14.1 units away
                                    ' diagonally with a tolerance of 10; such points stay put and
                                    ' get -999.
                                    If dDist > dTol Then
                                        lFeatSnap = lFeatSnap + 1
                                        iBuffer.Shape = iPolySeed
                                        If bFldsPresent = True Then
                                            For ici = 0 To iCount
                                                iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                            Next ici
                                        End If
                                        iBuffer.Value(ifiDst) = -999
                                        iCurSearch.InsertFeature(iBuffer)
                                        ifi = ifi + 1
                                    Else
                                        iBuffer.Shape = iNewGeom
                                        If bFldsPresent = True Then
                                            For ici = 0 To iCount
                                                iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                            Next ici
                                        End If
                                        ' The stored value is the distance the point moved to
                                        ' reach its snap feature.
                                        iBuffer.Value(ifiDst) = dDist
                                        iCurSearch.InsertFeature(iBuffer)
                                        ifi = ifi + 1
                                        iNewGeom = Nothing
                                    End If
                                End If
                            Else

                                iBuffer.Shape = iPolySeed
                                If bFldsPresent = True Then
                                    For ici = 0 To iCount
                                        iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                    Next ici
                                End If
                                iBuffer.Value(ifiDst) = 0
                                iCurSearch.InsertFeature(iBuffer)
                                ifi = ifi + 1

                            End If
                        End If

                        iPolySeed = Nothing
                        ReleaseCOMObject(iFeat)

                        'on to next iteration
                        iFeat = iCur.NextFeature
                        j = j + 1
                        ' Flushing in batches writes buffered inserts to the output during a long
                        ' run instead of only at the end.
                        If j = 500 Then
                            iCurSearch.Flush()
                            j = 0
                        End If

                        Application.DoEvents()

                        ' Cancelling leaves the loop without writing further points; the flush and
                        ' edit shutdown after the branches still run.
                        If G_CANCEL_ALL_PROCESSING Then Exit Do
                    Loop

                Else

                    'set up the spatial filter to evaluate ONLY intersecting features
                    lFeatSnap = 0
                    iSpatFilt = New SpatialFilter
                    iSpatFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                    'set up insert cursor, first, and begin editing
                    iCurSearch = FCIOut.FeatureClass.Insert(True)
                    iBuffer = FCIOut.FeatureClass.CreateFeatureBuffer
                    FCIOut.StartEditing()
                    FCIOut.StartLoadOnlyMode()

                    'Open input feature class cursor
                    iCur = FCIP.GetFeatureCursor(Nothing)

                    'start at the beginning and initialize cursor
                    iFeat = iCur.NextFeature
                    j = 1
                    ' With at most one snap feature there is no spatial search, and the first
                    ' feature's geometry is the only target for every point.
                    iCurSnap = FCIS.GetFeatureCursor(Nothing)
                    iSnapFeat = iCurSnap.NextFeature
                    If iSnapFeat Is Nothing Then
                        MsgLog.AddMessage("Unable to obtain reference to snap feature (possible null geometry).", SEMessageType.mtError)
                        ' The edit session opened above is closed here because this return skips
                        ' the shutdown at the end of the Try block, and the Finally block only
                        ' releases cursors.
                        FCIOut.StopLoadOnlyMode()
                        FCIOut.StopEditing()
                        Return 0
                    End If
                    ' The geometry copy is taken once and reused as the proximity operator for
                    ' every point.
                    igeom = iSnapFeat.ShapeCopy
                    Do Until iFeat Is Nothing

                        'get geometry, extent, and set up spatial filter
                        If Not iFeat.Shape Is Nothing Then
                        iPolySeed = iFeat.ShapeCopy
                        iProx = igeom
                        dDist = iProx.ReturnDistance(iPolySeed)
                        ' There are three outcomes: beyond tolerance keeps the point and writes
                        ' -999; a distance of exactly 0 (point already on the feature) keeps it
                        ' and writes 0; anything between moves it to the nearest point on the
                        ' feature.
                        If dDist > dTol Then
                            lFeatSnap = lFeatSnap + 1
                            iBuffer.Shape = iPolySeed
                            If bFldsPresent = True Then
                                For ici = 0 To iCount
                                    iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                Next ici
                            End If
                            iBuffer.Value(ifiDst) = -999
                            iCurSearch.InsertFeature(iBuffer)
                            ifi = ifi + 1
                        ElseIf dDist = 0 Then
                            iBuffer.Shape = iPolySeed
                            If bFldsPresent = True Then
                                For ici = 0 To iCount
                                    iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                Next ici
                            End If
                            iBuffer.Value(ifiDst) = dDist
                            iCurSearch.InsertFeature(iBuffer)
                            ifi = ifi + 1
                            iNewGeom = Nothing
                        Else
                            iNewGeom = iProx.ReturnNearestPoint(iPolySeed, esriSegmentExtension.esriNoExtension)
                            iBuffer.Shape = iNewGeom
                            If bFldsPresent = True Then
                                For ici = 0 To iCount
                                    iBuffer.Value(aFlds(ici, 1)) = iFeat.Value(aFlds(ici, 0))
                                Next ici
                            End If
                            iBuffer.Value(ifiDst) = dDist
                            iCurSearch.InsertFeature(iBuffer)
                            ifi = ifi + 1
                            iNewGeom = Nothing
                        End If
                        End If

                        iPolySeed = Nothing
                        ReleaseCOMObject(iFeat)

                        'on to next iteration
                        iFeat = iCur.NextFeature
                        j = j + 1
                        If j = 500 Then
                            iCurSearch.Flush()
                            j = 0
                        End If
                        If G_CANCEL_ALL_PROCESSING Then
                            Exit Do
                        End If

                        Application.DoEvents()

                    Loop

                    igeom = Nothing
                    ReleaseCOMObject(iSnapFeat)

                End If

                'stop editing
                iCurSearch.Flush()
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                'clean up and exit
                MsgLog.AddMessage(lFeatSnap & " points exceeded the snap tolerance and were therefore not moved.", SEMessageType.mtPlainText)
                ' ifi counts every row written, moved or not, so after a full run it equals the
                ' number of input points with a geometry.
                Return ifi

            Catch Excep As System.Exception
                ' In debug mode the error is shown and the function falls through to return 0;
                ' otherwise it is rethrown to the caller once the Finally block has run.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(Excep)
                Else
                    Throw
                End If
            Finally

                'reset cursors
                ReleaseCOMObject(iCur)
                ReleaseCOMObject(iCurSnap)
                ReleaseCOMObject(iBuffer)
                ReleaseCOMObject(iCurSearch)
                StatusMessage = ""
                InformProgress(0)

            End Try

        End Function

#End Region

    End Class
End Namespace
