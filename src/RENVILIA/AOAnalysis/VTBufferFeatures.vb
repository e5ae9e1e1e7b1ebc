' Buffers every input feature into a polygon written to a separate polygon feature class, with
' optional attribute copying and ring ("donut") output for polygons. Callers set the input and
' output interfaces and either a constant distance or a distance field through the write-only
' properties, then call Calculate. Calculate checks the setup, builds a field map if attributes
' are copied, and opens an edit session in load-only mode. It then streams input features through
' a buffered insert cursor, flushing in batches, and closes the session on both the normal path
' and the exception path.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTBufferFeatures
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Source features; read only through a feature cursor, and its FeatureCount drives the
    ''' progress percentage.
    ''' </summary>
    Private FCI As UTFeatureClassInterface
    ''' <summary>
    ''' Target class; Calculate refuses it unless its shape type is polygon, because every output
    ''' shape is a buffer polygon.
    ''' </summary>
    Private FCIOut As UTFeatureClassInterface
    ''' <summary>
    ''' Constant distance. When a distance field is in use it is overwritten with each feature's
    ''' value, so the last feature's distance is left behind. A negative value shrinks polygon
    ''' inputs and makes non-polygon inputs produce nothing.
    ''' </summary>
    Private dDist As Double = 0 'buffer distance
    ''' <summary>
    ''' Set only by the BufferDistanceField setter and never cleared in this class, so once a field
    ''' is given the constant distance is ignored on every later run.
    ''' </summary>
    Private bUseFld As Boolean 'use field
    Private sFld As String 'field name
    ''' <summary>
    ''' Also changed inside Calculate: it is cleared, then restored only when a field map is
    ''' obtained, so a failed map leaves it False for later runs too.
    ''' </summary>
    Private bCopyFlds As Boolean = False
    ''' <summary>
    ''' Optional. When Nothing, distances go to Buffer unchanged; otherwise every distance is first
    ''' passed through ConvertLength.
    ''' </summary>
    Private UC As UTUnitConverter
    ''' <summary>
    ''' When True, a positive buffer of a polygon has the original polygon removed, leaving only the
    ''' ring around it.
    ''' </summary>
    Private bDonut As Boolean = False

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            ' Nothing is ignored, so a previously set interface stays in place.
            If Value Is Nothing Then Exit Property
            FCI = Value
        End Set
    End Property

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing Then Exit Property
            FCIOut = Value
        End Set
    End Property

    Friend WriteOnly Property BufferDistanceConstant() As Double
        'buffer distance constant
        Set(ByVal Value As Double)
            dDist = Value
        End Set
    End Property

    Friend WriteOnly Property BufferDistanceField() As String
        'buffer distance field
        Set(ByVal Value As String)
            sFld = Value
            bUseFld = True
        End Set
    End Property

    Friend WriteOnly Property CopyAttributeFields() As Boolean
        'copy fields from input?
        Set(ByVal Value As Boolean)
            bCopyFlds = Value
        End Set
    End Property

    Friend WriteOnly Property DonutPolygons() As Boolean
        'donut polygons flag
        Set(ByVal Value As Boolean)
            bDonut = Value
        End Set
    End Property

    Friend WriteOnly Property UnitConverter() As UTUnitConverter
        Set(ByVal value As UTUnitConverter)
            UC = value
        End Set
    End Property

    ''' <summary>
    ''' Create buffers around the input features.
    ''' </summary>
    ''' <returns>Returns the number of features generated; 0 or -1 if there was a problem.</returns>
    ''' <remarks></remarks>
    Friend Function Calculate() As Integer
        ' lDistFld is the input index of the distance field, i is the 1-based feature position
        ' used for progress, j counts inserts since the last flush, n is the last row of the field
        ' map and lFCnt is the returned feature count.
        Dim lDistFld As Long, i As Integer, k As Integer, lCnt As Integer, j As Integer, n As Integer, lFCnt As Integer
        ' A missing input or output returns 0 with ErrorCode 1; a wrong output shape or a missing
        ' distance field returns -1 instead.
        If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If

        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If
        If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
            MsgLog.AddMessage("Output feature class is not a polygon feature class.", SEMessageType.mtError)
            Return -1
        End If

        If bUseFld = True Then
            lDistFld = FCI.FeatureClass.FindField(sFld)
            If lDistFld = -1 Then
                MsgLog.AddMessage("The specified buffer distance field could not be found: " & sFld, SEMessageType.mtError)
                ErrorCode = 3
                Return -1
            End If
        End If

        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pInCur As IFeatureCursor = Nothing
        Dim pFBuf As IFeatureBuffer = Nothing
        Dim pFeat As IFeature
        Dim pGeom As IGeometry
        Dim pPoly As IPolygon
        Dim pTmp As IPolygon
        Dim pTG As ITopologicalOperator
        Dim lFieldMap(,) As Integer
        Dim bEditing As Boolean = False
        Dim bLoadOnly As Boolean = False
        Try

            pInCur = FCI.GetFeatureCursor(Nothing)
            lCnt = FCI.FeatureCount
            ' An empty input returns before the edit session starts, so the Finally block has no
            ' modes to close.
            If lCnt = 0 Then Return 0
            lFieldMap = Nothing
            ' lFieldMap has one row per copied field: column 0 holds the input field index and
            ' column 1 the matching output index. The insert loops rely on this layout.
            If bCopyFlds = True Then
                bCopyFlds = False
                lFieldMap = ModVectorTools.CopyFCFieldsToNewFC(FCI, FCIOut)
                If lFieldMap Is Nothing = False Then
                    bCopyFlds = True
                    n = lFieldMap.GetUpperBound(0)
                    MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the buffered features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
                    ' The copied values describe the original geometry, so AREA, LENGTH and
                    ' PERIMETER are flagged by name, compared case-insensitively through ToUpper.
                    For i = 0 To n
                        Dim tmpHeader As String = FCI.FeatureClass.Fields.Field(lFieldMap(i, 0)).Name.ToUpper
                        If tmpHeader = "AREA" Then
                            MsgLog.AddMessage("A field called AREA has been copied to the output data source that reflects the value from the original dataset. This value may need to be updated.", SEMessageType.mtWarning)
                        ElseIf tmpHeader = "LENGTH" Then
                            MsgLog.AddMessage("A field called LENGTH has been copied to the output data source that reflects the value from the original dataset. This value may need to be updated.", SEMessageType.mtWarning)
                        ElseIf tmpHeader = "PERIMETER" Then
                            MsgLog.AddMessage("A field called PERIMETER has been copied to the output data source that reflects the value from the original dataset. This value may need to be updated.", SEMessageType.mtWarning)
                        End If
                    Next i

                End If
            End If


            ' The bEditing and bLoadOnly flags record each mode as soon as it starts, so the
            ' Finally block can close exactly the modes still open if an exception occurs.
            FCIOut.StartEditing()
            bEditing = True
            FCIOut.StartLoadOnlyMode()
            bLoadOnly = True
            ' The insert cursor buffers features in memory. Nothing is written until Flush, which
            ' is why the loop flushes periodically and once more at the end.
            pFeatCur = FCIOut.FeatureClass.Insert(True)
            pFBuf = FCIOut.FeatureClass.CreateFeatureBuffer
            pFeat = pInCur.NextFeature 'first feature
            StatusMessage = "Buffering..."
            j = 0
            i = 1
            lFCnt = 0
            While Not pFeat Is Nothing
                ' Progress is the share of features reached; for example, i = 3 of lCnt = 12
                ' reports 25.
                InformProgress(CInt(i * 100 / lCnt))
                pGeom = pFeat.Shape
                If pGeom.IsEmpty = False Then
                    ' Each feature's own distance replaces the constant. The field value is read
                    ' as Double.
                    If bUseFld Then dDist = CDbl(pFeat.Value(lDistFld))
                    If TypeOf pGeom Is IPolygon Then
                        pTmp = pGeom
                        ' The polygon is simplified before buffering so the topological operator
                        ' gets valid geometry.
                        pTmp.SimplifyPreserveFromTo()
                        pTG = pTmp
                        If UC Is Nothing Then
                            pPoly = pTG.Buffer(dDist)
                        Else
                            pPoly = pTG.Buffer(UC.ConvertLength(dDist))
                        End If

                        If pPoly.IsEmpty = False Then
                            ' A negative buffer lies inside the original polygon, so subtracting
                            ' the original would leave nothing; the ring step is therefore limited
                            ' to positive distances.
                            If bDonut And dDist > 0 Then
                                pTG = pPoly
                                pPoly = pTG.Difference(pTmp)

                            End If

                            ' Checked again because the difference can be empty even when the
                            ' buffer was not.
                            If pPoly.IsEmpty = False Then
                                pPoly.SimplifyPreserveFromTo()
                                pFBuf.Shape = pPoly
                                If bCopyFlds Then
                                    For k = 0 To n
                                        pFBuf.Value(lFieldMap(k, 1)) = pFeat.Value(lFieldMap(k, 0))
                                    Next k
                                End If
                                pFeatCur.InsertFeature(pFBuf)
                                ' The check runs before j is incremented. The first flush
                                ' therefore comes after the 501st insert and then every 500
                                ' inserts, with DoEvents keeping the UI responsive.
                                If j = 500 Then
                                    pFeatCur.Flush()
                                    j = 0
                                    Application.DoEvents()
                                End If
                                j += 1
                                lFCnt += 1

                            End If
                        End If
                        pPoly = Nothing
                        pGeom = Nothing
                        pTG = Nothing
                    Else
                        ' pGeom is a non-polygon feature, perform a regular buffer.
                        If Not dDist < 0 Then
                            ' Only distances of zero or more reach this branch for points and
                            ' lines; a negative distance adds no feature and no count.
                            pTG = pGeom
                            If UC Is Nothing Then
                                pPoly = pTG.Buffer(dDist)
                            Else
                                pPoly = pTG.Buffer(UC.ConvertLength(dDist))
                            End If

                            If pPoly.IsEmpty = False Then
                                pPoly.SimplifyPreserveFromTo()
                                pFBuf.Shape = pPoly
                                If bCopyFlds Then
                                    For k = 0 To n
                                        pFBuf.Value(lFieldMap(k, 1)) = pFeat.Value(lFieldMap(k, 0))
                                    Next k
                                End If
                                pFeatCur.InsertFeature(pFBuf)
                                If j = 500 Then
                                    pFeatCur.Flush()
                                    j = 0
                                    Application.DoEvents()
                                End If
                                j += 1
                                lFCnt += 1

                            End If

                            pPoly = Nothing
                            pGeom = Nothing
                            pTG = Nothing
                        End If
                    End If
                End If


                ' Each input feature is released before the cursor moves on, so COM references do
                ' not build up over large inputs.
                ReleaseCOMObject(pFeat)
                pFeat = pInCur.NextFeature
                i += 1
                ' Cancellation is checked after each feature; the loop exit still flushes and
                ' closes the session normally and returns the partial count.
                If G_CANCEL_ALL_PROCESSING = True Then Exit While
            End While
            ' The flags are cleared after each successful stop, so the Finally block does not stop
            ' the same mode twice.
            pFeatCur.Flush()
            FCIOut.StopLoadOnlyMode()
            bLoadOnly = False
            FCIOut.StopEditing()
            bEditing = False
            Return lFCnt
        Catch ex As System.Exception
            G_ERROR = True
            ' In debug mode the error is shown and the function falls off its end, returning the
            ' Integer default 0. Otherwise the exception is rethrown after Finally runs.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ReleaseCOMObject(pFeatCur)
            ReleaseCOMObject(pFBuf)
            ReleaseCOMObject(pInCur)
            If bLoadOnly Then FCIOut.StopLoadOnlyMode()
            If bEditing Then FCIOut.StopEditing()
            StatusMessage = ""
            InformProgress(0)
        End Try
    End Function

End Class
End Namespace
