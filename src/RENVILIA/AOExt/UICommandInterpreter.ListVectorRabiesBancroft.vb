' Five command handlers in this part of the interpreter read their options from the shared
' Parameters and Arguments arrays, which are paired by index, so Arguments(i) is the value for the
' key Parameters(i). Each handler logs a warning for an unknown key and keeps going, and it sets
' G_ERROR when a required value is bad. It then does its work only while G_ERROR is still False,
' so an error raised earlier in the same run also stops it. The handlers list vector datasets into
' Vars, run two epidemic simulators, sum raster areas into a CSV file, and write buffered random
' sample points to a feature class. Results and progress are reported through MsgLog.
Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter
#Region " Class member variables "
    'The basic RENVILIA message log
    'The internal variables storage
#End Region

#Region " Tool methods "
    ''' <summary>
    ''' Lists the vector datasets in a folder and stores them in Vars as an R-style c("...", "...")
    ''' string, which later commands can read by variable name. The type option sets which geometry
    ''' is listed, and the default is any vector type.
    ''' </summary>
    Private Sub Cmd_listvector()
        Dim bSubFolders As Boolean = False
        Dim sInputFolder As String = ""
        Dim sMatch As String = ""
        Dim sDatasetType As String = "ALL"
        ' Starts as UNDEFINED and is replaced by the type chosen from sDatasetType after the
        ' options are read.
        Dim iType As Initialization.SE_LAYER_TYPE = SE_LAYER_TYPE.UNDEFINED
        Dim sDatasetListVar, sDatasetNamesVar As String
        ' Default target variable; the "variable" option overrides it. The names variable is only
        ' written when "namevariable" gives it a non-empty name.
        sDatasetListVar = "vectorlist"
        sDatasetNamesVar = ""
        Dim bPrint As Boolean = True
        Dim i As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        ' CheckFullPath is given MsgLog, so it can report path problems itself
                        ' before the folder is used.
                        sInputFolder = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)

                    Case "match"
                        sMatch = Arguments(i)

                    Case "type"
                        ' The type is upper-cased, so the match below ignores case; for example
                        ' "Poly" becomes "POLY" and selects polygons.
                        sDatasetType = Arguments(i).ToUpper()

                    Case "subfolders", "subdirectories", "subfolder", "subdirectory"
                        ' Any value that starts with T or t counts as true, such as "true", "T" or
                        ' "tee"; every other value, including an empty one, counts as false.
                        If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                            bSubFolders = True
                        Else
                            bSubFolders = False
                        End If

                    Case "print"
                        If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                            bPrint = True
                        Else
                            bPrint = False
                        End If

                    Case "variable"
                        sDatasetListVar = Arguments(i)

                    Case "namevariable"
                        sDatasetNamesVar = Arguments(i)

                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            'Verify parameters
            If sInputFolder = "" Then
                MsgLog.AddMessage("The input folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' An empty type string also means any vector type, alongside ALL and ANY, so a blank
            ' "type=" does not cause an error.
            Select Case sDatasetType
                Case "ALL", "ANY", ""
                    iType = SE_LAYER_TYPE.VECTOR_ANY
                Case "POLYGON", "POLY", "POLYGONS", "POLYS"
                    iType = SE_LAYER_TYPE.VECTOR_POLYGON
                Case "POLYLINE", "LINE", "POLYLINES", "LINES"
                    iType = SE_LAYER_TYPE.VECTOR_LINE
                Case "POINT", "POINTS"
                    iType = SE_LAYER_TYPE.VECTOR_POINT
                Case Else
                    MsgLog.AddMessage("The dataset type was not recognized (choose from: ANY, POINT, POLYLINE, POLYGON)", SEMessageType.mtError)
                    G_ERROR = True
            End Select

            ' Listing is skipped when the folder is missing or the type is unknown; both checks
            ' run first, so both messages can be logged together.
            If Not G_ERROR Then
                Dim vFiles() As String
                Dim sOutputList As String = ""
                Dim sOutputString As String = ""
                Dim sName As String

                'Run
                Dim tProcessTimer As New UIProcessTimer(True)

                ' The wait cursor is put back to the default in Finally, so it is restored even
                ' when the listing throws.
                System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
                ' vFiles is Nothing when the utility finds nothing, and that case goes to the
                ' warning branch below.
                vFiles = Utilities.ListVectorDatasets(sInputFolder, sMatch, iType, bSubFolders)

                If Not vFiles Is Nothing Then
                    sOutputString = "c("
                    For i = 0 To vFiles.GetUpperBound(0)
                        ' sOutputList joins the paths with HTML line breaks for the message log,
                        ' while sOutputString builds the quoted, comma-separated vector for Vars.
                        sOutputList = sOutputList & vFiles(i) & "<br>"
                        sOutputString = sOutputString & Chr(34) & vFiles(i) & Chr(34) & ", "
                    Next i
                    ' Cuts off the trailing ", " left by the loop before the vector is closed; for
                    ' C:\d\a.shp and C:\d\b.shp the result is c("C:\d\a.shp", "C:\d\b.shp").
                    sOutputString = sOutputString.Substring(0, sOutputString.Length - 2) & ")"
                    Vars.Add(sDatasetListVar, sOutputString)
                    If sDatasetNamesVar <> "" Then
                        sName = ""
                        sOutputString = "c("
                        For i = 0 To vFiles.GetUpperBound(0)
                            ' Keeps only the text after the last backslash, then drops everything
                            ' from the last dot onward; so C:\d\roads.v1.shp becomes roads.v1.
                            sName = vFiles(i).Substring(vFiles(i).LastIndexOf("\") + 1)
                            ' The dot test uses > 0, not >= 0, so a name such as .hidden that
                            ' starts with a dot keeps its whole text.
                            If sName.IndexOf(".") > 0 Then
                                sName = sName.Substring(0, sName.LastIndexOf("."))
                            End If
                            sOutputString = sOutputString & Chr(34) & sName & Chr(34) & ", "
                        Next i
                        sOutputString = sOutputString.Substring(0, sOutputString.Length - 2) & ")"
                        Vars.Add(sDatasetNamesVar, sOutputString)
                    End If
                    If bPrint Then
                        MsgLog.AddMessage(sOutputList, SEMessageType.mtPlainText)
                    End If
                    ' The count is the upper bound plus one, since the array is zero-based.
                    MsgLog.AddMessage((vFiles.GetUpperBound(0) + 1) & " datasets found", SEMessageType.mtInformation)
                Else
                    MsgLog.AddMessage("No raster datasets located", SEMessageType.mtWarning)
                End If
                ' The timer was started when it was created before the listing, so the message
                ' covers the dataset search and the string building.
                If G_TIMER_ON Then
                    MsgLog.AddMessage(tProcessTimer.GetHTMLMessage(), SEMessageType.mtPlainText)
                End If

            End If

        Catch ex As Exception
            ' G_ERROR is set before the debug check, so later commands in the run are blocked
            ' whether the exception is shown or rethrown.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Parses the rabies simulation settings and passes them to EpiStochSimRabies1, then runs its
    ''' parameter-space sampling. The simulator's own log messages are copied into MsgLog
    ''' afterwards.
    ''' </summary>
    Private Sub Cmd_SimRabies1()
        'Run the Rabies transmission simulator (sampling parameter space)
        Dim i As Integer
        Dim bDebug As Boolean = False
        Dim dHostDuration As Double
        ' Defaults of 10 runs and 10 divisions apply when "iters" or "divisions" is not given;
        ' settings without a default start at zero.
        Dim iSimulations As Integer = 10
        Dim iDivisions As Integer = 10
        Dim iSummaryInterval As Integer
        Dim sInputFile, sOccFile As String
        sInputFile = ""
        sOccFile = ""
        Dim dKMin, dKMax, dRBase, dRBite, dREI, dRDD, dRTC1Min, dRTC1Max As Double
        Dim sOutputFolder As String = ""
        Dim sOutputPrefix As String = ""
        Dim dTCProp As Double = 0.7
        Dim dTCTime As Double
        Dim tRabies1 As GardaTia.RENVILIA.Epi.EpiStochSimRabies1
        Dim tStartTime As Date

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "infile"
                    'Input migration network binary file
                    sInputFile = Arguments(i)
                Case "occfile"
                    'Input cell occupancy file
                    sOccFile = Arguments(i)
                Case "iters"
                    'Number of simulation runs
                    iSimulations = Arguments(i)
                Case "dur"
                    'Active infection phase duration
                    dHostDuration = Arguments(i)
                Case "rdd"
                    'Disease induced death rate
                    dRDD = Arguments(i)
                Case "rd"
                    'Natural death rate
                    dRBase = Arguments(i)
                Case "rei"
                    'Exposed to infectious class shift rate
                    dREI = Arguments(i)
                Case "kmin"
                    'Minimum transmission constant
                    dKMin = Arguments(i)
                Case "kmax"
                    'Maximum transmission constant
                    dKMax = Arguments(i)
                Case "rtc1min"
                    'Minimum spread parameter RTC
                    dRTC1Min = Arguments(i)
                Case "rtc1max"
                    'Maximum spread parameter RTC
                    dRTC1Max = Arguments(i)
                Case "tcprop"
                    'Proportion of restraint zone for influence of the DSR on the transmission of disease
                    dTCProp = Arguments(i)
                Case "tctime"
                    'Temporal influence of the DSR on the transmission of disease
                    dTCTime = Arguments(i)
                Case "outfolder"
                    'Output folder
                    sOutputFolder = Arguments(i)
                Case "outprefix"
                    'Output file prefix
                    sOutputPrefix = Arguments(i)
                Case "divisions"
                    'Divisions
                    iDivisions = Arguments(i)
                Case "interval"
                    'Summary time interval
                    iSummaryInterval = Arguments(i)
                Case "debug"
                    If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                        bDebug = True
                    Else
                        bDebug = False
                    End If
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        'Run the simulations
        If Not G_ERROR Then
            ' Duration and run count go to the constructor, and every other setting is applied
            ' through setters before RunSamplingParameterSpace is called.
            tRabies1 = New GardaTia.RENVILIA.Epi.EpiStochSimRabies1(dHostDuration, iSimulations)
            tRabies1.DiseaseDeathRate = dRDD
            tRabies1.ExposedToInfectiousRate = dREI
            tRabies1.NaturalDeathRate = dRBase
            tRabies1.SetPopulationData(sInputFile, sOccFile)
            tRabies1.SetOutput(sOutputFolder, sOutputPrefix)
            tRabies1.SetDivisions(iDivisions)
            tRabies1.SetKRange(dKMin, dKMax)
            ' The minimum and maximum spread values are passed together with the proportion
            ' (default 0.7) and the time setting.
            tRabies1.SetTransmissionConstantsB(dRTC1Min, dRTC1Max, dTCProp, dTCTime)
            tRabies1.SummaryTimeIntervalDuration = iSummaryInterval
            tRabies1.WriteDebugFile = bDebug
            tStartTime = Now()
            tRabies1.RunSamplingParameterSpace()
            ' Copies each message text together with its original type, so errors and warnings
            ' from the simulator keep their severity in the main log.
            For i = 0 To tRabies1.MsgLog.MessageCount - 1
                MsgLog.AddMessage(tRabies1.MsgLog.MessageText(i), tRabies1.MsgLog.MessageType(i))
            Next
            tRabies1.Close()
            MsgLog.AddMessage("Simulations complete.", SEMessageType.mtMessage)
            ' DateDiff counts whole minutes, so the hours figure steps in sixtieths; a 90-minute
            ' run is reported as 1.5.
            MsgLog.AddMessage("Processing time (hours): " & (DateDiff(DateInterval.Minute, tStartTime, Now()) / 60), SEMessageType.mtMessage)
        End If

    End Sub

    ''' <summary>
    ''' Runs the simple SEIRV model from the starting counts of susceptible, exposed and infectious
    ''' hosts and three rates, then writes the results to the output file.
    ''' </summary>
    Private Sub Cmd_SimRabies2()
        Dim i As Integer
        ' The name iS is in brackets because Is is a Visual Basic keyword.
        Dim [iS], iE, iI As Integer
        Dim dRB, dRDD, dREI As Double
        Dim sOutputFile As String = ""
        ' Iterations default to 10; the counts and rates default to zero when they are not given.
        Dim iIters As Integer = 10
        Dim sirVModel As GardaTia.RENVILIA.Epi.EpiSimpleSEIRVModel

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "outfile"
                    sOutputFile = Arguments(i)
                Case "iters"
                    iIters = Arguments(i)
                Case "nS"
                    [iS] = Arguments(i)
                Case "nE"
                    iE = Arguments(i)
                Case "nI"
                    iI = Arguments(i)
                Case "rdd"
                    dRDD = Arguments(i)
                Case "rei"
                    dREI = Arguments(i)
                Case "rse"
                    dRB = Arguments(i)
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        'Run the simulations
        If Not G_ERROR Then
            sirVModel = New GardaTia.RENVILIA.Epi.EpiSimpleSEIRVModel([iS], iE, iI, 0, 0.0, 0.0, dRB, dREI, 0.0, dRDD, 0.0, iIters)
            sirVModel.SetOutputFile(sOutputFile)
            sirVModel.Calc()
            MsgLog.AddMessage("Simulations complete.", SEMessageType.mtMessage)
        End If
    End Sub

    ''' <summary>
    ''' For each .img raster in a folder, counts cells into three classes set by two thresholds.
    ''' Each count is converted to an area, and one CSV row is written per raster.
    ''' </summary>
    Private Sub Cmd_bancroft2()
        Dim sInputFolder As String = ""
        Dim sOutputFile As String = ""
        ' Holds the two class thresholds; both stay 0 unless "threshold" gives exactly two values.
        Dim dGammaThreshold(1) As Double
        Dim dGamma As Double
        Dim oFileStream As System.IO.FileStream
        Dim oPixelBlock As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3
        Dim i, j As Integer
        Dim iColumn As Integer
        Dim oReader As GardaTia.RENVILIA.AOAnalysis.RTRasterReader
        Dim iPointer As Integer
        Dim sFiles() As String
        Dim oPrintStream As System.IO.StreamWriter
        Dim sHighArea, sMedArea, sLowArea As Double

        For j = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(j)
                Case "in"
                    'Input folder
                    sInputFolder = Arguments(j)
                Case "out"
                    'output CSV file name
                    sOutputFile = Arguments(j)
                Case "gamma"
                    'gamma value
                    dGamma = Arguments(j)
                Case "threshold"
                    'threshold values
                    ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(j), True)
                    ' An upper bound of 1 means exactly two values were parsed; any other number
                    ' of values is ignored without a message.
                    If ParameterArray.GetUpperBound(0) = 1 Then
                        dGammaThreshold(0) = ParameterArray(0)
                        dGammaThreshold(1) = ParameterArray(1)
                    End If
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(j) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If Not G_ERROR Then
            ' GetFiles lists only the top level of the folder, not its subfolders.
            sFiles = System.IO.Directory.GetFiles(sInputFolder)
            ' FileMode.Create truncates an existing file of the same name, so each run writes a
            ' fresh CSV with its header.
            oFileStream = New System.IO.FileStream(sOutputFile, System.IO.FileMode.Create)
            oPrintStream = New System.IO.StreamWriter(oFileStream)
            oPrintStream.WriteLine("FILE,HIGH,MED,LOW")
            Try
                For j = 0 To sFiles.GetUpperBound(0)
                    ' The suffix test is case-sensitive and checks only "img", so a file named
                    ' x.IMG is skipped.
                    If sFiles(j).EndsWith("img") Then
                        sHighArea = 0.0
                        sMedArea = 0.0
                        sLowArea = 0.0
                        oReader = New GardaTia.RENVILIA.AOAnalysis.RTRasterReader()
                        oReader.OpenRasterDataset(sFiles(j))
                        ' The raster is read one window at a time; every cell of every window is
                        ' tested on band 0.
                        For iPointer = 0 To oReader.ReaderWindowCount - 1
                            oPixelBlock = oReader.GetReaderWindow(iPointer, False)
                            For i = 0 To oReader.ReaderWindowSizeRows - 1
                                For iColumn = 0 To oReader.ReaderWindowSizeColumns - 1
                                    ' Values above the second threshold are counted first, values
                                    ' at or below the first threshold next, and all remaining
                                    ' values go to the third counter; with thresholds 0.2 and 0.8,
                                    ' the value 0.5 lands in sLowArea.
                                    If oPixelBlock.GetVal(0, iColumn, i) > dGammaThreshold(1) Then
                                        sHighArea = sHighArea + 1.0
                                    ElseIf oPixelBlock.GetVal(0, iColumn, i) <= dGammaThreshold(0) Then
                                        sMedArea = sMedArea + 1.0
                                    Else
                                        sLowArea = sLowArea + 1.0
                                    End If
                                Next iColumn
                            Next i
                        Next iPointer

                        ' Area is the cell count times the cell width and height divided by
                        ' 1,000,000, which gives square kilometres if cell sizes are in metres;
                        ' for example, 2500 cells of 30 by 30 give 2.25.
                        sHighArea = sHighArea * oReader.CellSizeX * oReader.CellSizeY / 1000000.0
                        sMedArea = sMedArea * oReader.CellSizeX * oReader.CellSizeY / 1000000.0
                        sLowArea = sLowArea * oReader.CellSizeX * oReader.CellSizeY / 1000000.0
                        oReader = Nothing

                        ' Values are written in the order sHighArea, sLowArea, sMedArea under the
                        ' header columns HIGH, MED, LOW.
                        oPrintStream.WriteLine(sFiles(j) & "," & sHighArea & "," & sLowArea & "," & sMedArea)
                        ' Flushing after each raster means rows already written stay in the file
                        ' if a later raster throws.
                        oPrintStream.Flush()
                    End If
                Next j

                MsgLog.AddMessage("Processing complete.", SEMessageType.mtMessage)

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' The writer is closed before its underlying file stream; both are closed in
                ' Finally, so the CSV handle is released on error.
                oPrintStream.Close()
                oPrintStream = Nothing
                oFileStream.Close()
                oFileStream = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the input points to the output feature class, then adds random points for each buffer
    ''' distance. A random point is kept only if it lies within that distance of at least one input
    ''' point.
    ''' </summary>
    Private Sub Cmd_hbrsf1()
        Dim i, j As Integer
        ' Stays Nothing unless a "buffers" option is given, and the buffer loop below reads its
        ' bounds.
        Dim dBuffers() As Double = Nothing
        Dim iSampleCount As Integer
        Dim oInputFC As New GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface()
        Dim oOutputFC As New GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface()

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "in"
                    oInputFC = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, True, True)
                    If oInputFC Is Nothing OrElse oInputFC.FeatureClass Is Nothing Then
                        G_ERROR = True
                        MsgLog.AddMessage("Could not open input polygon data source.", SEMessageType.mtError)
                        ' Exit For stops reading options at the first feature class that fails to
                        ' open, and G_ERROR then blocks processing.
                        Exit For
                    End If
                Case "out"
                    oOutputFC = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, False, False)
                    If oOutputFC Is Nothing OrElse oOutputFC.FeatureClass Is Nothing Then
                        G_ERROR = True
                        MsgLog.AddMessage("Could not open output polygon data source.", SEMessageType.mtError)
                        Exit For
                    End If

                Case "buffers"
                    ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                    ReDim dBuffers(ParameterArray.GetUpperBound(0))
                    For j = 0 To ParameterArray.GetUpperBound(0)
                        dBuffers(j) = ParameterArray(j)
                    Next

                Case "n"
                    iSampleCount = Arguments(i)

                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If Not G_ERROR Then

            'Create collection for storing the plot location coordinates
            Dim oCoordColl As New GardaTia.RENVILIA.AOAnalysis.UTCoordinateCollection(False, 1000)

            Dim oFeatureCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
            Dim oFeatureBuffer As ESRI.ArcGIS.Geodatabase.IFeatureBuffer = Nothing
            Dim oInputFeature As ESRI.ArcGIS.Geodatabase.IFeature = Nothing
            Dim oPoint As ESRI.ArcGIS.Geometry.IPoint
            Dim dSearchWidth, dSearchHeight, dX, dY As Double
            Dim bOK As Boolean
            Dim iSampID, iBuffID, iBuffDist, iUsed As Integer
            Dim iSampCounter As Integer

            Try
                'Process through the original points, and get the coordinates
                oFeatureCursor = oInputFC.GetFeatureCursor(Nothing)
                oInputFeature = oFeatureCursor.NextFeature()
                While Not oInputFeature Is Nothing
                    If Not oInputFeature.Shape Is Nothing AndAlso Not oInputFeature.Shape.IsEmpty Then
                        ' ShapeCopy is used so the feature can be released right away while its
                        ' geometry is still in use.
                        oPoint = oInputFeature.ShapeCopy
                        oCoordColl.AddCoordinate(oPoint.X, oPoint.Y, 1)
                    End If
                    ' Each feature is released as soon as it is read, so COM objects do not build
                    ' up while the cursor is walked.
                    Initialization.ReleaseCOMObject(oInputFeature)
                    oInputFeature = oFeatureCursor.NextFeature()
                End While
                oInputFeature = Nothing
                Initialization.ReleaseCOMObject(oFeatureCursor)
                oFeatureCursor = Nothing

                ' Field indexes are kept for writing through the feature buffer. Input points get
                ' BUFFID 0, BUFFDIST 0 and USED 1, while random points get USED 0 and a BUFFID of
                ' the buffer's one-based position.
                iSampID = Utilities.AddNewField("SAMPID", oOutputFC, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, 0, 0)
                iBuffID = Utilities.AddNewField("BUFFID", oOutputFC, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger, 0, 0)
                iBuffDist = Utilities.AddNewField("BUFFDIST", oOutputFC, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, 0, 0)
                iUsed = Utilities.AddNewField("USED", oOutputFC, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeSmallInteger, 0, 0)

                oFeatureBuffer = oOutputFC.FeatureClass.CreateFeatureBuffer()
                ' Insert(True) opens a buffered insert cursor, so rows may not be written until
                ' Flush is called after each batch.
                oFeatureCursor = oOutputFC.FeatureClass.Insert(True)
                iSampCounter = 0
                For i = 0 To oCoordColl.Count() - 1
                    iSampCounter = iSampCounter + 1
                    oPoint = New ESRI.ArcGIS.Geometry.Point()
                    oPoint.PutCoords(oCoordColl.ItemX(i), oCoordColl.ItemY(i))
                    oFeatureBuffer.Shape = oPoint
                    oFeatureBuffer.Value(iSampID) = iSampCounter
                    oFeatureBuffer.Value(iBuffID) = 0
                    oFeatureBuffer.Value(iBuffDist) = 0
                    oFeatureBuffer.Value(iUsed) = 1
                    oFeatureCursor.InsertFeature(oFeatureBuffer)
                Next i
                oFeatureCursor.Flush()

                For i = 0 To dBuffers.GetUpperBound(0)
                    ' The search box is the extent of the input points widened by the buffer on
                    ' each side; for X from 100 to 300 with a 50 buffer, the width is 300 and the
                    ' samples fall between 50 and 350.
                    dSearchWidth = oCoordColl.ExtentXMax() - oCoordColl.ExtentXMin() + (2 * dBuffers(i))
                    dSearchHeight = oCoordColl.ExtentYMax() - oCoordColl.ExtentYMin() + (2 * dBuffers(i))
                    iSampCounter = 0
                    Do
                        bOK = False
                        ' NextDouble returns a value in [0, 1), so each point falls inside the
                        ' widened box; points that are too far from every input are thrown away
                        ' and drawn again.
                        dX = (G_MASTER_RANDOM.NextDouble * dSearchWidth) + (oCoordColl.ExtentXMin() - dBuffers(i))
                        dY = (G_MASTER_RANDOM.NextDouble * dSearchHeight) + (oCoordColl.ExtentYMin() - dBuffers(i))
                        'Check with all the other original samples to see if it's in the buffered area
                        For j = 0 To oCoordColl.Count() - 1
                            ' The check stops at the first input point within the buffer distance;
                            ' one match is enough to keep the point.
                            If GardaTia.RENVILIA.AOAnalysis.ModVectorTools.DistanceBetweenCoords(dX, dY, oCoordColl.ItemX(j), oCoordColl.ItemY(j)) <= dBuffers(i) Then
                                bOK = True
                                Exit For
                            End If
                        Next j
                        If bOK Then
                            iSampCounter = iSampCounter + 1
                            oPoint = New ESRI.ArcGIS.Geometry.Point()
                            oPoint.PutCoords(dX, dY)
                            oFeatureBuffer.Shape = oPoint
                            ' The sample counter starts over for each buffer, so SAMPID is
                            ' numbered from 1 within each BUFFID group.
                            oFeatureBuffer.Value(iSampID) = iSampCounter
                            oFeatureBuffer.Value(iBuffID) = i + 1
                            oFeatureBuffer.Value(iBuffDist) = dBuffers(i)
                            oFeatureBuffer.Value(iUsed) = 0
                            oFeatureCursor.InsertFeature(oFeatureBuffer)
                            ' The check runs only after a point is kept, so at least one point is
                            ' written per buffer even when n is 0 or below.
                            If iSampCounter >= iSampleCount Then
                                Exit Do
                            End If
                        End If
                    Loop
                    oFeatureCursor.Flush()
                Next i

                oInputFeature = Nothing
                Initialization.ReleaseCOMObject(oFeatureBuffer)
                oFeatureBuffer = Nothing
                Initialization.ReleaseCOMObject(oFeatureCursor)
                oFeatureCursor = Nothing

                MsgLog.AddMessage("Processing complete.", SEMessageType.mtMessage)
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Finally releases all three COM objects again on the error path; on success they
                ' have already been set to Nothing.
                Initialization.ReleaseCOMObject(oInputFeature)
                Initialization.ReleaseCOMObject(oFeatureBuffer)
                Initialization.ReleaseCOMObject(oFeatureCursor)
            End Try
        End If
    End Sub
#End Region

End Class
End Namespace
