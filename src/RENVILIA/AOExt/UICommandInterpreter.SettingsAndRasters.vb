' Implements the interpreter's commands for sampling an empirical distribution into a text file,
' creating an empty raster over an extent, listing raster datasets into script variables, and
' setting session-wide values: the delimiter, the timer, the debug flags, the default spatial
' reference and the R directory. Every handler walks the parallel Parameters and Arguments arrays,
' matching each keyword against lowercase literals and warning, without stopping, on any it does
' not know. Validation failures are logged and raise the shared G_ERROR flag, and the work that
' flag guards runs only while it is still False. None of these handlers sets G_ERROR back to
' False, so an error left from earlier also skips that work. Inside Try blocks, exceptions set
' G_ERROR and are shown in a dialog when G_DEBUG is on, or rethrown otherwise.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.Math


Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Global declarations"

#End Region

#Region "Other methods"

    ''' <summary>
    ''' Executes the SAMPLEEMPIRICAL command
    ''' </summary>
    ''' <remarks>The sampled values are written to a new text file</remarks>
    Private Sub Cmd_sampleempirical()

        'Usage:
        'SAMPLEEMPIRICAL IN [file] OUT [file] SAMPLE [string]

        Dim sItemsFile As String = ""
        Dim sOutfile As String = ""
        ' Loads the item values from the IN file; messages from the load collect in the sampler's
        ' own MsgLog and are copied out below.
        Dim ItemSampler As New Math.MAEmpiricalDistribution
        ' Stays 0 when SAMPLE is absent or not numeric, and the check further down treats 0 as not
        ' specified.
        Dim iSampleCount As Integer

        ' Declared outside the Try so the Finally block can close whatever was opened, even after
        ' an exception.
        Dim fstOut As FileStream = Nothing
        Dim srwOut As StreamWriter = Nothing

        ' Parameters(i) holds the keyword and Arguments(i) its value, so both arrays are read with
        ' the same index.
        For i As Integer = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "in"
                    sItemsFile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                Case "out"
                    'Ensure that path is fully qualified
                    sOutfile = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                Case "sample"
                    ' CInt rounds, so SAMPLE 3.7 gives 4 samples; a non-numeric value is ignored
                    ' and later reported as missing.
                    If IsNumeric(Arguments(i)) Then iSampleCount = CInt(Arguments(i))
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        ' Every required value is checked before stopping, so one run reports all missing inputs
        ' together.
        If sItemsFile = "" Then
            MsgLog.AddMessage("The input file has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If sOutfile = "" Then
            MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        ElseIf File.Exists(sOutfile) = True Then
            MsgLog.AddMessage("The output file already exists.", SEMessageType.mtError)
            G_ERROR = True
        End If

        ' Nothing for an Integer is 0, so an explicit SAMPLE 0 is reported as not specified.
        If iSampleCount = Nothing Then
            MsgLog.AddMessage("The sample count has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If G_ERROR = False Then
            Try
                ItemSampler.LoadFromFile(sItemsFile)

                ' Output is written only when the load produced no messages of any type, so a
                ' warning alone also prevents writing.
                If ItemSampler.MsgLog.MessageCount = 0 Then
                    fstOut = New FileStream(sOutfile, FileMode.CreateNew)
                    srwOut = New StreamWriter(fstOut)
                    ' A header line comes first, then one drawn value per line; SAMPLE 3 produces
                    ' four lines in all.
                    srwOut.WriteLine("VALUES")
                    For i As Integer = 0 To iSampleCount - 1
                        srwOut.WriteLine(ItemSampler.NextValue)
                    Next
                End If
                ' Loader messages keep their original type, and any error among them raises
                ' G_ERROR for the script.
                For i As Integer = 0 To ItemSampler.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(ItemSampler.MsgLog.MessageText(i), ItemSampler.MsgLog.MessageType(i))
                    If ItemSampler.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
                Next
                ' This count is logged even when the load produced messages and no file was
                ' written.
                MsgLog.AddMessage(iSampleCount & " samples generated", SEMessageType.mtPlainText)

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    ' Outside debug mode the exception goes back to the caller after G_ERROR has
                    ' been set.
                    Throw
                End If
            Finally
                ' The writer is closed first so its buffered text reaches the file; closing it
                ' also closes the stream, which makes the second Close a no-op.
                If Not srwOut Is Nothing Then srwOut.Close()
                srwOut = Nothing
                If Not fstOut Is Nothing Then fstOut.Close()
                fstOut = Nothing
            End Try


        End If

    End Sub

    ''' <summary>
    ''' Executes the RASTERCREATE command
    ''' </summary>
    ''' <remarks>The output raster may be GRID, IMG or TIF</remarks>
    Private Sub Cmd_rastercreate()

        'Usage:
        ' RASTERCREATE EXTENT [extent] OUT [outputraster] CELLSIZE [cellsize] PIXELTYPE [type]
        '   [prj [file]]

        Dim FCInterface As UTFeatureClassInterface = Nothing
        ' The local has the same name as its enum type, which is why the comparisons below qualify
        ' the enum as Initialization.SE_LAYER_TYPE.
        Dim SE_LAYER_TYPE As SE_LAYER_TYPE
        Dim SR As ISpatialReference = Nothing
        Dim RasterIn As RTRasterReader = Nothing
        Dim sOutput As String = ""
        ' Left at 0 when CELLSIZE is absent; the zero check after parsing reports it.
        Dim dCellsize As Double
        ' Defaults to LONG, so PIXELTYPE may be omitted; the text is kept only for the empty check
        ' after parsing.
        Dim sPixelType As String = "LONG"
        Dim PixelType As rstPixelType = rstPixelType.PT_LONG 'Default
        Dim RasterOut As RTRasterWriter = Nothing
        ' All four bounds start at 0, and all four still being 0 after parsing is taken to mean
        ' that no extent was given.
        Dim dXMin As Double
        Dim dYMin As Double
        Dim dXMax As Double
        Dim dYMax As Double

        Dim GeoDS As IGeoDataset
        Dim sPrj As String
        Dim SpatialRefFact As ISpatialReferenceFactory3

        Try
            'Get parameters
            For i As Integer = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "extent"
                        ' A literal extent is given in the order minimum x, maximum x, minimum y,
                        ' maximum y, for example c(0, 1000, 0, 500).
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                            ' UBound of 3 means exactly four values were parsed.
                            If UBound(ParameterArray) = 3 Then
                                dXMin = CDbl(ParameterArray(0))
                                dXMax = CDbl(ParameterArray(1))
                                dYMin = CDbl(ParameterArray(2))
                                dYMax = CDbl(ParameterArray(3))
                            Else
                                MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                                G_ERROR = True
                            End If
                        Else
                            ' Any other EXTENT value names a dataset whose bounds and spatial
                            ' reference are copied; a layer type that is neither raster nor vector
                            ' leaves the bounds at 0, so the extent is later reported as missing.
                            SE_LAYER_TYPE = GetLayerType(Arguments(i))
                            If SE_LAYER_TYPE = Initialization.SE_LAYER_TYPE.RASTER Then
                                RasterIn = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                                dXMin = RasterIn.XMin : dXMax = RasterIn.XMax
                                dYMin = RasterIn.YMin : dYMax = RasterIn.YMax
                                ' This spatial reference may be replaced by a PRJ parameter that
                                ' appears later on the command line.
                                SR = RasterIn.SpatialReference
                            ElseIf SE_LAYER_TYPE = Initialization.SE_LAYER_TYPE.VECTOR_POLYGON Or _
                             SE_LAYER_TYPE = Initialization.SE_LAYER_TYPE.VECTOR_LINE Or _
                             SE_LAYER_TYPE = Initialization.SE_LAYER_TYPE.VECTOR_POINT Then

                                ' Any geometry type is accepted, since only the extent and spatial
                                ' reference are used.
                                FCInterface = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                                If FCInterface Is Nothing OrElse FCInterface.FeatureClass Is Nothing Then
                                    G_ERROR = True
                                    MsgLog.AddMessage("Could not open input region feature data source.", SEMessageType.mtError)
                                    ' Leaving from inside the Try still runs the Finally block,
                                    ' which releases the COM objects.
                                    Exit Sub
                                End If
                                SR = FCInterface.SpatialReference
                                ' The feature class extent is read through its IGeoDataset
                                ' interface.
                                GeoDS = CType(FCInterface.FeatureClass, IGeoDataset)
                                dXMin = GeoDS.Extent.XMin
                                dXMax = GeoDS.Extent.XMax
                                dYMin = GeoDS.Extent.YMin
                                dYMax = GeoDS.Extent.YMax
                            End If
                        End If
                    Case "out"
                        sOutput = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "pixeltype"
                        sPixelType = Arguments(i)
                        ' Matching is case-insensitive, so pixeltype double and DOUBLE both select
                        ' PT_DOUBLE.
                        Select Case sPixelType.ToUpper
                            Case "LONG" : PixelType = rstPixelType.PT_LONG
                            Case "SHORT" : PixelType = rstPixelType.PT_SHORT
                            Case "DOUBLE"
                                PixelType = rstPixelType.PT_DOUBLE

                            Case "U1" : PixelType = rstPixelType.PT_U1
                            Case "U2" : PixelType = rstPixelType.PT_U2
                            Case "U4" : PixelType = rstPixelType.PT_U4
                            Case "UCHAR" : PixelType = rstPixelType.PT_UCHAR
                            Case "CHAR" : PixelType = rstPixelType.PT_CHAR
                            Case "FLOAT" : PixelType = rstPixelType.PT_FLOAT
                            Case "ULONG" : PixelType = rstPixelType.PT_ULONG
                            Case "USHORT" : PixelType = rstPixelType.PT_USHORT
                            Case Else
                                ' The message is logged as plain mtMessage, but G_ERROR is still
                                ' raised, so no raster is created.
                                MsgLog.AddMessage("Pixel type format not recognized.", SEMessageType.mtMessage)
                                G_ERROR = True
                        End Select
                    Case "cellsize"
                        ' CDbl throws on non-numeric text, and the Catch block then handles it
                        ' like any other failure.
                        dCellsize = CDbl(Arguments(i))
                    ' Parameters are handled in order, so whichever of PRJ or a dataset EXTENT
                    ' comes last sets the spatial reference of the new raster.
                    Case "prj"
                        sPrj = ""
                        'Need to ensure that prj file path specified is fully qualified
                        sPrj = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                        If File.Exists(sPrj) = False Then
                            MsgLog.AddMessage("Attempt to set default spatial reference failed (specified .prj file does not exist)", SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            SpatialRefFact = New SpatialReferenceEnvironment
                            SR = SpatialRefFact.CreateESRISpatialReferenceFromPRJFile(sPrj)
                            ' The name comes from the spatial reference just built from the .prj
                            ' file.
                            MsgLog.AddMessage("Set default spatial reference to " & SR.Name, SEMessageType.mtInformation)
                        End If
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            ' This check runs after all parameters are read, so OUT may come before or after
            ' PIXELTYPE. EndsWith is case-sensitive, so ".IMG" gets a second ".img" appended.
            If PixelType = rstPixelType.PT_DOUBLE AndAlso sOutput <> "" Then
                If sOutput.EndsWith(".img") = False Then
                    ' This is logged with the error type but G_ERROR is not raised, so creation
                    ' goes on with the renamed output.
                    MsgLog.AddMessage("Double precision values are only supported by the IMG raster format. Attempting to change the format of the output automatically.", SEMessageType.mtError)
                    ' For example out.tif becomes out.img and out.grd becomes out.grd.img; the
                    ' test is case-sensitive, so out.TIF becomes out.TIF.img.
                    If sOutput.EndsWith(".tif") Then
                        'Automatically change tif to img
                        sOutput = sOutput.Substring(0, sOutput.Length - 3) & "img"
                    Else
                        'Automatically add img extension
                        sOutput &= ".img"

                    End If
                End If
            End If

            'Check for required values
            If dXMin = 0.0# And dXMax = 0.0# And dYMin = 0.0# And dYMax = 0.0# Then
                ' A request whose four bounds are all exactly 0 cannot be told apart from a
                ' missing extent.
                MsgLog.AddMessage("The raster extent has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If sOutput = "" Then
                MsgLog.AddMessage("The output raster has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If sPixelType = "" Then
                MsgLog.AddMessage("The output pixel type has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            ' This also stops the division by a zero cell size further down.
            If dCellsize = 0.0# Then
                MsgLog.AddMessage("The cell size has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            ' The block runs only if nothing above, including a pixel type or extent failure,
            ' raised G_ERROR.
            If G_ERROR = False Then
                'Execute
                Dim Timer As New UIProcessTimer(True)
                Dim dTest As Double
                Dim iW As Integer
                Dim iH As Integer

                'Calculate width and height from cellsize
                dTest = (dXMax - dXMin) / dCellsize
                ' Width is the ceiling of extent divided by cell size, so a partial cell adds a
                ' whole column. For example 1000 / 30 = 33.33 gives 34 columns covering 1020
                ' units, while 1000 / 25 = 40 gives exactly 40. Floating-point error counts here
                ' as well: 1.1 / 0.1 evaluates to 11.000000000000002, which gives 12 columns.
                If dTest - Int(dTest) = 0.0# Then
                    iW = CInt(Int(dTest))
                Else
                    iW = CInt(Int(dTest) + 1)
                End If

                ' Rows use the same rounding-up rule on the y range.
                dTest = (dYMax - dYMin) / dCellsize
                If dTest - Int(dTest) = 0.0# Then
                    iH = CInt(Int(dTest))
                Else
                    iH = CInt(Int(dTest) + 1)
                End If

                ' The writer reports its problems to the same MsgLog as the command.
                RasterOut = New RTRasterWriter(MsgLog)
                ' Creates a one-band dataset with square cells, taking rows (iH) before columns
                ' (iW) and the minimum x and y as origin. SR is still Nothing when the extent came
                ' from a c(...) literal and no PRJ was given.
                RasterOut.OpenRasterDataset(sOutput, PixelType, 1, _
                 dCellsize, dCellsize, _
                 iH, iW, _
                 dXMin, dYMin, SR)

                ' G_ERROR was False on entry to this block, so a True value here was raised while
                ' the raster was being created.
                If G_ERROR Then
                    MsgLog.AddMessage("A problem appears to have occured creating the raster. Please check any output carefully.", SEMessageType.mtMessage)
                Else
                    MsgLog.AddMessage("New raster created", SEMessageType.mtMessage)
                End If
                ' Elapsed time is reported only while TIMER ON is active.
                If G_TIMER_ON Then MsgLog.AddMessage(Timer.GetHTMLMessage, SEMessageType.mtPlainText)

            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' Runs on every exit path, including the early Exit Sub and exceptions, so each opened
            ' dataset's COM objects are released.
            If Not FCInterface Is Nothing Then FCInterface.ReleaseCOMObjects()
            FCInterface = Nothing
            If Not RasterIn Is Nothing Then RasterIn.ReleaseCOMObjects()
            If Not RasterOut Is Nothing Then RasterOut.ReleaseCOMObjects()
        End Try

    End Sub

    ''' <summary>
    ''' Executes the DELIMITER command
    ''' </summary>
    ''' <remarks>The Delimiter is used to determine the field separator for the table</remarks>
    Private Sub Cmd_delimiter()

        'Usage:
        'DELIMITER CHAR [character]

        Dim sCharacter As String = ""

        ' Only CHAR is recognised; other keywords produce a warning and are otherwise ignored.
        For i As Integer = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "char"
                    sCharacter = Arguments(i)
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        'Execute
        If G_ERROR = False Then
            ' Names are matched without regard to case, and anything else is used literally; for
            ' example | sets a pipe. A missing CHAR leaves sCharacter empty, which falls through
            ' to Case Else and empties the delimiter, just like NONE.
            Select Case sCharacter.ToUpper
                Case "COMMA" : G_DELIMITER = ","
                Case "SPACE" : G_DELIMITER = " "
                Case "NONE", "NOTHING" : G_DELIMITER = ""
                Case "TAB" : G_DELIMITER = ControlChars.Tab
                Case "SEMICOLON" : G_DELIMITER = ";"
                Case "COLON" : G_DELIMITER = ":"
                Case Else
                    'Assume that sCharacter string holds literal delimiter character
                    G_DELIMITER = sCharacter
            End Select
            ' Confirms the change; G_DELIMITER is a global and stays in effect for the commands
            ' that follow.
            MsgLog.AddMessage("Delimiter set", SEMessageType.mtMessage)
        End If

    End Sub

    ''' <summary>
    ''' This sub-program executes the TIMER command
    ''' </summary>
    ''' <remarks>The Timer can either be switched off or switched on</remarks>
    Private Sub Cmd_timer()

        'Usage:
        'TIMER ON [Boolean]

        For i As Integer = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "on"
                    ' Any value starting with T or t counts as true, including true, T and
                    ' tomorrow; every other value, such as yes or 1, switches the timer off.
                    ' Without ON the setting is left unchanged.
                    If Arguments(i).StartsWith("T") = True Or _
                     Arguments(i).StartsWith("t") = True Then
                        ' Read by handlers such as Cmd_rastercreate and Cmd_listraster, which
                        ' append the elapsed time to the log when it is set.
                        G_TIMER_ON = True
                    Else
                        G_TIMER_ON = False
                    End If
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Executes the SETPARAMETER command
    ''' </summary>
    Private Sub Cmd_setparameter()

        'Usage:
        'SETPARAMETER [parameter] [value]

        For i As Integer = 0 To Parameters.GetUpperBound(0)
            ' Several flags can be set in one command; each uses the same rule as TIMER, where a
            ' value starting with T or t means true.
            Select Case Parameters(i)
                Case "interpretonly"
                    If Arguments(i).StartsWith("T") Or _
                     Arguments(i).StartsWith("t") Then
                        G_INTERPRETONLY = True
                    Else
                        G_INTERPRETONLY = False
                    End If
                    MsgLog.AddMessage("INTERPRETONLY = " & G_INTERPRETONLY, SEMessageType.mtMessage)
                Case "debug"
                    If Arguments(i).StartsWith("T") Or _
                     Arguments(i).StartsWith("t") Then
                        ' G_DEBUG decides whether exceptions caught by the command handlers are
                        ' shown in a dialog or rethrown to the caller.
                        G_DEBUG = True
                    Else
                        G_DEBUG = False
                    End If
                    MsgLog.AddMessage("DEBUG = " & G_DEBUG, SEMessageType.mtMessage)
                Case "debugr"
                    If Arguments(i).StartsWith("T") Or _
                     Arguments(i).StartsWith("t") Then
                        G_DEBUG_R = True
                    Else
                        G_DEBUG_R = False
                    End If
                    MsgLog.AddMessage("DEBUGR = " & G_DEBUG_R, SEMessageType.mtMessage)
                Case "maxattempts"
                    If IsNumeric(Arguments(i)) Then
                        ' CInt rounds, so 2.6 stores 3.
                        G_MAX_ATTEMPTS = CInt(Arguments(i))
                        MsgLog.AddMessage("MAX_ATTEMPTS = " & G_MAX_ATTEMPTS, SEMessageType.mtMessage)
                    Else
                        ' A non-numeric value is logged as an error, but unlike other validation
                        ' failures here it leaves G_ERROR unchanged.
                        MsgLog.AddMessage("Parameter must be numeric", SEMessageType.mtError)
                    End If
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Sets the session's default spatial reference, G_SR, from a vector dataset, a raster or a
    ''' .prj file. Keywords are handled in order, so the last one that succeeds decides the result.
    ''' The dataset routes go through SetGlobalSpatialReference, while PRJ assigns G_SR directly.
    ''' </summary>
    Private Sub Cmd_setspatialreference()

        Dim FCInterface As UTFeatureClassInterface
        Dim RasterIn As RTRasterReader
        Dim sPrj As String = ""
        Dim SpatialRefFact As ISpatialReferenceFactory3

        For i As Integer = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "vector"
                    ' Any geometry type is accepted, because only the dataset's spatial reference
                    ' is used.
                    FCInterface = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), GME_GEOMETRYTYPE.GEOMETRY_ANY, True, True)
                    If FCInterface Is Nothing OrElse FCInterface.FeatureClass Is Nothing Then
                        MsgLog.AddMessage("Attempt to set default spatial reference failed", SEMessageType.mtError)
                        G_ERROR = True
                    Else
                        ' An undefined coordinate system only triggers a warning, and it is still
                        ' applied as the default.
                        If TypeOf FCInterface.SpatialReference Is UnknownCoordinateSystem Then
                            MsgLog.AddMessage("The specified dataset has an undefined coordinate system. This cannot be used as a basis for creating geodatabases. It is recommended you define the correct projection on all datasets.", SEMessageType.mtWarning)
                        End If
                        UICommandUtilities.SetGlobalSpatialReference(FCInterface.SpatialReference, True)
                        MsgLog.AddMessage("Set default spatial reference to " & G_SR.Name, SEMessageType.mtInformation)
                    End If
                    ' Each VECTOR value opens and releases its own interface within the loop, so
                    ' repeated keywords do not keep earlier datasets open.
                    If Not FCInterface Is Nothing Then FCInterface.ReleaseCOMObjects()
                Case "raster"
                    RasterIn = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                    If RasterIn Is Nothing Then
                        MsgLog.AddMessage("Attempt to set default spatial reference failed", SEMessageType.mtError)
                        G_ERROR = True
                    Else
                        UICommandUtilities.SetGlobalSpatialReference(RasterIn.SpatialReference, True)
                        MsgLog.AddMessage("Set default spatial reference to " & G_SR.Name, SEMessageType.mtInformation)
                    End If
                    ' The raster reader is released straight after its spatial reference has been
                    ' passed on.
                    If Not RasterIn Is Nothing Then RasterIn.ReleaseCOMObjects()
                Case "prj"
                    sPrj = ""
                    'Need to ensure that prj file path specified is fully qualified
                    sPrj = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    If File.Exists(sPrj) = False Then
                        MsgLog.AddMessage("Attempt to set default spatial reference failed (specified .prj file does not exist)", SEMessageType.mtError)
                        G_ERROR = True
                    Else
                        SpatialRefFact = New SpatialReferenceEnvironment
                        ' A failed .prj lookup above sets G_ERROR but leaves the existing G_SR in
                        ' place.
                        G_SR = SpatialRefFact.CreateESRISpatialReferenceFromPRJFile(sPrj)
                        MsgLog.AddMessage("Set default spatial reference to " & G_SR.Name, SEMessageType.mtInformation)
                    End If
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Sets the path to the R install on this system
    ''' </summary>
    ''' <remarks>The execution of the SDM plug-in is dependant on the existance of a working 
    ''' R installation. Once R is installed on a system, the path to the R executable directory 
    ''' must be set with the RSetPath command.</remarks>
    Private Sub Cmd_rsetpath()

        'Usage:
        'RSetPath PATH [path to R directory]

        Dim sPath As String = ""

        For i As Integer = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                ' PATH and IN are synonyms. A trailing backslash is removed so that appending
                ' \Rscript.exe gives a single separator, for example R\bin\ becomes
                ' R\bin\Rscript.exe.
                Case "path", "in"
                    sPath = Arguments(i)
                    If sPath.EndsWith("\") Then sPath = sPath.Substring(0, sPath.Length - 1)
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If sPath = "" Then
            MsgLog.AddMessage("A path has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        ' This test runs even after the empty-path error, and Directory.Exists returns False for
        ' an empty string, so a missing path logs two errors.
        If Directory.Exists(sPath) = False Then
            MsgLog.AddMessage("The specified path does not exist.", SEMessageType.mtError)
            G_ERROR = True
        ElseIf File.Exists(sPath & "\Rscript.exe") = False Then
            MsgLog.AddMessage("The specified path exists but does not contain an Rscript.exe file.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If G_ERROR = False Then
            ' The directory is assigned before Initialize is called, and the reported version is
            ' then read back from G_RI.
            G_RI.RExecutableDirectory = sPath
            G_RI.Initialize()
            MsgLog.AddMessage("Changed to: " & G_RI.GetCurrentVersion, SEMessageType.mtInformation)
        End If

    End Sub

    ''' <summary>
    ''' Executes the LISTRASTER command
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Cmd_listraster()

        'Usage
        'LISTRASTER IN [inputfolder] [MATCH] [text] [GDB $true$ false] SUBFOLDERS [$true$ false] [VARIABLE [variable]]
        'RASTER LISTRASTER In ["C:\Work\Runs\GEP3\SampleData-01\Climate"] Gdb
        'FOLLOWED BY
        'RASTER APPENDRASTER RastersIn $"C:\Work\Runs\GEP3\SampleData-01\Climate\BIO1"$ Variable $@list$

        Dim sFolder As String = ""
        ' Defaults: no subfolders, no geodatabase search, no name filter, listing printed, and
        ' results stored in the variable rasterlist.
        Dim bAllsubdirectories As Boolean = False
        Dim bGdbDatasets As Boolean = False
        Dim sMatchString As String = ""
        Dim bPrint As Boolean
        Dim sNamesVariable As String
        Dim sArrayName As String = "rasterlist"
        bPrint = True
        sNamesVariable = ""
        Dim sValue As String, sValueNames As String

        Try

            'Get parameters
            For i As Integer = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        'Ensure that path is fully qualified
                        sFolder = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case "match"
                        sMatchString = Arguments(i)
                    ' Each of these keywords, like SUBFOLDERS and PRINT, takes the usual rule that
                    ' a value starting with T or t means true.
                    Case "searchgdb", "gdb", "geodatabases", "geodatabase"
                        If Arguments(i).StartsWith("T") Or _
                         Arguments(i).StartsWith("t") Then
                            bGdbDatasets = True
                        Else
                            bGdbDatasets = False
                        End If
                    Case "subfolders", "subdirectories", "subfolder", "subdirectory"
                        If Arguments(i).StartsWith("T") Or _
                         Arguments(i).StartsWith("t") Then
                            bAllsubdirectories = True
                        Else
                            bAllsubdirectories = False
                        End If
                    Case "print"
                        If Arguments(i).StartsWith("T") Or _
                         Arguments(i).StartsWith("t") Then
                            bPrint = True
                        Else
                            bPrint = False
                        End If
                    Case "variable"
                        ' VARIABLE replaces the default name rasterlist for the variable that
                        ' receives the full dataset paths.
                        sArrayName = Arguments(i)
                    Case "namevariable"
                        ' NAMEVARIABLE is optional; when given, a second variable receives each
                        ' dataset's base name without folder or extension.
                        sNamesVariable = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            'Check for required parameters
            If sFolder = "" Then
                MsgLog.AddMessage("The input folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If G_ERROR = False Then
                'Execute
                Dim Timer As New UIProcessTimer(True)
                Dim sTable() As String
                sValue = ""
                sValueNames = ""
                ' The wait cursor is restored in Finally, even if listing throws.
                Cursor.Current = Cursors.WaitCursor
                ' A result of Nothing is taken to mean no datasets were found, and it takes the
                ' warning branch below.
                sTable = ListRasterDatasets(sFolder, sMatchString, bAllsubdirectories, bGdbDatasets)

                If Not sTable Is Nothing Then

                    Dim sName As String

                    ' Builds an R-style vector literal for the variable and, alongside it, a
                    ' <br>-separated list for the log.
                    sValueNames = "c("
                    For i As Integer = 0 To sTable.GetUpperBound(0)
                        sValue &= sTable(i) & "<br>"
                        sValueNames &= ControlChars.Quote & sTable(i) & ControlChars.Quote & ", "
                    Next
                    ' Drops the trailing comma and space: c("A", "B", becomes c("A", "B").
                    sValueNames = sValueNames.Substring(0, sValueNames.Length - 2) & ")"

                    ' Later commands can refer to the list by this name, as in the APPENDRASTER
                    ' usage above.
                    Vars.Add(sArrayName, sValueNames)

                    If Not sNamesVariable = "" Then
                        sName = ""
                        sValueNames = "c("
                        For i As Integer = 0 To sTable.GetUpperBound(0)
                            ' Keeps the text after the last backslash and then cuts at the last
                            ' dot. For example ...\Climate\bio1.tif gives bio1 and bio.1.tif gives
                            ' bio.1. A name whose only dot is its first character, such as .grid,
                            ' is kept whole because the test needs a dot after position 0.
                            sName = sTable(i).Substring(sTable(i).LastIndexOf("\") + 1)
                            If sName.IndexOf(".") > 0 Then sName = sName.Substring(0, sName.LastIndexOf("."))
                            sValueNames &= ControlChars.Quote & sName & ControlChars.Quote & ", "
                        Next
                        sValueNames = sValueNames.Substring(0, sValueNames.Length - 2) & ")"

                        Vars.Add(sNamesVariable, sValueNames)
                    End If

                    If bPrint = True Then
                        ' The whole list goes into one plain-text message, with <br> separating
                        ' entries.
                        MsgLog.AddMessage(sValue, SEMessageType.mtPlainText)
                    End If
                    ' The count is UBound + 1, since the array is zero-based.
                    MsgLog.AddMessage(sTable.GetUpperBound(0) + 1 & " datasets found", SEMessageType.mtInformation)
                Else
                    MsgLog.AddMessage("No vector datasets located", SEMessageType.mtWarning)
                End If

                If G_TIMER_ON = True Then
                    MsgLog.AddMessage(Timer.GetHTMLMessage, SEMessageType.mtPlainText)
                End If
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' Restores the normal cursor on every exit path, including rethrown exceptions.
            Cursor.Current = Cursors.Default
        End Try

    End Sub

#End Region

End Class
End Namespace
