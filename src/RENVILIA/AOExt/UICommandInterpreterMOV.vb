Option Strict Off
Option Explicit On

Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.Graphs

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Movement, graphs, networks and location time series"

    ''' <summary>
    ''' Writes turn angle, step length, bearing and time interval fields to the "in" points, each
    ''' computed between consecutive points in "orderfield" order, per "groupfield" value when one
    ''' is given. A metric is written only when its field name is given.
    ''' </summary>
    Private Sub Cmd_movementpathmetrics()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim PM As New MMPathMetrics
        Dim sUID As String = "", sOrder As String = ""
        Dim N As Long

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "orderfield"
                        sOrder = Arguments(i)
                    Case "groupfield"
                        PM.InputGroupingField = Arguments(i)
                    Case "datetimefield"
                        PM.InputDateTimeField = Arguments(i)
                    Case "turnanglefield"
                        PM.FieldTurnAngle = Arguments(i)
                    Case "steplengthfield"
                        PM.FieldStepLength = Arguments(i)
                    Case "bearingfield"
                        PM.FieldBearing = Arguments(i)
                    Case "timeintervalfield"
                        PM.FieldTimeInterval = Arguments(i)
                    Case "radians"
                        PM.TurnAngleIsRadians = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Or sOrder = "" Then
                MsgLog.AddMessage("Both the unique ID field and the order field must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            PM.InputFeatureClassInterface = FCI
            PM.InputUIDField = sUID
            PM.InputOrderField = sOrder
            N = PM.Calculate()

            For i = 0 To PM.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PM.MsgLog.MessageText(i), PM.MsgLog.MessageType(i))
                If PM.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Simulates correlated random walks from the "in" points (see RandomWalks).
    ''' </summary>
    Private Sub Cmd_movementsimplecrw()
        RandomWalks(0)
    End Sub

    ''' <summary>
    ''' Simulates step selection walks scored by the raster terms of a "model" file (see
    ''' RandomWalks).
    ''' </summary>
    Private Sub Cmd_movementssfsim1()
        RandomWalks(1)
    End Sub

    ''' <summary>
    ''' Simulates step selection walks weighted by a statistic of one "raster" along each step (see
    ''' RandomWalks).
    ''' </summary>
    Private Sub Cmd_movementssfsim2()
        RandomWalks(2)
    End Sub

    ''' <summary>
    ''' The three MMRandomWalks commands: iMode 0 is a simple correlated random walk, 1 and 2 are the
    ''' step selection simulations (they need a boundary; 1 reads a "model" file, 2 a "raster" and
    ''' its "statistic", both draw "n" candidate steps). From each "in" point, "iters" paths of
    ''' "steps" steps (a number, or the field holding it), turn angles and step lengths drawn from
    ''' "tadistr" and "sldistr" given as c(distribution, parameters...). Points go to "out", steps as
    ''' lines to "outlines".
    ''' </summary>
    Private Sub RandomWalks(ByVal iMode As Integer)
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim FCILines As UTFeatureClassInterface = Nothing
        Dim FCIBnd As UTFeatureClassInterface = Nothing
        Dim RW As New MMRandomWalks
        Dim RNT As Math.RandomNumberGenerator = Nothing, RNS As Math.RandomNumberGenerator = Nothing
        Dim RR As RTRasterReader = Nothing
        Dim sUID As String = "", sOut As String = "", sOutLines As String = "", sModel As String = "", sStatistic As String = "MEAN"
        Dim NSamples As Integer = 0
        Dim bUnscaled As Boolean = False
        Dim N As Long

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "bnd"
                        FCIBnd = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIBnd Is Nothing OrElse FCIBnd.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified boundary feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "out"
                        sOut = Arguments(i)
                    Case "outlines"
                        sOutLines = Arguments(i)
                    Case "steps"
                        If IsNumeric(Arguments(i)) Then RW.StepsConstant = CInt(Arguments(i)) Else RW.StepsField = Arguments(i)
                    Case "iters"
                        RW.Iterations = CInt(Arguments(i))
                    Case "tadistr"
                        RNT = Math.GetRandomNumberGeneratorFromCommandString(UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False), MsgLog)
                    Case "sldistr"
                        RNS = Math.GetRandomNumberGeneratorFromCommandString(UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False), MsgLog)
                    Case "radians"
                        RW.TurnAngleIsRadians = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "n"
                        NSamples = CInt(Arguments(i))
                    Case "model"
                        sModel = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "unscaled"
                        bUnscaled = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "raster"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "statistic"
                        sStatistic = Arguments(i).ToUpper
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RNT Is Nothing Or RNS Is Nothing Then
                MsgLog.AddMessage("Both the turn angle and the step length distributions must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iMode > 0 AndAlso FCIBnd Is Nothing Then
                MsgLog.AddMessage("A boundary polygon feature source must be specified for step selection simulations.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iMode > 0 AndAlso NSamples < 1 Then
                MsgLog.AddMessage("The number of candidate steps to sample (n) must be at least 1.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iMode = 2 AndAlso RR Is Nothing Then
                MsgLog.AddMessage("The raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If
            If sOutLines <> "" Then
                FCILines = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOutLines, esriGeometryType.esriGeometryPolyline, False, False)
                If FCILines Is Nothing OrElse FCILines.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output line feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
            End If

            RW.InputFeatureClassInterface = FCI
            RW.InputUIDField = sUID
            RW.OutputPointFeatureClassInterface = FCIOut
            RW.OutputLineFeatureClassInterface = FCILines
            RW.BoundaryFeatureClassInterface = FCIBnd
            RW.SetTurnAnglePDF = RNT
            RW.SetStepLengthPDF = RNS
            Select Case iMode
                Case 0
                    N = RW.CalculateSimpleCRW()
                Case 1
                    N = RW.CalculateSSFSim1(sModel, NSamples, bUnscaled)
                Case Else
                    N = RW.CalculateSSFSim2(RR, sStatistic, NSamples)
            End Select

            For i = 0 To RW.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RW.MsgLog.MessageText(i), RW.MsgLog.MessageType(i))
                If RW.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " path points written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            For Each F As UTFeatureClassInterface In New UTFeatureClassInterface() {FCI, FCIOut, FCILines, FCIBnd}
                If F IsNot Nothing Then F.ReleaseCOMObjects()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' For each observed step of the "in" points (in "orderfield" order), draws "n" random steps
    ''' from the "tadistr" turn angle and "sldistr" step length distributions and writes them as
    ''' lines to "out"; "includeobserved" adds the observed step too.
    ''' </summary>
    Private Sub Cmd_movementssfsamples()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim SS As New MMSSFSamples
        Dim RNT As Math.RandomNumberGenerator = Nothing, RNS As Math.RandomNumberGenerator = Nothing
        Dim sUID As String = "", sOrder As String = "", sOut As String = ""
        Dim N As Long

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "orderfield"
                        sOrder = Arguments(i)
                    Case "out"
                        sOut = Arguments(i)
                    Case "n"
                        SS.Samples = CInt(Arguments(i))
                    Case "tadistr"
                        RNT = Math.GetRandomNumberGeneratorFromCommandString(UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False), MsgLog)
                    Case "sldistr"
                        RNS = Math.GetRandomNumberGeneratorFromCommandString(UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False), MsgLog)
                    Case "radians"
                        SS.TurnAngleIsRadians = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "includeobserved"
                        SS.IncludeObservedStepInOutput = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Or sOrder = "" Then
                MsgLog.AddMessage("Both the unique ID field and the order field must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RNT Is Nothing Or RNS Is Nothing Then
                MsgLog.AddMessage("Both the turn angle and the step length distributions must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            SS.InputFeatureClassInterface = FCI
            SS.OutputFeatureClassInterface = FCIOut
            SS.InputUIDField = sUID
            SS.InputOrderField = sOrder
            SS.SetTurnAnglePDF = RNT
            SS.SetStepLengthPDF = RNS
            N = SS.Calculate()

            For i = 0 To SS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SS.MsgLog.MessageText(i), SS.MsgLog.MessageType(i))
                If SS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " steps written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds a graph whose nodes are the "in" points (see GraphFromPatches).
    ''' </summary>
    Private Sub Cmd_graphcreatefrompoints()
        GraphFromPatches(esriGeometryType.esriGeometryPoint)
    End Sub

    ''' <summary>
    ''' Builds a graph whose nodes are the "in" polygons (see GraphFromPatches).
    ''' </summary>
    Private Sub Cmd_graphcreatefrompolygons()
        GraphFromPatches(esriGeometryType.esriGeometryPolygon)
    End Sub

    ''' <summary>
    ''' Joins every pair of "in" patches (points, or polygons by their boundaries) closer than
    ''' "threshold" with an edge line in "out", and writes the node and edge lists to "nodefile"
    ''' and "edgefile". Polygons also need "outlinks" (the boundary-to-boundary links) and
    ''' "outnodes" (the node points, centroids or, with centroid=FALSE, label points).
    ''' </summary>
    Private Sub GraphFromPatches(ByVal InType As esriGeometryType)
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim FCILinks As UTFeatureClassInterface = Nothing
        Dim FCINodes As UTFeatureClassInterface = Nothing
        Dim NC As New GTNodeConnection
        Dim sUID As String = "", sOut As String = "", sLinks As String = "", sNodes As String = "", sNodeFile As String = "", sEdgeFile As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), InType, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "weightfield"
                        NC.SetNodeWeightField = Arguments(i)
                    Case "threshold"
                        NC.ThresholdDistance = CDbl(Arguments(i))
                    Case "out"
                        sOut = Arguments(i)
                    Case "outlinks"
                        sLinks = Arguments(i)
                    Case "outnodes"
                        sNodes = Arguments(i)
                    Case "centroid"
                        NC.UseCentroidPoint = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "nodefile"
                        sNodeFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "edgefile"
                        sEdgeFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Or (InType = esriGeometryType.esriGeometryPolygon And (sLinks = "" Or sNodes = "")) Then
                MsgLog.AddMessage("The output feature sources have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sNodeFile = "" Or sEdgeFile = "" Then
                MsgLog.AddMessage("Both the node file and the edge file must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If sLinks <> "" Then FCILinks = UICommandUtilities.GetFeatureClassInterface(MsgLog, sLinks, esriGeometryType.esriGeometryPolyline, False, False)
            If sNodes <> "" Then FCINodes = UICommandUtilities.GetFeatureClassInterface(MsgLog, sNodes, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse (sLinks <> "" And FCILinks Is Nothing) OrElse (sNodes <> "" And FCINodes Is Nothing) Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            NC.InputFeatureClassInterface = FCI
            NC.SetInputUIDField = sUID
            NC.OutputFeatureClassInterface = FCIOut
            NC.OutputLinkFeatureClassInterface = FCILinks
            NC.OutputPointFeatureClassInterface = FCINodes
            NC.SetExportNodeFile = sNodeFile
            NC.SetExportEdgeFile = sEdgeFile
            NC.Calculate()

            For i = 0 To NC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(NC.MsgLog.MessageText(i), NC.MsgLog.MessageType(i))
                If NC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(FCIOut.FeatureClass.FeatureCount(Nothing) & " edges written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            For Each F As UTFeatureClassInterface In New UTFeatureClassInterface() {FCI, FCIOut, FCILinks, FCINodes}
                If F IsNot Nothing Then F.ReleaseCOMObjects()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Builds a graph from "nodes" points and "edges" lines (line ends snapped to nodes within
    ''' "tolerance"), or from a "nodefile" and an "edgefile", and writes it to "out" as XML.
    ''' </summary>
    Private Sub Cmd_graphgenerate()
        Dim i As Integer
        Dim FCIN As UTFeatureClassInterface = Nothing
        Dim FCIE As UTFeatureClassInterface = Nothing
        Dim GG As New GTGraphGenerate
        Dim sNodeUID As String = "", sEdgeUID As String = "", sOut As String = ""
        Dim bFiles As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "nodes"
                        FCIN = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCIN Is Nothing OrElse FCIN.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified node feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "edges"
                        FCIE = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, True, True)
                        If FCIE Is Nothing OrElse FCIE.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified edge feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "nodeuidfield"
                        sNodeUID = Arguments(i)
                    Case "edgeuidfield"
                        sEdgeUID = Arguments(i)
                    Case "weightfield"
                        GG.EdgeWeightField = Arguments(i)
                    Case "tolerance"
                        GG.Tolerance = CDbl(Arguments(i))
                    Case "bidirectional"
                        GG.BidirectionalEdges = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "nodefile"
                        GG.InputNodeFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                        bFiles = True
                    Case "edgefile"
                        GG.InputEdgeFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                        bFiles = True
                    Case "distanceweighted"
                        GG.DistanceWeighted = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If Not bFiles And (FCIN Is Nothing Or FCIE Is Nothing Or sNodeUID = "" Or sEdgeUID = "") Then
                MsgLog.AddMessage("Either the node and edge feature sources with their unique ID fields, or the node and edge files, must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output graph file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ' The file setters switch the class to file input, so the feature sources are handed
            ' over only when no file was given.
            If Not bFiles Then
                GG.InputFeatureClassInterfaceNodes(FCIN, sNodeUID)
                GG.InputFeatureClassInterfaceEdges(FCIE, sEdgeUID)
            End If
            GG.OutputFile = sOut
            GG.Calculate()

            For i = 0 To GG.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GG.MsgLog.MessageText(i), GG.MsgLog.MessageType(i))
                If GG.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Graph written to " & sOut, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIN IsNot Nothing Then FCIN.ReleaseCOMObjects()
            If FCIE IsNot Nothing Then FCIE.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Builds the visibility graph of the vertices of the "in" polygons' outer rings and writes it
    ''' to "out" as XML; "outnodes" and "outedges" (both or neither) receive its nodes and edges,
    ''' "outlos" the line of sight polygons.
    ''' </summary>
    Private Sub Cmd_graphgeneratefdcore()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCINodes As UTFeatureClassInterface = Nothing
        Dim FCIEdges As UTFeatureClassInterface = Nothing
        Dim FCILOS As UTFeatureClassInterface = Nothing
        Dim FD As New GTGraphGenerateFDCore
        Dim sOut As String = "", sNodes As String = "", sEdges As String = "", sLOS As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "outnodes"
                        sNodes = Arguments(i)
                    Case "outedges"
                        sEdges = Arguments(i)
                    Case "outlos"
                        sLOS = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output graph file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If (sNodes = "") <> (sEdges = "") Then
                MsgLog.AddMessage("The node and edge outputs must be specified together.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If sNodes <> "" Then
                FCINodes = UICommandUtilities.GetFeatureClassInterface(MsgLog, sNodes, esriGeometryType.esriGeometryPoint, False, False)
                FCIEdges = UICommandUtilities.GetFeatureClassInterface(MsgLog, sEdges, esriGeometryType.esriGeometryPolyline, False, False)
                If FCINodes Is Nothing OrElse FCIEdges Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                FD.OutputFeatureClassInterface(FCINodes, FCIEdges)
            End If
            If sLOS <> "" Then
                FCILOS = UICommandUtilities.GetFeatureClassInterface(MsgLog, sLOS, esriGeometryType.esriGeometryPolygon, False, False)
                If FCILOS Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                FD.OutputLineofSightFeatureClassInterface = FCILOS
            End If

            FD.InputFeatureClassInterface = FCI
            FD.OutputFile = sOut
            FD.Calculate()

            For i = 0 To FD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FD.MsgLog.MessageText(i), FD.MsgLog.MessageType(i))
                If FD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Graph written to " & sOut, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            For Each F As UTFeatureClassInterface In New UTFeatureClassInterface() {FCI, FCINodes, FCIEdges, FCILOS}
                If F IsNot Nothing Then F.ReleaseCOMObjects()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Writes a mesh of equilateral triangles with sides of "edgelength" over the extent of the
    ''' "in" data: the nodes to "outpoints", the triangle sides to "outlines".
    ''' </summary>
    Private Sub Cmd_graphgenmesh()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIPoints As UTFeatureClassInterface = Nothing
        Dim FCILines As UTFeatureClassInterface = Nothing
        Dim GM As New GTGenerateMesh
        Dim sPoints As String = "", sLines As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "outpoints"
                        sPoints = Arguments(i)
                    Case "outlines"
                        sLines = Arguments(i)
                    Case "edgelength"
                        GM.SetEdgeLength = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sPoints = "" Or sLines = "" Then
                MsgLog.AddMessage("Both the output point and the output line feature sources must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIPoints = UICommandUtilities.GetFeatureClassInterface(MsgLog, sPoints, esriGeometryType.esriGeometryPoint, False, False)
            FCILines = UICommandUtilities.GetFeatureClassInterface(MsgLog, sLines, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIPoints Is Nothing OrElse FCILines Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            GM.ReferenceFeatureClassInterface = FCI
            GM.OutputPointFeatureClassInterface = FCIPoints
            GM.OutputLineFeatureClassInterface = FCILines
            N = GM.Calculate()

            For i = 0 To GM.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GM.MsgLog.MessageText(i), GM.MsgLog.MessageType(i))
                If GM.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " mesh features written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            For Each F As UTFeatureClassInterface In New UTFeatureClassInterface() {FCI, FCIPoints, FCILines}
                If F IsNot Nothing Then F.ReleaseCOMObjects()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Finds the least cost path from node "source" to node "target" in the "in" graph file
    ''' (written by graph.generate) and reports its cost and nodes; "outpoints" and "outlines"
    ''' receive the path.
    ''' </summary>
    Private Sub Cmd_graphleastcostpath()
        Dim i As Integer
        Dim FCIPoints As UTFeatureClassInterface = Nothing
        Dim FCILines As UTFeatureClassInterface = Nothing
        Dim DJ As New GTDijkstra
        Dim sIn As String = "", sSource As String = "", sTarget As String = ""
        Dim bFound As Boolean

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "source"
                        sSource = Arguments(i)
                    Case "target"
                        sTarget = Arguments(i)
                    Case "outpoints"
                        FCIPoints = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, False, False)
                        DJ.OutputPointFeatureClassInterface = FCIPoints
                    Case "outlines"
                        FCILines = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, False, False)
                        DJ.OutputLineFeatureClassInterface = FCILines
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn = "" OrElse Not File.Exists(sIn) Then
                MsgLog.AddMessage("The input graph file could not be found.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not IsNumeric(sSource) Or Not IsNumeric(sTarget) Then
                MsgLog.AddMessage("The source and target node IDs must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            DJ.GraphData = GTGraphData.LoadFromXmlFile(sIn)
            DJ.SourceNodeID = CInt(sSource)
            bFound = DJ.CalculateRouteToTargetNode(CInt(sTarget))

            For i = 0 To DJ.MsgLog.MessageCount - 1
                MsgLog.AddMessage(DJ.MsgLog.MessageText(i), DJ.MsgLog.MessageType(i))
                If DJ.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If bFound And Not G_ERROR Then
                MsgLog.AddMessage("Path cost: " & DJ.PathCost, SEMessageType.mtMessage)
                MsgLog.AddMessage("Path nodes: " & String.Join(", ", DJ.PathNodes), SEMessageType.mtMessage)
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIPoints IsNot Nothing Then FCIPoints.ReleaseCOMObjects()
            If FCILines IsNot Nothing Then FCILines.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the minimum spanning tree of the "in" graph file (written by graph.generate);
    ''' "outpoints" receives its nodes and "outlines" its edges.
    ''' </summary>
    Private Sub Cmd_graphminimumspanningtree()
        Dim i As Integer
        Dim FCIPoints As UTFeatureClassInterface = Nothing
        Dim FCILines As UTFeatureClassInterface = Nothing
        Dim MST As New GTMinimumSpanningTree
        Dim sIn As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "outpoints"
                        FCIPoints = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, False, False)
                        MST.OutputPointFeatureClassInterface = FCIPoints
                    Case "outlines"
                        FCILines = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, False, False)
                        MST.OutputLineFeatureClassInterface = FCILines
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn = "" OrElse Not File.Exists(sIn) Then
                MsgLog.AddMessage("The input graph file could not be found.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            MST.GraphData = GTGraphData.LoadFromXmlFile(sIn)
            MST.Calculate()

            For i = 0 To MST.MsgLog.MessageCount - 1
                MsgLog.AddMessage(MST.MsgLog.MessageText(i), MST.MsgLog.MessageType(i))
                If MST.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIPoints IsNot Nothing Then FCIPoints.ReleaseCOMObjects()
            If FCILines IsNot Nothing Then FCILines.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' The feature dataset of a network dataset named as "x.gdb!dataset!network", and the
    ''' network's name; Nothing (with an error logged) when it cannot be opened.
    ''' </summary>
    Private Function OpenNetworkFeatureDataset(ByVal sNetwork As String, ByRef sName As String) As IFeatureDataset
        Dim sParts() As String = UICommandUtilities.CheckFullPath(MsgLog, sNetwork, True).Split("!"c)
        If sParts.Length <> 3 OrElse Not Directory.Exists(sParts(0)) Then
            MsgLog.AddMessage("The network dataset must be given as geodatabase!featuredataset!network, in an existing file geodatabase: " & sNetwork, SEMessageType.mtError)
            Return Nothing
        End If
        sName = sParts(2)
        Dim pWSF As IWorkspaceFactory = New FileGDBWorkspaceFactory
        Return CType(pWSF.OpenFromFile(sParts(0), 0), IFeatureWorkspace).OpenFeatureDataset(sParts(1))
    End Function

    ''' <summary>
    ''' Solves the route over the "network" dataset between each pair of coordinates of the "in"
    ''' table ("fromx", "fromy", "tox", "toy", the pair named by "uidfield"), minimising the
    ''' "impedance" attribute; routes go to "out", pairs that fail to the "log" file.
    ''' </summary>
    Private Sub Cmd_networkpathanalysis()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim RA As New NTRouteAnalysis
        Dim pFDS As IFeatureDataset = Nothing
        Dim sNDS As String = "", sImpedance As String = "", sOut As String = "", sLog As String = ""
        Dim sUID As String = "", sFX As String = "", sFY As String = "", sTX As String = "", sTY As String = ""
        Dim bOneWay As Boolean = False, bHierarchy As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified table could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "network"
                        pFDS = OpenNetworkFeatureDataset(Arguments(i), sNDS)
                        If pFDS Is Nothing Then
                            G_ERROR = True
                            Exit Sub
                        End If
                    Case "impedance"
                        sImpedance = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "fromx"
                        sFX = Arguments(i)
                    Case "fromy"
                        sFY = Arguments(i)
                    Case "tox"
                        sTX = Arguments(i)
                    Case "toy"
                        sTY = Arguments(i)
                    Case "oneway"
                        bOneWay = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "hierarchy"
                        bHierarchy = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "out"
                        sOut = Arguments(i)
                    Case "log"
                        sLog = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If TI Is Nothing OrElse TI.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If pFDS Is Nothing Or sImpedance = "" Then
                MsgLog.AddMessage("Both the network dataset and its impedance attribute must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Or sLog = "" Then
                MsgLog.AddMessage("Both the output feature source and the log file must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            RA.SetLogFile(sLog)
            RA.OutputFeatureClassInterface = FCIOut
            RA.SetCoordinatePairTable(TI, sUID, sFX, sFY, sTX, sTY)
            RA.EstablishNASettings(pFDS, sNDS, sImpedance, bOneWay, bHierarchy)
            N = RA.ProcessCoordinatePairTable()
            RA.Close()

            For i = 0 To RA.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RA.MsgLog.MessageText(i), RA.MsgLog.MessageType(i))
                If RA.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " coordinate pairs processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Solves the service area within "maxcost" of the "impedance" attribute over the "network"
    ''' dataset from each "in" point and writes its lines to NTGROW_[uid] in the "out" folder,
    ''' with NTGROWLOG.txt listing the points that fail.
    ''' </summary>
    Private Sub Cmd_networkgrow()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim GR As New NTGrow
        Dim pFDS As IFeatureDataset = Nothing
        Dim sNDS As String = "", sImpedance As String = "", sUID As String = "", sOut As String = ""
        Dim bOneWay As Boolean = False, bHierarchy As Boolean = False
        Dim dMaxCost As Double = 0
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "network"
                        pFDS = OpenNetworkFeatureDataset(Arguments(i), sNDS)
                        If pFDS Is Nothing Then
                            G_ERROR = True
                            Exit Sub
                        End If
                    Case "impedance"
                        sImpedance = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "maxcost"
                        dMaxCost = CDbl(Arguments(i))
                    Case "oneway"
                        bOneWay = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "hierarchy"
                        bHierarchy = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If pFDS Is Nothing Or sImpedance = "" Or dMaxCost <= 0 Then
                MsgLog.AddMessage("The network dataset, its impedance attribute and a positive maximum cost must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Or sOut = "" Then
                MsgLog.AddMessage("Both the unique ID field and the output folder must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            Directory.CreateDirectory(sOut)
            GR.SetOutputFolder(sOut)
            GR.SetInputSourcePoints(FCI, sUID)
            GR.EstablishNASettings(pFDS, sNDS, sImpedance, bOneWay, bHierarchy, dMaxCost)

            For i = 0 To GR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GR.MsgLog.MessageText(i), GR.MsgLog.MessageType(i))
                If GR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then N = GR.ProcessSourcePoints()
            GR.Close()
            If Not G_ERROR Then MsgLog.AddMessage(N & " source points processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Appends the fixes of the "in" table to "table" of the "out" Access database (made when
    ''' missing): agent, date (with "timefield", the time of day from it), x and y, the fields of
    ''' "retain"; with latlon=TRUE the coordinates are also projected from "inprj" to "outprj".
    ''' </summary>
    Private Sub Cmd_ltsimport()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim UD As New LTSUpdateDB
        Dim sAgent As String = "AGENTID", sDate As String = "DATE", sTime As String = "", sX As String = "X", sY As String = "Y"
        Dim bLatLon As Boolean = False
        Dim sRetain() As String
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified table could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        UD.OutputAccessDB = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "table"
                        UD.OutputTableName = Arguments(i)
                    Case "agentfield"
                        sAgent = Arguments(i)
                    Case "datefield"
                        sDate = Arguments(i)
                    Case "timefield"
                        sTime = Arguments(i)
                    Case "xfield"
                        sX = Arguments(i)
                    Case "yfield"
                        sY = Arguments(i)
                    Case "latlon"
                        bLatLon = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "inprj"
                        UD.ProjectionFileInput = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "outprj"
                        UD.ProjectionFileOutput = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "retain"
                        sRetain = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        UD.SetOtherInputFieldsToRetain(sRetain)
                    Case "agentidisstring"
                        UD.AgentIDFldIsString = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If G_ERROR = True Then Exit Sub

            UD.InputTableInterface = TI
            UD.SetInputFields(sAgent, sDate, sTime, sX, sY, bLatLon)
            N = UD.ImportRecords()

            For i = 0 To UD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(UD.MsgLog.MessageText(i), UD.MsgLog.MessageType(i))
                If UD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            ' ImportRecords counts from 1, so a full import returns the record count plus one.
            If Not G_ERROR Then MsgLog.AddMessage(System.Math.Max(N - 1, 0) & " records imported.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Fills the time interval, step length, turn angle and movement rate columns of "table" in
    ''' the "in" Access database, fix by fix within each agent's series in date order.
    ''' </summary>
    Private Sub Cmd_ltsmovementparameters()
        Dim i As Integer
        Dim UD As New LTSUpdateDB
        Dim sDB As String = "", sTable As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sDB = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "table"
                        sTable = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sDB = "" OrElse Not File.Exists(sDB) Then
                MsgLog.AddMessage("The Access database could not be found.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sTable = "" Then
                MsgLog.AddMessage("The table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            UD.OutputAccessDB = sDB
            UD.OutputTableName = sTable
            N = UD.CalculateMovementParameters()

            For i = 0 To UD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(UD.MsgLog.MessageText(i), UD.MsgLog.MessageType(i))
                If UD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " records updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Writes the fixes of "table" in the "in" Access database to the "out" points.
    ''' </summary>
    Private Sub Cmd_ltsgenpoints()
        LocationTimeSeries(esriGeometryType.esriGeometryPoint)
    End Sub

    ''' <summary>
    ''' Writes each agent's fixes of "table" in the "in" Access database to the "out" lines, one
    ''' line per agent or, with split=TRUE, one per step.
    ''' </summary>
    Private Sub Cmd_ltsgenpaths()
        LocationTimeSeries(esriGeometryType.esriGeometryPolyline)
    End Sub

    ''' <summary>
    ''' lts.genpoints and lts.genpaths: the fixes are read per agent ("agentfield", text IDs with
    ''' agentidisstring=TRUE) in "datefield" order from "xfield" and "yfield".
    ''' </summary>
    Private Sub LocationTimeSeries(ByVal OutType As esriGeometryType)
        Dim i As Integer
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim DC As New LTSDataCollection
        Dim sDB As String = "", sTable As String = "", sOut As String = ""
        Dim sAgent As String = "AGENTID", sDate As String = "LOCDATE", sX As String = "X", sY As String = "Y"
        Dim bSplit As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sDB = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "table"
                        sTable = Arguments(i)
                    Case "out"
                        sOut = Arguments(i)
                    Case "agentfield"
                        sAgent = Arguments(i)
                    Case "datefield"
                        sDate = Arguments(i)
                    Case "xfield"
                        sX = Arguments(i)
                    Case "yfield"
                        sY = Arguments(i)
                    Case "agentidisstring"
                        DC.AgentIDFldIsString = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "split"
                        bSplit = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sDB = "" OrElse Not File.Exists(sDB) Then
                MsgLog.AddMessage("The Access database could not be found.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sTable = "" Or sOut = "" Then
                MsgLog.AddMessage("Both the table and the output feature source must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, OutType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            DC.InputAccessDB = sDB
            DC.InputTableName = sTable
            DC.SetInputFields(sAgent, sDate, sX, sY)
            If OutType = esriGeometryType.esriGeometryPoint Then
                N = DC.GeneratePoints(FCIOut)
            Else
                N = DC.GeneratePolylines(FCIOut, bSplit)
            End If

            For i = 0 To DC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(DC.MsgLog.MessageText(i), DC.MsgLog.MessageType(i))
                If DC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " location time series written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
        End Try
    End Sub

#End Region

End Class
End Namespace
