' Builds one polygon around each input point feature and inserts it into an output polygon feature
' class, tagging each new polygon with the source feature's object ID. Callers set the shape code,
' the input and output interfaces, and either fixed dimensions and rotation or the names of fields
' holding them, all before calling Calculate. Calculate validates that setup, then opens an edit
' session, load-only mode and an insert cursor on the output. It feeds each point, with its
' dimensions and rotation, to a VUGenSamplingShape and inserts the resulting geometry. It returns
' the number of polygons inserted.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTGenShapes
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface

    Private sFldDim1 As String = ""
    Private sFldDim2 As String = ""
    Private sFldRot As String = ""
    Private bDimFld As Boolean = False
    Private bRotFld As Boolean = False

    Private dDim1 As Double
    Private dDim2 As Double
    Private dRot As Double
    Private ShapeCode As Integer = 0

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            ' A Nothing value is ignored, so any interface set earlier stays in place.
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
    ''' <summary>
    ''' Setting either dimension field switches Calculate to per-feature dimensions for good,
    ''' because no setter clears bDimFld.
    ''' </summary>
    Friend WriteOnly Property SetDimension1Field() As String
        Set(ByVal Value As String)
            sFldDim1 = Value
            bDimFld = True
        End Set
    End Property
    Friend WriteOnly Property SetDimension2Field() As String
        Set(ByVal Value As String)
            sFldDim2 = Value
            bDimFld = True
        End Set
    End Property
    ''' <summary>
    ''' Once set, the rotation is read from this field for every feature instead of from
    ''' SetRotation.
    ''' </summary>
    Friend WriteOnly Property SetRotationField() As String
        Set(ByVal Value As String)
            sFldRot = Value
            bRotFld = True
        End Set
    End Property
    ''' <summary>
    ''' Fixed dimensions and rotation are used only while no matching field has been set.
    ''' </summary>
    Friend WriteOnly Property SetDimension1() As Double
        Set(ByVal Value As Double)
            dDim1 = Value
        End Set
    End Property
    Friend WriteOnly Property SetDimension2() As Double
        Set(ByVal Value As Double)
            dDim2 = Value
        End Set
    End Property
    Friend WriteOnly Property SetRotation() As Double
        Set(ByVal Value As Double)
            dRot = Value
        End Set
    End Property
    Friend WriteOnly Property SetShape() As Integer
        Set(ByVal Value As Integer)
            ' Values outside 1 to 7 are ignored and the previous code is kept, so ShapeCode stays
            ' 0 and Calculate fails unless a valid code has been set.
            If Value > 0 And Value <= 7 Then ShapeCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the count of inserted polygons, or 0 when validation fails. When G_DEBUG is set, an
    ''' exception is shown and the count reached so far is still returned; otherwise the exception
    ''' is rethrown after cleanup.
    ''' </summary>
    Friend Function Calculate() As Integer

        Dim pFld As Integer
        Dim pFld1 As Integer
        Dim pFld2 As Integer
        Dim pFldO As Integer
        Dim pFeat As IFeature
        Dim pFeatBuf As IFeatureBuffer = Nothing
        Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pFCI As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim lCount As Int32
        Dim lCnt As Int32
        Dim lFC As Integer
        Dim lCheck As Integer
        Dim bEdit As Boolean = False

        pFeat = Nothing
        lCnt = 0
        Try
            If bDimFld = True Then
                pFld1 = -1
                pFld2 = -1
                pFld1 = FCI.FeatureClass.FindField(sFldDim1)
                ' An empty second field name leaves pFld2 at -1, which the two-dimension check
                ' below rejects for codes 6 and 7.
                If sFldDim2.Length > 0 Then
                    pFld2 = FCI.FeatureClass.FindField(sFldDim2)
                End If

            End If

            If ShapeCode = 0 Then
                MsgLog.AddMessage("The shape code is invalid.", SEMessageType.mtError)
                Calculate = 0
                Exit Function
            Else
                ' Codes 1 to 5 need only one dimension, while codes 6 (rectangle) and 7 (ellipse)
                ' need two, each either a found field or a positive value.
                If ShapeCode < 6 Then 'Single-dimension shapes
                    If bDimFld = True And pFld1 = -1 Then
                        MsgLog.AddMessage("Could not find the specified dimension field in the table: " & sFldDim1, SEMessageType.mtError)
                        Calculate = 0
                        Exit Function
                    ElseIf bDimFld = False And dDim1 <= 0 Then
                        MsgLog.AddMessage("The specified dimension is not valid: " & CStr(dDim1), SEMessageType.mtError)
                        Calculate = 0
                        Exit Function
                    End If
                Else 'Dual-dimension shapes
                    If bDimFld = True And (pFld1 = -1 Or pFld2 = -1) Then
                        MsgLog.AddMessage("Could not find the specified dimension field(s) in the table: " & sFldDim1 & ", " & sFldDim2, SEMessageType.mtError)
                        Calculate = 0
                        Exit Function
                    ElseIf bDimFld = False And (dDim1 <= 0 Or dDim2 <= 0) Then
                        MsgLog.AddMessage("The specified dimensions are not valid: " & CStr(dDim1) & ", " & CStr(dDim2), SEMessageType.mtError)
                        Calculate = 0
                        Exit Function
                    End If
                End If
            End If

            'Input point and output polygon feature classes defined?
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                ' ErrorCode is set only for a missing input or output class, not for the other
                ' validation failures.
                ErrorCode = 1
                MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                Calculate = 0
                Exit Function
            End If
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Calculate = 0
                Exit Function
            End If

            'Valid output feature class?
            If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                MsgLog.AddMessage("Output feature class is not a polygon feature class.", SEMessageType.mtError)
                Calculate = 0
                Exit Function
            End If

            'All conditions met, process the data
            StatusMessage = "Processing..."

            'Fields in output feature class
            pFld = FCI.FeatureClass.FindField(FCI.FeatureClass.OIDFieldName)

            ' The link field is named after the input's OID field; for example, an input OID field
            ' OBJECTID gives Ref_OBJECTID, which is added as an integer field if it is absent.
            pFldO = FCIOut.FeatureClass.FindField("Ref_" & FCI.FeatureClass.OIDFieldName)
            If pFldO = -1 Then
                pFldO = AddNewField("Ref_" & FCI.FeatureClass.OIDFieldName, FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
            End If

            Dim pVG As New VUGenSamplingShape

            If bRotFld = True Then
                lFC = FCI.FeatureClass.FindField(sFldRot)
                If lFC = -1 Then
                    MsgLog.AddMessage("Specified rotation field could not be found.", SEMessageType.mtError)
                    Calculate = 0 : Exit Function
                End If
            End If

            ' bEdit is set right after StartEditing so the Catch block knows to end load-only mode
            ' and the edit session if a later step throws.
            pFC = FCI.GetFeatureCursor(Nothing)
            lCount = FCI.FeatureCount
            FCIOut.StartEditing()
            bEdit = True
            FCIOut.StartLoadOnlyMode()
            pFCI = FCIOut.FeatureClass.Insert(True)
            ' A single feature buffer is reused for every insert; its shape and Ref value are
            ' overwritten on each pass.
            pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer

            Select Case ShapeCode
                Case 1 : pVG.SetShape = SE_POLYGON_SHAPE.CIRCLE
                Case 2 : pVG.SetShape = SE_POLYGON_SHAPE.DIAMOND
                Case 3 : pVG.SetShape = SE_POLYGON_SHAPE.HEXAGON
                Case 4 : pVG.SetShape = SE_POLYGON_SHAPE.SQUARE
                Case 5 : pVG.SetShape = SE_POLYGON_SHAPE.TRIANGLE
                Case 6 : pVG.SetShape = SE_POLYGON_SHAPE.RECTANGLE
                Case 7 : pVG.SetShape = SE_POLYGON_SHAPE.ELLIPSE
            End Select

            ' Fixed dimensions and rotation are assigned once before the loop, while field-driven
            ' values are reassigned for every feature.
            If bDimFld = False Then
                pVG.Dimension1 = dDim1
                pVG.Dimension2 = dDim2
            End If

            If bRotFld = False Then
                pVG.RotationDegrees = dRot
            End If

            pFeat = pFC.NextFeature

            Do While pFeat Is Nothing = False

                ' lCnt counts only inserted polygons, so skipped features make the percentage lag;
                ' for example, 250 inserts out of 1000 features report 25.
                InformProgress(Int(lCnt * 100 / lCount))

                ' Features without a shape or with a null dimension value are skipped silently.
                If pFeat.Shape Is Nothing = False AndAlso Not (bDimFld AndAlso HasNullDimension(pFeat, pFld1, pFld2)) Then
                    If bDimFld = True Then
                        pVG.Dimension1 = CDbl(pFeat.Value(pFld1))
                        ' A diamond takes a second dimension only when a second field was found.
                        ' Otherwise Dimension2 keeps whatever value the shape object already
                        ' holds.
                        If ShapeCode >= 6 Or (ShapeCode = 2 AndAlso pFld2 <> -1) Then pVG.Dimension2 = CDbl(pFeat.Value(pFld2))
                    End If
                    If bRotFld = True Then
                        pVG.RotationDegrees = CDbl(pFeat.Value(lFC))
                    End If

                    ' The input geometry is cast to a point, so a non-point input raises an
                    ' exception that ends processing through the Catch block.
                    pVG.SetReferencePoint(CType(pFeat.ShapeCopy, IPoint))
                    Dim pGeom As IGeometry = pVG.GetShape

                    If (pGeom Is Nothing = False) AndAlso (pGeom.IsEmpty = False) Then
                        pFeatBuf.Shape = pGeom
                        pFeatBuf.Value(pFldO) = pFeat.Value(pFld)
                        pFCI.InsertFeature(pFeatBuf)
                        lCnt += 1
                        lCheck += 1
                        ' Every 500 inserts the buffered cursor is flushed and window messages are
                        ' pumped, which limits memory growth and keeps the UI responsive on large
                        ' inputs.
                        If lCheck = 500 Then
                            pFCI.Flush()
                            lCheck = 0
                            Application.DoEvents()
                        End If
                    Else : MsgLog.AddMessage("Unable to create shape: null output geometry detected. Please check the output of this command carefully.", SEMessageType.mtWarning)
                    End If


                End If

                ' Each feature is released before the next is fetched so COM references do not
                ' pile up across the cursor.
                ReleaseCOMObject(pFeat)
                pFeat = pFC.NextFeature
                Application.DoEvents()

                ' The global cancel flag is checked after every feature. Breaking out still runs
                ' the final flush and closes the edit session, so polygons inserted so far are
                ' written.
                If G_CANCEL_ALL_PROCESSING = True Then Exit Do
            Loop

            pVG = Nothing

            ' Writes the remainder of the last batch, fewer than 500 inserts, that the periodic
            ' flush did not cover.
            pFCI.Flush()

            FCIOut.StopLoadOnlyMode()
            FCIOut.StopEditing()
            bEdit = False


        Catch pErr As Exception
            G_ERROR = True
            If bEdit = True Then
                bEdit = False
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()
            End If
            If G_DEBUG = True Then
                ShowErrorMessage(pErr)
            Else : Throw
            End If
        Finally
            ' Runs on every exit, including the validation returns inside the Try, and clears the
            ' status text and progress bar.
            ReleaseCOMObject(pFeat)
            ReleaseCOMObject(pFeatBuf)
            ReleaseCOMObject(pFCI)
            ReleaseCOMObject(pFC)
            StatusMessage = ""
            InformProgress(0)
        End Try

        Return lCnt

    End Function

    ''' <summary>
    ''' Reports whether a needed dimension value is DBNull. The first field is always checked; the
    ''' second is checked only for codes 2, 6 and 7, and only when it was found. It is called only
    ''' in field-driven mode, so pFld1 is a valid index here.
    ''' </summary>
    Private Function HasNullDimension(ByVal pFeat As IFeature, ByVal pFld1 As Integer, ByVal pFld2 As Integer) As Boolean
        If IsDBNull(pFeat.Value(pFld1)) Then Return True
        If (ShapeCode >= 6 Or ShapeCode = 2) AndAlso pFld2 <> -1 Then Return IsDBNull(pFeat.Value(pFld2))
        Return False
    End Function

End Class
End Namespace
