Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Raster analysis"

    ''' <summary>
    ''' Groups the touching cells of equal value of the "in" raster ("band", default 1) into
    ''' numbered regions written to the "out" raster, with a summary table (REGIONID, CELLVAL,
    ''' CELLCNT, and AREA with "area" TRUE) written beside it as a DBF of the raster's name.
    ''' "eightneighbours" FALSE joins cells through their sides only.
    ''' </summary>
    Private Sub Cmd_regiongroup()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim RG As RTRegionGroup = New RTRegionGroup
        Dim sOut As String = ""
        Dim iBand As Integer = 1
        Dim bEight As Boolean = True
        Dim bArea As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "band"
                        iBand = CInt(Arguments(i))
                    Case "eightneighbours"
                        bEight = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "area"
                        bArea = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ' The tool reads the reader's current band.
            RR.BandIndex = iBand - 1
            RG.SetInput(RR, iBand - 1, bEight)
            RG.SetOutput(sOut)
            If bArea Then RG.SetCellArea = RR.CellSizeX * RR.CellSizeY
            ' A writer that could not create the output has set G_ERROR.
            If Not G_ERROR Then RG.Calculate()

            For i = 0 To RG.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RG.MsgLog.MessageText(i), RG.MsgLog.MessageType(i))
                If RG.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(RG.GetSummaryTable.RowCount(Nothing) & " regions found.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Merges the regions of a regiongroup raster ("in", with its summary "table") holding fewer
    ''' than "mincells" cells into their largest neighbouring region, and writes each cell's region
    ''' value (CELLVAL) to the "out" raster. "eightneighbours" FALSE counts side neighbours only.
    ''' </summary>
    Private Sub Cmd_generalizeregions()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim TI As UTTableInterface = Nothing
        Dim RW As RTRasterWriter = Nothing
        Dim GR As RTGeneralizeRegions = New RTGeneralizeRegions
        Dim sOut As String = ""
        Dim iMin As Integer
        Dim bEight As Boolean = True
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "table"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified region group table could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "mincells"
                        iMin = CInt(Arguments(i))
                    Case "eightneighbours"
                        bEight = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input region group raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If TI Is Nothing Then
                MsgLog.AddMessage("The region group table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iMin <= 0 Then
                MsgLog.AddMessage("The minimum region cell count has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ' The output lies cell for cell on the region raster.
            RW = New RTRasterWriter(MsgLog)
            RW.OpenRasterDataset(sOut, rstPixelType.PT_LONG, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
            If G_ERROR = True Then Exit Sub

            GR.SetInput(RR, TI, bEight)
            GR.SetOutput(RW)
            GR.SetMinimumRegionCellCount = iMin
            N = GR.Calculate()

            For i = 0 To GR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GR.MsgLog.MessageText(i), GR.MsgLog.MessageType(i))
                If GR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " cells merged into larger regions.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            If RW IsNot Nothing Then RW.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Writes each cell side between cells of different value of the integer "in" raster ("band",
    ''' default 1) as a two-point line to the "out" polyline data, with the two values in EDGE1
    ''' (the smaller) and EDGE2 and both in EDGE as text.
    ''' </summary>
    Private Sub Cmd_extractedge()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim EE As RTExtractEdge = New RTExtractEdge
        Dim sOut As String = ""
        Dim iBand As Integer = 1
        Dim N As Long

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "band"
                        iBand = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            EE.SetInput(RR, iBand - 1)
            EE.OutputFeatureClassInterface = FCIOut
            N = EE.Calculate()

            For i = 0 To EE.MsgLog.MessageCount - 1
                MsgLog.AddMessage(EE.MsgLog.MessageText(i), EE.MsgLog.MessageType(i))
                If EE.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " edge segments written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Computes statistics of the "in" raster ("band", default 1) over a circle of "radius" map
    ''' units around each cell; each statistic asked for is written to its own raster: "sum", "min",
    ''' "max", "mean", "sd", "median". "edges" FALSE leaves the cells nearer the raster edge than the
    ''' radius out.
    ''' </summary>
    Private Sub Cmd_neighbourhoodstatistics()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim NS As RTNeighbourhoodStatistics = New RTNeighbourhoodStatistics
        ' The outputs in the tool's order: sum, min, max, mean, sd, median.
        Dim sStats() As String = {"", "", "", "", "", ""}
        Dim RW(5) As RTRasterWriter
        Dim iBand As Integer = 1

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "radius"
                        NS.SetRadius = CDbl(Arguments(i))
                    Case "band"
                        iBand = CInt(Arguments(i))
                    Case "edges"
                        NS.ProcessEdges = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "sum" : sStats(0) = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "min" : sStats(1) = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "max" : sStats(2) = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "mean" : sStats(3) = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "sd" : sStats(4) = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "median" : sStats(5) = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If String.Join("", sStats) = "" Then
                MsgLog.AddMessage("No output raster has been specified (sum, min, max, mean, sd or median).", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ' The tool reads the reader's current band.
            RR.BandIndex = iBand - 1
            NS.SetInput(RR, iBand - 1)
            ' Each output lies cell for cell on the input.
            For i = 0 To 5
                If sStats(i) <> "" Then
                    RW(i) = New RTRasterWriter(MsgLog)
                    RW(i).OpenRasterDataset(sStats(i), rstPixelType.PT_FLOAT, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
                    If G_ERROR = True Then Exit Sub
                End If
            Next
            If RW(0) IsNot Nothing Then NS.SetRasterWriterSum = RW(0)
            If RW(1) IsNot Nothing Then NS.SetRasterWriterMin = RW(1)
            If RW(2) IsNot Nothing Then NS.SetRasterWriterMax = RW(2)
            If RW(3) IsNot Nothing Then NS.SetRasterWriterMean = RW(3)
            If RW(4) IsNot Nothing Then NS.SetRasterWriterStdDev = RW(4)
            If RW(5) IsNot Nothing Then NS.SetRasterWriterMedian = RW(5)
            NS.Calculate()

            For i = 0 To NS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(NS.MsgLog.MessageText(i), NS.MsgLog.MessageType(i))
                If NS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Neighbourhood statistics calculated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            For i = 0 To 5
                If RW(i) IsNot Nothing Then RW(i).ReleaseCOMObjects()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Writes a kernel density estimate of the "in" points (weighted by "weightfield") to the
    ''' "out" raster of "cellsize". "bandwidth" is c(variance x, variance y, covariance) or the name
    ''' of an estimator run in R (package ks): PLUGIN, LSCV, BCV, BCV2, SCV, or CVH. "kernel":
    ''' GAUSSIAN (default), QUARTIC or UNIFORM; "scalingfactor" multiplies the densities (default
    ''' 1000000); "normalize" FALSE leaves them undivided by the point count; "edgeinflation" widens
    ''' the raster on every side.
    ''' </summary>
    Private Sub Cmd_kde()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim KDE As RTKDE = New RTKDE
        Dim sOut As String = ""
        Dim sWeights As String = ""
        Dim dCellsize As Double
        Dim bBandwidth As Boolean = False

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
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "cellsize"
                        dCellsize = CDbl(Arguments(i))
                    Case "bandwidth"
                        bBandwidth = True
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                            If ParameterArray.GetUpperBound(0) = 2 And Not G_ERROR Then
                                KDE.SetBandwidth(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)))
                            Else
                                MsgLog.AddMessage("Three values are required to set the bandwidth: variance x, variance y, covariance", SEMessageType.mtError)
                                G_ERROR = True
                            End If
                        Else
                            Select Case Arguments(i).ToUpper
                                Case "PLUGIN" : KDE.SetBandwidthEstimator(SE_BANDWIDTH_ESTIMATOR.PLUGIN)
                                Case "LSCV" : KDE.SetBandwidthEstimator(SE_BANDWIDTH_ESTIMATOR.LSCV)
                                Case "BCV" : KDE.SetBandwidthEstimator(SE_BANDWIDTH_ESTIMATOR.BCV)
                                Case "BCV2" : KDE.SetBandwidthEstimator(SE_BANDWIDTH_ESTIMATOR.BCV2)
                                Case "SCV" : KDE.SetBandwidthEstimator(SE_BANDWIDTH_ESTIMATOR.SCV)
                                Case "CVH" : KDE.SetBandwidthEstimator(SE_BANDWIDTH_ESTIMATOR.CVH)
                                Case Else
                                    MsgLog.AddMessage("Bandwidth estimator not recognized: " & Arguments(i) & ". Options: PLUGIN, LSCV, BCV, BCV2, SCV, CVH, or c(variance x, variance y, covariance).", SEMessageType.mtError)
                                    G_ERROR = True
                            End Select
                        End If
                    Case "kernel"
                        Select Case Arguments(i).ToUpper
                            Case "GAUSSIAN" : KDE.SetKernelType(SE_KERNEL_TYPE.GAUSSIAN)
                            Case "QUARTIC" : KDE.SetKernelType(SE_KERNEL_TYPE.QUARTIC)
                            Case "UNIFORM" : KDE.SetKernelType(SE_KERNEL_TYPE.UNIFORM)
                            Case Else
                                MsgLog.AddMessage("Kernel type is not recognized.", SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case "weightfield"
                        sWeights = Arguments(i)
                    Case "scalingfactor"
                        KDE.SetMultiplier(CDbl(Arguments(i)))
                    Case "normalize"
                        KDE.Normalize = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "edgeinflation"
                        KDE.EdgeInflationDistance = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dCellsize <= 0 Then
                MsgLog.AddMessage("The cell size has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bBandwidth Then
                MsgLog.AddMessage("The bandwidth has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            KDE.SetInput(FCI, sWeights)
            KDE.SetCellSize(dCellsize)
            KDE.SetOutput(sOut)
            If Not G_ERROR Then KDE.Calculate()

            For i = 0 To KDE.MsgLog.MessageCount - 1
                MsgLog.AddMessage(KDE.MsgLog.MessageText(i), KDE.MsgLog.MessageType(i))
                If KDE.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Kernel density raster written.", SEMessageType.mtMessage)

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
    ''' Writes the "raster" cell value under each point of "in" into "field" (one field per band,
    ''' named field plus B and the band number, when there are several). "update" TRUE writes into
    ''' an existing field.
    ''' </summary>
    Private Sub Cmd_isectpntrst()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim RR As RTRasterReader = Nothing
        Dim IPR As RTISectPntRaster = New RTISectPntRaster
        Dim sField As String = ""
        Dim bUpdate As Boolean = False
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
                    Case "raster"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        sField = Arguments(i)
                    Case "update"
                        bUpdate = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            IPR.SetInputRaster(RR)
            N = IPR.Calculate(FCI, sField, bUpdate)

            For i = 0 To IPR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(IPR.MsgLog.MessageText(i), IPR.MsgLog.MessageType(i))
                If IPR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " point values written.", SEMessageType.mtMessage)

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
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Writes statistics of the "raster" cells each line of "in" crosses to fields of the line:
    ''' the length-weighted mean (LWM), MIN, MAX and the first and last cell values (BEG, END); with
    ''' "thematic" TRUE the length in each cell value (V plus the value), as a share of the line's
    ''' length with "proportion" TRUE. "prefix" starts every field name.
    ''' </summary>
    Private Sub Cmd_isectlinerst()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim RR As RTRasterReader = Nothing
        Dim ILR As RTIsectLineRaster = New RTIsectLineRaster
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "raster"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "prefix"
                        ILR.SetPrefix(Arguments(i))
                    Case "thematic"
                        ILR.Thematic = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "proportion"
                        ILR.Proportion = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ILR.SetInput(RR)
            ILR.LineFeatureClassInterface = FCI
            N = ILR.Calculate()

            For i = 0 To ILR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ILR.MsgLog.MessageText(i), ILR.MsgLog.MessageType(i))
                If ILR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features processed.", SEMessageType.mtMessage)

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
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Writes statistics of the "raster" cells whose centres lie in each polygon of "in" to fields
    ''' of the polygon: MN, MIN, MAX, STD, CNT, SUM, MED, QLOW, QUPP, or only the "metrics" named
    ''' (one name or c(...)); "quantiles" FALSE leaves out the median and quantiles. With "thematic"
    ''' TRUE it writes the cell count of each value (V plus the value, a share with "proportion"
    ''' TRUE) and VSUM. "partial" TRUE takes polygons only partly over the raster; "membership"
    ''' names point data to receive the centres of the cells counted (TMREFOID: the polygon's OID).
    ''' "prefix" (up to 6 characters for shapefiles) starts every field name.
    ''' </summary>
    Private Sub Cmd_isectpolyrst()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCITM As UTFeatureClassInterface = Nothing
        Dim RR As RTRasterReader = Nothing
        Dim IPR As RTIsectPolyRaster = New RTIsectPolyRaster
        Dim sPrefix As String = ""
        Dim N As Integer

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
                    Case "raster"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "prefix"
                        sPrefix = Arguments(i)
                    Case "thematic"
                        IPR.Thematic = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "proportion"
                        IPR.Proportion = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "metrics"
                        If Arguments(i).StartsWith("c(") Then
                            IPR.SetMetricsToCalculate = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        Else
                            IPR.SetMetricToCalculate = Arguments(i)
                        End If
                    Case "quantiles"
                        IPR.CalculateMedianAndQuantiles = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "partial"
                        IPR.AllowPartialOverlap = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "membership"
                        FCITM = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, False, False)
                        If FCITM Is Nothing OrElse FCITM.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            IPR.SetInput(RR)
            IPR.SetPrefix(sPrefix)
            IPR.FeatureClassInterface = FCI
            IPR.TestMembershipFeatureClassInterface = FCITM
            N = IPR.Calculate()

            For i = 0 To IPR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(IPR.MsgLog.MessageText(i), IPR.MsgLog.MessageType(i))
                If IPR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features processed.", SEMessageType.mtMessage)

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
            If FCITM IsNot Nothing Then FCITM.ReleaseCOMObjects()
            FCITM = Nothing
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Clips the "in" raster by each polygon of "clip": one raster per polygon in "outfolder",
    ''' named "prefix" followed by the polygon's "uidfield" value, in "format" IMG (default), TIFF
    ''' or GRID. Cells outside the polygon are NoData.
    ''' </summary>
    Private Sub Cmd_cliprasterbypolys()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim RR As RTRasterReader = Nothing
        Dim CR As RTClipRaster = New RTClipRaster
        Dim sUID As String = ""
        Dim sFolder As String = ""
        Dim sPrefix As String = ""
        Dim sFormat As String = "IMG"

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "clip"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "outfolder"
                        sFolder = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "prefix"
                        sPrefix = Arguments(i)
                    Case "format"
                        sFormat = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The clipping polygon source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sFolder = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            CR.SetInputRaster(RR)
            CR.ClipByPolygons(FCI, sUID, sFolder, sPrefix, sFormat)

            For i = 0 To CR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CR.MsgLog.MessageText(i), CR.MsgLog.MessageType(i))
                If CR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Raster clipped by each polygon.", SEMessageType.mtMessage)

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
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Imports an ASTER scene from two HDF files dumped as text, given as "in" = c(file1, file2)
    ''' (file1 holds bands 1, 2 and 3N, file2 bands 4 to 9), into the nine-band "out" raster, and
    ''' rectifies it into a second raster named after it with an "r".
    ''' </summary>
    Private Sub Cmd_importhdfaster()
        Dim i As Integer
        Dim HDF As RTImportHDFAster = New RTImportHDFAster
        Dim sIn1 As String = "", sIn2 As String = ""
        Dim sOut As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("Two input files are required: c(file with bands 1 to 3N, file with bands 4 to 9).", SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            sIn1 = UICommandUtilities.CheckFullPath(MsgLog, ParameterArray(0), True)
                            sIn2 = UICommandUtilities.CheckFullPath(MsgLog, ParameterArray(1), True)
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn1 = "" Or sIn2 = "" Then
                MsgLog.AddMessage("The input files have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            HDF.SetInput(sIn1, sIn2)
            HDF.SetOutput(sOut)
            HDF.Import()

            ' The importer reports a missing file only in its log.
            For i = 0 To HDF.MsgLog.MessageCount - 1
                MsgLog.AddMessage(HDF.MsgLog.MessageText(i), HDF.MsgLog.MessageType(i))
                If HDF.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("ASTER scene imported.", SEMessageType.mtMessage)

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
    ''' Plots through R the values of every band of the "in" raster along one "row" or "column"
    ''' (counted from 1) and, with "out", saves them as the R object rasterprofile (x, y, one column
    ''' per band; -9999 for NoData) to that file.
    ''' </summary>
    Private Sub Cmd_rasterprofile()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim RP As RTProfile = New RTProfile
        Dim sOut As String = ""
        Dim bLine As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "row"
                        RP.Row = CInt(Arguments(i))
                        bLine = True
                    Case "column"
                        RP.Column = CInt(Arguments(i))
                        bLine = True
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bLine Then
                MsgLog.AddMessage("A row or a column must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            RP.SetInput(RR)
            RP.SetOutput(sOut)
            RP.Calculate()

            For i = 0 To RP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RP.MsgLog.MessageText(i), RP.MsgLog.MessageType(i))
                If RP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Simulates events that start at random cells ("erate" per time step, placed with the
    ''' "susceptibility" raster's probability times "susceptibilityconstant") and spread to
    ''' neighbouring cells with the "spread" raster's probability times "spreadconstant"; "binary"
    ''' TRUE takes the spread raster as yes/no and spreads with the constant alone. Events last
    ''' "eventduration" steps, each run "duration" steps, "iterations" runs. Writes to "outfolder"
    ''' rasters of the cell states (1 never active, 2 active, 3 expired) every "writefrequency"
    ''' steps and at the end, named "prefix" i(run)t(step), and summary tables.
    ''' </summary>
    Private Sub Cmd_simulationgridspread()
        Dim i As Integer
        Dim RRSpread As RTRasterReader = Nothing
        Dim RRSusc As RTRasterReader = Nothing
        Dim Tool As BTProgressMonitor
        Dim sFolder As String = "", sPrefix As String = ""
        Dim iIters As Integer = 1, iDuration As Integer, iEventDuration As Integer, iFreq As Integer
        Dim dERate As Double, dSpread As Double = 1, dSusc As Double = 1
        Dim bForce As Boolean = False, bBinary As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "spread", "susceptibility"
                        Dim RR As RTRasterReader = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        If Parameters(i) = "spread" Then RRSpread = RR Else RRSusc = RR
                    Case "iterations"
                        iIters = CInt(Arguments(i))
                    Case "duration"
                        iDuration = CInt(Arguments(i))
                    Case "eventduration"
                        iEventDuration = CInt(Arguments(i))
                    Case "erate"
                        dERate = CDbl(Arguments(i))
                    Case "spreadconstant"
                        dSpread = CDbl(Arguments(i))
                    Case "susceptibilityconstant"
                        dSusc = CDbl(Arguments(i))
                    Case "force"
                        bForce = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "binary"
                        bBinary = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "writefrequency"
                        iFreq = CInt(Arguments(i))
                    Case "outfolder"
                        sFolder = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "prefix"
                        sPrefix = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RRSpread Is Nothing Then
                MsgLog.AddMessage("The spread probability raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RRSusc Is Nothing Then
                MsgLog.AddMessage("The susceptibility raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iDuration <= 0 Then
                MsgLog.AddMessage("The simulation duration has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dERate <= 0 Then
                MsgLog.AddMessage("The event rate has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sFolder = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If bBinary Then
                Dim GS As RTCellularAutomataGridSpreadBinary = New RTCellularAutomataGridSpreadBinary
                GS.InputSpreadProbabilityRasterReader = RRSpread
                GS.InputSusceptibilityRasterReader = RRSusc
                GS.Iterations = iIters
                GS.SimulationDurationTimeSteps = iDuration
                GS.EventDurationTimeSteps = iEventDuration
                GS.EventRate = dERate
                GS.SpreadConstant = dSpread
                GS.SusceptibilityConstant = dSusc
                GS.ForceEventAtStart = bForce
                GS.RasterWritingFrequency = iFreq
                GS.OutputFolder = sFolder
                GS.OutputPrefix = sPrefix
                GS.Calculate()
                Tool = GS
            Else
                Dim GS As RTCellularAutomataGridSpread = New RTCellularAutomataGridSpread
                GS.InputSpreadProbabilityRasterReader = RRSpread
                GS.InputSusceptibilityRasterReader = RRSusc
                GS.Iterations = iIters
                GS.SimulationDurationTimeSteps = iDuration
                GS.EventDurationTimeSteps = iEventDuration
                GS.EventRate = dERate
                GS.SpreadConstant = dSpread
                GS.SusceptibilityConstant = dSusc
                GS.ForceEventAtStart = bForce
                GS.RasterWritingFrequency = iFreq
                GS.OutputFolder = sFolder
                GS.OutputPrefix = sPrefix
                GS.Calculate()
                Tool = GS
            End If

            For i = 0 To Tool.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Tool.MsgLog.MessageText(i), Tool.MsgLog.MessageType(i))
                If Tool.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Simulation complete.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RRSpread IsNot Nothing Then RRSpread.ReleaseCOMObjects()
            If RRSusc IsNot Nothing Then RRSusc.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the contour lines of the "in" raster at every multiple of "interval" above "base"
    ''' (default 0) within its values to the "out" polyline data, each with its level in CONTOUR.
    ''' </summary>
    Private Sub Cmd_contour()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim sOut As String = ""
        Dim dInterval As Double, dBase As Double
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "interval"
                        dInterval = CDbl(Arguments(i))
                    Case "base"
                        dBase = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dInterval <= 0 Then
                MsgLog.AddMessage("The contour interval has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            ' The levels run over the range of the raster's values.
            Dim dRow() As Double = Nothing, bND() As Boolean = Nothing
            Dim dMin As Double = Double.MaxValue, dMax As Double = Double.MinValue
            For r As Integer = 0 To RR.Rows - 1
                RR.ReadOneRow(dRow, bND, r)
                For c As Integer = 0 To RR.Columns - 1
                    If Not bND(c) Then
                        dMin = System.Math.Min(dMin, dRow(c))
                        dMax = System.Math.Max(dMax, dRow(c))
                    End If
                Next
            Next
            Dim Levels As New List(Of Double)
            For k As Long = CLng(System.Math.Ceiling((dMin - dBase) / dInterval)) To CLng(System.Math.Floor((dMax - dBase) / dInterval))
                Levels.Add(dBase + k * dInterval)
            Next

            N = UICommandUtilities.WriteContourLines(RR, FCIOut, Levels.ToArray, Levels.ToArray, "CONTOUR")
            If Not G_ERROR Then MsgLog.AddMessage(N & " contour lines written at " & Levels.Count & " levels.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the isopleths of the density raster "in" to the "out" polyline data: for each of
    ''' "quantiles" (proportions, 0 to 1) the contour at the highest density whose cells at or
    ''' above it hold at least that proportion of the raster's total, with the proportion in
    ''' ISOPLETH.
    ''' </summary>
    Private Sub Cmd_isopleth()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim sOut As String = ""
        Dim dQ() As Double = Nothing
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster could not be opened.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "quantiles"
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        Else
                            ParameterArray = New String() {Arguments(i)}
                        End If
                        If Not G_ERROR Then dQ = Array.ConvertAll(ParameterArray, Function(s As String) CDbl(s))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dQ Is Nothing OrElse dQ.Any(Function(q) q <= 0 Or q > 1) Then
                MsgLog.AddMessage("The isopleth quantiles must be given as proportions greater than 0 and at most 1.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            ' The cell values from the highest down: each level is the value at which their running
            ' total first reaches the proportion of the whole.
            Dim dRow() As Double = Nothing, bND() As Boolean = Nothing
            Dim Values As New List(Of Double)
            For r As Integer = 0 To RR.Rows - 1
                RR.ReadOneRow(dRow, bND, r)
                For c As Integer = 0 To RR.Columns - 1
                    If Not bND(c) Then Values.Add(dRow(c))
                Next
            Next
            Values.Sort()
            Values.Reverse()
            Dim dTotal As Double = Values.Sum()
            Dim Levels(dQ.GetUpperBound(0)) As Double
            For i = 0 To dQ.GetUpperBound(0)
                Dim dSum As Double = 0
                For Each v As Double In Values
                    dSum += v
                    Levels(i) = v
                    If dSum >= dQ(i) * dTotal Then Exit For
                Next
            Next

            N = UICommandUtilities.WriteContourLines(RR, FCIOut, Levels, dQ, "ISOPLETH")
            If Not G_ERROR Then MsgLog.AddMessage(N & " isopleth lines written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

#End Region

End Class
End Namespace
