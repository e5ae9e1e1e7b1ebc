' Generates a staggered lattice of circular or hexagonal sampling polygons inside each polygon of
' a reference feature class, and writes every lattice polygon that lies fully inside its source
' polygon to an output polygon feature class. For each class, the caller sets the output and
' reference interfaces, the ID field name, the size and spacing, and optionally the selection
' flag, then calls Calculate. Calculate validates those settings and makes sure the output has an
' integer ID field plus a copy of the reference ID field. It then walks the reference features,
' asks VUGenSamplingShape for a shape at each lattice point, and bulk-inserts the shapes that fit.
' Inserts run inside an edit session in load-only mode. The Finally block releases the cursors and
' closes the session if an exception left it open.
Imports System.Windows.Forms

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports GardaTia.RENVILIA.Tools
Imports GardaTia.RENVILIA.Environment


Namespace RENVILIA.AOAnalysis

    ''' <summary>
    ''' Builds circles on a triangular lattice, where each row is shifted by half the spacing and
    ''' rows are cos(30°) times the spacing apart.
    ''' </summary>
    Friend Class VTGenCirclesInPoly
        Inherits GardaTia.RENVILIA.BTProgressMonitor

        Private pRefPoly As IPolygon
        Private RefFCI As UTFeatureClassInterface
        Private FCIOut As UTFeatureClassInterface
        ''' <summary>
        ''' Only a True value is passed on to the reference interface at run time, so False leaves
        ''' that interface's own selection setting unchanged.
        ''' </summary>
        Private bUseSelected As Boolean = False
        ''' <summary>
        ''' Names a field that must exist in the reference class; the same name and type are created
        ''' or found in the output.
        ''' </summary>
        Private UIDFld As String = ""

        ''' <summary>
        ''' Circle radius. Calculate refuses to run while it is zero.
        ''' </summary>
        Private dR As Double
        ''' <summary>
        ''' Centre-to-centre distance along a row. Calculate refuses to run while it is zero.
        ''' </summary>
        Private dS As Double

        '*************************************************************************************************
        '                                   Public Properties
        '*************************************************************************************************
        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If Not value Is Nothing Then FCIOut = value
            End Set
        End Property

        Friend WriteOnly Property ReferenceFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If Not value Is Nothing Then RefFCI = value
            End Set
        End Property

        Friend Property UseSelectedFeaturesOnly() As Boolean
            Get
                Return bUseSelected
            End Get
            Set(ByVal value As Boolean)
                bUseSelected = value
            End Set
        End Property

        Friend WriteOnly Property SetRadius() As Double
            Set(ByVal value As Double)
                ' Non-positive values are ignored, so the radius keeps its previous value.
                If value > 0 Then
                    dR = value
                    ' Spacing is derived only if none has been set yet, so a spacing set earlier
                    ' survives. For example, radius 10 gives 2*10*0.866 ≈ 17.32, which makes the
                    ' row pitch 0.866*17.32 ≈ 15. A spacing set after this replaces the derived
                    ' value.
                    If dS = 0 Then dS = 2 * dR * System.Math.Cos(30 * System.Math.PI / 180)
                End If
            End Set
        End Property

        Friend WriteOnly Property SetSpacing() As Double
            Set(ByVal value As Double)
                ' Non-positive spacing is ignored.
                If value > 0 Then dS = value
            End Set
        End Property

        Friend WriteOnly Property SetUIDField() As String
            Set(ByVal value As String)
                UIDFld = value
            End Set
        End Property


        '*************************************************************************************************
        '
        '                                   PUBLIC METHODS
        '
        '*************************************************************************************************

        Friend Function Calculate() As Integer
            ' Returns the number of circles inserted: 0 on any validation failure, or 0 if an
            ' exception is caught while G_DEBUG is on. It returns the partial count if processing
            ' is cancelled.
            Dim x, y As Double
            Dim lNewID, lFieldIndex, lUIDndx As Integer
            Dim bEditing As Boolean = False
            Dim lGridX, lGridY As Integer
            Dim lXCount, lYCount As Integer
            Dim lCount, lCount2 As Integer
            Dim lColumnCount As Integer
            Dim VUGen As VUGenSamplingShape


            Dim pFeat As IFeature
            Dim pFeatCursor As IFeatureCursor = Nothing
            Dim pFeatBuffer As IFeatureBuffer = Nothing
            Dim pInFeatCursor As IFeatureCursor = Nothing

            Dim pReferencePolygon As IPolygon = Nothing
            Dim pShapePolygon As IPolygon
            Dim pPoint As IPoint
            Dim pRelOp As IRelationalOperator = Nothing

            VUGen = New VUGenSamplingShape
            ' Radius set in Dimension1 below is the only size given to this generator.
            VUGen.SetShape = SE_POLYGON_SHAPE.CIRCLE

            Try

                If (dR = 0 Or dS = 0) Then
                    MsgLog.AddMessage("Radius and spacing parameters are not valid: " & dR & ", " & dS, SEMessageType.mtError)
                    Return 0
                End If
                'Check output vars
                If (FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing) Then
                    ' Only this check sets ErrorCode. The other validation failures only log a
                    ' message.
                    Me.ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                If (FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon) Then
                    MsgLog.AddMessage("Output feature class is not a polygon feature class.", SEMessageType.mtError)
                    Return 0
                End If
                'Check reference feature class
                If (RefFCI Is Nothing OrElse RefFCI.FeatureClass Is Nothing) Then
                    MsgLog.AddMessage("Reference feature class is not correctly defined.", SEMessageType.mtError)
                    Return 0
                End If

                Me.StatusMessage = "Processing..."
                Dim CreateHexes As UTFieldManager
                CreateHexes = New UTFieldManager(MsgLog)
                CreateHexes.FeatureClassInterface = Me.FCIOut

                ' The ID field is looked up before any output fields are made, so a bad name stops
                ' the run without touching the output schema.
                Dim iRefPtIDIndex = Me.RefFCI.FeatureClass.FindField(Me.UIDFld)
                If iRefPtIDIndex = -1 Then
                    MsgLog.AddMessage("Reference feature class unique ID field could not be found: " & UIDFld, SEMessageType.mtError)
                    Return 0
                End If

                lNewID = CreateHexes.GetFieldIndex("CIRCLEID", esriFieldType.esriFieldTypeInteger, "", 30)
                ' Copies the reference ID field's type and length so its values can be assigned
                ' directly into the output.
                lUIDndx = CreateHexes.GetFieldIndex(Me.UIDFld, Me.RefFCI.FeatureClass.Fields.Field(iRefPtIDIndex).Type, "", Me.RefFCI.FeatureClass.Fields.Field(iRefPtIDIndex).Length)


                'Check return values
                lNewID = Me.FCIOut.FeatureClass.FindField("CIRCLEID")
                ' lNewID now comes from FindField on the output class rather than from
                ' GetFieldIndex, so the check relies on the field actually being present.
                If lNewID = -1 Or lUIDndx = -1 Then
                    MsgLog.AddMessage("The fields in the output dataset could not be found or created.", SEMessageType.mtError)
                    Return 0
                End If

                'Set the count
                lCount = 0
                pPoint = New PointClass
                VUGen.Dimension1 = dR

                'Loop through reference features
                Me.FCIOut.StartEditing()
                ' Tells the Finally block that the edit session and load-only mode still need
                ' closing if an exception occurs.
                bEditing = True
                Me.FCIOut.StartLoadOnlyMode()


                ' Must be applied before GetFeatureCursor so the cursor honours the selection.
                If (bUseSelected = True) Then RefFCI.UseSelectedFeaturesOnly = True
                pFeatCursor = RefFCI.GetFeatureCursor(Nothing)
                ' Used only as the denominator for the progress percentage.
                lColumnCount = RefFCI.FeatureCount
                ' Buffered insert cursor: rows are held until Flush, which happens every 500
                ' inserts and once after the loop.
                pInFeatCursor = FCIOut.FeatureClass.Insert(True)
                ' A single buffer is reused for every insert. Its shape and both field values are
                ' overwritten each time.
                pFeatBuffer = FCIOut.FeatureClass.CreateFeatureBuffer

                pFeat = pFeatCursor.NextFeature()
                ' Running CIRCLEID counter across all reference features, never reset per feature.
                ' IDs therefore start at 1 and are unique for the whole run, and the final value
                ' minus one is the insert count.
                lGridY = 1
                Do Until pFeat Is Nothing
                    ' Reports progress as a percentage of features started; for example, the 3rd
                    ' of 4 features reports Int(300/4) = 75.
                    Me.InformProgress(Int(((lCount + 1) * 100) / lColumnCount))
                    ' Keeps the UI responsive and lets the cancel flag be set while the loop runs.
                    System.Windows.Forms.Application.DoEvents()
                    If Not (pFeat Is Nothing OrElse pFeat.Shape Is Nothing OrElse pFeat.Shape.IsEmpty) Then

                        ' Works on a copy so simplifying does not alter the feature's own
                        ' geometry. The simplified polygon is what the relational operator tests
                        ' against.
                        pReferencePolygon = pFeat.ShapeCopy
                        pReferencePolygon.SimplifyPreserveFromTo()
                        pRelOp = pReferencePolygon

                        ' Random origin within 2 radii of the envelope's lower-left corner, so
                        ' repeated runs place the lattice differently.
                        x = pReferencePolygon.Envelope.XMin + (2 * dR) * G_MASTER_RANDOM.NextDouble
                        y = pReferencePolygon.Envelope.YMin + (2 * dR) * G_MASTER_RANDOM.NextDouble
                        ' Column and row counts cover the envelope from its minimum corner. For
                        ' example, a 100 by 100 envelope with spacing 17.32 gives Int(5.77)+1 = 6
                        ' columns and Int(100/15)+1 = 7 rows. Because the origin is randomly
                        ' offset, outer points may fall past the envelope, and those shapes are
                        ' dropped by Contains.
                        lXCount = Int(pReferencePolygon.Envelope.Width / dS) + 1
                        lYCount = Int(pReferencePolygon.Envelope.Height / (System.Math.Cos(30 * System.Math.PI / 180) * dS)) + 1
                        For i As Integer = 0 To lYCount - 1
                            pPoint.Y = y + i * (System.Math.Cos(30 * System.Math.PI / 180) * dS)
                            For lGridX = 0 To lXCount - 1
                                ' Odd rows are shifted half a spacing to form the triangular
                                ' pattern.
                                If (i Mod 2 = 0) Then
                                    pPoint.X = x + lGridX * dS
                                Else
                                    pPoint.X = x + lGridX * dS + dS / 2
                                End If
                                VUGen.SetReferencePoint(pPoint)
                                pShapePolygon = VUGen.GetShape

                                'Update sample shape measures and insert into feature class
                                If Not pShapePolygon Is Nothing Then
                                    ' Only shapes wholly inside the source polygon are kept;
                                    ' shapes that touch or cross its boundary are skipped.
                                    If (pRelOp.Contains(pShapePolygon)) Then
                                        pFeatBuffer.Shape = pShapePolygon
                                        ' Tags each circle with the ID of the reference feature it
                                        ' was generated in.
                                        pFeatBuffer.Value(lUIDndx) = pFeat.Value(iRefPtIDIndex)
                                        pFeatBuffer.Value(lNewID) = lGridY
                                        pInFeatCursor.InsertFeature(pFeatBuffer)
                                        lGridY = lGridY + 1
                                        lCount2 = lCount2 + 1
                                        ' lCount2 is not reset per feature, so flushes happen
                                        ' every 500 inserts across the whole run.
                                        If (lCount2 = 500) Then
                                            pInFeatCursor.Flush()
                                            lCount2 = 0
                                        End If
                                    End If
                                End If
                            Next lGridX
                        Next i
                    End If
                    ' Released before advancing the cursor so each source feature's COM reference
                    ' is let go once its circles are written.
                    ReleaseCOMObject(pFeat)
                    pFeat = pFeatCursor.NextFeature()
                    lCount = lCount + 1
                    ' Cancellation is checked only between features, so the current feature's
                    ' circles are always finished. Rows inserted so far are still flushed and
                    ' committed below.
                    If (G_CANCEL_ALL_PROCESSING = True) Then Exit Do
                Loop
                pInFeatCursor.Flush()

                ' Normal path closes load-only mode before the edit session, then clears bEditing
                ' so the Finally block does not close them again.
                Me.FCIOut.StopLoadOnlyMode()
                Me.FCIOut.StopEditing()
                bEditing = False

                Return (lGridY - 1)

            Catch ex As System.Exception
                G_ERROR = True
                ' In debug mode the error is only shown and the function falls through, returning
                ' 0. Otherwise the exception propagates after the Finally block runs.
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(pFeatBuffer)
                ReleaseCOMObject(pInFeatCursor)
                ReleaseCOMObject(pFeatCursor)
                ' Reached with bEditing still True only when an exception occurred after editing
                ' started.
                If bEditing Then
                    Me.FCIOut.StopLoadOnlyMode()
                    Me.FCIOut.StopEditing()
                End If

                ' Clears status and progress on every exit path, including the early validation
                ' returns.
                Me.StatusMessage = ""
                Me.InformProgress(0)
            End Try

        End Function

    End Class

    ''' <summary>
    ''' Same flow as the circle generator, but hexagons are laid out with a horizontal pitch and a
    ''' row pitch derived from the dimension and gap. Here the edit session begins after the cursors
    ''' and buffer are created.
    ''' </summary>
    Friend Class VTGenHexagonsInPolys
        Inherits GardaTia.RENVILIA.BTProgressMonitor

        Private pRefPoly As IPolygon
        Private RefFCI As UTFeatureClassInterface
        Private FCIOut As UTFeatureClassInterface
        Private bUseSelected As Boolean = False
        Private UIDFld As String = ""

        ''' <summary>
        ''' Dimension passed to the hexagon generator. Calculate refuses to run unless it is
        ''' positive.
        ''' </summary>
        Private dR As Double
        ''' <summary>
        ''' Extra gap added into both pitches. Zero means no added gap; there is no default derived
        ''' from the dimension.
        ''' </summary>
        Private dS As Double

        '*************************************************************************************************
        '                                   Public Properties
        '*************************************************************************************************
        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If Not value Is Nothing Then FCIOut = value
            End Set
        End Property

        Friend WriteOnly Property ReferenceFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                If Not value Is Nothing Then RefFCI = value
            End Set
        End Property

        Friend Property UseSelectedFeaturesOnly() As Boolean
            Get
                Return bUseSelected
            End Get
            Set(ByVal value As Boolean)
                bUseSelected = value
            End Set
        End Property

        Friend WriteOnly Property SetDimension() As Double
            Set(ByVal value As Double)
                ' Non-positive values are ignored, so the dimension keeps its previous value.
                If value > 0 Then dR = value
            End Set
        End Property

        Friend WriteOnly Property SetSpacing() As Double
            Set(ByVal value As Double)
                ' Stored as given, with no range check, so zero or negative values change both
                ' pitches directly.
                dS = value
            End Set
        End Property

        Friend WriteOnly Property SetUIDField() As String
            Set(ByVal value As String)
                UIDFld = value
            End Set
        End Property


        '*************************************************************************************************
        '
        '                                   PUBLIC METHODS
        '
        '*************************************************************************************************

        Friend Function Calculate() As Integer
            ' Returns the number of hexagons inserted, with the same zero, partial and debug-mode
            ' return rules as the circle version.
            Dim x, y As Double
            Dim lNewID, lFC, lUIDndx As Integer
            Dim bEditing As Boolean = False
            Dim lGridX, lGridY As Integer
            Dim lXCount, lYCount As Integer
            Dim lCount, lCount2 As Integer
            Dim lColumnCount As Integer
            Dim lHexhedralDis, lHexhedralDisY As Double
            Dim VUGen As VUGenSamplingShape

            Dim pFeat As IFeature
            Dim pFeatCursor As IFeatureCursor = Nothing
            Dim pFeatBuffer As IFeatureBuffer = Nothing
            Dim pInFeatCursor As IFeatureCursor = Nothing

            Dim pReferencePolygon As IPolygon = Nothing
            Dim pShapePolygon As IPolygon
            Dim pPoint As IPoint
            Dim pRelOp As IRelationalOperator = Nothing

            VUGen = New VUGenSamplingShape
            VUGen.SetShape = SE_POLYGON_SHAPE.HEXAGON

            Try

                ' Only the dimension is validated; spacing may be any value.
                If dR <= 0 Then
                    MsgLog.AddMessage("Dimension parameter is not valid: " & dR, SEMessageType.mtError)
                    Return 0
                End If

                'Check output vars
                If (FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing) Then
                    Me.ErrorCode = 1
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                If (FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon) Then
                    MsgLog.AddMessage("Output feature class is not a polygon feature class.", SEMessageType.mtError)
                    Return 0
                End If
                'Check reference feature class
                If (RefFCI Is Nothing OrElse RefFCI.FeatureClass Is Nothing) Then
                    MsgLog.AddMessage("Reference feature class is not correctly defined.", SEMessageType.mtError)
                    Return 0
                End If

                Me.StatusMessage = "Processing..."
                Dim CreateHexes As UTFieldManager
                CreateHexes = New UTFieldManager(MsgLog)
                CreateHexes.FeatureClassInterface = Me.FCIOut

                Dim iRefPtIDIndex = Me.RefFCI.FeatureClass.FindField(Me.UIDFld)
                If iRefPtIDIndex = -1 Then
                    MsgLog.AddMessage("Reference feature class unique ID field could not be found: " & UIDFld, SEMessageType.mtError)
                    Return 0
                End If

                ' Hexagons use a HEXID field where circles use CIRCLEID; otherwise field handling
                ' matches the circle version.
                lNewID = CreateHexes.GetFieldIndex("HEXID", esriFieldType.esriFieldTypeInteger, "", 30)
                lUIDndx = CreateHexes.GetFieldIndex(Me.UIDFld, Me.RefFCI.FeatureClass.Fields.Field(iRefPtIDIndex).Type, "", Me.RefFCI.FeatureClass.Fields.Field(iRefPtIDIndex).Length)

                'Check return values
                lNewID = Me.FCIOut.FeatureClass.FindField("HEXID")
                If lNewID = -1 Or lUIDndx = -1 Then
                    MsgLog.AddMessage("The fields in the output dataset could not be found or created.", SEMessageType.mtError)
                    Return 0
                End If

                'Set the count
                lCount = 0
                pPoint = New PointClass
                VUGen.Dimension1 = dR

                'Loop through reference features
                If (bUseSelected = True) Then RefFCI.UseSelectedFeaturesOnly = True
                pFeatCursor = RefFCI.GetFeatureCursor(Nothing)
                lColumnCount = RefFCI.FeatureCount
                pInFeatCursor = FCIOut.FeatureClass.Insert(True)
                pFeatBuffer = FCIOut.FeatureClass.CreateFeatureBuffer
                ' Editing starts only after the cursors and buffer exist. Setting bEditing right
                ' after StartEditing ensures Finally closes the session if later steps throw.
                Me.FCIOut.StartEditing()
                bEditing = True
                Me.FCIOut.StartLoadOnlyMode()

                pFeat = pFeatCursor.NextFeature()
                lGridY = 1
                Do Until pFeat Is Nothing
                    Me.InformProgress(Int(((lCount + 1) * 100) / lColumnCount))
                    System.Windows.Forms.Application.DoEvents()
                    If Not (pFeat Is Nothing OrElse pFeat.Shape Is Nothing OrElse pFeat.Shape.IsEmpty) Then

                        pReferencePolygon = pFeat.ShapeCopy
                        pReferencePolygon.SimplifyPreserveFromTo()
                        pRelOp = pReferencePolygon

                        x = pReferencePolygon.Envelope.XMin + (2 * dR) * G_MASTER_RANDOM.NextDouble
                        y = pReferencePolygon.Envelope.YMin + (2 * dR) * G_MASTER_RANDOM.NextDouble
                        ' Horizontal pitch between hexagons in a row is dimension/cos30 plus
                        ' 2·cos30·gap plus dimension·tan30. For example, dimension 10 and gap 2
                        ' give 23.09 + 3.46 + 11.55 ≈ 38.11.
                        lHexhedralDis = (2 * dR / System.Math.Cos(30 * System.Math.PI / 180)) + (2 * (System.Math.Cos(30 * System.Math.PI / 180)) * dS) + (2 * dR * System.Math.Tan(30 * System.Math.PI / 180))
                        ' Row pitch is the dimension plus half the gap; for example, 10 and 2 give
                        ' 11.
                        lHexhedralDisY = dR + (dS / 2)

                        ' With the pitches above, a 100 by 100 envelope gives Int(2.62)+1 = 3
                        ' columns and Int(9.09)+1 = 10 rows.
                        lXCount = Int(pReferencePolygon.Envelope.Width / lHexhedralDis) + 1
                        lYCount = Int(pReferencePolygon.Envelope.Height / lHexhedralDisY) + 1
                        For i As Integer = 0 To lYCount - 1
                            pPoint.Y = y + i * lHexhedralDisY
                            For lGridX = 0 To lXCount - 1
                                If (i Mod 2 = 0) Then
                                    pPoint.X = x + lGridX * lHexhedralDis
                                Else
                                    ' Odd rows are shifted by half the horizontal pitch (≈19.05 in
                                    ' the example), so hexagons in alternate rows interleave.
                                    pPoint.X = x + lGridX * lHexhedralDis + (lHexhedralDis / 2)
                                End If
                                VUGen.SetReferencePoint(pPoint)
                                pShapePolygon = VUGen.GetShape

                                'Update sample shape measures and insert into feature class
                                If Not pShapePolygon Is Nothing Then
                                    ' As with circles, only hexagons wholly contained in the
                                    ' simplified source polygon are written.
                                    If (pRelOp.Contains(pShapePolygon)) Then
                                        pFeatBuffer.Shape = pShapePolygon
                                        pFeatBuffer.Value(lUIDndx) = pFeat.Value(iRefPtIDIndex)
                                        ' HEXID is the run-wide counter, so IDs continue across
                                        ' reference features rather than restarting at 1.
                                        pFeatBuffer.Value(lNewID) = lGridY
                                        pInFeatCursor.InsertFeature(pFeatBuffer)
                                        lGridY = lGridY + 1
                                        lCount2 = lCount2 + 1
                                        If (lCount2 = 500) Then
                                            pInFeatCursor.Flush()
                                            lCount2 = 0
                                        End If
                                    End If
                                End If
                            Next lGridX
                        Next i
                    End If
                    ReleaseCOMObject(pFeat)
                    pFeat = pFeatCursor.NextFeature()
                    lCount = lCount + 1
                    ' Checked after each feature, so cancelling keeps everything inserted so far,
                    ' and that partial count is returned.
                    If (G_CANCEL_ALL_PROCESSING = True) Then Exit Do
                Loop
                pInFeatCursor.Flush()

                Me.FCIOut.StopLoadOnlyMode()
                Me.FCIOut.StopEditing()
                bEditing = False

                ' Equals the number of hexagons inserted, because the counter started at 1 and
                ' grew once per insert.
                Return (lGridY - 1)

            Catch ex As System.Exception
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(pFeatBuffer)
                ReleaseCOMObject(pInFeatCursor)
                ReleaseCOMObject(pFeatCursor)
                ' Same cleanup as the circle version: load-only mode and editing are closed here
                ' only on an exception path.
                If bEditing Then
                    Me.FCIOut.StopLoadOnlyMode()
                    Me.FCIOut.StopEditing()
                End If

                Me.StatusMessage = ""
                Me.InformProgress(0)
            End Try

        End Function


    End Class

End Namespace
