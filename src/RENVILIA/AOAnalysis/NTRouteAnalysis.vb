' Solves a shortest route on an ArcGIS network dataset for each row of a table of coordinate
' pairs, and writes each route as a polyline feature with its snap distances and cost into an
' output feature class. A caller sets the log file, the output feature class and the coordinate
' table, and calls EstablishNASettings to build one reusable route context. Only then should it
' call ProcessCoordinatePairTable, because the loop needs the log writer, insert cursor, Stops
' class and locator that those calls create. For each row, LoadTwoPoints snaps the start and end
' points to the network as two stops, Solve runs the solver on the shared context, and
' WriteRouteOutput copies the Routes result into the feature buffer. Rows that fail to locate or
' solve become lines in the log file instead, and Close flushes the insert cursor and closes the
' log.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports System.Math
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry


Namespace RENVILIA.AOAnalysis
    Friend Class NTRouteAnalysis
        Inherits BTProgressMonitor

        Private dCost As Double = 0.0
        ''' <summary>
        ''' Output feature class that receives one route feature per solved row; it is set through
        ''' OutputFeatureClassInterface.
        ''' </summary>
        Private FCIOut As UTFeatureClassInterface
        Private TI As UTTableInterface
        ''' <summary>
        ''' Column indexes in the coordinate table, found by SetCoordinatePairTable; -1 means the
        ''' named field was missing.
        ''' </summary>
        Private FIFX, FIFY, FITX, FITY, FIUID As Integer
        ''' <summary>
        ''' Column indexes of the route attributes in the output feature class; missing attribute
        ''' fields are replaced by the result of AddNewField in the property setter, while a missing
        ''' shape field stops setup.
        ''' </summary>
        Private FICost, FIDist1, FIDist2, FIREFID, FIShape As Integer
        Private FIFStop, FILStop, FIFULL As Integer
        ''' <summary>
        ''' Applied to the locator before every query as both its snap tolerance and its maximum
        ''' snap tolerance.
        ''' </summary>
        Private dSnapTol As Double = 20000.0
        ''' <summary>
        ''' Value written to FULLSOLN for the current route: 1 when the last solver call returned
        ''' False, 0 when it returned True.
        ''' </summary>
        Private FullSol As Short = 0
        Private pFCur As IFeatureCursor = Nothing
        Private pFB As IFeatureBuffer = Nothing
        ''' <summary>
        ''' Count of features inserted since the last flush; WriteRouteOutput flushes at 50 and
        ''' resets it to zero.
        ''' </summary>
        Private OFCnt As Integer = 0
        ''' <summary>
        ''' Becomes True only after the property setter has created the buffer and insert cursor, so
        ''' Close knows whether there is a cursor to flush.
        ''' </summary>
        Private bInsertCursor As Boolean = False
        ''' <summary>
        ''' Reused for every row: ProcessCoordinatePairTable overwrites their X and Y before each
        ''' LoadTwoPoints call.
        ''' </summary>
        Private StartPnt As IPoint = New PointClass, EndPnt As IPoint = New PointClass

        'NETWORK ANALYST VARIABLES
        Private pNAContext As INAContext
        Private pNAStopsClass As INAClass
        Private pNALoader As INAClassLoader
        Private pSolverSettings As INASolverSettings
        ''' <summary>
        ''' Snapped network points for StartPnt and EndPnt, filled by the locator together with
        ''' their distances dDist1 and dDist2; they go into log lines on failure, and the distances
        ''' go into DIST1 and DIST2.
        ''' </summary>
        Private pOutPnt1 As IPoint = New PointClass, pOutPnt2 As IPoint = New PointClass
        Private dDist1 As Double = 0.0
        Private dDist2 As Double = 0.0
        ''' <summary>
        ''' UID of the current row, written to REFID and into log lines.
        ''' </summary>
        Private UID As Integer
        Private pGPMessages As IGPMessages
        Private pNALocator As INALocator2
        ''' <summary>
        ''' Set by LoadTwoPoints only when both stops were located and stored; Solve does nothing
        ''' without it.
        ''' </summary>
        Private bLocated As Boolean = False

        'logfile variables
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter

        Friend Sub New()
        End Sub

        Friend Sub SetLogFile(ByVal sFullPath As String)
            ' FileMode.Create overwrites any existing file at the path. The writer must exist
            ' before ProcessCoordinatePairTable runs, because failed rows are logged through SW.
            FS = New System.IO.FileStream(sFullPath, IO.FileMode.Create)
            SW = New System.IO.StreamWriter(FS)
        End Sub

        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal FCI As UTFeatureClassInterface)
                ' A Nothing argument is ignored and leaves no insert cursor.
                If Not (FCI Is Nothing) Then
                    'first set up the output feature class
                    FCIOut = FCI
                    'set the field mappings 
                    FIREFID = FCIOut.FeatureClass.FindField("REFID")
                    FIDist1 = FCIOut.FeatureClass.FindField("DIST1")
                    FIDist2 = FCIOut.FeatureClass.FindField("DIST2")
                    FICost = FCIOut.FeatureClass.FindField("COST")
                    FIShape = FCIOut.FeatureClass.FindField(FCIOut.FeatureClass.ShapeFieldName)

                    FIFStop = FCIOut.FeatureClass.FindField("FSTOPID")
                    FILStop = FCIOut.FeatureClass.FindField("LSTOPID")
                    FIFULL = FCIOut.FeatureClass.FindField("FULLSOLN")
                    ' A missing shape field ends setup before the buffer and cursor are created,
                    ' so bInsertCursor stays False and Close only closes the log.
                    If FIShape = -1 Then
                        MsgLog.AddMessage("Shape field not found in output feature class.", SEMessageType.mtError)
                        ErrorCode = 20
                        Exit Property
                    End If
                    If FIREFID = -1 Then
                        FIREFID = AddNewField("REFID", FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
                    End If
                    If FIDist1 = -1 Then
                        FIDist1 = AddNewField("DIST1", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    If FIDist2 = -1 Then
                        FIDist2 = AddNewField("DIST2", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    If FICost = -1 Then
                        FICost = AddNewField("COST", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If

                    If FIFStop = -1 Then
                        FIFStop = AddNewField("FSTOPID", FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
                    End If
                    If FILStop = -1 Then
                        FILStop = AddNewField("LSTOPID", FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
                    End If
                    If FIFULL = -1 Then
                        FIFULL = AddNewField("FULLSOLN", FCIOut, esriFieldType.esriFieldTypeSmallInteger, 0, 0)
                    End If
                    ' One buffer is reused for every insert. Insert(True) opens a buffered insert
                    ' cursor, so rows are pushed out by Flush, every 50 rows in WriteRouteOutput
                    ' and once more in Close.
                    pFB = FCIOut.FeatureClass.CreateFeatureBuffer
                    pFCur = FCIOut.FeatureClass.Insert(True)
                    bInsertCursor = True
                End If
            End Set
        End Property

        Friend Sub SetCoordinatePairTable(ByVal TableInterface As UTTableInterface, ByVal UID As String, ByVal FromX As String, ByVal FromY As String, ByVal ToX As String, ByVal ToY As String)
            TI = TableInterface
            ' All five fields are looked up before any check, so every missing field gets its own
            ' message.
            FIFX = TI.Table.FindField(FromX)
            FIFY = TI.Table.FindField(FromY)
            FITX = TI.Table.FindField(ToX)
            FITY = TI.Table.FindField(ToY)
            FIUID = TI.Table.FindField(UID)

            Dim bError As Boolean = False
            If FIFX = -1 Then
                MsgLog.AddMessage("The specified FROMX field does not exist in the table.", SEMessageType.mtError)
                bError = True
            End If
            If FIFY = -1 Then
                MsgLog.AddMessage("The specified FROMY field does not exist in the table.", SEMessageType.mtError)
                bError = True
            End If
            If FITX = -1 Then
                MsgLog.AddMessage("The specified TOX field does not exist in the table.", SEMessageType.mtError)
                bError = True
            End If
            If FITY = -1 Then
                MsgLog.AddMessage("The specified TOY field does not exist in the table.", SEMessageType.mtError)
                bError = True
            End If
            If FIUID = -1 Then
                MsgLog.AddMessage("The specified UID field does not exist in the table.", SEMessageType.mtError)
                bError = True
            End If
            ' Clearing TI and setting ErrorCode makes ProcessCoordinatePairTable return -1 without
            ' touching the table.
            If bError Then
                TI = Nothing
                ErrorCode = 100
            End If
        End Sub
        ''' <summary>
        ''' Walks every table row, solving and writing one route per row. It returns the table's row
        ''' count, not the number of routes written, or -1 when an error code was already set or a
        ''' solve left one set.
        ''' </summary>
        Friend Function ProcessCoordinatePairTable() As Integer
            If ErrorCode > 0 Then
                Return -1
            End If
            Dim iCntr As Integer = 0
            Dim pCur As ICursor = Nothing
            Dim pRow As IRow = Nothing
            Dim iCnt As Integer = 0
            Try
                pCur = TI.Table.Search(Nothing, False)
                iCnt = TI.RowCount
                pRow = pCur.NextRow
                StatusMessage = "Solving routes..."
                Do Until pRow Is Nothing
                    iCntr = iCntr + 1
                    ' Progress example: at the 3rd of 12 rows, Int(3 * 100 / 12) gives 25.
                    InformProgress(Int(iCntr * 100 / iCnt))
                    UID = pRow.Value(FIUID)
                    StartPnt.X = pRow.Value(FIFX)
                    StartPnt.Y = pRow.Value(FIFY)
                    EndPnt.X = pRow.Value(FITX)
                    EndPnt.Y = pRow.Value(FITY)
                    LoadTwoPoints()
                    'multiple solves with the same network requires creating a NAContext, but it is slow
                    'that's why a NAContext is created only once in EstablishNASettings function and reused here
                    ErrorCode = BTErrorCodes.NoError
                    ' ErrorCode was cleared just above, so this check reflects only the current
                    ' row's solve.
                    If Solve() Then
                        If ErrorCode > 0 Then
                            Return -1
                        Else
                            WriteRouteOutput()
                        End If
                    Else
                        ' Unlocated rows also reach this branch, because Solve returns False when
                        ' bLocated is False; such rows get both a Locator failed and a Solver
                        ' failed line, with -999 written for coordinates when a snapped point is
                        ' missing.
                        If Not (pOutPnt1 Is Nothing Or pOutPnt2 Is Nothing) Then
                            SW.WriteLine("Solver failed, " & UID & ", " & pOutPnt1.X & ", " & pOutPnt1.Y & ", " & dDist1 & ", " & pOutPnt2.X & ", " & pOutPnt2.Y & ", " & dDist2)
                        Else
                            SW.WriteLine("Solver failed, " & UID & ", " & "-999, -999, " & dDist1 & ", " & "-999, -999, " & dDist2)
                        End If
                    End If
                    ' Lets pending window messages be processed between rows; the cancel flag is
                    ' checked after the next row has been fetched.
                    System.Windows.Forms.Application.DoEvents()
                    pRow = pCur.NextRow
                    If G_CANCEL_ALL_PROCESSING Then
                        Exit Do
                    End If
                Loop
            Catch ex As Exception
                ' An exception from any row, including the one LoadTwoPoints rethrows, ends the
                ' whole loop after the error is shown.
                Initialization.ShowErrorMessage(ex)
            Finally
                ' Runs even when the loop ends early, releasing the COM row and cursor and
                ' resetting progress and status.
                Initialization.ReleaseCOMObject(pRow)
                Initialization.ReleaseCOMObject(pCur)
                InformProgress(0)
                StatusMessage = ""
            End Try
            Return iCnt
        End Function
        Friend Function GetSolvedPolyline() As IPolyline
            Return Nothing
        End Function
        Friend Function GetSolvedCost() As Double
            Return dCost
        End Function
        ''' <summary>
        ''' Builds the route context once so each row only replaces the stops. If the network
        ''' dataset cannot be opened, it returns after logging and leaves pNAContext, the Stops
        ''' class and the locator unset.
        ''' </summary>
        Friend Sub EstablishNASettings(ByVal pFDS As IFeatureDataset, ByVal sNDSName As String, ByVal sImpedanceName As String, ByVal bOneWay As Boolean, ByVal bUseHierarchy As Boolean)
            Try
                Dim pNetworkDataset As INetworkDataset = Nothing
                Dim pFeatureDSExtContainer As IFeatureDatasetExtensionContainer = CType(pFDS, IFeatureDatasetExtensionContainer)
                ' The network dataset is reached by name through the feature dataset's network
                ' dataset extension.
                Dim pFDSExt As IFeatureDatasetExtension = pFeatureDSExtContainer.FindExtension(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTNetworkDataset)
                Dim pContainer As IDatasetContainer2 = CType(pFDSExt, IDatasetContainer2)
                Dim pDS As IDataset = pContainer.DatasetByName(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTNetworkDataset, sNDSName)
                pNetworkDataset = CType(pDS, INetworkDataset)
                If pNetworkDataset Is Nothing Then
                    MsgLog.AddMessage("Could not open specified network dataset.", SEMessageType.mtError)
                    Exit Sub
                End If
                Dim pDSComp As IDatasetComponent = CType(pNetworkDataset, IDatasetComponent)
                Dim pGXNetworkDataset As IDENetworkDataset = CType(pDSComp.DataElement, IDENetworkDataset)

                'set functionality
                Dim pNARouteSolver As INASolver = New NARouteSolver
                Dim pRouteSolver As INARouteSolver = CType(pNARouteSolver, INARouteSolver)
                ' The context is created from the network's data element and then bound to the
                ' opened dataset.
                pNAContext = pNARouteSolver.CreateContext(pGXNetworkDataset, "Route")
                Dim pNAContext_Edit As INAContextEdit = CType(pNAContext, INAContextEdit)
                pNAContext_Edit.Bind(pNetworkDataset, New GPMessages)

                ' Stops are visited in their Sequence order because FindBestSequence is off.
                pRouteSolver.OutputLines = ESRI.ArcGIS.NetworkAnalyst.esriNAOutputLineType.esriNAOutputLineTrueShapeWithMeasure
                pRouteSolver.CreateTraversalResult = False
                pRouteSolver.UseTimeWindows = False
                pRouteSolver.FindBestSequence = False
                pRouteSolver.PreserveFirstStop = False
                pRouteSolver.PreserveLastStop = False

                pSolverSettings = CType(pNARouteSolver, INASolverSettings)
                pSolverSettings.ImpedanceAttributeName = sImpedanceName
                Dim pStrArray As IStringArray = pSolverSettings.RestrictionAttributeNames
                ' Existing restrictions are cleared so that only Oneway, when requested, applies.
                pStrArray.RemoveAll()
                If bOneWay Then pStrArray.Add("Oneway")
                pSolverSettings.RestrictionAttributeNames = pStrArray
                ' Backtracking is allowed, so U-turns are permitted at any junction.
                pSolverSettings.RestrictUTurns = ESRI.ArcGIS.Geodatabase.esriNetworkForwardStarBacktrack.esriNFSBAllowBacktrack
                pSolverSettings.UseHierarchy = bUseHierarchy
                ' Hierarchy uses the network attribute named hierarchy with three levels: values
                ' up to 1 form the first range, up to 2 the second, and 9 is set as the transition
                ' count for both.
                If bUseHierarchy = True Then
                    pSolverSettings.HierarchyAttributeName = "hierarchy"
                    pSolverSettings.HierarchyLevelCount = 3
                    pSolverSettings.MaxValueForHierarchy(1) = 1
                    pSolverSettings.NumTransitionToHierarchy(1) = 9
                    pSolverSettings.MaxValueForHierarchy(2) = 2
                    pSolverSettings.NumTransitionToHierarchy(2) = 9
                End If

                ' Pushes the settings above into the context before the Stops class and locator
                ' are taken from it.
                pNARouteSolver.UpdateContext(pNAContext, pGXNetworkDataset, New GPMessages)

                pNAStopsClass = pNAContext.NAClasses.ItemByName("Stops")
                pNALoader = New NAClassLoader
                ' Keeps the context's locator so LoadTwoPoints can snap each point without
                ' rebuilding anything.
                pNALoader.Locator = pNAContext.Locator
                pNALocator = pNALoader.Locator
            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Replaces the Stops class contents with the current row's start and end points as stops
        ''' with Sequence 1 and 2. Sets bLocated only when the locator returned both snapped points;
        ''' otherwise it logs a Locator failed line and Solve skips the row.
        ''' </summary>
        Private Sub LoadTwoPoints()
            bLocated = False
            Dim pLoc1 As INALocation
            Dim pLoc2 As INALocation
            Try
                ' Clearing the previous row's stops first keeps exactly two stops in the reused
                ' context.
                pNAStopsClass.DeleteAllRows()
                pLoc1 = New NALocationClass
                pLoc2 = New NALocationClass
                If StartPnt Is Nothing Then
                    MsgBox("startpnt is nothing")
                End If
                If EndPnt Is Nothing Then
                    MsgBox("endpnt is nothing")
                End If
                pNALocator.SnapTolerance = dSnapTol
                pNALocator.MaxSnapTolerance = dSnapTol
                ' QueryLocationByPoint fills the network location, the snapped point and its
                ' distance through its output parameters.
                pNALocator.QueryLocationByPoint(StartPnt, pLoc1, pOutPnt1, dDist1)
                pNALocator.QueryLocationByPoint(EndPnt, pLoc2, pOutPnt2, dDist2)
                If pOutPnt1 Is Nothing Or pOutPnt2 Is Nothing Then
                    SW.WriteLine("Locator failed, " & UID & ", " & (pOutPnt1 Is Nothing) & ", " & (pOutPnt2 Is Nothing))
                Else

                    Dim pFC As IFeatureClass
                    pFC = pNAStopsClass
                    Dim pFeature As IFeature = pFC.CreateFeature
                    Dim pRowSubtype As IRowSubtypes = pFeature
                    ' Defaults are initialized first so that fields not set here keep their class
                    ' defaults.
                    pRowSubtype.InitDefaultValues()
                    pFeature.Shape = StartPnt
                    pFeature.Value(pFeature.Table.FindField("Sequence")) = 1
                    pFeature.Value(pFeature.Table.FindField("Name")) = "Start Point"
                    Dim pLocObj As INALocationObject = pFeature
                    ' The network location found by the locator query is attached to the stop
                    ' feature before it is stored.
                    pLocObj.NALocation = pLoc1
                    pFeature.Store()
                    pFeature = pFC.CreateFeature
                    pRowSubtype = pFeature
                    pRowSubtype.InitDefaultValues()
                    pFeature.Shape = EndPnt
                    pFeature.Value(pFeature.Table.FindField("Sequence")) = 2
                    pFeature.Value(pFeature.Table.FindField("Name")) = "End Point"
                    pLocObj = pFeature
                    pLocObj.NALocation = pLoc2
                    pFeature.Store()
                    bLocated = True
                End If
            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
                ' Sets ErrorCode 1000 and rethrows, which ends ProcessCoordinatePairTable's loop
                ' through its Catch.
                ErrorCode = 1000
                Throw
            End Try
        End Sub
        ''' <summary>
        ''' Runs the solver on the shared context with the current stops. It returns True only when
        ''' the solver call returned False, and then FullSol is 1. Return Nothing in a Boolean
        ''' function gives False, so it returns False when the stops were not located, when the
        ''' message starts with No solution found, when the call returned True, or when another
        ''' exception sets ErrorCode 2000.
        ''' </summary>
        Friend Function Solve() As Boolean
            If bLocated Then
                Dim bSolved As Boolean = True
                Try
                    pGPMessages = New GPMessages
                    Try
                        'faster solving while reusing the NAContext and updating the NAClass with new stops
                        bSolved = pNAContext.Solver.Solve(pNAContext, pGPMessages, Nothing)
                    Catch ex As Exception
                        'the solver throws when no solution is found
                        If ex.Message.StartsWith("No solution found") Then
                            Return Nothing
                        Else
                            Throw
                        End If
                    End Try
                    If bSolved = False Then
                        FullSol = 1
                    Else
                        FullSol = 0
                    End If
                Catch ex As Exception
                    Initialization.ShowErrorMessage(ex)
                    ErrorCode = 2000
                End Try
                Return Not (bSolved)
            Else
                Return Nothing
            End If
        End Function
        ''' <summary>
        ''' Copies the first row of the context's Routes class into the output buffer and inserts
        ''' it. It returns that route's cost, -999 when there is no Routes class, and -1 when Routes
        ''' has no row or an exception is caught before the cost is read.
        ''' </summary>
        Friend Function WriteRouteOutput() As Double
            Dim dThisCost As Double = -1.0
            Dim pCur As ICursor = Nothing
            Try
                Dim pTbl As ITable = pNAContext.NAClasses.ItemByName("Routes")
                If pTbl Is Nothing Then
                    Return -999
                Else
                    pCur = pTbl.Search(Nothing, False)
                    Dim pRow As IRow = pCur.NextRow
                    If Not (pRow Is Nothing) Then
                        pFB.Shape = CType(pRow, IFeature).Shape
                        pFB.Value(FIREFID) = UID
                        pFB.Value(FIDist1) = dDist1
                        pFB.Value(FIDist2) = dDist2
                        ' The cost field is named after the impedance attribute; for an impedance
                        ' named Minutes it reads Total_Minutes.
                        dThisCost = pRow.Value(pTbl.FindField("Total_" & pSolverSettings.ImpedanceAttributeName))
                        pFB.Value(FICost) = dThisCost
                        pFB.Value(FIFStop) = CInt(pRow.Value(pTbl.FindField("FirstStopID")))
                        pFB.Value(FILStop) = CInt(pRow.Value(pTbl.FindField("LastStopID")))
                        pFB.Value(FIFULL) = FullSol
                        pFCur.InsertFeature(pFB)
                        OFCnt = OFCnt + 1
                        ' Flushing every 50 inserts bounds how many buffered features are pending;
                        ' Close flushes whatever remains.
                        If OFCnt = 50 Then
                            pFCur.Flush()
                            OFCnt = 0
                        End If
                    End If
                End If
            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            Finally
                Initialization.ReleaseCOMObject(pCur)
            End Try
            Return dThisCost
        End Function
        ''' <summary>
        ''' Flushes the final partial batch before releasing the cursor and buffer, so rows inserted
        ''' since the last 50-row flush are written, then closes the log writer and its stream.
        ''' </summary>
        Friend Sub Close()
            If bInsertCursor Then
                pFCur.Flush()
                Initialization.ReleaseCOMObject(pFB)
                Initialization.ReleaseCOMObject(pFCur)
            End If
            If Not (SW Is Nothing) Then
                SW.Close()
                SW = Nothing
            End If
            If Not (FS Is Nothing) Then
                FS.Close()
                FS = Nothing
            End If
        End Sub

    End Class
End Namespace
