Option Explicit On
Imports GardaTia.RENVILIA.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Builds two-state correlated random walk paths from point start locations. A candidate step
    ''' is kept only if it lands inside the boundary polygon, is not NoData on the habitat bias
    ''' grid, passes a habitat acceptance draw and is not on a barrier cell. Accepted points, and
    ''' optionally the segments between them, are written with timestamps.
    ''' </summary>
    Friend Class MMTwoStateHabBiasBarriers
        Inherits BTProgressMonitor

#Region " Variable declaration "

        'Control vars
        Private InPnts As Boolean = False
        ''' <summary>
        ''' InPnts and InPolys are set from the input shape type by InputFeatureClassInterface; at
        ''' most one of them is True.
        ''' </summary>
        Private InPolys As Boolean = False
        Private OutLines As Boolean = False
        Private FCIIn As UTFeatureClassInterface
        Private FCIOut As UTFeatureClassInterface
        Private FCILine As UTFeatureClassInterface
        Private Iters As Integer = 1
        Private Steps As Integer
        Private sSteps As String = ""
        Private sESLDS1 As String
        Private sETADS1 As String
        Private sESLDS2 As String
        Private sETADS2 As String
        Private TAIsRadians As Boolean = False
        Private sInUIDFld As String
        Private BndPoly As IPolygon
        Private bBnd As Boolean = False
        Private FCIBnd As UTFeatureClassInterface
        Private RRHabBias As RTRasterReader
        Private RRBarrier As RTRasterReader
        ''' <summary>
        ''' Coords and CoordDate are rebuilt by every GeneratePath call and read by
        ''' CalculateSimpleCRW straight after it, before the next call overwrites them.
        ''' </summary>
        Private Coords(,) As Double
        Private CoordDate() As Date
        ''' <summary>
        ''' The S1 distributions drive steps taken from a point in state 1 and the S2 distributions
        ''' steps taken from state 2. They are loaded from the file names in CalculateSimpleCRW.
        ''' </summary>
        Private ESLDS1 As New MAEmpiricalDistribution
        Private ETADS1 As New MAEmpiricalDistribution
        Private ESLDS2 As New MAEmpiricalDistribution
        Private ETADS2 As New MAEmpiricalDistribution
        Private StartDate As Date = CDate("1 January 2008 00:00:00")
        Private StepInterval As Integer = 3600

#End Region

#Region " Properties "

        '---------------------------------------------------------------------------------------
        ' Procedure	: Iterations
        ' DateTime	: 1/15/2008 16:18
        ' Purpose	: Number of random walk iterations to execute from each location in the 
        '           :   input data set.
        '---------------------------------------------------------------------------------------
        '
        Friend Property Iterations() As Integer
            Get
                Return Iters
            End Get
            Set(ByVal Value As Integer)
                ' Zero and negative values are ignored, so the previous count (initially 1) stays
                ' in force.
                If Value > 0 Then
                    Iters = Value
                End If
            End Set
        End Property 'Iterations'

        '---------------------------------------------------------------------------------------
        ' Procedure	: StepsConstant
        ' DateTime	: 1/15/2008 16:18
        ' Purpose	: The number of steps to generat in each simulated correlated random walk
        '           :   path.
        '---------------------------------------------------------------------------------------
        '
        Friend Property StepsConstant() As Integer
            Get
                Return Steps
            End Get
            Set(ByVal Value As Integer)
                ' Zero and negative values are ignored. Steps starts at 0, so unless a positive
                ' value is set here or StepsField names a field, CalculateSimpleCRW stops with
                ' ErrorCode 300.
                If Value > 0 Then
                    Steps = Value
                End If
            End Set
        End Property 'StepsConstant'

        '---------------------------------------------------------------------------------------
        ' Procedure	: StepsField
        ' DateTime	: 1/15/2008 17:07
        ' Purpose	: Desired length of individual correlated random walk paths in terms of 
        '           :   the number of steps.
        '---------------------------------------------------------------------------------------
        '
        Friend Property StepsField() As String
            Get
                Return sSteps
            End Get
            Set(ByVal Value As String)
                ' A non-empty name takes precedence over StepsConstant. Each start feature's value
                ' in this field replaces Steps before its paths are built, and a feature whose
                ' value is zero or negative gets no paths.
                sSteps = Value
            End Set
        End Property 'StepsField'

        '---------------------------------------------------------------------------------------
        ' Procedure	: OutputPointFeatureClassInterface
        ' DateTime	: 1/15/2008 17:45
        ' Purpose	: Output point feature class interface with updatecursor started.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property OutputPointFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Nothing is ignored and the previously set interface is kept.
                If Not (Value Is Nothing) Then
                    FCIOut = Value
                End If
            End Set
        End Property 'OutputPointFeatureClassInterface'

        '---------------------------------------------------------------------------------------
        ' Procedure	: OutputLineFeatureClassInterface
        ' DateTime	: 3/19/2009 11:48
        ' Purpose	: Output line feature class interface with updatecursor started.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property OutputLineFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not (Value Is Nothing) Then
                    FCILine = Value
                    ' Line output is switched on only by assigning a non-Nothing interface here;
                    ' this property cannot switch it back off.
                    OutLines = True
                End If
            End Set
        End Property 'OutputLineFeatureClassInterface'

        '---------------------------------------------------------------------------------------
        ' Procedure	: InputFeatureClassInterface
        ' DateTime	: 1/15/2008 18:06
        ' Purpose	: Feature class interface for the feature class containing correlated
        '           :   random walk start locations.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not (Value Is Nothing) Then
                    FCIIn = Value

                    'Set input control variables
                    If FCIIn.FeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        ' Only InPnts drives path generation in CalculateSimpleCRW; with polygon
                        ' input no start locations are processed.
                        InPolys = True
                    ElseIf FCIIn.FeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint Then
                        InPnts = True
                    Else
                        MsgLog.AddMessage("Input feature data source is not point or polygon shape type and is therefore not supported.", SEMessageType.mtError)
                        ' FCIIn has already been assigned at this point, so the error code, not a
                        ' missing interface, is what stops the run.
                        ErrorCode = 100
                        Exit Property
                    End If
                End If
            End Set
        End Property 'InputFeatureClassInterface'

        '---------------------------------------------------------------------------------------
        ' Procedure	: BoundaryFeatureClassInterface
        ' DateTime	: 11/12/2007 15:20
        ' Purpose	: Boundary polygon feature class interface.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property BoundaryFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not (Value Is Nothing) Then
                    If Value.FeatureClass.ShapeType = ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon Then
                        FCIBnd = Value
                        ' bBnd gates reading the boundary polygon in CalculateSimpleCRW.
                        bBnd = True
                    Else
                        MsgLog.AddMessage("Boundary feature data source is not of polygon shape type and is therefore not supported.", SEMessageType.mtError)
                        ' bBnd stays False and FCIBnd keeps whatever it held before.
                        ErrorCode = 200
                    End If

                End If
            End Set
        End Property 'BoundaryFeatureClassInterface'

        '---------------------------------------------------------------------------------------
        ' Procedure	: SetEmpiricalSLDistributionFileState1
        ' DateTime	: 1/15/2008 16:18
        ' Purpose	: Sets the Empirical SL Distribution file name, if it exists.  If it does
        '           :   not exist, then the Empirical FA Dispersion Kernel file will be used
        '           :   and converted on the fly.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property SetEmpiricalSLDistributionFileState1() As String
            Set(ByVal Value As String)
                sESLDS1 = Value
            End Set
        End Property 'SetEmpiricalSLDistributionFileState1'

        '---------------------------------------------------------------------------------------
        ' Procedure	: SetEmpiricalTADistributionFileState1
        ' DateTime	: 1/15/2008 16:18
        ' Purpose	: Sets the Empirical Turn Angle Distribution file name.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property SetEmpiricalTADistributionFileState1() As String
            Set(ByVal Value As String)
                sETADS1 = Value
            End Set
        End Property 'SetEmpiricalTADistributionFileState1'

        '---------------------------------------------------------------------------------------
        ' Procedure	: SetEmpiricalSLDistributionFileState2
        ' DateTime	: 1/15/2008 16:18
        ' Purpose	: Sets the Empirical SL Distribution file name, if it exists.  If it does
        '           :   not exist, then the Empirical FA Dispersion Kernel file will be used
        '           :   and converted on the fly.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property SetEmpiricalSLDistributionFileState2() As String
            Set(ByVal Value As String)
                sESLDS2 = Value
            End Set
        End Property 'SetEmpiricalSLDistributionFileState2'

        '---------------------------------------------------------------------------------------
        ' Procedure	: SetEmpiricalTADistributionFileState2
        ' DateTime	: 1/15/2008 16:18
        ' Purpose	: Sets the Empirical Turn Angle Distribution file name.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property SetEmpiricalTADistributionFileState2() As String
            Set(ByVal Value As String)
                sETADS2 = Value
            End Set
        End Property 'SetEmpiricalTADistributionFileState2'

        '---------------------------------------------------------------------------------------
        ' Procedure	: TurnAngleIsRadians
        ' DateTime	: 11/16/2007 09:36
        ' Purpose	: If true tThe turn angle distribution is in radians, otherwise it is in
        '           :   degrees
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property TurnAngleIsRadians() As Boolean
            Set(ByVal Value As Boolean)
                TAIsRadians = Value
            End Set
        End Property 'TurnAngleIsRadians'

        '---------------------------------------------------------------------------------------
        ' Procedure	: InputUIDField
        ' DateTime	: 11/16/2007 09:34
        ' Purpose	: Unique ID field for input data.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property InputUIDField() As String
            Set(ByVal Value As String)
                sInUIDFld = Value
                ' The renamed value is used both to find the field in the input and to name the
                ' output fields. An input keyed by FID must therefore carry a field named RefFID,
                ' and the output never receives a field named OID, ID or FID.
                If sInUIDFld = "OID" Or sInUIDFld = "ID" Or sInUIDFld = "FID" Then
                    sInUIDFld = "Ref" & sInUIDFld
                End If
            End Set
        End Property 'InputUIDField'

        '---------------------------------------------------------------------------------------
        ' Procedure	: HabitatBiasRaster
        ' DateTime	: 3/6/2008 11:22
        ' Purpose	: Habitat/Movement bias raster where cell values are the relative 
        '           :   probability of moving into the cell.
        '           :   Values should range from 0 to 1 unless there are NoDataValues.
        '           :   Areas with 0 probability of selection should be left at 0 not
        '           :   changed to a NoDataValue.  This prevents problems if the paths cross
        '           :   a small region of zero probability values.
        '           :   Note that the site selection bias values are treated as the 
        '           :   acceptance probabilities for rejection sampling.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property HabitatBiasRaster() As RTRasterReader
            Set(ByVal value As RTRasterReader)
                ' In GeneratePath each cell value is compared with a uniform draw. A value of 0.3
                ' keeps roughly 30% of the candidate steps that land in that cell, and cells equal
                ' to NoDataValue reject every candidate.
                RRHabBias = value
            End Set
        End Property 'HabitatBiasRaster'

        '---------------------------------------------------------------------------------------
        ' Procedure	: BarrierRaster
        ' DateTime	: 8/12/2013 11:22
        ' Purpose	: Barrier raster where cells with values of 1 are "barrier" cells which
        '           :   simulated paths cannot cross.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property BarrierRaster() As RTRasterReader
            Set(ByVal value As RTRasterReader)
                ' Only a cell value of exactly 1 blocks a step, and only the cell the step lands
                ' in is tested.
                RRBarrier = value
            End Set
        End Property 'BarrierRaster'
        '---------------------------------------------------------------------------------------
        ' Procedure	: StartDateTime
        ' DateTime	: 4/24/2013 12:18
        ' Purpose	: Sets the start date and time for the simulated paths.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property StartDateTime() As String
            Set(ByVal value As String)
                ' CDate parses with the current culture, so the same text can give different dates
                ' on differently configured machines; text that cannot be parsed throws.
                StartDate = CDate(value)
            End Set
        End Property 'StartDateTime'
        '---------------------------------------------------------------------------------------
        ' Procedure	: StepIntervalSeconds
        ' DateTime	: 4/24/2013 12:20
        ' Purpose	: Sets the number of seconds for each movement step in the simulated paths.
        '---------------------------------------------------------------------------------------
        '
        Friend WriteOnly Property StepIntervalSeconds() As Integer
            Set(ByVal value As Integer)
                ' Each point's LOCDATE is the previous point's plus this many seconds. With 3600
                ' and 24 steps, the 25th point falls exactly one day after the start. A value of 0
                ' gives every point the same timestamp.
                StepInterval = value
            End Set
        End Property 'StepIntervalSeconds'
#End Region

#Region " Methods "

        '---------------------------------------------------------------------------------------
        ' Procedure	: CalculateSimpleCRW
        ' DateTime	: 8/9/2013 09:33
        ' Purpose	: Generates simulated correlated random walks that take into account the
        '           :   spatial distribution of favorable habitat.  This variation treats
        '           :   habitat as a simple Bernoulli process and will therefore complete
        '           :   steps even if the terminating location is located in unfavorable
        '           :   habitat.  The terminating location must however fall within the 
        '           :   boundary (or at least within the rectangular extent of the habitat
        '           :   grid).
        '---------------------------------------------------------------------------------------
        '
        Friend Function CalculateSimpleCRW() As Boolean

            'Declare variables
            Dim i As Integer, _
                FIDIn As Integer, _
                IterLoc As Integer, _
                FIDParL As Integer
            Dim upNoSteps As Integer, _
                fnSF As Integer

            'Check simulation parameter sources
            '----------------------------------------------------------------------
            upNoSteps = -1
            ' Validation does not return on the first problem. Each check logs a message and sets
            ' ErrorCode, so one run reports every missing setting before the ErrorCode test below
            ' returns False.
            If sSteps <> "" Then
                'Steps field is being used
                upNoSteps = FCIIn.FeatureClass.FindField(sSteps)
                If upNoSteps = -1 Then
                    'Specific steps field could not be found
                    MsgLog.AddMessage("The specified field of path lengths (number of steps) to generate could not be found: " & sSteps, SEMessageType.mtMessage)
                    ErrorCode = 200
                End If
            Else
                'Steps field blank check that number of steps has been specified
                If Steps < 1 Then
                    MsgLog.AddMessage("The number of steps per path to generate has not been specified.", SEMessageType.mtMessage)
                    ErrorCode = 300
                End If
            End If

            'Check feature class field names
            '----------------------------------------------------------------------
            'Unique id field
            FIDIn = FCIIn.FeatureClass.FindField(sInUIDFld)
            If FIDIn = -1 Then
                MsgLog.AddMessage("The specified unique ID field cannot be found in the input data source.", SEMessageType.mtMessage)
                ErrorCode = 600
            End If

            'Empirical step length distribution through habitat state 1
            ESLDS1.LoadFromFile(sESLDS1)
            ' Any message left by the loader, whatever its type, sets ErrorCode and so stops the
            ' run.
            For i = 0 To ESLDS1.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ESLDS1.MsgLog.MessageText(i), ESLDS1.MsgLog.MessageType(i))
                ErrorCode = 400
            Next

            'Empirical turn angle distribution through habitat state 1
            ETADS1.LoadFromFile(sETADS1)
            For i = 0 To ETADS1.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ETADS1.MsgLog.MessageText(i), ETADS1.MsgLog.MessageType(i))
                ErrorCode = 500
            Next

            'Empirical step length distribution through habitat state 2
            ESLDS2.LoadFromFile(sESLDS2)
            For i = 0 To ESLDS2.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ESLDS2.MsgLog.MessageText(i), ESLDS2.MsgLog.MessageType(i))
                ErrorCode = 600
            Next

            'Empirical turn angle distribution through habitat state 2
            ETADS2.LoadFromFile(sETADS2)
            For i = 0 To ETADS2.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ETADS2.MsgLog.MessageText(i), ETADS2.MsgLog.MessageType(i))
                ErrorCode = 700
            Next

            'Show error list box below
            If ErrorCode > 0 Then
                Return False
            End If

            'Main process
            '=================================================================================
            'Perform the following processes for every iteration on every input location
            'Step 1. Generate a correlated random walk path with n*iters steps
            'Step 2. Save each coordinate to the output feature class iters number of times

            'Control objects for the main process
            '-----------------------------------------------------------------------
            Dim InCur As IFeatureCursor = Nothing
            Dim op As IFeatureCursor = Nothing
            Dim opL As IFeatureCursor = Nothing
            Dim Bnd As IFeatureCursor = Nothing

            Dim ipL As IFeatureBuffer = Nothing
            Dim ipLFB As IFeatureBuffer
            Dim fnX As Integer, _
                fnY As Integer, _
                fnUID As Integer, _
                fnITER As Integer, _
                fnSTEP As Integer, _
                fnTA As Integer, _
                fnSL As Integer, _
                fnBR As Integer, _
                fnState As Integer, _
                fnLD As Integer
            Dim fnLUID As Integer, _
                fnLITER As Integer, _
                fnLSTEP As Integer, _
                fnLTA As Integer, _
                fnLSL As Integer, _
                fnLBR As Integer, _
                fnLState As Integer, _
                fnLLD As Integer
            Dim FeatIn As IFeature, _
                fTMP As IFeature
            Dim pPL As IPolyline, _
                pFP As IPoint, _
                pTP As IPoint, _
                p As IPoint
            Dim PathCoord As Double(,)
            Dim FeatCount As Integer
            Dim iRecCount As Integer
            Dim bOutEdit As Boolean = False, _
                bLineEdit As Boolean = False


            Try
                ' Only the first feature of the boundary source is used as the boundary.
                If bBnd Then
                    'Boundary info
                    Bnd = FCIBnd.GetFeatureCursor(Nothing)
                    fTMP = Bnd.NextFeature
                    If fTMP Is Nothing OrElse fTMP.Shape.IsEmpty Then
                        MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
                        ' Exit Try skips the remaining steps; the Finally block still runs and the
                        ' function returns False.
                        Exit Try
                    Else
                        ' ShapeCopy gives a geometry that outlives the release of fTMP below.
                        ' Simplifying makes the polygon topologically correct, which the Contains
                        ' tests in GeneratePath rely on.
                        BndPoly = CType(fTMP.ShapeCopy, IPolygon)
                        BndPoly.SimplifyPreserveFromTo()
                    End If
                    'Clean-up
                    ReleaseCOMObject(fTMP)
                    ReleaseCOMObject(Bnd)
                End If

                'Assign field numbers in the output table
                '----------------------------------------------------------------------
                'Output coordinates
                fnX = FCIOut.FeatureClass.FindField("X")
                fnY = FCIOut.FeatureClass.FindField("Y")
                'Unique id field
                fnUID = FCIOut.FeatureClass.FindField(sInUIDFld)
                'Iteration
                fnITER = FCIOut.FeatureClass.FindField("ITER")
                'Step
                fnSTEP = FCIOut.FeatureClass.FindField("STEP")
                'Turn angle
                fnTA = FCIOut.FeatureClass.FindField("TURNANGLE")
                'Step length
                fnSL = FCIOut.FeatureClass.FindField("STEPLENGTH")
                'Bearing
                fnBR = FCIOut.FeatureClass.FindField("BEARING")
                'Output state 
                fnState = FCIOut.FeatureClass.FindField("STATE")
                'Locdate
                fnLD = FCIOut.FeatureClass.FindField("LOCDATE")

                'Set the output fields if does not exist
                '-----------------------------------------------------------------------
                'Input coordinates
                If fnX = -1 Then
                    ' Missing output fields are created as needed, so an existing output class can
                    ' be reused with or without them.
                    fnX = AddNewField("X", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                If fnY = -1 Then
                    fnY = AddNewField("Y", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                'Unique id field
                If FCIIn.FeatureClass.Fields.Field(FIDIn).Type = esriFieldType.esriFieldTypeString Then
                    If fnUID = -1 Then
                        fnUID = AddNewField(sInUIDFld, FCIOut, FCIIn.FeatureClass.Fields.Field(FIDIn).Type, FCIIn.FeatureClass.Fields.Field(FIDIn).Length, 0)
                    End If
                Else
                    If fnUID = -1 Then
                        fnUID = AddNewField(sInUIDFld, FCIOut, FCIIn.FeatureClass.Fields.Field(FIDIn).Type, 0, 0)
                    End If
                End If
                If fnUID = -1 Then
                    fnUID = AddNewField(sInUIDFld, FCIOut, FCIIn.FeatureClass.Fields.Field(FIDIn).Type, 0, 0)
                End If
                'Iteration
                If fnITER = -1 Then
                    fnITER = AddNewField("ITER", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                'Step
                If fnSTEP = -1 Then
                    fnSTEP = AddNewField("STEP", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                'Turn angle
                If fnTA = -1 Then
                    fnTA = AddNewField("TURNANGLE", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                'Step length
                If fnSL = -1 Then
                    fnSL = AddNewField("STEPLENGTH", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                'Bearing
                If fnBR = -1 Then
                    fnBR = AddNewField("BEARING", FCIOut, esriFieldType.esriFieldTypeDouble, 0, 0)
                End If
                'Output state
                If fnState = -1 Then
                    ' STATE only holds 1 or 2, so a small integer is enough.
                    fnState = AddNewField("STATE", FCIOut, esriFieldType.esriFieldTypeSmallInteger, 0, 0)
                End If
                'Locdate
                If fnLD = -1 Then
                    fnLD = AddNewField("LOCDATE", FCIOut, esriFieldType.esriFieldTypeDate, 0, 0)
                End If

                If OutLines Then
                    'Assign field numbers in the output line table
                    '----------------------------------------------------------------------
                    'Unique id field
                    fnLUID = FCILine.FeatureClass.FindField(sInUIDFld)
                    'Iteration
                    fnLITER = FCILine.FeatureClass.FindField("ITER")
                    'Step 
                    fnLSTEP = FCILine.FeatureClass.FindField("STEP")
                    'Turn angle
                    fnLTA = FCILine.FeatureClass.FindField("TURNANGLE")
                    'Step length
                    fnLSL = FCILine.FeatureClass.FindField("STEPLENGTH")
                    'Bearing
                    fnLBR = FCILine.FeatureClass.FindField("BEARING")
                    'State
                    fnLState = FCILine.FeatureClass.FindField("STATE")
                    'Locdate
                    fnLLD = FCILine.FeatureClass.FindField("LOCDATE")

                    'Set the output fields if does not exist
                    '-----------------------------------------------------------------------
                    'Unique id field
                    If FCIIn.FeatureClass.Fields.Field(FIDIn).Type = esriFieldType.esriFieldTypeString Then
                        If fnLUID = -1 Then
                            fnLUID = AddNewField(sInUIDFld, FCILine, FCIIn.FeatureClass.Fields.Field(FIDIn).Type, FCIIn.FeatureClass.Fields.Field(FIDIn).Length, 0)
                        End If
                    Else
                        If fnLUID = -1 Then
                            fnLUID = AddNewField(sInUIDFld, FCILine, FCIIn.FeatureClass.Fields.Field(FIDIn).Type, 0, 0)
                        End If
                    End If
                    'Iteration
                    If fnLITER = -1 Then
                        fnLITER = AddNewField("ITER", FCILine, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    'Step
                    If fnLSTEP = -1 Then
                        fnLSTEP = AddNewField("STEP", FCILine, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    'Turn angle 
                    If fnLTA = -1 Then
                        fnLTA = AddNewField("TURNANGLE", FCILine, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    'Step length
                    If fnLSL = -1 Then
                        fnLSL = AddNewField("STEPLENGTH", FCILine, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    'Bearing
                    If fnLBR = -1 Then
                        fnLBR = AddNewField("BEARING", FCILine, esriFieldType.esriFieldTypeDouble, 0, 0)
                    End If
                    'State 
                    If fnLState = -1 Then
                        fnLState = AddNewField("STATE", FCILine, esriFieldType.esriFieldTypeSmallInteger, 0, 0)
                    End If
                    'Locdate
                    If fnLLD = -1 Then
                        fnLLD = AddNewField("LOCDATE", FCILine, esriFieldType.esriFieldTypeDate, 0, 0)
                    End If
                End If


                'STEP 1. Set and initialize the simulated start location feature cursor and the next input feature object
                '======================================================================
                InCur = FCIIn.GetFeatureCursor(Nothing)
                ' The first feature is read before the loop and the loop ends when NextFeature
                ' returns Nothing. An empty input writes nothing and still returns True.
                FeatIn = InCur.NextFeature 'Get first input feature to use for initial extent

                'STEP 2. Set the output step point feature cursor and output feature buffer
                '======================================================================
                'Set cursor and buffer
                op = FCIOut.FeatureClass.Insert(True)
                ipLFB = FCIOut.FeatureClass.CreateFeatureBuffer
                FCIOut.StartEditing()
                ' Paired with StopLoadOnlyMode and StopEditing below, which are called in the
                ' reverse order.
                FCIOut.StartLoadOnlyMode()
                bOutEdit = True

                If OutLines Then
                    'STEP 2. Set the output step point feature cursor and output feature buffer
                    '======================================================================
                    'Set cursor and buffer
                    opL = FCILine.FeatureClass.Insert(True)
                    ipL = FCILine.FeatureClass.CreateFeatureBuffer
                    FCILine.StartEditing()
                    FCILine.StartLoadOnlyMode()
                    bLineEdit = True
                End If

                'Generate paths
                '======================================================================
                If InPnts Then
                    'Input location data is point data
                    '----------------------------------------------------------------------
                    'Set total feature count
                    FeatCount = (Iters * FCIIn.FeatureCount)

                    'Process start locations
                    StatusMessage = "Simulating paths..."
                    iRecCount = 0
                    Do Until FeatIn Is Nothing
                        ' Features without geometry write nothing, but they are still released and
                        ' stepped past below.
                        If FeatIn.Shape Is Nothing OrElse _
                          FeatIn.Shape.IsEmpty Then
                            'Do nothing
                        Else
                            p = CType(FeatIn.Shape, IPoint)

                            If p IsNot Nothing Then
                                If upNoSteps <> -1 Then
                                    ' Steps is overwritten for each feature and is also what
                                    ' GeneratePath sizes its arrays from. With a steps field, the
                                    ' value left after the run is that of the last feature.
                                    Steps = CType(FeatIn.Value(upNoSteps), Integer)
                                End If
                                If Steps > 0 Then
                                    ' fnSF counts rows inserted since the last flush. It can
                                    ' restart at 0 for each start location because every location
                                    ' ends with an unconditional flush.
                                    fnSF = 0 'Set feature counter to 0
                                    FIDParL = 0

                                    'Iterations
                                    For IterLoc = 1 To Iters
                                        iRecCount += 1
                                        ' FeatCount is Iters times the number of input features.
                                        ' With 10 start points and 5 iterations it is 50, and the
                                        ' 13th path reports 26%. Failed paths are counted too.
                                        InformProgress(CType(Int((iRecCount * 100 / FeatCount)), Int32))

                                        'Generate a track
                                        PathCoord = GeneratePath(p.X, p.Y)

                                        ' A failed path is logged and skipped; the remaining
                                        ' iterations and features continue.
                                        If PathCoord Is Nothing Then
                                            MsgLog.AddMessage("Path could not be simulated. It is likely that the parameters/settings provided are logically inconsistent, or were so restrictive that " & _
                                                "a path could not be generated in a reasonable number of attempts (" & G_MAX_ATTEMPTS & ").", SEMessageType.mtError)
                                        Else

                                            'Generate output
                                            For i = 0 To PathCoord.GetUpperBound(0)
                                                'Write feature to the output
                                                pFP = New ESRI.ArcGIS.Geometry.Point
                                                pFP.X = PathCoord(i, 0)
                                                pFP.Y = PathCoord(i, 1)
                                                'Assign shape
                                                ipLFB.Shape = pFP
                                                'Assign values
                                                ipLFB.Value(fnUID) = FeatIn.Value(FIDIn)
                                                ipLFB.Value(fnX) = PathCoord(i, 0)
                                                ipLFB.Value(fnY) = PathCoord(i, 1)
                                                ipLFB.Value(fnITER) = IterLoc
                                                ' STEP is 1-based and the start location itself is
                                                ' written as STEP 1, so a path of n steps gives n +
                                                ' 1 point rows.
                                                ipLFB.Value(fnSTEP) = i + 1
                                                ipLFB.Value(fnTA) = PathCoord(i, 2)
                                                ipLFB.Value(fnSL) = PathCoord(i, 3)
                                                ipLFB.Value(fnBR) = PathCoord(i, 4)
                                                ipLFB.Value(fnState) = PathCoord(i, 5)
                                                ' CoordDate rows match Coords rows, so the LOCDATE
                                                ' of STEP k is StartDate plus (k - 1) * StepInterval
                                                ' seconds.
                                                ipLFB.Value(fnLD) = CoordDate(i)
                                                ' The same feature buffer is reused for every row;
                                                ' every field is reassigned before each insert.
                                                op.InsertFeature(ipLFB)
                                                fnSF += 1

                                                If fnSF = 500 Then
                                                    op.Flush()
                                                    fnSF = 0
                                                End If
                                            Next i

                                            If OutLines Then
                                                'Set output polylines
                                                For i = 0 To PathCoord.GetUpperBound(0) - 1
                                                    'Write feature to the output
                                                    pPL = New ESRI.ArcGIS.Geometry.Polyline
                                                    pFP = New ESRI.ArcGIS.Geometry.Point
                                                    pTP = New ESRI.ArcGIS.Geometry.Point

                                                    'Set From and To point
                                                    pFP.X = PathCoord(i, 0)
                                                    pFP.Y = PathCoord(i, 1)
                                                    pTP.X = (PathCoord(i + 1, 0))
                                                    pTP.Y = (PathCoord(i + 1, 1))
                                                    pPL.FromPoint = pFP
                                                    pPL.ToPoint = pTP

                                                    'Assign shape
                                                    ipL.Shape = pPL
                                                    'Assign values
                                                    ipL.Value(fnLUID) = FeatIn.Value(FIDIn)
                                                    ipL.Value(fnLITER) = IterLoc
                                                    ipL.Value(fnLSTEP) = i + 1
                                                    ' Each segment carries the turn angle, step length
                                                    ' and bearing stored on its to point, the state of
                                                    ' its from point, and its LOCDATE is that point's time.
                                                    ipL.Value(fnLTA) = PathCoord(i + 1, 2)
                                                    ipL.Value(fnLSL) = PathCoord(i + 1, 3)
                                                    ipL.Value(fnLBR) = PathCoord(i + 1, 4)
                                                    ipL.Value(fnLState) = PathCoord(i, 5)
                                                    ipL.Value(fnLLD) = CoordDate(i)
                                                    'Insert recod
                                                    opL.InsertFeature(ipL)
                                                    fnSF += 1

                                                    If fnSF = 500 Then
                                                        opL.Flush()
                                                        fnSF = 0
                                                    End If
                                                Next i
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If

                        ' Flushing after each start location limits the number of buffered rows,
                        ' however long the paths are.
                        op.Flush()
                        If OutLines Then
                            opL.Flush()
                        End If

                        ' Each input feature is released before the next is fetched, so COM
                        ' references do not pile up over large inputs.
                        ReleaseCOMObject(FeatIn)
                        'Get the next feature
                        FeatIn = InCur.NextFeature
                    Loop
                End If

                ' Reached only when no exception was thrown.
                bOutEdit = False
                FCIOut.StopLoadOnlyMode()
                FCIOut.StopEditing()

                If OutLines Then
                    bLineEdit = False
                    FCILine.StopLoadOnlyMode()
                    FCILine.StopEditing()
                End If

                Return True

            Catch ex As Exception
                ' After the error is shown, control leaves the Try and the function returns the
                ' default False.
                ShowErrorMessage(ex)
            Finally
                'Clean-up
                ReleaseCOMObject(InCur)
                ReleaseCOMObject(op)
                ReleaseCOMObject(opL)
                If bOutEdit Then
                    FCIOut.StopLoadOnlyMode()
                    FCIOut.StopEditing()
                End If
                If bLineEdit Then
                    FCILine.StopLoadOnlyMode()
                    FCILine.StopEditing()
                End If
                If bBnd Then
                    ReleaseCOMObject(Bnd)
                End If

                ' Status and progress are reset whether the run succeeded or failed.
                StatusMessage = ""
                InformProgress(0)

            End Try
        End Function

        '---------------------------------------------------------------------------------------------
        ' Procedure	: GeneratePath
        ' DateTime	: 8/9/2013
        ' Purpose	: Generates a simulated correlated random walk and returns a 2-dimensional array
        '           :     of coordinates, turn angles, step lengths, bearings and habitat states.  
        '---------------------------------------------------------------------------------------------
        '
        Private Function GeneratePath( _
                       ByVal StartX As Double, _
                       ByVal StartY As Double _
                       ) As Double(,)


            'Declare primitive variables
            '-----------------------------------------------
            Dim bKeep As Boolean
            Dim j As Double
            Dim i As Integer
            Dim iFails As Integer

            'Declare object variables
            '-----------------------------------------------
            Dim RndPnt As IPoint
            Dim rRelOp As IRelationalOperator
            Dim dInitAng() As Double

            'Initialize variables
            '-----------------------------------------------
            ReDim Coords(Steps, 5)
            ' dInitAng holds the last bearing taken in each state, indexed by the state value less one. A
            ' turn angle is applied to that state's previous heading, not simply to the heading of
            ' the last step.
            ReDim dInitAng(1)
            ReDim CoordDate(Steps)
            Coords(0, 0) = StartX
            Coords(0, 1) = StartY
            ' -999 marks the absence of a turn angle at the start point.
            Coords(0, 2) = -999
            ' Row 0's step length and bearing are only written to the output; the first step draws
            ' its own values.
            Coords(0, 3) = ESLDS1.NextValue 'always use habitat 1 assumption for the start
            Coords(0, 5) = 1
            If TAIsRadians Then
                ' The starting bearings are uniform over a full circle, in the same unit as the
                ' turn angle distributions.
                Coords(0, 4) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
                'Habit 1
                dInitAng(0) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
                'Habitat 2
                dInitAng(1) = 2 * System.Math.PI * G_MASTER_RANDOM.NextDouble
            Else
                'Degrees
                Coords(0, 4) = 360 * G_MASTER_RANDOM.NextDouble
                'Habit 1
                dInitAng(0) = 360 * G_MASTER_RANDOM.NextDouble
                'Habitat 2
                dInitAng(1) = 360 * G_MASTER_RANDOM.NextDouble
            End If
            bKeep = False   'Initialize failure flag
            CoordDate(0) = StartDate
            For i = 1 To Steps
                ' Timestamps depend only on StartDate and StepInterval, not on the step lengths.
                ' With a start at midnight and 3600 seconds, points fall at 00:00, 01:00, 02:00
                ' and so on.
                CoordDate(i) = DateAdd(DateInterval.Second, StepInterval, CoordDate(i - 1))
            Next
            '----------------------------------------------------------------------------------------------------------------------------------------------------------

            'Alternative Procedure - attempt to create the whole path by sampling data and then fails if anypart of the path crosses prohibited areas or falls
            '                        outside the extent of the habitat bias surface.  This seems to be a less likely to fail than the alternate procedure,
            '                        particularly when the habitat selection kernel strongly favors large turn angles and prohibited habitat areas are 
            '                        surrounded by favorable habitat on all sides.  In that scenario the simpler alternative process will have high chance 
            '                        of failure when starting close to a 'barrier'.
            'Get random turn angles and step lengths that fall within the boundary
            rRelOp = BndPoly
            iFails = 0
            Try
                RndPnt = New ESRI.ArcGIS.Geometry.Point
                RndPnt.PutCoords(StartX, StartY)

                ' A start outside the boundary returns Nothing at once, without using any
                ' attempts.
                If rRelOp IsNot Nothing AndAlso Not rRelOp.Contains(RndPnt) Then
                    Return Nothing
                End If

                If TAIsRadians Then
                    'Turn angles are radians so convert with addradians function'
                    For i = 1 To Steps
                        'Generate valid candidate step
                        Do
                            'Get step length
                            bKeep = True
                            ' Turn angle and step length come from the distributions for the
                            ' previous point's state, so the state assigned after a step governs
                            ' the next step.
                            If Coords(i - 1, 5) = 1 Then
                                Coords(i, 2) = ETADS1.NextValue
                                Coords(i, 3) = ESLDS1.NextValue
                            Else
                                Coords(i, 2) = ETADS2.NextValue
                                Coords(i, 3) = ESLDS2.NextValue
                            End If
                            ' The new bearing is the state's previous bearing combined with the
                            ' drawn turn angle by AddRadians.
                            Coords(i, 4) = AddRadians(dInitAng(CType(Coords(i - 1, 5), Integer) - 1), Coords(i, 2))
                            ' The candidate is the previous point moved by the drawn step length
                            ' along the new bearing.
                            RndPnt = GetPointFromRadians(Coords(i - 1, 0), Coords(i - 1, 1), Coords(i, 4), Coords(i, 3))

                            ' The checks run in a fixed order: boundary, grid NoData, bias draw,
                            ' barrier. NoData must be tested before the bias draw, because a large
                            ' positive NoDataValue would otherwise pass it.
                            If rRelOp Is Nothing OrElse rRelOp.Contains(RndPnt) Then
                                'Inside analysis boundary
                                j = CDbl(RRHabBias.GetCellValue(RndPnt.X, RndPnt.Y))
                                ' This is an exact equality test against the reader's NoDataValue.
                                If j = RRHabBias.NoDataValue Then
                                    'Outside extent
                                    bKeep = False   'Try again
                                ElseIf j < G_MASTER_RANDOM.NextDouble Then
                                    'Habitat is not preferred
                                    bKeep = False   'Try again
                                ElseIf RRBarrier.GetCellValue(RndPnt.X, RndPnt.Y) = 1 Then
                                    'Barrier cell
                                    bKeep = False   'Try again
                                End If
                            Else
                                'Outside boundary - try again
                                bKeep = False
                            End If

                            ' iFails counts consecutive rejections of the current step and is
                            ' reset after each accepted step. G_MAX_ATTEMPTS therefore limits each
                            ' step, not the whole path, and exceeding it discards the part of the
                            ' path already built.
                            If Not bKeep Then
                                iFails += 1
                                If iFails > G_MAX_ATTEMPTS Then
                                    'Exit the function immediately
                                    Return Nothing
                                End If
                            End If
                        Loop Until bKeep

                        iFails = 0
                        Coords(i, 0) = RndPnt.X
                        Coords(i, 1) = RndPnt.Y
                        ' The accepted bearing becomes the heading memory for the state the step
                        ' was taken from.
                        dInitAng(CType(Coords(i - 1, 5), Integer) - 1) = Coords(i, 4)

                        If G_MASTER_RANDOM.NextDouble < 0.5 Then
                            Coords(i, 5) = 1
                        Else
                            Coords(i, 5) = 2
                        End If
                    Next

                Else
                    'Turn angles are in degrees        
                    For i = 1 To Steps
                        'Generate valid candidate step
                        Do
                            'Get step length
                            bKeep = True
                            ' The degree branch mirrors the radian branch check for check, using
                            ' AddDegrees and GetPointFromBearing; changes to one branch need the
                            ' same change in the other.
                            If Coords(i - 1, 5) = 1 Then
                                Coords(i, 2) = ETADS1.NextValue
                                Coords(i, 3) = ESLDS1.NextValue
                            Else
                                Coords(i, 2) = ETADS2.NextValue
                                Coords(i, 3) = ESLDS2.NextValue
                            End If
                            Coords(i, 4) = AddDegrees(dInitAng(CType(Coords(i - 1, 5), Integer) - 1), Coords(i, 2))
                            RndPnt = GetPointFromBearing(Coords(i - 1, 0), Coords(i - 1, 1), Coords(i, 4), Coords(i, 3))
                            If rRelOp Is Nothing OrElse rRelOp.Contains(RndPnt) Then
                                'Inside analysis boundary
                                j = CDbl(RRHabBias.GetCellValue(RndPnt.X, RndPnt.Y))
                                If j = RRHabBias.NoDataValue Then
                                    'Outside extent
                                    bKeep = False   'Try again
                                ElseIf j < G_MASTER_RANDOM.NextDouble Then
                                    'Habitat is not preferred
                                    bKeep = False   'Try again
                                ElseIf RRBarrier.GetCellValue(RndPnt.X, RndPnt.Y) = 1 Then
                                    'Barrier cell
                                    bKeep = False   'Try again
                                End If
                            Else
                                'Outside boundary - try again
                                bKeep = False
                            End If

                            If Not bKeep Then
                                iFails += 1
                                If iFails > G_MAX_ATTEMPTS Then
                                    'Exit the function immediately
                                    Return Nothing
                                End If
                            End If
                        Loop Until bKeep

                        ' iFails is reset here as well, so each step starts with the full
                        ' G_MAX_ATTEMPTS allowance.
                        iFails = 0
                        Coords(i, 0) = RndPnt.X
                        Coords(i, 1) = RndPnt.Y
                        dInitAng(CType(Coords(i - 1, 5), Integer) - 1) = Coords(i, 4)

                        If G_MASTER_RANDOM.NextDouble < 0.5 Then
                            Coords(i, 5) = 1
                        Else
                            Coords(i, 5) = 2
                        End If
                    Next
                End If
                ' The last point's turn angle, step length and bearing are written as -999, the
                ' marker also used for the start's turn angle; its coordinates and state are kept.
                ' Line output reads this row for the final segment, which so carries -999 too.
                Coords(Steps, 2) = -999
                Coords(Steps, 3) = -999
                Coords(Steps, 4) = -999

                'Clean-up
                rRelOp = Nothing

                Return Coords

            Catch ex As Exception
                ' Throw rethrows with the original stack trace, so the handler in
                ' CalculateSimpleCRW reports where the failure happened.
                Throw
            End Try

        End Function 'GeneratePath'

#End Region

    End Class 'MMTwoStateHabBiasBarriers'
End Namespace
