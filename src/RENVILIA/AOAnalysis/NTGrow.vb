' Grows a network service area outward from each point in a source feature class and saves the
' network lines it reaches into the output folder, one polyline feature class per point. Callers
' set the folder and the source points, then call EstablishNASettings to build one shared Network
' Analyst service-area context, then ProcessSourcePoints, then Close. For each point, LoadPoint
' snaps it onto the network as the only facility, Solve runs the shared solver, and
' WriteRouteOutput copies the resulting SALines rows into the new class. Points that cannot be
' solved are written to a text log in the same folder instead.
Imports System.IO
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Progress and status are reported through the inherited InformProgress and StatusMessage members,
''' and a single solver context is reused for every point.
''' </summary>
Friend Class NTGrow
    Inherits BTProgressMonitor

    Private FCIOut As UTFeatureClassInterface
    Private FCISource As UTFeatureClassInterface
    Private FIUID As Integer
    Private FIDist1 As Integer
    Private FIREFID As Integer
    Private FIShape As Integer
    Private FICF As Integer
    Private FICT As Integer
    ''' <summary>
    ''' Used as both the normal and the maximum snap distance, and set on the locator before every
    ''' lookup.
    ''' </summary>
    Private dSnapTol As Double = 20000
    ''' <summary>
    ''' Set by Solve to 1 when the solver's Boolean result is False, and to 0 otherwise.
    ''' </summary>
    Private FullSol As Short = 0
    Private pFCur As IFeatureCursor = Nothing
    Private pFB As IFeatureBuffer = Nothing
    ''' <summary>
    ''' Counts inserts since the last flush. Because it is a field, the count carries across
    ''' WriteRouteOutput calls, so a flush can fall part way through a later point's rows.
    ''' </summary>
    Private OFCnt As Integer = 0
    Private bInsertCursor As Boolean = False
    Private pSR As ISpatialReference
    Private StartPnt As IPoint
    Private pNAContext As INAContext
    Private pNAStopsClass As INAClass
    Private pNALoader As INAClassLoader
    Private pSolverSettings As INASolverSettings
    ''' <summary>
    ''' Receives the snapped network position of the current point, which is written to the log when
    ''' a solve fails.
    ''' </summary>
    Private pOutPnt1 As IPoint = New ESRI.ArcGIS.Geometry.PointClass
    ''' <summary>
    ''' Distance from the source point to its snapped position; it is stored in each output row's
    ''' DIST1 field and in the failure log lines.
    ''' </summary>
    Private dDist1 As Double = 0
    Private UID As Integer
    Private pGPMessages As IGPMessages
    Private pNALocator As INALocator2
    ''' <summary>
    ''' True only after LoadPoint has stored the current point as a facility; otherwise Solve
    ''' returns False without solving.
    ''' </summary>
    Private bLocated As Boolean = False
    Private dMaxCost As Double = 0
    Private sDir As String = ""
    Private FS As FileStream
    ''' <summary>
    ''' Writer over the log file opened in ProcessSourcePoints; Close must run to flush and release
    ''' it.
    ''' </summary>
    Private SW As StreamWriter

    Friend Sub SetOutputFolder(ByVal sFullPath As String)
        ' ----------------------------------------------------------
        ' Sub:          SetOutputFolder
        ' Purpose:      Load GP output pathname to module variable
        ' Parameters:   sFullPath:  full folder name
        ' Notes:        All file outputs will be saved in this folder
        ' ----------------------------------------------------------
        sDir = sFullPath
    End Sub
    Friend Sub SetInputSourcePoints(ByVal FCI As UTFeatureClassInterface, _
                                    ByVal UIDFieldName As String)
        ' Establish source points feature class and UID field

        If FCI Is Nothing Then Exit Sub
        FCISource = FCI
        ' FindField gives -1 for a missing name, and in that case the source is cleared again.
        FIUID = FCISource.FeatureClass.FindField(UIDFieldName)
        If FIUID = -1 Then
            MsgLog.AddMessage("Source point UID field not found.", _
                SEMessageType.mtError)
            FCISource = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Returns -1 if an error code is already set or becomes set after a solve. Otherwise it
    ''' returns the number of features read, including those skipped for a missing or empty shape.
    ''' </summary>
    Friend Function ProcessSourcePoints() As Integer
        'returns number of points processed

        If ErrorCode > 0 Then Return -1

        Dim i As Integer
        Dim n As Integer
        Dim pFeat As IFeature
        Dim pFC As IFeatureCursor = Nothing
        pFeat = Nothing
        n = 0
        i = 0
        ' FileMode.Create replaces any log left in the same folder by an earlier run.
        FS = New FileStream(sDir & "\NTGROWLOG.txt", FileMode.Create)
        SW = New StreamWriter(FS)

        Try
            pFC = FCISource.GetFeatureCursor(Nothing)
            i = FCISource.FeatureCount
            pFeat = pFC.NextFeature

            StatusMessage = "Growing..."

            Do While Not pFeat Is Nothing
                n = n + 1
                ' Percent done is the number of features read over the total count; for example, 3
                ' of 12 gives Int(300/12) = 25.
                Me.InformProgress(CInt(Int((n * 100) / i)))
                ' Features with no shape or an empty shape are counted but not solved.
                If pFeat.Shape Is Nothing Then
                ElseIf pFeat.Shape.IsEmpty Then
                Else
                    UID = pFeat.Value(FIUID)
                    ' A copy of the shape is kept so the feature can be released below while the
                    ' point is still in use.
                    StartPnt = pFeat.ShapeCopy
                    LoadPoint()

                    If Solve() Then
                        If ErrorCode > 0 Then Return -1

                        FCIOut = New UTFeatureClassInterface
                        ' Each point gets its own output class, named after its UID.
                        FCIOut.OpenFeatureClass(sDir & "\NTGROW_" & UID, _
                          ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolyline, _
                          pSR, False)
                        FIShape = FCIOut.FeatureClass.FindField(FCIOut.FeatureClass.ShapeFieldName)
                        ' The indexes are kept in fields because WriteRouteOutput reads them when
                        ' it fills each feature buffer.
                        FIREFID = AddNewField("REFID", FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
                        FIDist1 = AddNewField("DIST1", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                        FICF = AddNewField("CUMFROM", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                        FICT = AddNewField("CUMTO", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)

                        If FIShape = -1 Or FIREFID = -1 Or _
                            FIDist1 = -1 Or FICF = -1 Or _
                            FICT = -1 Then
                            MsgBox("Negative index.")
                        End If

                        ' Load-only mode is nested inside the edit session, and both are ended in
                        ' reverse order before the class is closed.
                        FCIOut.StartEditing()
                        FCIOut.StartLoadOnlyMode()
                        WriteRouteOutput()
                        FCIOut.StopLoadOnlyMode()
                        FCIOut.StopEditing()
                        FCIOut.Close()

                    Else
                        ' A failure line gives the UID, the snapped X and Y, and the snap
                        ' distance, with -999 for both coordinates when there is no snapped point.
                        If pOutPnt1 Is Nothing = False Then
                            SW.WriteLine("Solver failed, " & UID & ", " & _
                            CStr(pOutPnt1.X) & ", " & CStr(pOutPnt1.Y) _
                            & ", " & CStr(dDist1))


                        Else
                            SW.WriteLine("Solver failed, " & UID & ", -999, -999, " & _
                                CStr(dDist1))
                        End If

                    End If
                    ' Lets the user interface process pending messages between points.
                    Application.DoEvents()
                End If

                ReleaseCOMObject(pFeat)
                pFeat = pFC.NextFeature

                ' Cancel is checked after each feature, so the current point always finishes
                ' first.
                If G_CANCEL_ALL_PROCESSING Then Exit Do
            Loop

        Catch ex As Exception
            ' In debug mode the error is shown and the method still returns n; otherwise it is
            ' rethrown after the Finally block runs.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw

        Finally
            ' Runs whether or not an exception occurred, releasing the last feature and the cursor
            ' and resetting progress and status.
            ReleaseCOMObject(pFeat)
            ReleaseCOMObject(pFC)
            InformProgress(0)
            StatusMessage = ""
        End Try

        ProcessSourcePoints = n

    End Function
    Friend Sub EstablishNASettings(ByVal pFDS As ESRI.ArcGIS.Geodatabase.IFeatureDataset, _
                                    ByVal sNDSName As String, ByVal sImpedanceName As String, _
                                    ByVal bOneWay As Boolean, ByVal bUseHierarchy As Boolean, _
                                    ByVal MaxCost As Double)
        Try


            Dim pNetDset As ESRI.ArcGIS.Geodatabase.IDataset
            Dim pNetDs As ESRI.ArcGIS.Geodatabase.INetworkDataset = Nothing
            Dim pGeoDset As IGeoDataset = pFDS
            ' The output classes take this spatial reference.
            pSR = pGeoDset.SpatialReference
            Dim pFDSExC As ESRI.ArcGIS.Geodatabase.IFeatureDatasetExtensionContainer = CType(pFDS, ESRI.ArcGIS.Geodatabase.IFeatureDatasetExtensionContainer)
            ' The network dataset is reached through the feature dataset's network extension and
            ' looked up by name.
            Dim pFDSEx As ESRI.ArcGIS.Geodatabase.IFeatureDatasetExtension = pFDSExC.FindExtension(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTNetworkDataset)
            Dim pDSContainer As ESRI.ArcGIS.Geodatabase.IDatasetContainer2 = CType(pFDSEx, ESRI.ArcGIS.Geodatabase.IDatasetContainer2)
            pNetDset = pDSContainer.DatasetByName(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTNetworkDataset, sNDSName)
            pNetDs = pNetDset

            ' When the network is missing, the context, stops class and locator fields remain
            ' unset.
            If pNetDs Is Nothing Then
                MsgLog.AddMessage("Could not open specified network dataset.", SEMessageType.mtError)
                Exit Sub
            End If
            Dim pDscomponent As ESRI.ArcGIS.Geodatabase.IDatasetComponent
            pDscomponent = pNetDs
            Dim pDENetworkDataset As ESRI.ArcGIS.Geodatabase.IDENetworkDataset
            pDENetworkDataset = pDscomponent.DataElement

            Dim pServAreaSolver As INAServiceAreaSolver
            Dim pAccum As IStringArray
            Dim pAccumUpdate As IStringArray = New ESRI.ArcGIS.esriSystem.StrArray

            Dim pDblArray As IDoubleArray
            pDblArray = New ESRI.ArcGIS.esriSystem.DoubleArray
            ' A single break at MaxCost makes the area grow until the accumulated impedance
            ' reaches that value.
            pDblArray.Add(MaxCost)

            Dim pSrvAreaNA As INASolver = New ESRI.ArcGIS.NetworkAnalyst.NAServiceAreaSolver
            pServAreaSolver = pSrvAreaNA
            ' The context is created from the network's data element and must be bound to the
            ' network dataset before it can be solved.
            pNAContext = pSrvAreaNA.CreateContext(pDENetworkDataset, "Service Area")
            Dim pNAContextEdit As INAContextEdit
            pNAContextEdit = pNAContext
            pNAContextEdit.Bind(pNetDs, New GPMessages())


            pServAreaSolver.DefaultBreaks = pDblArray
            ' Lines come back in true shape with measures and without polygons. Overlapping is
            ' allowed, lines are not split at the break, and travel goes away from the facility.
            pServAreaSolver.OutputLines = ESRI.ArcGIS.NetworkAnalyst.esriNAOutputLineType.esriNAOutputLineTrueShapeWithMeasure
            pServAreaSolver.OutputPolygons = ESRI.ArcGIS.NetworkAnalyst.esriNAOutputPolygonType.esriNAOutputPolygonNone
            pServAreaSolver.OverlapLines = True
            pServAreaSolver.SplitLinesAtBreaks = False

            pServAreaSolver.TravelDirection = ESRI.ArcGIS.NetworkAnalyst.esriNATravelDirection.esriNATravelDirectionFromFacility

            'Set general properties.
            pSolverSettings = pSrvAreaNA
            pSolverSettings.ImpedanceAttributeName = sImpedanceName
            ' The impedance attribute is also accumulated along the output lines.
            pAccumUpdate.Add(sImpedanceName)
            pSolverSettings.AccumulateAttributeNames = pAccumUpdate

            ' Existing restrictions are cleared, so Oneway is the only restriction, and only when
            ' bOneWay is set.
            pAccum = pSolverSettings.RestrictionAttributeNames
            pAccum.RemoveAll()
            If bOneWay = True Then
                pAccum.Add("Oneway")
            End If
            pSolverSettings.RestrictionAttributeNames = pAccum
            pSolverSettings.RestrictUTurns = ESRI.ArcGIS.Geodatabase.esriNetworkForwardStarBacktrack.esriNFSBAllowBacktrack
            pSolverSettings.UseHierarchy = bUseHierarchy

            ' Three hierarchy levels are read from the attribute named hierarchy, each with a
            ' transition count of 9.
            If bUseHierarchy = True Then
                pSolverSettings.HierarchyAttributeName = "hierarchy"
                pSolverSettings.HierarchyLevelCount = 3
                pSolverSettings.MaxValueForHierarchy(1) = 1
                pSolverSettings.NumTransitionToHierarchy(1) = 9
                pSolverSettings.MaxValueForHierarchy(2) = 2
                pSolverSettings.NumTransitionToHierarchy(2) = 9
            End If

            ' UpdateContext pushes the settings above into the context before its Facilities class
            ' and locator are read.
            pSrvAreaNA.UpdateContext(pNAContext, pDENetworkDataset, New GPMessages())
            pNAStopsClass = pNAContext.NAClasses.ItemByName("Facilities")
            pNALoader = New NAClassLoader
            ' The locator is taken from the context, so snapping uses the same network sources as
            ' the solver.
            pNALoader.Locator = pNAContext.Locator
            pNALocator = pNALoader.Locator

        Catch ex As Exception
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw

        End Try

    End Sub
    Private Sub LoadPoint()
        bLocated = False
        Try
            ' Clearing Facilities first means each solve has exactly one facility: the current
            ' point.
            pNAStopsClass.DeleteAllRows()
            Dim pNALocation As INALocation
            pNALocation = New NALocation
            pNALocator.SnapTolerance = dSnapTol
            pNALocator.MaxSnapTolerance = dSnapTol
            ' Finds the network location within the snap tolerance and returns the snapped point
            ' and distance through pOutPnt1 and dDist1.
            pNALocator.QueryLocationByPoint(StartPnt, pNALocation, pOutPnt1, dDist1)

            If pOutPnt1 Is Nothing Then
                SW.WriteLine("Locator failed, " & UID & ", " & _
                    CStr(pOutPnt1 Is Nothing))
                Exit Sub
            End If

            Dim pFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
            pFC = pNAStopsClass
            Dim pFeat As ESRI.ArcGIS.Geodatabase.IFeature
            pFeat = pFC.CreateFeature()
            Dim pRowSubtypes As IRowSubtypes
            pRowSubtypes = pFeat
            ' Default values fill the other Facilities fields before the shape, name and location
            ' are set.
            pRowSubtypes.InitDefaultValues()
            pFeat.Shape = StartPnt
            pFeat.Value(pFeat.Table.FindField("Name")) = "Start Point"
            Dim pNALocationObject As INALocationObject
            pNALocationObject = pFeat
            ' Attaching the NALocation ties the facility to the snapped network position found
            ' above.
            pNALocationObject.NALocation = pNALocation
            pFeat.Store()
            bLocated = True

        Catch ex As Exception
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw

        End Try
    End Sub
    Friend Function Solve() As Boolean
        If bLocated Then
            Dim bSuccess As Boolean = True
            Try
                pGPMessages = New GPMessages

                Try
                    bSuccess = pNAContext.Solver.Solve(pNAContext, pGPMessages, Nothing)
                Catch exSolve As Exception
                    ' An exception whose message starts with "No solution found" counts as an
                    ' ordinary failed solve; any other exception goes to the outer handler.
                    If exSolve.Message.StartsWith("No solution found") Then
                        Return False
                    Else
                        Throw
                    End If
                End Try


                If bSuccess = False Then
                    FullSol = 1
                Else
                    FullSol = 0
                End If
            Catch ex As Exception
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw

            End Try


            ' The result is the negation of the solver's Boolean, and ProcessSourcePoints writes
            ' output only when this returns True.
            Return Not bSuccess
        Else

            Return False

        End If
    End Function
    Friend Function WriteRouteOutput() As Double
        Dim dOutputMetersStartToStop As Double = -1
        Try
            Dim pTbl As ITable
            ' SALines holds the lines produced by the most recent solve.
            pTbl = pNAContext.NAClasses.ItemByName("SALines")

            If pTbl Is Nothing Then
                MsgBox("pTable is nothing")
                Return -999
            End If
            Dim pCur As ICursor
            pCur = pTbl.Search(Nothing, False)
            pFB = FCIOut.FeatureClass.CreateFeatureBuffer
            ' Insert(True) opens a buffered insert cursor, so rows reach the class when it is
            ' flushed.
            pFCur = FCIOut.FeatureClass.Insert(True)

            Dim pRow As IRow = pCur.NextRow()

            Do Until pRow Is Nothing
                ' The shape is read at the index of the output class's shape field, and positions
                ' 3 and 4 supply the cumulative from and to values.
                pFB.Shape = pRow.Value(FIShape)
                pFB.Value(FIREFID) = UID
                pFB.Value(FIDist1) = dDist1
                pFB.Value(FICF) = pRow.Value(3)
                pFB.Value(FICT) = pRow.Value(4)
                pFCur.InsertFeature(pFB)

                OFCnt = OFCnt + 1
                ' The buffer is flushed on every 50th insert, for example after the 50th and the
                ' 100th row.
                If OFCnt = 50 Then
                    ' flush the buffer and give some cpu time back to Windows
                    pFCur.Flush()
                    OFCnt = 0
                    Application.DoEvents()
                End If
                pRow = pCur.NextRow
            Loop

            ' shutdown
            pFCur.Flush()
            ' The final Flush above writes the remaining rows before the cursor and buffer are
            ' released.
            ReleaseCOMObject(pCur)
            ReleaseCOMObject(pFCur)
            ReleaseCOMObject(pFB)
        Catch ex As Exception
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
        ' Returns -1 after writing, or -999 when SALines is missing.
        Return dOutputMetersStartToStop
    End Function
    ''' <summary>
    ''' Flushes and releases the insert cursor only when bInsertCursor is set, then closes the log
    ''' writer and its stream; call it once after processing.
    ''' </summary>
    Friend Sub Close()
        If bInsertCursor Then
            pFCur.Flush()

            ReleaseCOMObject(pFB)
            ReleaseCOMObject(pFCur)
        End If

        If Not SW Is Nothing Then
            SW.Close()
            SW = Nothing
        End If
        If Not FS Is Nothing Then
            FS.Close()
            FS = Nothing
        End If
    End Sub

End Class
End Namespace
