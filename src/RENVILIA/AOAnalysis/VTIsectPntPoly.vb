' Copies attribute values from polygons onto the points that lie in them. A caller sets the point
' layer, the polygon layer and the list of polygon field names, then runs Calculate. Calculate
' makes sure matching fields exist on the point layer, walks every point with an update cursor,
' finds a polygon through a spatial filter and writes the listed values into the point. The layer
' setters ignore Nothing, and Calculate checks all three inputs before it changes anything.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

    Friend Class VTIsectPntPoly
        Inherits BTProgressMonitor

        Private FCI As UTFeatureClassInterface
        Private FCI2 As UTFeatureClassInterface
        ''' <summary>
        ''' Names of the polygon fields to copy; each name is also used for the field created or
        ''' found on the point layer.
        ''' </summary>
        Private sFlds() As String

        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Nothing is ignored, so a layer set earlier stays in place.
        ''' </summary>
        Friend WriteOnly Property FeatureClassInterfacePoint() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCI = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property FeatureClassInterfacePolygon() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCI2 = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property SummaryField() As String()
            Set(ByVal Value As String())
                sFlds = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the number of point features visited, skipped ones included, or 0 when a check
        ''' fails before editing begins.
        ''' </summary>
        Friend Function Calculate() As Integer
            Dim pSf As ISpatialFilter
            Dim pCursor As IFeatureCursor = Nothing
            Dim pCursor2 As IFeatureCursor = Nothing
            Dim iFldF1(), iFldF2() As Integer
            Dim lCountR As Integer
            Dim iFldCount As Integer
            Dim jLoop As Integer
            Dim lCount As Integer
            Dim bEditing As Boolean = False
            Dim bLoadOnly As Boolean = False
            Try
                'check for required information
                If FCI Is Nothing Then
                    MsgLog.AddMessage("The input point feature source has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                End If
                If FCI2 Is Nothing Then
                    MsgLog.AddMessage("The polygon feature source has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                End If
                ' An empty array is treated like a missing one.
                If sFlds Is Nothing OrElse sFlds.Length < 1 Then
                    MsgLog.AddMessage("The field(s) to acquire in the polygon data source has not been correctly specified.", SEMessageType.mtError)
                    Calculate = 0
                    Exit Function
                End If

                Dim pFieldMgr As New UTFieldManager(MsgLog)
                pFieldMgr.FeatureClassInterface = FCI


                ' One slot per requested field: iFldF2 holds its index in the polygon class and
                ' iFldF1 the index of the matching field on the point class.
                iFldCount = sFlds.GetUpperBound(0) + 1
                ReDim iFldF1(iFldCount - 1)
                ReDim iFldF2(iFldCount - 1)
                'make sure that the field is present in the feature table
                For jLoop = 0 To iFldCount - 1
                    ' Every field must exist in the polygon class before any field is added to the
                    ' point layer.
                    iFldF2(jLoop) = FCI2.FeatureClass.FindField(sFlds(jLoop))
                    If iFldF2(jLoop) = -1 Then
                        MsgLog.AddMessage("The field to summarize in the polygon data source could not be found.", SEMessageType.mtError)
                        G_ERROR = True
                        Calculate = 0
                        Exit Function
                    End If
                Next
                'add the fields to the point data source
                For jLoop = 0 To iFldCount - 1
                    ' Each field is created on the point layer with the polygon field's type and
                    ' length.
                    iFldF1(jLoop) = pFieldMgr.GetFieldIndex(sFlds(jLoop), FCI2.FeatureClass.Fields.Field(iFldF2(jLoop)).Type, "", FCI2.FeatureClass.Fields.Field(iFldF2(jLoop)).Length)

                Next

                ' This pass resolves each index again and stops the run if a point field is still
                ' missing, before any edit starts.
                For jLoop = 0 To iFldCount - 1
                    iFldF1(jLoop) = pFieldMgr.GetFieldIndex(sFlds(jLoop), FCI2.FeatureClass.Fields.Field(iFldF2(jLoop)).Type, "", FCI2.FeatureClass.Fields.Field(iFldF2(jLoop)).Length)
                    If iFldF1(jLoop) = -1 Then
                        MsgLog.AddMessage("A field could not be added to the point data source could not be found.", SEMessageType.mtError)
                        G_ERROR = True
                        Calculate = 0
                        Exit Function
                    End If
                Next

                pCursor = FCI.GetUpdateCursor(Nothing)
                lCountR = FCI.FeatureCount
                'start an editing loop
                FCI.StartEditing()
                ' The flags record what has been started so the Finally block stops only those;
                ' they are cleared after a normal stop so nothing is stopped twice.
                bEditing = True
                FCI.StartLoadOnlyMode()
                bLoadOnly = True


                Dim pPtFeat As IFeature
                Dim pGeom As IPoint
                pPtFeat = pCursor.NextFeature()
                Dim pPolyFeat As IFeature
                lCount = 1
                StatusMessage = "Processing..."
                ' Progress divides by the count plus one: with 4 points it reports 20, 40, 60 and
                ' 80 percent, never 100, and a count of 0 does not cause a division by zero.
                Do Until pPtFeat Is Nothing
                    'inform Progress monitors
                    InformProgress(Int((lCount * 100) / (lCountR + 1)))

                    ' Points with no shape or an empty shape are passed over without a search but
                    ' are still counted.
                    If pPtFeat.Shape Is Nothing Then GoTo Scipper
                    If pPtFeat.Shape.IsEmpty Then GoTo Scipper
                    'get the feature and make the filter for that feature
                    pGeom = pPtFeat.ShapeCopy

                    pSf = New SpatialFilter
                    pSf.Geometry = pGeom
                    pSf.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pCursor2 = FCI2.FeatureClass.Search(pSf, False)
                    'find all polys that overlap this point
                    'Some points can touch two or more polygons, just pick the first one
                    pPolyFeat = pCursor2.NextFeature()
                    ' Only the first polygon returned is used; when none is found, the point is
                    ' left unchanged, including any value written to it before.
                    If Not pPolyFeat Is Nothing Then
                        For jLoop = 0 To iFldCount - 1
                            pPtFeat.Value(iFldF1(jLoop)) = pPolyFeat.Value(iFldF2(jLoop))
                        Next
                        ' The change is written back through the same update cursor that produced
                        ' the point.
                        pCursor.UpdateFeature(pPtFeat)
                    End If
                    ' The polygon row and its cursor are released for each point, and pCursor2 is
                    ' cleared so the Finally block does not release it again.
                    ReleaseCOMObject(pPolyFeat)
                    ReleaseCOMObject(pCursor2)
                    pCursor2 = Nothing

' Both the skip path and the normal path release the point and advance the cursor here.
Scipper:
                    'release the temporary objects
                    ReleaseCOMObject(pPtFeat)
                    pPtFeat = pCursor.NextFeature()
                    lCount += 1
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                    System.Windows.Forms.Application.DoEvents()
                Loop

                FCI.StopLoadOnlyMode()
                bLoadOnly = False
                FCI.StopEditing()
                bEditing = False

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    Call ShowErrorMessage(ex)
                Else
                    Throw
                End If

            Finally
                InformProgress(0)
                StatusMessage = ""
                If Not pCursor2 Is Nothing Then ReleaseCOMObject(pCursor2)
                If bLoadOnly Then FCI.StopLoadOnlyMode()
                If bEditing Then FCI.StopEditing()
                ReleaseCOMObject(pCursor)

            End Try
            ' lCount starts at 1 and rises once per point, so 5 points give 5. This line runs
            ' after normal completion or after an error shown in debug mode; the early checks
            ' return 0 before reaching it.
            Calculate = lCount - 1
        End Function

    End Class

End Namespace
