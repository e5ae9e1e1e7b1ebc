' Writes into a field of each polygon the total length of line features lying inside it,
' optionally multiplying each clipped line length by a numeric weight field on that line.
' Calculate checks both sources and the output field, then opens an edit session on the polygon
' source and walks it with an update cursor. For each polygon it searches the intersecting lines,
' clips each one to the polygon, sums the clipped lengths and writes the total back. The output
' field is created when missing and overwritten only when UpdateField is set.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports System.Math
Imports System.Runtime.InteropServices.Marshal

Namespace RENVILIA.AOAnalysis
    Friend Class VTSumLineLengthsInPolys
        Inherits BTProgressMonitor

        'A vector tool for summarising the total length of linear
        'features in a polygon. Also optionally adds a length value to the polygon
        'based on the contained line feature length multiplied by the line weight value

        'internal variables
        Private FCIP As UTFeatureClassInterface
        ''' <summary>
        ''' Line source, searched once per polygon; its weight field, if named, supplies the
        ''' multiplier.
        ''' </summary>
        Private FCIL As UTFeatureClassInterface
        ''' <summary>
        ''' Name of a numeric field on the line source; an empty name means unweighted lengths.
        ''' </summary>
        Private sWeightFld As String = ""
        ''' <summary>
        ''' Field on the polygon source that receives the summed length; it must be non-empty for
        ''' Calculate to run.
        ''' </summary>
        Private sFld As String = ""
        ''' <summary>
        ''' Allows an existing output field to be overwritten; when False, an existing field stops
        ''' the run.
        ''' </summary>
        Private bUpdate As Boolean = False

        'constructor and properties
        Friend Sub New()

        End Sub
        Friend WriteOnly Property PolygonFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIP = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property LineFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIL = Value
                End If
            End Set
        End Property

        Friend Property WeightField() As String
            Get
                Return sWeightFld
            End Get
            Set(ByVal Value As String)
                sWeightFld = Value
            End Set
        End Property

        Friend Property OutputField() As String
            Get
                Return sFld
            End Get
            Set(ByVal Value As String)
                sFld = Value
            End Set
        End Property

        Friend WriteOnly Property UpdateField() As Boolean
            Set(ByVal Value As Boolean)
                bUpdate = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the number of polygons read from the update cursor, including those skipped for
        ''' a null or empty shape; i starts at 1 and rises after each polygon, so i - 1 is that
        ''' count whether the loop ends or is cancelled.
        ''' </summary>
        Friend Function Calculate() As Integer

            'checkpoint counter and weight field musings
            Dim iWeightFld As Integer
            Dim iCur As IFeatureCursor = Nothing
            Dim i As Integer
            Dim bWeighted As Boolean = False
            Dim dLength As Double
            Dim iFeatCount As Integer
            Dim iFld As Integer
            Dim iFeat As IFeature
            Dim iLineCur As IFeatureCursor = Nothing
            Dim bEditing As Boolean = False
            Dim bLoadOnly As Boolean = False
            Dim iLineFeat As IFeature
            Dim iPolyLine As IPolyline
            Dim iPoly As IPolygon
            Dim iSF As ISpatialFilter
            Dim iTopo As ITopologicalOperator
            Dim dWeight As Double = 1

            Try

                'check the input and set up a regular progress bar
                If FCIP Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input polygon feature source has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIP.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                    MsgLog.AddMessage("Input feature class is not a polygon feature class.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIL Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input line feature source has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                ElseIf FCIL.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
                    MsgLog.AddMessage("Input feature class is not a line (polyline) feature class.", SEMessageType.mtError)
                    Return 0
                ElseIf sFld = "" Then
                    MsgLog.AddMessage("The output field has not been defined.", SEMessageType.mtError)
                    Return 0
                End If
                'see if we will be using a weight field
                If sWeightFld <> "" Then
                    iWeightFld = FCIL.FeatureClass.FindField(sWeightFld)
                    ' A weight field name that is not on the line source stops the run instead of
                    ' falling back to unweighted lengths.
                    If iWeightFld = -1 Then
                        MsgLog.AddMessage("The specified weight field could not be found.", SEMessageType.mtError)
                        Return 0
                    Else
                        bWeighted = True
                    End If
                Else
                    bWeighted = False
                End If

                'Set up the output field if it doesn't already exist
                iFld = FCIP.FeatureClass.FindField(sFld)
                If iFld = -1 Then
                    iFld = AddNewField(sFld, FCIP, esriFieldType.esriFieldTypeDouble, 0, 0)
                    If iFld = -1 Then
                        MsgLog.AddMessage("The specified output field could not be created.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    End If
                ElseIf bUpdate = False Then
                    MsgLog.AddMessage("The specified output field already exists. Please specify a new field.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If

                'Setup values before iterating through the polygon feature source
                dLength = 0
                FCIP.StartEditing()
                ' These flags record which edit modes are open, so the Finally block closes only
                ' those still open after an error; the normal path clears them after closing.
                bEditing = True
                FCIP.StartLoadOnlyMode()
                bLoadOnly = True
                iCur = FCIP.GetUpdateCursor(Nothing)
                iFeatCount = FCIP.FeatureCount()
                iFeat = iCur.NextFeature
                i = 1
                StatusMessage = "Processing..."

                'make a spatial filter
                iSF = New SpatialFilter
                iSF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

                'And iterate through each polygon, performing the operation
                Do Until iFeat Is Nothing
                    InformProgress(Int(i * 100 / iFeatCount))

                    ' Polygons with a null or empty shape are never written, so their output value
                    ' stays as it was.
                    If Not iFeat.Shape Is Nothing Then
                        If Not iFeat.Shape.IsEmpty Then

                            iPoly = iFeat.Shape

                            'Now loop through the lines and sum their lengths
                            dLength = 0

                            iSF.Geometry = iPoly
                            ' Simplifying puts the polygon into the simple form that topological
                            ' operators such as Intersect expect; the spatial filter holds this
                            ' same polygon object.
                            iPoly.SimplifyPreserveFromTo()
                            iTopo = iPoly
                            iLineCur = FCIL.FeatureClass.Search(iSF, False)
                            iLineFeat = iLineCur.NextFeature
                            Do Until iLineFeat Is Nothing
                                If Not iLineFeat.Shape Is Nothing Then
                                    If Not iLineFeat.Shape.IsEmpty Then

                                        ' Asking for a one-dimensional result clips the line to
                                        ' the polygon, so only the inside part counts, e.g. a
                                        ' 30-unit line with 20 units inside adds 20.
                                        iPolyLine = iTopo.Intersect(iLineFeat.Shape, esriGeometryDimension.esriGeometry1Dimension)

                                        If Not iPolyLine Is Nothing Then
                                            If Not iPolyLine.IsEmpty Then
                                                If bWeighted = True Then
                                                    ' The weight is read for each line and scales its
                                                    ' clipped length, e.g. 20 units inside with weight
                                                    ' 2.5 adds 50.
                                                    dWeight = CDbl(iLineFeat.Value(iWeightFld))
                                                    dLength = dLength + (iPolyLine.Length * dWeight)
                                                Else
                                                    dLength = dLength + iPolyLine.Length
                                                End If
                                            End If
                                        End If

                                    End If
                                End If

                                'continue with the loop
                                ReleaseCOMObject(iLineFeat)
                                iLineFeat = iLineCur.NextFeature
                            Loop
                            ReleaseCOMObject(iLineCur)
                            iLineCur = Nothing

                            'now assign the distance to the polygon (assuming that there was a successful result
                            iFeat.Value(iFld) = dLength
                            iCur.UpdateFeature(iFeat)
                        End If
                    End If

                    'on to next iteration
                    ReleaseCOMObject(iFeat)
                    iFeat = iCur.NextFeature
                    i = i + 1
                    ' Cancelling stops after the current polygon, and the polygons already updated
                    ' keep their new values when editing stops.
                    If G_CANCEL_ALL_PROCESSING Then
                        Exit Do
                    End If
                    Application.DoEvents()
                Loop

                'Shut down editing commands
                FCIP.StopLoadOnlyMode()
                bLoadOnly = False
                FCIP.StopEditing()
                bEditing = False

            Catch ex As System.Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                'set cursor to nothing
                ReleaseCOMObject(iCur)
                If Not iLineCur Is Nothing Then ReleaseCOMObject(iLineCur)
                If bLoadOnly Then FCIP.StopLoadOnlyMode()
                If bEditing Then FCIP.StopEditing()
                StatusMessage = ""
                InformProgress(0)
            End Try
            Return i - 1

        End Function

    End Class
End Namespace
