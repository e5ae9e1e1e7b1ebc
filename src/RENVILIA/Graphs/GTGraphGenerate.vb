' Builds a routing graph and saves it as an XML-serialized GTGraphData file. The nodes and edges
' come either from point and polyline feature sources, whose edge endpoints are matched to nodes
' through a GTNodeEdgeConnector, or from a pair of delimited files. The setters choose the input
' mode: the feature-source input methods set bFCI to True and the file properties set it to False,
' so the last one called wins. Calculate then checks the inputs, loads the nodes, connects the
' edges, copies the graph's own messages into this class's log, optimizes the graph and writes it
' to sOutFile.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Xml.Serialization
Imports System.io

Namespace RENVILIA.Graphs
    ''' <summary>
    ''' Builds a RENVILIA graph from either a point and line feature source or node and edge delimited
    ''' files, and writes the GTGraphData result to sOutFile as XML.
    ''' </summary>
    Friend Class GTGraphGenerate : Inherits BTProgressMonitor
        '*****************************************************************************
        'File:      GTGraphGenerate.cls
        'Module:    RENVILIALib
        'Descrip:   Provides utilities to generate topology graph customized for RENVILIA.
        '*****************************************************************************
        Private FCIN As AOAnalysis.UTFeatureClassInterface
        Private FCIE As AOAnalysis.UTFeatureClassInterface
        Private sUIDN As String = ""
        Private sUIDE As String = ""
        ''' <summary>
        ''' An empty value means there is no weight field, so each edge is added with weight 0 and a
        ''' final AddEdge flag of True.
        ''' </summary>
        Private sEWeightFld As String = ""
        Private sOutFile As String
        ''' <summary>
        ''' Used only as the snapping tolerance passed to the GTNodeEdgeConnector constructor.
        ''' </summary>
        Private dTol As Double
        Private GD As GTGraphData
        ''' <summary>
        ''' Used only in feature-source mode, where it is passed to every AddEdge call.
        ''' </summary>
        Private bBidirectional As Boolean = True
        ''' <summary>
        ''' Recreated on each feature-source run from the node count and the X extent, so it holds
        ''' only the current run's points.
        ''' </summary>
        Private NEC As GTNodeEdgeConnector
        Private bFCI As Boolean = True
        Private sNode As String = ""
        Private sEdge As String = ""
        ''' <summary>
        ''' Used only in file mode, where it is passed to LoadEdgesFromDelimitedFile.
        ''' </summary>
        Private bDW As Boolean = True
        ''' <summary>
        ''' A Nothing source is ignored, which leaves the previous source, ID field and mode
        ''' unchanged.
        ''' </summary>
        Friend Sub InputFeatureClassInterfaceNodes(ByRef InputFCI As AOAnalysis.UTFeatureClassInterface, ByVal UIDField As String)
            If Not InputFCI Is Nothing Then
                FCIN = InputFCI
                sUIDN = UIDField
                bFCI = True
            End If
        End Sub
        Friend Sub InputFeatureClassInterfaceEdges(ByRef InputFCI As AOAnalysis.UTFeatureClassInterface, ByVal UIDField As String)
            If Not InputFCI Is Nothing Then
                FCIE = InputFCI
                sUIDE = UIDField
                bFCI = True
            End If
        End Sub
        Friend WriteOnly Property OutputFile() As String
            Set(ByVal Value As String)
                sOutFile = Value
            End Set
        End Property
        Friend WriteOnly Property Tolerance() As Double
            Set(ByVal Value As Double)
                dTol = Value
            End Set
        End Property
        Friend WriteOnly Property EdgeWeightField() As String
            Set(ByVal Value As String)
                sEWeightFld = Value
            End Set
        End Property
        Friend WriteOnly Property BidirectionalEdges() As Boolean
            Set(ByVal Value As Boolean)
                bBidirectional = Value
            End Set
        End Property
        Friend WriteOnly Property DistanceWeighted() As Boolean
            Set(ByVal Value As Boolean)
                bDW = Value
            End Set
        End Property
        ''' <summary>
        ''' Setting either file property switches to file mode, even if feature sources were
        ''' supplied earlier.
        ''' </summary>
        Friend WriteOnly Property InputNodeFile() As String
            Set(ByVal Value As String)
                sNode = Value
                bFCI = False
            End Set
        End Property
        Friend WriteOnly Property InputEdgeFile() As String
            Set(ByVal Value As String)
                sEdge = Value
                bFCI = False
            End Set
        End Property
        ''' <summary>
        ''' Each validation failure leaves through Exit Function, which returns the Boolean default
        ''' False. An exception sets G_ERROR; in debug mode it is shown and False is returned,
        ''' otherwise it is rethrown. True is returned only after the file has been written.
        ''' </summary>
        Friend Function Calculate() As Boolean
            Dim i As Integer
            Dim iR As Integer
            Dim iNUIDI As Integer
            Dim iEUIDI As Integer
            Dim iEwtI As Integer
            Dim iNodeUID As Integer
            Dim iEdgeUID As Integer
            Dim iMsg As Integer

            Dim pF As IFeature = Nothing
            Dim pNC As IFeatureCursor = Nothing
            Dim pEC As IFeatureCursor
            Dim pPL As IPolyline
            Dim pPT As IPoint
            Dim ftn As IFeature = Nothing
            Dim dfx, dfy, dtx, dty As Double
            pEC = Nothing

            'make sure important variables are properly defined
            If bFCI Then
                If FCIN Is Nothing OrElse FCIN.FeatureClass Is Nothing Then
                    MsgLog.AddMessage("Input node feature source has not been correctly defined.", SEMessageType.mtError)
                    Exit Function
                End If
                If FCIE Is Nothing OrElse FCIE.FeatureClass Is Nothing Then
                    MsgLog.AddMessage("Input edge feature source has not been correctly defined.", SEMessageType.mtError)
                    Exit Function
                End If
            Else
                ' Both names are checked for being set before either is checked for existence on
                ' disk.
                If sNode = "" Then
                    MsgLog.AddMessage("Input node file has not been correctly defined.", SEMessageType.mtError)
                    Exit Function
                End If
                If sEdge = "" Then
                    MsgLog.AddMessage("Input edge file has not been correctly defined.", SEMessageType.mtError)
                    Exit Function
                End If
                If Not File.Exists(sNode) Then
                    MsgLog.AddMessage("Input node file does not exist.", SEMessageType.mtError)
                    Exit Function
                End If
                If Not File.Exists(sEdge) Then
                    MsgLog.AddMessage("Input edge file does not exist.", SEMessageType.mtError)
                    Exit Function
                End If
            End If
            ' VB string comparison treats Nothing as equal to "", so an output file that was never
            ' set is also caught here.
            If sOutFile = "" Then
                MsgLog.AddMessage("The output graph file has not been correctly specified." & sOutFile, SEMessageType.mtError)
                Exit Function
            End If

            Dim [iN] As Integer
            Dim iE As Integer
            Dim iNSkipped As Integer
            If bFCI Then
                ' FindField returns -1 when the field is absent, so a wrong field name stops the
                ' run before anything is loaded.
                iNUIDI = FCIN.FeatureClass.FindField(sUIDN)
                If iNUIDI = -1 Then
                    MsgLog.AddMessage("Could not find specified unique node ID field in the feature source: " & sUIDN, SEMessageType.mtError)
                    Exit Function
                End If
                iEUIDI = FCIE.FeatureClass.FindField(sUIDE)
                If iEUIDI = -1 Then
                    MsgLog.AddMessage("Could not find specified unique edge ID field in the feature source: " & sUIDE, SEMessageType.mtError)
                    Exit Function
                End If

                ' The -1 value is the marker for "no weight field" that is tested again when edges
                ' are added.
                iEwtI = -1
                If sEWeightFld <> "" Then
                    iEwtI = FCIE.FeatureClass.FindField(sEWeightFld)
                    If iEwtI = -1 Then
                        MsgLog.AddMessage("Could not find specified edge weight field in the feature source: " & sEWeightFld, SEMessageType.mtError)
                        Exit Function
                    End If
                End If
            End If
            Try
                'construct nodes
                StatusMessage = "Loading nodes..."
                InformProgress(0)
                GD = New GTGraphData
                If bFCI Then
                    'mmmmmm ... if theres a problem with this number and snapping is a problem... look here.
                    Dim EnvE As IEnvelope = CType(FCIN.FeatureClass, IGeoDataset).Extent
                    [iN] = FCIN.FeatureCount
                    NEC = New GTNodeEdgeConnector([iN], EnvE.XMin, EnvE.XMax, dTol)
                    pNC = FCIN.GetFeatureCursor(Nothing)
                    pF = pNC.NextFeature
                    iR = 0
                    iNSkipped = 0
                    While Not (pF Is Nothing)
                        ' Features with a null or empty shape are only counted; they reach neither
                        ' the connector nor the graph.
                        If pF.Shape IsNot Nothing AndAlso Not pF.Shape.IsEmpty Then
                            pPT = CType(pF.Shape, IPoint)
                            ' The point is registered with its node ID so that edge endpoints can
                            ' later be resolved to that ID.
                            NEC.AddPoint(pPT.X, pPT.Y, CInt(pF.Value(iNUIDI)))
                            iR = iR + 1
                            ' A failed AddNode sets G_ERROR and ends the loop; the graph's
                            ' messages are then forwarded and the run stops.
                            If Not GD.AddNode(CType(pF.Value(iNUIDI), Integer), pPT.X, pPT.Y, 0) Then
                                G_ERROR = True
                                Exit While
                            End If
                        Else
                            iNSkipped = iNSkipped + 1
                        End If
                        ReleaseCOMObject(pF)
                        pF = pNC.NextFeature
                    End While
                    ReleaseCOMObject(pNC)
                    If G_ERROR Then
                        For i = 0 To GD.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(GD.MsgLog.MessageText(i), GD.MsgLog.MessageType(i))
                        Next
                        Exit Function
                    ElseIf iR < [iN] Then
                        MsgLog.AddMessage(iNSkipped & " null geometries detected in the point data source. These records have been ignored.", SEMessageType.mtWarning)
                    End If

                    'construct edges
                    StatusMessage = "Constructing graph..."
                    pNC = FCIE.GetFeatureCursor(Nothing)
                    iE = FCIE.FeatureCount
                    pF = pNC.NextFeature
                    ' Starting at 1 makes the progress reach 100 on the last edge: with iE = 50,
                    ' the first edge reports 2 and the fiftieth reports 100.
                    iR = 1
                    While Not (pF Is Nothing)
                        InformProgress(Int((iR * 100) / iE))
                        ' Edges with a null or empty shape are skipped without any warning.
                        If pF.Shape IsNot Nothing AndAlso Not pF.Shape.IsEmpty Then
                            pPL = CType(pF.Shape, IPolyline)
                            dfx = pPL.FromPoint.X
                            dfy = pPL.FromPoint.Y
                            dtx = pPL.ToPoint.X
                            dty = pPL.ToPoint.Y
                            ' This call must come before HasNodeConnections, FromNodeID and
                            ' ToNodeID are read, because those reflect the most recent lookup.
                            NEC.FindEdgeNodeConnections(dfx, dfy, dtx, dty)
                            If NEC.HasNodeConnections Then
                                ' Without a weight field each edge gets weight 0 and a final flag
                                ' of True. With a weight field, the field value is the weight and
                                ' the flag is False.
                                If iEwtI = -1 Then
                                    GD.AddEdge(CType(pF.Value(iEUIDI), Integer), NEC.FromNodeID, NEC.ToNodeID, 0, bBidirectional, True)
                                Else
                                    GD.AddEdge(CType(pF.Value(iEUIDI), Integer), NEC.FromNodeID, NEC.ToNodeID, CType(pF.Value(iEwtI), Double), bBidirectional, False)
                                End If
                            Else
                                ' An edge whose endpoints do not both resolve is logged with its
                                ' ID and left out of the graph.
                                MsgLog.AddMessage("Disconnected edge found (id: " & pF.Value(iEUIDI) & "). This edge has been ignored.", SEMessageType.mtWarning)
                            End If
                        End If

                        iR = iR + 1
                        ReleaseCOMObject(pF)
                        pF = pNC.NextFeature
                    End While
                    ReleaseCOMObject(pNC)
                    ' The graph's messages, such as those produced by AddEdge, are copied into
                    ' this class's log once all edges are processed.
                    For iMsg = 0 To GD.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(GD.MsgLog.MessageText(iMsg), GD.MsgLog.MessageType(iMsg))
                    Next
                Else

                    ' Edges are loaded only when the node load returns a value greater than 1.
                    iNodeUID = GD.LoadNodesFromDelimitedFile(sNode)
                    If iNodeUID > 1 Then
                        iEdgeUID = GD.LoadEdgesFromDelimitedFile(sEdge, bDW)
                    End If
                    For iMsg = 0 To GD.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(GD.MsgLog.MessageText(iMsg), GD.MsgLog.MessageType(iMsg))
                    Next
                End If
                ' When G_ERROR is set, the run stops here, before the counts are reported or any
                ' file is written, and False is returned.
                If G_ERROR Then Exit Function
                MsgLog.AddMessage(CStr(GD.NodeCnt) & " nodes added to graph", SEMessageType.mtPlainText)
                MsgLog.AddMessage(CStr(GD.EdgeCnt) & " edges added to graph", SEMessageType.mtPlainText)

                'create the serializer and perform serialization
                StatusMessage = "Optimizing graph..."
                InformProgress(0)
                ' The edge table is optimized before serialization, so the written file holds the
                ' optimized table.
                GD.PerformEdgeTableOptimization()
                Dim x As New XmlSerializer(GetType(GTGraphData))
                ' FileMode.Create replaces any existing file, and FileShare.None keeps other
                ' handles off the file while it is written.
                Using fs As FileStream = New FileStream(sOutFile, FileMode.Create, FileAccess.Write, FileShare.None)
                    x.Serialize(fs, GD)
                    fs.Close()
                End Using
            Catch e As Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(e) Else Throw
                Return False
            Finally
                ' The Finally block runs after the early exit on a node error, after a failure and
                ' after success alike. It releases the cursor and feature variables and clears the
                ' status and progress; the validation exits above the Try do not reach it.
                ReleaseCOMObject(pF)
                ReleaseCOMObject(pNC)
                StatusMessage = ""
                InformProgress(0)
            End Try
            Return True
        End Function

    End Class
End Namespace
