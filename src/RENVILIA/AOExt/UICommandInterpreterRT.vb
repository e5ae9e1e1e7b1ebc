Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Rasters"

    ''' <summary>
    ''' Imports the "in" ASCII grid file (a header of ncols, nrows, xllcorner or xllcenter,
    ''' yllcorner or yllcenter, cellsize and an optional NODATA_value line, then one line per row)
    ''' into the new raster "out", with the spatial reference of the "prj" file; "pixeltype" is
    ''' DOUBLE (the default), LONG, SHORT, FLOAT or CHAR, "delimiter" the character between the
    ''' values (a space by default).
    ''' </summary>
    Private Sub Cmd_importasciigrid()
        Dim i As Integer
        Dim AG As RTImportAsciiGrid = New RTImportAsciiGrid
        Dim sIn As String = "", sOut As String = "", sPrj As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        sIn = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "prj"
                        sPrj = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "pixeltype"
                        Select Case Arguments(i).ToUpper
                            Case "DOUBLE", "LONG", "SHORT", "FLOAT", "CHAR"
                                AG.OutptRasterDataType = Arguments(i)
                            Case Else
                                MsgLog.AddMessage("Pixel type format not recognized: " & Arguments(i) & " (DOUBLE, LONG, SHORT, FLOAT or CHAR).", SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case "delimiter"
                        AG.SetDelimitingCharacter = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sIn = "" Then
                MsgLog.AddMessage("The input ASCII grid file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sPrj = "" Then
                MsgLog.AddMessage("The projection file (prj) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            AG.InputRasterPath = sIn
            AG.OutputRasterPath = sOut
            AG.InputProjection = sPrj
            AG.Import()

            For i = 0 To AG.MsgLog.MessageCount - 1
                MsgLog.AddMessage(AG.MsgLog.MessageText(i), AG.MsgLog.MessageType(i))
                If AG.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("ASCII grid imported to " & sOut, SEMessageType.mtMessage)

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
    ''' Writes one band ("band", 0 for the first, the default) of the "in" raster to the ASCII grid
    ''' file "out"; NoData cells are written as "nodata" (the raster's NoData value by default).
    ''' </summary>
    Private Sub Cmd_exportasciigrid()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim EA As RTExportAsciiGrid = New RTExportAsciiGrid
        Dim sOut As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "band"
                        EA.InputBandIndexToWrite = CInt(Arguments(i))
                    Case "nodata"
                        EA.NoDataValue = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            EA.InputRaster = RR
            EA.OutputFile = sOut
            EA.Export()

            For i = 0 To EA.MsgLog.MessageCount - 1
                MsgLog.AddMessage(EA.MsgLog.MessageText(i), EA.MsgLog.MessageType(i))
                If EA.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("ASCII grid written to " & sOut, SEMessageType.mtMessage)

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
    ''' Clips the "in" raster into the new raster "out": to the polygons of the "clip" feature data
    ''' source (to their extent with "toextent" TRUE, or when they are not polygons), or to an
    ''' "extent" given as c(xmin, xmax, ymin, ymax).
    ''' </summary>
    Private Sub Cmd_clipraster()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim CR As RTClipRaster = New RTClipRaster
        Dim pEnv As IEnvelope = Nothing
        Dim sOut As String = ""
        Dim bToExtent As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "clip"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "extent"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 3 Then
                            MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False Then
                            pEnv = New Envelope
                            pEnv.PutCoords(CDbl(ParameterArray(0)), CDbl(ParameterArray(2)), CDbl(ParameterArray(1)), CDbl(ParameterArray(3)))
                        End If
                    Case "toextent"
                        bToExtent = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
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
            If FCI Is Nothing And pEnv Is Nothing Then
                MsgLog.AddMessage("Neither the clip feature data source nor the extent has been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            CR.SetInputRaster(RR)
            CR.SetOutputRaster(sOut)
            If FCI IsNot Nothing Then
                CR.ClipToFCI(FCI, bToExtent)
            Else
                CR.ClipToEnvelope(pEnv)
            End If

            For i = 0 To CR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CR.MsgLog.MessageText(i), CR.MsgLog.MessageType(i))
                If CR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Raster clipped to " & sOut, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
        End Try
    End Sub

    ''' <summary>
    ''' Reclassifies the "in" raster into the new raster "out" by the recode "file": one line per
    ''' range, "from to new" (spaces, commas, tabs or semicolons between), the ends included and the
    ''' first matching line winning; a new value NODATA, and every value no range covers, gives
    ''' NoData. "real" TRUE writes real-number cells (double in an .img, else float).
    ''' </summary>
    Private Sub Cmd_reclassify()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim RC As RTReclassify = New RTReclassify
        Dim sOut As String = "", sFile As String = ""
        Dim bReal As Boolean = False
        Dim lFrom As New List(Of Double), lTo As New List(Of Double), lNew As New List(Of Double)

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "file"
                        sFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "real"
                        bReal = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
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
            If sFile = "" OrElse Not File.Exists(sFile) Then
                MsgLog.AddMessage("The recode file has not been specified or does not exist.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            For Each sLine As String In File.ReadAllLines(sFile)
                Dim d() As String = sLine.Split(New Char() {" "c, ","c, ControlChars.Tab, ";"c}, StringSplitOptions.RemoveEmptyEntries)
                If d.Length = 0 Then Continue For
                If d.Length <> 3 OrElse Not IsNumeric(d(0)) OrElse Not IsNumeric(d(1)) OrElse Not (IsNumeric(d(2)) OrElse d(2).ToUpper = "NODATA") Then
                    MsgLog.AddMessage("This line of the recode file does not hold three values (from, to, new value): " & sLine, SEMessageType.mtError)
                    G_ERROR = True
                    Exit Sub
                End If
                lFrom.Add(CDbl(d(0)))
                lTo.Add(CDbl(d(1)))
                ' The tool takes Double.MinValue as a new value of NoData.
                lNew.Add(If(IsNumeric(d(2)), CDbl(d(2)), Double.MinValue))
            Next
            If lFrom.Count = 0 Then
                MsgLog.AddMessage("The recode file holds no recode values.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            RC.SetInput(RR, 0)
            RC.SetRecodeValues(lFrom.ToArray(), lTo.ToArray(), lNew.ToArray())
            RC.SetOutput(sOut, bReal)
            RC.Calculate()

            For i = 0 To RC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RC.MsgLog.MessageText(i), RC.MsgLog.MessageType(i))
                If RC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Raster reclassified to " & sOut & " (" & lFrom.Count & " ranges).", SEMessageType.mtMessage)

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
    ''' Writes a copy of the "in" raster to the new raster "out" with its origin moved by "x" and
    ''' "y" (map units); the cells stay as they are.
    ''' </summary>
    Private Sub Cmd_rastershift()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim RS As RTShift = New RTShift
        Dim sOut As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "x"
                        RS.ShiftXDistance = CDbl(Arguments(i))
                    Case "y"
                        RS.ShiftYDistance = CDbl(Arguments(i))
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

            RS.SetInput(RR)
            RS.SetOutput(sOut)
            RS.Calculate()

            For i = 0 To RS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RS.MsgLog.MessageText(i), RS.MsgLog.MessageType(i))
                If RS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Shifted raster written to " & sOut, SEMessageType.mtMessage)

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
    ''' Writes the new raster "out" of the escape counts (10 times the steps until |z|^2 reaches 4,
    ''' 810 where it does not within 80) of the Julia set of z -> z^2 + c, with
    ''' "constant" c as c(real part, imaginary part) (default c(-0.7, -0.4)), over "extent"
    ''' c(xmin, xmax, ymin, ymax) (limits inside -2 to 2; default the whole square) at "cellsize"
    ''' (default 0.0025).
    ''' </summary>
    Private Sub Cmd_juliaset()
        Dim i As Integer
        Dim JS As RTFractalJuliaSet = New RTFractalJuliaSet
        Dim sOut As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "extent", "constant"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> If(Parameters(i) = "extent", 3, 1) Then
                            MsgLog.AddMessage("The " & Parameters(i) & " must be given as c(...) with " & If(Parameters(i) = "extent", "four values: minimum x, maximum x, minimum y, maximum y", "two values: the real and the imaginary part"), SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False And Parameters(i) = "extent" Then
                            JS.SetLimits(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)), CDbl(ParameterArray(3)))
                        ElseIf G_ERROR = False Then
                            JS.SetParameters(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                        End If
                    Case "cellsize"
                        JS.CellSize = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            JS.SetOutput(sOut)
            JS.Calculate()

            For i = 0 To JS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(JS.MsgLog.MessageText(i), JS.MsgLog.MessageType(i))
                If JS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Julia set written to " & sOut, SEMessageType.mtMessage)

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
    ''' Reprojects the "in" raster into the coordinate system of the "prj" file and writes it to
    ''' the new raster "out".
    ''' </summary>
    Private Sub Cmd_reprojectraster()
        Dim i As Integer
        Dim RR As RTRasterReader = Nothing
        Dim RP As RTReprojectRaster = New RTReprojectRaster
        Dim sOut As String = "", sPrj As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "prj"
                        sPrj = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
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
            If sPrj = "" OrElse Not File.Exists(sPrj) Then
                MsgLog.AddMessage("The projection file (prj) has not been specified or does not exist.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            RP.InputRaster = RR
            RP.OutputRasterPath = sOut
            RP.OutputProjection = sPrj
            RP.Calculate()

            For i = 0 To RP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RP.MsgLog.MessageText(i), RP.MsgLog.MessageType(i))
                If RP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Reprojected raster written to " & sOut, SEMessageType.mtMessage)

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
    ''' Burns the polygons of "in" into the new raster "out" of "cellsize" over their extent: each
    ''' cell whose centre lies in a polygon takes the polygon's "field" value (text values become
    ''' codes 1, 2, ... listed in the raster's attribute table); the other cells are NoData.
    ''' </summary>
    Private Sub Cmd_convertpolygonstoraster()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim CP As RTConvertPolygonRaster = New RTConvertPolygonRaster
        Dim sOut As String = "", sField As String = ""
        Dim dCellSize As Double = 0

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified polygon data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "field"
                        sField = Arguments(i)
                    Case "cellsize"
                        dCellSize = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input polygon data source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dCellSize <= 0 Then
                MsgLog.AddMessage("The cell size has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            CP.InputFeatureClassInterface = FCI
            CP.OutputRaster(sOut)
            CP.OutputRasterCellSize(dCellSize)
            CP.Calculate(sField)

            For i = 0 To CP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CP.MsgLog.MessageText(i), CP.MsgLog.MessageType(i))
                If CP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Polygons converted to " & sOut, SEMessageType.mtMessage)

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
    ''' Burns the polygons of "in" into the existing "raster" (in the output folder): each cell
    ''' whose centre lies in a polygon is combined with the polygon's "field" value (1 without a
    ''' field) by "operation": OVERWRITE (the default), ADD, SUBTRACT, MULTIPLY or DIVIDE; a NoData
    ''' cell takes the value itself.
    ''' </summary>
    Private Sub Cmd_rastermergepolygons()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim RW As RTRasterWriter = Nothing
        Dim CP As RTConvertPolygonRaster = New RTConvertPolygonRaster
        Dim sRaster As String = "", sField As String = "", sOperation As String = "OVERWRITE"

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified polygon data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "raster"
                        sRaster = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "field"
                        sField = Arguments(i)
                    Case "operation"
                        sOperation = Arguments(i).ToUpper
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input polygon data source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sRaster = "" Then
                MsgLog.AddMessage("The raster to update has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            Select Case sOperation
                Case "OVERWRITE" : CP.SetOperationOverwrite = True
                Case "ADD" : CP.SetOperationAdd = True
                Case "SUBTRACT" : CP.SetOperationSubtract = True
                Case "MULTIPLY" : CP.SetOperationMultiply = True
                Case "DIVIDE" : CP.SetOperationDivide = True
                Case Else
                    MsgLog.AddMessage("The operation is not recognised: " & sOperation & " (OVERWRITE, ADD, SUBTRACT, MULTIPLY or DIVIDE).", SEMessageType.mtError)
                    G_ERROR = True
            End Select
            If G_ERROR = True Then Exit Sub

            RW = New RTRasterWriter(MsgLog)
            If RW.OpenExistingRasterDataset(sRaster) = False Then
                G_ERROR = True
                Exit Sub
            End If
            CP.InputFeatureClassInterface = FCI
            CP.RasterToUpdate = RW
            CP.Calculate(sField)

            For i = 0 To CP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CP.MsgLog.MessageText(i), CP.MsgLog.MessageType(i))
                If CP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Polygons merged into " & sRaster, SEMessageType.mtMessage)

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
    ''' Combines the integer rasters "in" and "in2" into the new raster "out": each cell holds a
    ''' code for its pair of classes, which the raster's attribute table lists as RASTER1 and
    ''' RASTER2. The output covers the overlap of the two (or "extent", as c(xmin, xmax, ymin,
    ''' ymax)) at the finer of their cell sizes (or "cellsize").
    ''' </summary>
    Private Sub Cmd_rastercombinethematic()
        Dim i As Integer
        Dim RR1 As RTRasterReader = Nothing, RR2 As RTRasterReader = Nothing
        Dim CT As RTCombineThematic = New RTCombineThematic
        Dim sOut As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in", "in2"
                        Dim RR As RTRasterReader = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RR Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        If Parameters(i) = "in" Then RR1 = RR Else RR2 = RR
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "cellsize"
                        CT.OutputCellsize = CDbl(Arguments(i))
                    Case "extent"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 3 Then
                            MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False Then
                            CT.SetExtent(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)), CDbl(ParameterArray(3)))
                        End If
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If RR1 Is Nothing Or RR2 Is Nothing Then
                MsgLog.AddMessage("Both input rasters (in, in2) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            CT.RasterReader1 = RR1
            CT.RasterReader2 = RR2
            CT.OutputRaster = sOut
            CT.Calculate()

            For i = 0 To CT.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CT.MsgLog.MessageText(i), CT.MsgLog.MessageType(i))
                If CT.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Combined raster written to " & sOut, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If RR1 IsNot Nothing Then RR1.ReleaseCOMObjects()
            If RR2 IsNot Nothing Then RR2.ReleaseCOMObjects()
        End Try
    End Sub

#End Region

End Class
End Namespace
