Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.ESRIAddons.COMStuff
Imports GardaTia.RENVILIA.Geometry
Imports GardaTia.RENVILIA.DB

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.esriSpatialAnalystUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Loads one location time series per agent from an Access table, then writes them to a feature
''' class as points, one polyline per agent, or two-point segments.
''' </summary>
Friend Class LTSDataCollection
    Inherits BTProgressMonitor

    Private TI As UTTableInterface
    ''' <summary>
    ''' Holds one series per unique agent ID, in the order UniqueValueList returns them. Nothing
    ''' entries are skipped when writing.
    ''' </summary>
    Private LTSD() As UTLocationTimeSeriesData

    Private sDB As String = ""
    Private sTable As String = ""

    Private sFldAgentID As String = "AGENTID"
    Private sFldDate As String = "DATE"
    Private sFldX As String = "X"
    Private sFldY As String = "Y"

    Private sFldRecID As String = "RECID"

    Private sInPRJFile As String
    Private pSR As ISpatialReference
    Private bAgentIDFldIsString As Boolean = False

    ''' <summary>
    ''' Set only after a load that reached its end. The input setters never clear it, so changes
    ''' made after a load do not reload the data.
    ''' </summary>
    Private bHasDataLoaded As Boolean = False

#Region "Input properties"
    ''' <summary>
    ''' Sets the reference on the input table interface
    ''' </summary>
    '''<exclude/>
    Friend WriteOnly Property InputTableInterface() As UTTableInterface
        Set(ByVal Value As UTTableInterface)
            ' Nothing is ignored, so the previous reference is kept.
            If Value IsNot Nothing Then
                TI = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sets the path to the input Access database (*.mdb)
    ''' </summary>
    Friend WriteOnly Property InputAccessDB() As String
        Set(ByVal Value As String)
            sDB = Value
        End Set
    End Property

    Friend WriteOnly Property InputTableName() As String
        Set(ByVal Value As String)
            sTable = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets whether the Agent ID field is a string field (True) or not (False, default)
    ''' </summary>
    Friend WriteOnly Property AgentIDFldIsString As Boolean
        Set(value As Boolean)
            bAgentIDFldIsString = value
        End Set
    End Property

    ''' <summary>
    ''' Sets the path to the projection (*.prj) file of the input data
    ''' </summary>
    Friend WriteOnly Property ProjectionFileInput() As String
        Set(ByVal Value As String)
            sInPRJFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Sets the names of the input fields
    ''' </summary>
    Friend Sub SetInputFields(ByVal FldAgentID As String, ByVal FldDate As String, _
            ByVal FldX As String, ByVal FldY As String)
        ' The agent ID and date names are used both to read the Access table and to find fields in
        ' the output feature class.
        sFldAgentID = FldAgentID
        sFldDate = FldDate
        sFldX = FldX
        sFldY = FldY
    End Sub
#End Region

    Private Sub LoadData()

        Dim DBA As New UTADO
        Dim I As Integer                        'Primary loop iterator

        Try
            'Connect (via Access)
            DBA.ConnectAccess(sDB)
            Dim sIDs() As String = DBA.UniqueValueList(sTable, sFldAgentID)

            'Process each unique ID
            ReDim LTSD(sIDs.GetUpperBound(0))

            StatusMessage = "Loading data..."
            For I = 0 To sIDs.GetUpperBound(0)
                ' Dividing by the upper bound, not the count, makes the last agent report 100; for
                ' 5 agents the bound is 4, so I = 2 gives 50. Math.Max keeps a single agent (bound
                ' 0) from dividing by zero.
                InformProgress(Int((I * 100) / Math.Max(LTSD.GetUpperBound(0), 1)))
                LTSD(I) = DBA.GetLocationTimeSeries(sTable, sFldAgentID, sIDs(I), _
                    sFldX, sFldY, sFldDate, bAgentIDFldIsString, "")
                ' Keeps the form responsive and lets the progress display repaint during a long
                ' load.
                Application.DoEvents()
            Next

            'Build a spatial reference, if the user has specified one
            If sInPRJFile <> "" Then
                Dim pSpEnv As ISpatialReferenceFactory3
                pSpEnv = New SpatialReferenceEnvironment
                pSR = pSpEnv.CreateESRISpatialReferenceFromPRJFile(sInPRJFile)
            End If

            ' Reached only if no step above threw. After a failure the next Generate call tries
            ' the load again.
            bHasDataLoaded = True

        Catch ex As Exception
            G_ERROR = True
            ' In debug mode the error is shown and swallowed. Otherwise it is rethrown after the
            ' Finally block runs.
            If G_DEBUG Then Call ShowErrorMessage(ex) Else Throw

        Finally
            StatusMessage = ""
            InformProgress(0)
            DBA = Nothing
        End Try

    End Sub

    Private Sub ProjectToOutput(ByVal pGeom As IGeometry, ByVal pFC As IFeatureClass)
        If pSR Is Nothing Then Return
        pGeom.SpatialReference = pSR
        pGeom.Project(CType(pFC, IGeoDataset).SpatialReference)
    End Sub

    ''' <summary>
    ''' Generates the point feature type of output
    ''' </summary>
    ''' <param name="FCI">The output feature class interface.</param>
    ''' <returns>An integer value representing the number of location time series processed.
    ''' </returns>
    Friend Function GeneratePoints(ByRef FCI As UTFeatureClassInterface) As Integer
        'Has the user specified the data to be loaded in memory
        '---
        If bHasDataLoaded = False Then Call LoadData()
        ' This check runs after LoadData, so the data is loaded even when the output is invalid.
        ' Returning 0 with G_ERROR set means nothing was written.
        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            MsgLog.AddMessage("The output feature class has not been " & _
                "correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If
        If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
            MsgLog.AddMessage("Output feature class is not a point " & _
                "feature class.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If

        'Local declarations
        '---
        Dim I As Integer                        'Primary loop iterator
        Dim J As Integer                        'Secondary loop iterator
        Dim FLDd As Integer                     'Date field index
        Dim bEditing As Boolean = False         'Edit session open
        Dim I_ID As Integer                     'ID field index
        Dim I_collector As Integer = 0          'Insert record per collector
        Dim FM As UTFieldManager                'Field manager
        Dim TP As UTLocationTimeSeriesData      'Time series data
        Dim FeatBuf As IFeatureBuffer = Nothing 'Feature buffer
        Dim FeatCur As IFeatureCursor = Nothing 'Insert feature cursor

        'Process
        '---
        FM = New UTFieldManager(MsgLog)
        Try
            'Get field values
            FM.FeatureClassInterface = FCI
            ' The output ID field type must match the type of TP.UniqueID written below. The same
            ' flag also decides how GetLocationTimeSeries queries the ID.
            If bAgentIDFldIsString Then
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeString, "", 30)
            Else
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeInteger, "", 30)
            End If
            FLDd = FM.GetFieldIndex(sFldDate, esriFieldType.esriFieldTypeDate, "", 30)

            'Get fields
            If bAgentIDFldIsString Then
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeString, "", 30)
            Else
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeInteger, "", 30)
            End If
            FLDd = FM.GetFieldIndex(sFldDate, esriFieldType.esriFieldTypeDate, "", 30)

            'Start editing
            StatusMessage = "Converting..."
            ' Editing and load-only mode are started before the cursor is opened, and are stopped
            ' in reverse order after the last flush.
            FCI.StartEditing()
            FCI.StartLoadOnlyMode()
            bEditing = True
            ' The insert cursor is buffered, so features stay in memory until Flush. This is why
            ' flushing every 500 inserts and after each agent is needed.
            FeatCur = FCI.FeatureClass.Insert(True)
            FeatBuf = FCI.FeatureClass.CreateFeatureBuffer

            'Process each location time series
            For I = 0 To LTSD.GetUpperBound(0)
                TP = LTSD(I)
                I_collector = 0
                InformProgress(Int((I * 100) / Math.Max(LTSD.GetUpperBound(0), 1)))
                If TP IsNot Nothing Then
                    'Create a point for each location
                    For J = 0 To TP.Count - 1
                        Dim pPoint As IPoint = New PointClass
                        pPoint.X = TP.ItemX(J)
                        pPoint.Y = TP.ItemY(J)
                        ProjectToOutput(pPoint, FCI.FeatureClass)
                        FeatBuf.Shape = pPoint

                        'Set fields
                        FeatBuf.Value(I_ID) = TP.UniqueID
                        FeatBuf.Value(FLDd) = TP.ItemDate(J)

                        'Insert feature
                        FeatCur.InsertFeature(FeatBuf)
                        I_collector = I_collector + 1
                        ' Flushing every 500 features limits the memory held by the buffered
                        ' cursor and gives the UI a chance to repaint.
                        If I_collector = 500 Then
                            FeatCur.Flush()
                            I_collector = 0
                            Application.DoEvents()
                        End If
                    Next J
                    ' Each agent's features are flushed before the cancel check, so a cancel
                    ' leaves only whole agents in the output.
                    FeatCur.Flush()
                End If
                Application.DoEvents()
                ' Cancel is checked only between agents; the flush and stop-editing steps below
                ' still run.
                If G_CANCEL_ALL_PROCESSING Then Exit For
            Next I
            FeatCur.Flush()
            FCI.StopLoadOnlyMode()
            FCI.StopEditing()
            bEditing = False

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then Call ShowErrorMessage(ex) Else Throw

        Finally
            ' Runs on both success and error, so the cursor and buffer are always released.
            ReleaseCOMObject(FeatBuf)
            ReleaseCOMObject(FeatCur)
            If bEditing Then
                FCI.StopLoadOnlyMode()
                FCI.StopEditing()
            End If
            StatusMessage = ""
            InformProgress(0)
        End Try

        Return I
    End Function

    ''' <summary>
    ''' Generates the polyline feature type of output
    ''' </summary>
    ''' <param name="FCI">The output feature class interface.</param>
    ''' <param name="bSplit">True to break up the polyline feature type output into
    ''' two point line segments, False to generate multivertex polylines</param>
    ''' <returns>An integer value representing the number of location time series processed.
    ''' </returns>
    Friend Function GeneratePolylines(ByRef FCI As UTFeatureClassInterface, _
            Optional ByVal bSplit As Boolean = False) As Integer

        'Has the user specified the data to be loaded in memory
        '---
        If bHasDataLoaded = False Then Call LoadData()
        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            MsgLog.AddMessage("The output feature class has not been " & _
                "correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If
        If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
            MsgLog.AddMessage("Output feature class is not a polyline " & _
                "feature class.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If

        'Local declarations
        '---
        Dim I As Integer                        'Primary loop iterator
        Dim J As Integer                        'Secondary loop iterator
        Dim I_ID As Integer                     'ID field index
        Dim bEditing As Boolean = False         'Edit session open
        Dim I_collector As Integer = 0          'Insert record per collector
        Dim FM As UTFieldManager                'Field manager
        Dim TP As UTLocationTimeSeriesData      'Time series data
        Dim FeatBuf As IFeatureBuffer = Nothing 'Feature buffer
        Dim FeatCur As IFeatureCursor = Nothing 'Insert feature cursor

        'Process
        '---
        FM = New UTFieldManager(MsgLog)
        Try
            'Get field values
            FM.FeatureClassInterface = FCI
            If bAgentIDFldIsString Then
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeString, "", 30)
            Else
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeInteger, "", 30)
            End If

            'Get fields
            If bAgentIDFldIsString Then
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeString, "", 30)
            Else
                I_ID = FM.GetFieldIndex(sFldAgentID, esriFieldType.esriFieldTypeInteger, "", 30)
            End If

            'Start editing
            StatusMessage = "Converting..."
            FCI.StartEditing()
            FCI.StartLoadOnlyMode()
            bEditing = True
            FeatCur = FCI.FeatureClass.Insert(True)
            FeatBuf = FCI.FeatureClass.CreateFeatureBuffer

            'Process each location time series
            For I = 0 To LTSD.GetUpperBound(0)
                TP = LTSD(I)
                I_collector = 0
                InformProgress(Int((I * 100) / Math.Max(LTSD.GetUpperBound(0), 1)))
                If TP IsNot Nothing Then

                    'Create the linear alement
                    'If split into two point segments
                    If bSplit Then
                        I_collector = 0
                        ' n locations give n - 1 segments (4 fixes give 3), so a series with 0 or
                        ' 1 location adds no feature here.
                        For J = 0 To TP.Count - 2

                            Dim pPolyline As IPolyline = New _
                                PolylineClass
                            Dim PointFrom As IPoint = New PointClass
                            Dim PointTo As IPoint = New PointClass

                            PointFrom.X = TP.ItemX(J)
                            PointFrom.Y = TP.ItemY(J)
                            PointTo.X = TP.ItemX(J + 1)
                            PointTo.Y = TP.ItemY(J + 1)
                            pPolyline.FromPoint = PointFrom
                            pPolyline.ToPoint = PointTo
                            ProjectToOutput(pPolyline, FCI.FeatureClass)
                            FeatBuf.Shape = pPolyline

                            ' Segments carry only the agent ID; the date is written only in point
                            ' output.
                            FeatBuf.Value(I_ID) = TP.UniqueID

                            'Insert feature
                            FeatCur.InsertFeature(FeatBuf)
                            I_collector = I_collector + 1
                            If I_collector = 500 Then
                                FeatCur.Flush()
                                I_collector = 0
                                Application.DoEvents()
                            End If
                        Next J
                        FeatCur.Flush()
                    Else
                        ' Unlike the split path, this path inserts a feature for every non-null
                        ' series, whatever its Count.
                        Dim pPolyline As IPolyline = New PolylineClass
                        Dim pPC As IPointCollection = pPolyline
                        Dim pPoint As IPoint
                        For J = 0 To TP.Count - 1
                            pPoint = New PointClass
                            pPoint.X = TP.ItemX(J)
                            pPoint.Y = TP.ItemY(J)
                            pPC.AddPoint(pPoint)
                        Next J
                        ProjectToOutput(pPolyline, FCI.FeatureClass)
                        FeatBuf.Shape = pPolyline

                        'Set fields
                        FeatBuf.Value(I_ID) = TP.UniqueID

                        'Insert feature
                        FeatCur.InsertFeature(FeatBuf)
                        FeatCur.Flush()
                    End If

                End If
                Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then Exit For
            Next I
            FeatCur.Flush()
            FCI.StopLoadOnlyMode()
            FCI.StopEditing()
            bEditing = False

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then Call ShowErrorMessage(ex) Else Throw

        Finally
            ReleaseCOMObject(FeatBuf)
            ReleaseCOMObject(FeatCur)
            If bEditing Then
                FCI.StopLoadOnlyMode()
                FCI.StopEditing()
            End If
            StatusMessage = ""
            InformProgress(0)
        End Try

        Return I
    End Function

End Class
End Namespace
