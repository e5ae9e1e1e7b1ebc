Imports GardaTia.RENVILIA.Math
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

''' <summary>
''' Simulates movement paths from point start locations, writing one point per step and, optionally,
''' one line per consecutive pair of points. The setters must be called before a Calculate method,
''' and settings persist between runs.
''' </summary>
Friend Class MMRandomWalks
  Inherits BTProgressMonitor

#Region "Declarations"
  Dim InPnts As Boolean = False
  Dim InPolys As Boolean = False
  Dim OutLines As Boolean = False
  Dim FCIIn, FCIOut, FCILine As UTFeatureClassInterface
  Dim Iters As Integer = 1
  Dim Steps As Integer
  Dim sSteps As String = ""
  Dim TAIsRadians As Boolean = False
  Dim sInUIDFld As String
  Dim BndPoly As ESRI.ArcGIS.Geometry.IPolygon
  Dim bBnd As Boolean = False
  Dim FCIBnd As UTFeatureClassInterface
  ''' <summary>
  ''' RNT is supplied through SetTurnAnglePDF and RNS through SetStepLengthPDF. The same generators
  ''' are passed to every path generated in a run.
  ''' </summary>
  Dim RNT, RNS As RandomNumberGenerator
#End Region

#Region "Propertiess"
  Friend Property Iterations() As Integer
    Get
      Return (Iters)
    End Get
    Set(ByVal Value As Integer)
      ' Values below 1 are ignored, so Iterations keeps its last valid value, which is 1
      ' initially.
      If Value > 0 Then Iters = Value
    End Set
  End Property
  Friend Property StepsConstant() As Integer
    Get
      Return (Steps)
    End Get
    Set(ByVal Value As Integer)
      ' A positive constant replaces any steps field. Zero or negative values are ignored and
      ' leave both settings unchanged.
      If Value > 0 Then
        Steps = Value
        sSteps = ""
      End If
    End Set
  End Property
  Friend Property StepsField() As String
    Get
      Return (sSteps)
    End Get
    Set(ByVal Value As String)
      ' Choosing a field clears the constant. An empty name leaves neither set, which the
      ' Calculate methods report as error code 300.
      sSteps = Value
      Steps = 0
    End Set
  End Property
  Friend WriteOnly Property OutputPointFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      ' Nothing is ignored, so the previously set output class stays in use.
      If Not Value Is Nothing Then FCIOut = Value
    End Set
  End Property
  Friend WriteOnly Property OutputLineFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Not Value Is Nothing Then
        FCILine = Value
        ' Line output is produced only once a line class has been supplied, and passing Nothing
        ' does not switch it off.
        OutLines = True
      End If
    End Set
  End Property
  Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Not Value Is Nothing Then
        FCIIn = Value
        ' The input shape type is checked here, so an unsupported type records error 100, and that
        ' error later blocks every Calculate method.
        If FCIIn.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
          InPolys = True
        ElseIf FCIIn.FeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
          InPnts = True
        Else
          MsgLog.AddMessage("Input feature data source is not point or polygon shape type and is therefore not supported.", SEMessageType.mtError)
          ErrorCode = 100
        End If
      End If
    End Set
  End Property
  Friend WriteOnly Property BoundaryFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Not Value Is Nothing Then
        ' Only a polygon class is accepted as a boundary. Any other type records error 200 and
        ' leaves bBnd false.
        If Value.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
          FCIBnd = Value
          bBnd = True
        Else
          MsgLog.AddMessage("Boundary feature data source is not of polygon shape type and is therefore not supported.", SEMessageType.mtError)
          ErrorCode = 200
        End If
      End If
    End Set
  End Property
  Friend WriteOnly Property SetTurnAnglePDF() As RandomNumberGenerator
    Set(ByVal Value As RandomNumberGenerator)
      RNT = Value
    End Set
  End Property
  Friend WriteOnly Property SetStepLengthPDF() As RandomNumberGenerator
    Set(ByVal Value As RandomNumberGenerator)
      RNS = Value
    End Set
  End Property
  Friend WriteOnly Property TurnAngleIsRadians() As Boolean
    Set(ByVal Value As Boolean)
      TAIsRadians = Value
    End Set
  End Property
  Friend WriteOnly Property InputUIDField() As String
    Set(ByVal Value As String)
      sInUIDFld = Value
    End Set
  End Property
#End Region

#Region "Methods"
  ''' <summary>
  ''' Simple correlated random walk from each start point, repeated Iterations times per point and
  ''' optionally kept inside the first boundary polygon.
  ''' </summary>
  Friend Function CalculateSimpleCRW() As Long
    Dim sVals As Double(,)
    Dim i, j, k, l As Integer      'counters
    Dim lSteps As Integer = -1      'the number of steps to execute
    Dim IDIdx As Integer          'the index of the unique id field in the input feature class
    Dim OIDIdx As Integer         'the index of the unique id field in the output point data set
    Dim XIdx As Integer           'the index of the x coordinate field
    Dim YIdx As Integer           'the index of the y coordinate field
    Dim TIdx As Integer           'the index of the turning angle field
    Dim SIdx As Integer           'the index of the step length field
    Dim BIdx As Integer           'the index of the bearing filed
    Dim ITIdx As Integer        'the index of the iteration field
    Dim STIdx As Integer        'the index of the step (of the iteration) field
    Dim OIDIdxL As Integer
    Dim BIdxL As Integer        'the index of the bearing field for the output line data set
    Dim SIdxL As Integer        'the index of the step length field for the output line data set
    Dim TIdxL As Integer        'the index of the turning angle field for the output line data set
    Dim ITIdxL As Integer       'the index of the iteration field for the output line data set
    Dim STIdxL As Integer       'the index of the step field for the output line data set
    Dim MgrOut As UTFieldManager 'Field manager used in the creation of the output datasets
    Dim FBOut, FBOutL As IFeatureBuffer      'feature buffers for the output data sets
    Dim FCurAtt As IFeature       'temporary feature
    Dim FCursIn, FCursBnd, FCursOut, FCursOutL As IFeatureCursor  'input, boundary, and output cursors
    Dim FLatest As IFeature       'the latest feature from the cursor
    Dim pLine As ESRI.ArcGIS.Geometry.IPolyline 'A temp polyline feature
    Dim pPntCur, pPntOld, pFP, pTP As ESRI.ArcGIS.Geometry.IPoint  'x,y locations of beginning and ending points of path segment
    Dim pRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator 'A relational operator
    Dim UID As Integer
    Dim Total As Integer
    Dim NumPath As Long = 0
    Dim bEdit As Boolean = False
    Dim bEditL As Boolean = False

    ' StepsConstant and StepsField clear each other, so only the one set last is in effect. With
    ' neither set, Steps is 0 and fails the Steps < 1 test.
    If sSteps <> "" Then
      lSteps = FCIIn.FeatureClass.FindField(sSteps)
      If lSteps = -1 Then
        MsgLog.AddMessage("The specified field of path lengths (number of steps) to generate could not be found: " & sSteps, SEMessageType.mtError)
        ErrorCode = 200
        Return (0)
      End If
    ElseIf Steps < 1 Then
      MsgLog.AddMessage("The number of steps per path to generate has not been specified.", SEMessageType.mtError)
      ErrorCode = 300
      Return (0)
    End If
    ' The input ID value is copied to every output point and line so that each path can be joined
    ' back to its start location.
    IDIdx = FCIIn.FeatureClass.FindField(sInUIDFld)
    If IDIdx = -1 Then
      MsgLog.AddMessage("The specified unique ID field cannot be found in the input data source.", SEMessageType.mtError)
      ErrorCode = 600
      Return (0)
    End If
    ' Errors recorded by the setters (100 for an unsupported input shape type, 200 for a
    ' non-polygon boundary) stop the run here, before any output is opened.
    If ErrorCode > 0 AndAlso ErrorCode <> 2000 Then Return (0)

    'Set up some variables we use through the method to their initial value
    FCursIn = Nothing
    FCursBnd = Nothing
    FCursOutL = Nothing
    FCursOut = Nothing
    FBOutL = Nothing
    MgrOut = New UTFieldManager(MsgLog)
    Try
      ' Only the first feature of the boundary source is used. When it is missing or empty, Exit
      ' Try skips all output, and the method returns 0 after the Finally block.
      If bBnd Then
        FCursBnd = FCIBnd.GetFeatureCursor(Nothing)
        FCurAtt = FCursBnd.NextFeature
        If FCurAtt Is Nothing Then
          MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
          Exit Try
        ElseIf FCurAtt.Shape.IsEmpty Then
          MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
          Exit Try
        Else
          ' ShapeCopy gives a geometry independent of the feature, so the polygon stays usable
          ' after the feature and cursor are released just below.
          BndPoly = CType(FCurAtt.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)
          Initialization.ReleaseCOMObject(FCurAtt)
          Initialization.ReleaseCOMObject(FCursBnd)
        End If
      End If
      'Figure out which fields we have in the output data set
      MgrOut.FeatureClassInterface = FCIOut
      XIdx = MgrOut.GetFieldIndex("X", esriFieldType.esriFieldTypeDouble, "", 30)
      YIdx = MgrOut.GetFieldIndex("Y", esriFieldType.esriFieldTypeDouble, "", 30)
      ' The output ID field takes the same name as the input ID field and is requested as an
      ' integer field.
      OIDIdx = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
      ITIdx = MgrOut.GetFieldIndex("ITER", esriFieldType.esriFieldTypeInteger, "", 30)
      STIdx = MgrOut.GetFieldIndex("STEP", esriFieldType.esriFieldTypeInteger, "", 30)
      TIdx = MgrOut.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
      SIdx = MgrOut.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
      BIdx = MgrOut.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
      XIdx = FCIOut.FeatureClass.FindField("X")
      YIdx = FCIOut.FeatureClass.FindField("Y")
      OIDIdx = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
      ITIdx = FCIOut.FeatureClass.FindField("ITER")
      STIdx = FCIOut.FeatureClass.FindField("STEP")
      TIdx = FCIOut.FeatureClass.FindField("TURNANGLE")
      SIdx = FCIOut.FeatureClass.FindField("STEPLENGTH")
      BIdx = FCIOut.FeatureClass.FindField("BEARING")
      If OutLines Then
        ' Now figure out which relevant fields we have in the output line data set.
        MgrOut.FeatureClassInterface = FCILine
        OIDIdxL = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
        ITIdxL = MgrOut.GetFieldIndex("ITER", esriFieldType.esriFieldTypeInteger, "", 30)
        STIdxL = MgrOut.GetFieldIndex("STEP", esriFieldType.esriFieldTypeInteger, "", 30)
        TIdxL = MgrOut.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
        SIdxL = MgrOut.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
        BIdxL = MgrOut.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
        OIDIdxL = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
        ITIdxL = FCILine.FeatureClass.FindField("ITER")
        STIdxL = FCILine.FeatureClass.FindField("STEP")
        TIdxL = FCILine.FeatureClass.FindField("TURNANGLE")
        SIdxL = FCILine.FeatureClass.FindField("STEPLENGTH")
        BIdxL = FCILine.FeatureClass.FindField("BEARING")
      End If

      FCursIn = FCIIn.GetFeatureCursor(Nothing)  'Get a cursor to step through the input dataset
      FLatest = FCursIn.NextFeature 'Get the first feature

      ' Insert cursors are opened with buffering on, so features can stay in memory until Flush.
      ' The periodic and per-location flushes bound how many are held.
      FCursOut = FCIOut.FeatureClass.Insert(True) 'Get an insert cursor for the output dataset
      FBOut = FCIOut.FeatureClass.CreateFeatureBuffer
      ' Turn on edit operation and start load only
      FCIOut.StartEditing()
      FCIOut.StartLoadOnlyMode()
      bEdit = True

      If OutLines Then
        FCursOutL = FCILine.FeatureClass.Insert(True) 'Get an insert cursor for the output polyline dataset
        FBOutL = FCILine.FeatureClass.CreateFeatureBuffer
        FCILine.StartEditing()
        FCILine.StartLoadOnlyMode()
        bEditL = True
      End If
      ' Paths are simulated only for point input. With any other input shape no features are
      ' written and NumPath stays 0.
      If InPnts Then
        Total = (Iters * FCIIn.FeatureCount)
        StatusMessage = "Simulating paths..."
        k = 0
        While Not FLatest Is Nothing
          ' ErrorCode is reset for every start location so that a 2000 from a skipped location
          ' does not suppress the next one. After the run it holds the state of the last location
          ' read.
          ErrorCode = BTErrorCodes.NoError
          If Not FLatest.Shape Is Nothing Then 'or empty then
            If FLatest.Shape.IsEmpty = False Then
              pPntCur = CType(FLatest.Shape, ESRI.ArcGIS.Geometry.IPoint)
              If Not pPntCur Is Nothing Then
                ' The per-feature step count overwrites the Steps member, so after a run
                ' StepsConstant returns the last value read. CInt rounds a fractional value, and a
                ' Null value raises an exception that ends the whole run through the Catch block.
                If lSteps <> -1 Then Steps = CInt(FLatest.Value(lSteps))
                If bBnd Then
                  ' Relational operators expect simple geometry, so the boundary is simplified
                  ' before the containment test. A start point lying exactly on the boundary line
                  ' is not contained and is skipped.
                  BndPoly.SimplifyPreserveFromTo()
                  pRelOp = CType(BndPoly, ESRI.ArcGIS.Geometry.IRelationalOperator)
                  If Not pRelOp.Contains(pPntCur) Then
                    MsgLog.AddMessage("The boundary polygon does not contain the current start location. Skipping this start location (ID: " & FLatest.Value(IDIdx), SEMessageType.mtWarning)
                    ErrorCode = 2000
                  End If
                End If
                ' Start locations with a step count of zero or less, or lying outside the
                ' boundary, are skipped without output, and their iterations are never counted in
                ' k.
                If (Steps > 0) And (ErrorCode = BTErrorCodes.NoError) Then
                  l = 0
                  UID = 0

                  For i = 1 To Iters
                    k += 1 'Iter
                    ' Total is Iters times the input feature count. For example, 10 iterations
                    ' over 50 start points gives 500, and k = 125 reports 25 percent. Skipped
                    ' locations never advance k, so the bar may end below 100.
                    InformProgress(CInt(Int((k * 100) / Total)))           'deal with the progress bar

                    If bBnd Then
                      sVals = MMFunctions.GenerateSimpleCRWWithAbsoluteBoundary(pPntCur.X, pPntCur.Y, RNS, RNT, Steps, BndPoly, TAIsRadians)
                    Else
                      sVals = MMFunctions.GenerateSimpleCRW(pPntCur.X, pPntCur.Y, RNS, RNT, Steps, TAIsRadians)
                    End If
                    ' A failed path is logged and skipped, and the remaining iterations for the
                    ' same start location still run.
                    If sVals Is Nothing Then
                      MsgLog.AddMessage("Path could not be simulated. It is likely that the parameters/settings provided are logically inconsistent, or were so restrictive that a path could not be generated in a reasonable number of attempts (" & CStr(Initialization.G_MAX_ATTEMPTS) & ").", SEMessageType.mtError)
                    Else
                      ' Each row of sVals is one location: column 0 is X, 1 is Y, 2 the turn
                      ' angle, 3 the step length and 4 the bearing. STEP is stored one-based, so
                      ' row 0 is written as STEP 1.
                      For j = 0 To sVals.GetUpperBound(0)
                        pPntOld = New ESRI.ArcGIS.Geometry.PointClass
                        pPntOld.X = sVals(j, 0)
                        pPntOld.Y = sVals(j, 1)

                        FBOut.Shape = pPntOld
                        FBOut.Value(OIDIdx) = FLatest.Value(IDIdx)
                        FBOut.Value(XIdx) = sVals(j, 0)
                        FBOut.Value(YIdx) = sVals(j, 1)
                        FBOut.Value(ITIdx) = i
                        FBOut.Value(STIdx) = j + 1
                        FBOut.Value(TIdx) = sVals(j, 2)
                        FBOut.Value(SIdx) = sVals(j, 3)
                        FBOut.Value(BIdx) = sVals(j, 4)
                        FCursOut.InsertFeature(FBOut)
                        ' NumPath counts inserted point features, one per row of sVals, not paths.
                        ' This count is what the method returns, including the partial count when
                        ' an exception ends the run.
                        NumPath += 1
                        ' l counts point and line inserts together since the last flush, so
                        ' whichever cursor takes the 500th insert is the one flushed. l restarts
                        ' at zero for each start location, and both cursors are flushed again when
                        ' the location is done.
                        l += 1
                        If l = 500 Then
                          FCursOut.Flush()
                          l = 0
                        End If
                      Next

                      If OutLines Then
                        ' A path of n rows yields n - 1 segments. Segment j runs from row j to row
                        ' j + 1 and carries the turn angle, step length and bearing of row j + 1,
                        ' the step that draws it; its STEP matches the point at the segment's start.
                        For j = 0 To sVals.GetUpperBound(0) - 1
                          pLine = New PolylineClass
                          pFP = New PointClass
                          pTP = New PointClass
                          pFP.X = sVals(j, 0)
                          pFP.Y = sVals(j, 1)
                          pTP.X = sVals(j + 1, 0)
                          pTP.Y = sVals(j + 1, 1)
                          pLine.FromPoint = pFP
                          pLine.ToPoint = pTP

                          FBOutL.Shape = pLine
                          FBOutL.Value(OIDIdxL) = FLatest.Value(IDIdx)
                          FBOutL.Value(ITIdxL) = i
                          FBOutL.Value(STIdxL) = j + 1
                          FBOutL.Value(TIdxL) = sVals(j + 1, 2)
                          FBOutL.Value(SIdxL) = sVals(j + 1, 3)
                          FBOutL.Value(BIdxL) = sVals(j + 1, 4)
                          FCursOutL.InsertFeature(FBOutL)
                          l += 1
                          If l = 500 Then
                            FCursOutL.Flush()
                            l = 0
                          End If
                        Next
                      End If
                    End If

                    ' Cancelling stops after the current iteration, and the outer loop then exits
                    ' too, so the Stop calls after the loop still run.
                    If Initialization.G_CANCEL_ALL_PROCESSING Then Exit For
                  Next
                End If
              End If
            End If
          End If

          ' Flushing after every start location writes that location's features out before the
          ' next location is read.
          FCursOut.Flush()
          If OutLines Then FCursOutL.Flush()
          Initialization.ReleaseCOMObject(FLatest)
          FLatest = FCursIn.NextFeature

          If Initialization.G_CANCEL_ALL_PROCESSING Then Exit While
        End While
      End If
      ' Reached when the loop ends normally or by cancelling. An exception goes to the Catch block,
      ' which stops the sessions opened above.
      FCIOut.StopLoadOnlyMode()
      FCIOut.StopEditing()
      bEdit = False
      If OutLines Then
        FCILine.StopLoadOnlyMode()
        FCILine.StopEditing()
        bEditL = False
      End If
    Catch E As Exception
      Initialization.ShowErrorMessage(E)
      If bEdit Then
        FCIOut.StopLoadOnlyMode()
        FCIOut.StopEditing()
      End If
      If bEditL Then
        FCILine.StopLoadOnlyMode()
        FCILine.StopEditing()
      End If
      Return (NumPath)
    Finally
      Initialization.ReleaseCOMObject(FCursOut)
      Initialization.ReleaseCOMObject(FCursOutL)
      Initialization.ReleaseCOMObject(FCursIn)
      If bBnd Then Initialization.ReleaseCOMObject(FCursBnd)
      StatusMessage = ""
      InformProgress(0)
    End Try
    Return (NumPath)
  End Function
  ''' <summary>
  ''' Step-selection simulation driven by a model file of raster terms. NSamples and bUnscaled are
  ''' passed straight to the generator.
  ''' </summary>
  Friend Function CalculateSSFSim1(ByVal ModelFile As String, ByVal NSamples As Integer, Optional ByVal bUnscaled As Boolean = False) As Long
    Dim sVals As Double(,)
    Dim i, j, k, l As Integer      'counters
    Dim lSteps As Integer = -1      'the number of steps to execute
    Dim IDIdx As Integer          'the index of the unique id field in the input feature class
    Dim OIDIdx As Integer         'the index of the unique id field in the output point data set
    Dim XIdx As Integer           'the index of the x coordinate field
    Dim YIdx As Integer           'the index of the y coordinate field
    Dim TIdx As Integer           'the index of the turning angle field
    Dim SIdx As Integer           'the index of the step length field
    Dim BIdx As Integer           'the index of the bearing filed
    Dim ITIdx As Integer        'the index of the iteration field
    Dim STIdx As Integer        'the index of the step (of the iteration) field
    Dim OIDIdxL As Integer
    Dim BIdxL As Integer        'the index of the bearing field for the output line data set
    Dim SIdxL As Integer        'the index of the step length field for the output line data set
    Dim TIdxL As Integer        'the index of the turning angle field for the output line data set
    Dim ITIdxL As Integer       'the index of the iteration field for the output line data set
    Dim STIdxL As Integer       'the index of the step field for the output line data set
    Dim MgrOut As UTFieldManager 'Field manager used in the creation of the output datasets
    Dim FBOut, FBOutL As IFeatureBuffer      'feature buffers for the output data sets
    Dim FCurAtt As IFeature       'temporary feature
    Dim FCursIn, FCursBnd, FCursOut, FCursOutL As IFeatureCursor  'input, boundary, and output cursors
    Dim FLatest As IFeature       'the latest feature from the cursor
    Dim pLine As ESRI.ArcGIS.Geometry.IPolyline 'A temp polyline feature
    Dim pPntCur, pPntOld, pFP, pTP As ESRI.ArcGIS.Geometry.IPoint  'x,y locations of beginning and ending points of path segment
    Dim pRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator 'A relational operator
    Dim UID As Integer
    Dim Total As Integer
    Dim NumPath As Long = 0
    Dim RRResSPDF As RTRasterReader() 'An array to store the resource/selection surface raster readers
    Dim Coef As Double()              'An array to hold the coefficients for the resource/selection surface rasters
    Dim Statistic As String()         'An array to store the statistic to extract from thje resource/selection surface raster across the path
    Dim sArr As String()              'An array to hold the string representation of a line from the model file
    Dim Intercept As Double           'The intercept value read from the model file
    Dim sr As System.IO.StreamReader  'A stream reader to read the model file
    Dim fs As System.IO.FileStream    'A file stream to load the stream reader
    Dim Idx As Integer = 0            'index variable to track the number coefficients read from the model file

    If sSteps <> "" Then
      lSteps = FCIIn.FeatureClass.FindField(sSteps)
      If lSteps = -1 Then
        MsgLog.AddMessage("The specified field of path lengths (number of steps) to generate could not be found: " & sSteps, SEMessageType.mtError)
        ErrorCode = 200
        Return (0)
      End If
    ElseIf Steps < 1 Then
      MsgLog.AddMessage("The number of steps per path to generate has not been specified.", SEMessageType.mtError)
      ErrorCode = 300
      Return (0)
    End If

    IDIdx = FCIIn.FeatureClass.FindField(sInUIDFld)
    If IDIdx = -1 Then
      MsgLog.AddMessage("The specified unique ID field cannot be found in the input data source.", SEMessageType.mtError)
      ErrorCode = 600
      Return (0)
    End If

    'OK, before we get going, we open the model file and figure out the number of sources we want
    If Not System.IO.File.Exists(ModelFile) Then
      MsgLog.AddMessage("The specified model file cannot be found.", SEMessageType.mtError)
      Return (0)
    End If
    ' The model file is read completely before any output is opened, so a malformed file returns 0
    ' without touching the output classes.
    fs = New System.IO.FileStream(ModelFile, IO.FileMode.Open)
    sr = New System.IO.StreamReader(fs)
    ReDim RRResSPDF(10)
    ReDim Coef(10)
    ReDim Statistic(10)
    Try
    While (Not sr.EndOfStream)
      ' Each model line is split on commas, and a line without a comma is ignored. A line whose
      ' first field is INTERCEPT, in any letter case, sets the intercept. Every other line needs
      ' exactly three fields: raster, coefficient and statistic.
      sArr = Split(sr.ReadLine(), ",")
      If sArr.GetUpperBound(0) > 0 Then
        If sArr(0).ToUpper = "INTERCEPT" Then
          ' CDbl parses with the current culture, so the decimal separator in the model file must
          ' match the system locale. Without an INTERCEPT line the intercept stays 0.
          Intercept = CDbl(sArr(1))
        ElseIf (sArr.GetUpperBound(0) <> 2) Then
          MsgLog.AddMessage("The model file is not correctly formatted. Please see the help documentation", SEMessageType.mtError)
          Return (0)
        Else
          ' The three arrays are parallel and grow together in blocks of 10, so index Idx names
          ' the same model term in each.
          If Idx > RRResSPDF.GetUpperBound(0) Then
            ReDim Preserve RRResSPDF(RRResSPDF.GetUpperBound(0) + 10)
            ReDim Preserve Coef(Coef.GetUpperBound(0) + 10)
            ReDim Preserve Statistic(Statistic.GetUpperBound(0) + 10)
          End If
          RRResSPDF(Idx) = Utilities.GetRasterReader2(sArr(0), MsgLog)
          If RRResSPDF(Idx) Is Nothing Then
            MsgLog.AddMessage("A raster dataset from the model file count not be found: " & sArr(0), SEMessageType.mtError)
            Return (0)
          End If
          Coef(Idx) = CDbl(sArr(1))
          ' For example, the line "elev,0.25,avg" adds raster elev with coefficient 0.25 and
          ' statistic MEAN. Synonyms are normalised so the generator only ever sees MIN, MAX,
          ' MEAN, START, END, MED or SUM.
          Select Case sArr(2).Trim.ToUpper
            Case "MIN", "MINIMUM"
              Statistic(Idx) = "MIN"
            Case "MAX", "MAXIMUM"
              Statistic(Idx) = "MAX"
            Case "LWM", "MEAN", "AVG", "AVERAGE"
              Statistic(Idx) = "MEAN"
            Case "START", "BEGIN", "BEGINNING"
              Statistic(Idx) = "START"
            Case "END", "FINISH"
              Statistic(Idx) = "END"
            Case "MEDIAN", "MED"
              Statistic(Idx) = "MED"
            Case "SUM"
              Statistic(Idx) = "SUM"
            Case Else
              MsgLog.AddMessage("The specified summary statistic in the model file was not recognized: " & sArr(2), SEMessageType.mtError)
              sr.Close()
              sr = Nothing
              fs.Close()
              fs = Nothing
              Return (0)
          End Select
          Idx += 1
        End If
      End If
    End While
    Finally
      If Not sr Is Nothing Then sr.Close()
      If Not fs Is Nothing Then fs.Close()
    End Try
    ' Trims the arrays to the Idx terms read. With no raster lines they become empty arrays.
    ReDim Preserve RRResSPDF(Idx - 1)
    ReDim Preserve Coef(Idx - 1)
    ReDim Preserve Statistic(Idx - 1)
    If ErrorCode > 0 AndAlso ErrorCode <> 2000 Then Return (0)

    'Set up some variables we use through the method to their initial value
    FCursIn = Nothing
    FCursBnd = Nothing
    FCursOutL = Nothing
    FCursOut = Nothing
    FBOutL = Nothing
    sVals = Nothing
    MgrOut = New UTFieldManager(MsgLog)
    Try
      If bBnd Then
        FCursBnd = FCIBnd.GetFeatureCursor(Nothing)
        FCurAtt = FCursBnd.NextFeature
        If FCurAtt Is Nothing Then
          MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
          Exit Try
        ElseIf FCurAtt.Shape.IsEmpty Then
          MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
          Exit Try
        Else
          BndPoly = CType(FCurAtt.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)
          Initialization.ReleaseCOMObject(FCurAtt)
          Initialization.ReleaseCOMObject(FCursBnd)
        End If
      End If
      'Figure out which fields we have in the output data set
      MgrOut.FeatureClassInterface = FCIOut
      XIdx = MgrOut.GetFieldIndex("X", esriFieldType.esriFieldTypeDouble, "", 30)
      YIdx = MgrOut.GetFieldIndex("Y", esriFieldType.esriFieldTypeDouble, "", 30)
      OIDIdx = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
      ITIdx = MgrOut.GetFieldIndex("ITER", esriFieldType.esriFieldTypeInteger, "", 30)
      STIdx = MgrOut.GetFieldIndex("STEP", esriFieldType.esriFieldTypeInteger, "", 30)
      TIdx = MgrOut.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
      SIdx = MgrOut.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
      BIdx = MgrOut.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
      XIdx = FCIOut.FeatureClass.FindField("X")
      YIdx = FCIOut.FeatureClass.FindField("Y")
      OIDIdx = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
      ITIdx = FCIOut.FeatureClass.FindField("ITER")
      STIdx = FCIOut.FeatureClass.FindField("STEP")
      TIdx = FCIOut.FeatureClass.FindField("TURNANGLE")
      SIdx = FCIOut.FeatureClass.FindField("STEPLENGTH")
      BIdx = FCIOut.FeatureClass.FindField("BEARING")
      If OutLines Then
        ' Now figure out which relevant fields we have in the output line data set.
        MgrOut.FeatureClassInterface = FCILine
        OIDIdxL = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
        ITIdxL = MgrOut.GetFieldIndex("ITER", esriFieldType.esriFieldTypeInteger, "", 30)
        STIdxL = MgrOut.GetFieldIndex("STEP", esriFieldType.esriFieldTypeInteger, "", 30)
        TIdxL = MgrOut.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
        SIdxL = MgrOut.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
        BIdxL = MgrOut.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
        OIDIdxL = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
        ITIdxL = FCILine.FeatureClass.FindField("ITER")
        STIdxL = FCILine.FeatureClass.FindField("STEP")
        TIdxL = FCILine.FeatureClass.FindField("TURNANGLE")
        SIdxL = FCILine.FeatureClass.FindField("STEPLENGTH")
        BIdxL = FCILine.FeatureClass.FindField("BEARING")
      End If

      FCursIn = FCIIn.GetFeatureCursor(Nothing)  'Get a cursor to step through the input dataset
      FLatest = FCursIn.NextFeature 'Get the first feature

      FCursOut = FCIOut.FeatureClass.Insert(True) 'Get an insert cursor for the output dataset
      FBOut = FCIOut.FeatureClass.CreateFeatureBuffer
      ' Turn on edit operation and start load only
      FCIOut.StartEditing()
      FCIOut.StartLoadOnlyMode()

      If OutLines Then
        FCursOutL = FCILine.FeatureClass.Insert(True) 'Get an insert cursor for the output polyline dataset
        FBOutL = FCILine.FeatureClass.CreateFeatureBuffer
        FCILine.StartEditing()
        FCILine.StartLoadOnlyMode()
      End If
      If InPnts Then
        Total = (Iters * FCIIn.FeatureCount)
        StatusMessage = "Simulating paths..."
        k = 0
        While Not FLatest Is Nothing
          ErrorCode = BTErrorCodes.NoError
          If Not FLatest.Shape Is Nothing Then 'or empty then
            If FLatest.Shape.IsEmpty = False Then
              pPntCur = CType(FLatest.Shape, ESRI.ArcGIS.Geometry.IPoint)
              If Not pPntCur Is Nothing Then
                If lSteps <> -1 Then Steps = CInt(FLatest.Value(lSteps))
                If bBnd Then
                  BndPoly.SimplifyPreserveFromTo()
                  pRelOp = CType(BndPoly, ESRI.ArcGIS.Geometry.IRelationalOperator)
                  If Not pRelOp.Contains(pPntCur) Then
                    MsgLog.AddMessage("The boundary polygon does not contain the current start location. Skipping this start location (ID: " & FLatest.Value(IDIdx), SEMessageType.mtWarning)
                    ErrorCode = 2000
                  End If
                End If
                If (Steps > 0) And (ErrorCode = BTErrorCodes.NoError) Then
                  l = 0
                  UID = 0

                  For i = 1 To Iters
                    k += 1 'Iter
                    InformProgress(CInt(Int((k * 100) / Total)))           'deal with the progress bar

                    If bBnd Then
                      ' The parsed model arrays and intercept are reused unchanged for every
                      ' iteration and start location of the call.
                      sVals = MMFunctions.GenerateSSF1WithAbsoluteBoundary(pPntCur.X, pPntCur.Y, NSamples, RNS, RNT, RRResSPDF, Statistic, Coef, Intercept, Steps, BndPoly, MsgLog, TAIsRadians, bUnscaled)
                    End If
                    If sVals Is Nothing Then
                      MsgLog.AddMessage("Path could not be simulated. It is likely that the parameters/settings provided are logically inconsistent, or were so restrictive that a path could not be generated in a reasonable number of attempts (" & CStr(Initialization.G_MAX_ATTEMPTS) & ").", SEMessageType.mtError)
                    Else
                      For j = 0 To sVals.GetUpperBound(0)
                        pPntOld = New ESRI.ArcGIS.Geometry.PointClass
                        pPntOld.X = sVals(j, 0)
                        pPntOld.Y = sVals(j, 1)

                        FBOut.Shape = pPntOld
                        FBOut.Value(OIDIdx) = FLatest.Value(IDIdx)
                        FBOut.Value(XIdx) = sVals(j, 0)
                        FBOut.Value(YIdx) = sVals(j, 1)
                        FBOut.Value(ITIdx) = i
                        FBOut.Value(STIdx) = j + 1
                        FBOut.Value(TIdx) = sVals(j, 2)
                        FBOut.Value(SIdx) = sVals(j, 3)
                        FBOut.Value(BIdx) = sVals(j, 4)
                        FCursOut.InsertFeature(FBOut)
                        NumPath += 1
                        l += 1
                        If l = 500 Then
                          FCursOut.Flush()
                          l = 0
                        End If
                      Next

                      If OutLines Then
                        For j = 0 To sVals.GetUpperBound(0) - 1
                          pLine = New PolylineClass
                          pFP = New PointClass
                          pTP = New PointClass
                          pFP.X = sVals(j, 0)
                          pFP.Y = sVals(j, 1)
                          pTP.X = sVals(j + 1, 0)
                          pTP.Y = sVals(j + 1, 1)
                          pLine.FromPoint = pFP
                          pLine.ToPoint = pTP

                          FBOutL.Shape = pLine
                          FBOutL.Value(OIDIdxL) = FLatest.Value(IDIdx)
                          FBOutL.Value(ITIdxL) = i
                          FBOutL.Value(STIdxL) = j + 1
                          FBOutL.Value(TIdxL) = sVals(j + 1, 2)
                          FBOutL.Value(SIdxL) = sVals(j + 1, 3)
                          FBOutL.Value(BIdxL) = sVals(j + 1, 4)
                          FCursOutL.InsertFeature(FBOutL)
                          l += 1
                          If l = 500 Then
                            FCursOutL.Flush()
                            l = 0
                          End If
                        Next
                      End If
                    End If

                    If Initialization.G_CANCEL_ALL_PROCESSING Then Exit For
                  Next
                End If
              End If
            End If
          End If

          FCursOut.Flush()
          If OutLines Then FCursOutL.Flush()
          Initialization.ReleaseCOMObject(FLatest)
          FLatest = FCursIn.NextFeature

          If Initialization.G_CANCEL_ALL_PROCESSING Then Exit While
        End While
      End If
      FCIOut.StopLoadOnlyMode()
      FCIOut.StopEditing()
      If OutLines Then
        FCILine.StopLoadOnlyMode()
        FCILine.StopEditing()
      End If
    Catch E As Exception
      Initialization.ShowErrorMessage(E)
      FCIOut.StopEditing()
      If OutLines Then FCILine.StopEditing()
      Return (NumPath)
    Finally
      Initialization.ReleaseCOMObject(FCursOut)
      Initialization.ReleaseCOMObject(FCursOutL)
      Initialization.ReleaseCOMObject(FCursIn)
      If bBnd Then Initialization.ReleaseCOMObject(FCursBnd)
      StatusMessage = ""
      InformProgress(0)
    End Try
    Return (NumPath)
  End Function
  ''' <summary>
  ''' Same run as CalculateSimpleCRW kept inside the boundary polygon, which it needs, but with one
  ''' raster reader and its statistic passed to the generator along with NSamples.
  ''' </summary>
  Friend Function CalculateSSFSim2(ByVal RRRSPF As RTRasterReader, ByVal Statistic As String, ByVal NSamples As Integer) As Long
    Dim sVals As Double(,)
    Dim i, j, k, l As Integer      'counters
    Dim lSteps As Integer = -1      'the number of steps to execute
    Dim IDIdx As Integer          'the index of the unique id field in the input feature class
    Dim OIDIdx As Integer         'the index of the unique id field in the output point data set
    Dim XIdx As Integer           'the index of the x coordinate field
    Dim YIdx As Integer           'the index of the y coordinate field
    Dim TIdx As Integer           'the index of the turning angle field
    Dim SIdx As Integer           'the index of the step length field
    Dim BIdx As Integer           'the index of the bearing filed
    Dim ITIdx As Integer        'the index of the iteration field
    Dim STIdx As Integer        'the index of the step (of the iteration) field
    Dim OIDIdxL As Integer
    Dim BIdxL As Integer        'the index of the bearing field for the output line data set
    Dim SIdxL As Integer        'the index of the step length field for the output line data set
    Dim TIdxL As Integer        'the index of the turning angle field for the output line data set
    Dim ITIdxL As Integer       'the index of the iteration field for the output line data set
    Dim STIdxL As Integer       'the index of the step field for the output line data set
    Dim MgrOut As UTFieldManager 'Field manager used in the creation of the output datasets
    Dim FBOut, FBOutL As IFeatureBuffer      'feature buffers for the output data sets
    Dim FCurAtt As IFeature       'temporary feature
    Dim FCursIn, FCursBnd, FCursOut, FCursOutL As IFeatureCursor  'input, boundary, and output cursors
    Dim FLatest As IFeature       'the latest feature from the cursor
    Dim pLine As ESRI.ArcGIS.Geometry.IPolyline 'A temp polyline feature
    Dim pPntCur, pPntOld, pFP, pTP As ESRI.ArcGIS.Geometry.IPoint  'x,y locations of beginning and ending points of path segment
    Dim pRelOp As ESRI.ArcGIS.Geometry.IRelationalOperator 'A relational operator
    Dim UID As Integer
    Dim Total As Integer
    Dim NumPath As Long = 0

    If sSteps <> "" Then
      lSteps = FCIIn.FeatureClass.FindField(sSteps)
      If lSteps = -1 Then
        MsgLog.AddMessage("The specified field of path lengths (number of steps) to generate could not be found: " & sSteps, SEMessageType.mtError)
        ErrorCode = 200
        Return (0)
      End If
    ElseIf Steps < 1 Then
      MsgLog.AddMessage("The number of steps per path to generate has not been specified.", SEMessageType.mtError)
      ErrorCode = 300
      Return (0)
    End If

    IDIdx = FCIIn.FeatureClass.FindField(sInUIDFld)
    If IDIdx = -1 Then
      MsgLog.AddMessage("The specified unique ID field cannot be found in the input data source.", SEMessageType.mtError)
      ErrorCode = 600
      Return (0)
    End If
    If ErrorCode > 0 AndAlso ErrorCode <> 2000 Then Return (0)

    'Set up some variables we use through the method to their initial value
    FCursIn = Nothing
    FCursBnd = Nothing
    FCursOutL = Nothing
    FCursOut = Nothing
    FBOutL = Nothing
    sVals = Nothing
    MgrOut = New UTFieldManager(MsgLog)
    Try
      If bBnd Then
        FCursBnd = FCIBnd.GetFeatureCursor(Nothing)
        FCurAtt = FCursBnd.NextFeature
        If FCurAtt Is Nothing Then
          MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
          Exit Try
        ElseIf FCurAtt.Shape.IsEmpty Then
          MsgLog.AddMessage("A boundary polygon could not be retrieved from the specified feature data source.", SEMessageType.mtError)
          Exit Try
        Else
          BndPoly = CType(FCurAtt.ShapeCopy, ESRI.ArcGIS.Geometry.IPolygon)
          Initialization.ReleaseCOMObject(FCurAtt)
          Initialization.ReleaseCOMObject(FCursBnd)
        End If
      End If
      'Figure out which fields we have in the output data set
      MgrOut.FeatureClassInterface = FCIOut
      XIdx = MgrOut.GetFieldIndex("X", esriFieldType.esriFieldTypeDouble, "", 30)
      YIdx = MgrOut.GetFieldIndex("Y", esriFieldType.esriFieldTypeDouble, "", 30)
      OIDIdx = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
      ITIdx = MgrOut.GetFieldIndex("ITER", esriFieldType.esriFieldTypeInteger, "", 30)
      STIdx = MgrOut.GetFieldIndex("STEP", esriFieldType.esriFieldTypeInteger, "", 30)
      TIdx = MgrOut.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
      SIdx = MgrOut.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
      BIdx = MgrOut.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
      XIdx = FCIOut.FeatureClass.FindField("X")
      YIdx = FCIOut.FeatureClass.FindField("Y")
      OIDIdx = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
      ITIdx = FCIOut.FeatureClass.FindField("ITER")
      STIdx = FCIOut.FeatureClass.FindField("STEP")
      TIdx = FCIOut.FeatureClass.FindField("TURNANGLE")
      SIdx = FCIOut.FeatureClass.FindField("STEPLENGTH")
      BIdx = FCIOut.FeatureClass.FindField("BEARING")
      If OutLines Then
        ' Now figure out which relevant fields we have in the output line data set.
        MgrOut.FeatureClassInterface = FCILine
        OIDIdxL = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
        ITIdxL = MgrOut.GetFieldIndex("ITER", esriFieldType.esriFieldTypeInteger, "", 30)
        STIdxL = MgrOut.GetFieldIndex("STEP", esriFieldType.esriFieldTypeInteger, "", 30)
        TIdxL = MgrOut.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
        SIdxL = MgrOut.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
        BIdxL = MgrOut.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
        OIDIdxL = MgrOut.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
        ITIdxL = FCILine.FeatureClass.FindField("ITER")
        STIdxL = FCILine.FeatureClass.FindField("STEP")
        TIdxL = FCILine.FeatureClass.FindField("TURNANGLE")
        SIdxL = FCILine.FeatureClass.FindField("STEPLENGTH")
        BIdxL = FCILine.FeatureClass.FindField("BEARING")
      End If

      FCursIn = FCIIn.GetFeatureCursor(Nothing)  'Get a cursor to step through the input dataset
      FLatest = FCursIn.NextFeature 'Get the first feature

      FCursOut = FCIOut.FeatureClass.Insert(True) 'Get an insert cursor for the output dataset
      FBOut = FCIOut.FeatureClass.CreateFeatureBuffer
      ' Turn on edit operation and start load only
      FCIOut.StartEditing()
      FCIOut.StartLoadOnlyMode()

      If OutLines Then
        FCursOutL = FCILine.FeatureClass.Insert(True) 'Get an insert cursor for the output polyline dataset
        FBOutL = FCILine.FeatureClass.CreateFeatureBuffer
        FCILine.StartEditing()
        FCILine.StartLoadOnlyMode()
      End If
      If InPnts Then
        Total = (Iters * FCIIn.FeatureCount)
        StatusMessage = "Simulating paths..."
        k = 0
        While Not FLatest Is Nothing
          ErrorCode = BTErrorCodes.NoError
          If Not FLatest.Shape Is Nothing Then 'or empty then
            If FLatest.Shape.IsEmpty = False Then
              pPntCur = CType(FLatest.Shape, ESRI.ArcGIS.Geometry.IPoint)
              If Not pPntCur Is Nothing Then
                If lSteps <> -1 Then Steps = CInt(FLatest.Value(lSteps))
                If bBnd Then
                  BndPoly.SimplifyPreserveFromTo()
                  pRelOp = CType(BndPoly, ESRI.ArcGIS.Geometry.IRelationalOperator)
                  If Not pRelOp.Contains(pPntCur) Then
                    MsgLog.AddMessage("The boundary polygon does not contain the current start location. Skipping this start location (ID: " & FLatest.Value(IDIdx), SEMessageType.mtWarning)
                    ErrorCode = 2000
                  End If
                End If
                If (Steps > 0) And (ErrorCode = BTErrorCodes.NoError) Then
                  l = 0
                  UID = 0

                  For i = 1 To Iters
                    k += 1 'Iter
                    InformProgress(CInt(Int((k * 100) / Total)))           'deal with the progress bar

                    If bBnd Then
                      sVals = MMFunctions.GenerateSSF2WithAbsoluteBoundary(pPntCur.X, pPntCur.Y, NSamples, RNS, RNT, RRRSPF, Statistic, Steps, BndPoly, MsgLog, TAIsRadians)
                    End If
                    If sVals Is Nothing Then
                      MsgLog.AddMessage("Path could not be simulated. It is likely that the parameters/settings provided are logically inconsistent, or were so restrictive that a path could not be generated in a reasonable number of attempts (" & CStr(Initialization.G_MAX_ATTEMPTS) & ").", SEMessageType.mtError)
                    Else
                      For j = 0 To sVals.GetUpperBound(0)
                        pPntOld = New ESRI.ArcGIS.Geometry.PointClass
                        pPntOld.X = sVals(j, 0)
                        pPntOld.Y = sVals(j, 1)

                        FBOut.Shape = pPntOld
                        FBOut.Value(OIDIdx) = FLatest.Value(IDIdx)
                        FBOut.Value(XIdx) = sVals(j, 0)
                        FBOut.Value(YIdx) = sVals(j, 1)
                        FBOut.Value(ITIdx) = i
                        FBOut.Value(STIdx) = j + 1
                        FBOut.Value(TIdx) = sVals(j, 2)
                        FBOut.Value(SIdx) = sVals(j, 3)
                        FBOut.Value(BIdx) = sVals(j, 4)
                        FCursOut.InsertFeature(FBOut)
                        NumPath += 1
                        l += 1
                        If l = 500 Then
                          FCursOut.Flush()
                          l = 0
                        End If
                      Next

                      If OutLines Then
                        For j = 0 To sVals.GetUpperBound(0) - 1
                          pLine = New PolylineClass
                          pFP = New PointClass
                          pTP = New PointClass
                          pFP.X = sVals(j, 0)
                          pFP.Y = sVals(j, 1)
                          pTP.X = sVals(j + 1, 0)
                          pTP.Y = sVals(j + 1, 1)
                          pLine.FromPoint = pFP
                          pLine.ToPoint = pTP

                          FBOutL.Shape = pLine
                          FBOutL.Value(OIDIdxL) = FLatest.Value(IDIdx)
                          FBOutL.Value(ITIdxL) = i
                          FBOutL.Value(STIdxL) = j + 1
                          FBOutL.Value(TIdxL) = sVals(j + 1, 2)
                          FBOutL.Value(SIdxL) = sVals(j + 1, 3)
                          FBOutL.Value(BIdxL) = sVals(j + 1, 4)
                          FCursOutL.InsertFeature(FBOutL)
                          l += 1
                          If l = 500 Then
                            FCursOutL.Flush()
                            l = 0
                          End If
                        Next
                      End If
                    End If

                    If Initialization.G_CANCEL_ALL_PROCESSING Then Exit For
                  Next
                End If
              End If
            End If
          End If

          FCursOut.Flush()
          If OutLines Then FCursOutL.Flush()
          Initialization.ReleaseCOMObject(FLatest)
          FLatest = FCursIn.NextFeature

          If Initialization.G_CANCEL_ALL_PROCESSING Then Exit While
        End While
      End If
      FCIOut.StopLoadOnlyMode()
      FCIOut.StopEditing()
      If OutLines Then
        FCILine.StopLoadOnlyMode()
        FCILine.StopEditing()
      End If
    Catch E As Exception
      Initialization.ShowErrorMessage(E)
      FCIOut.StopEditing()
      If OutLines Then FCILine.StopEditing()
      Return (NumPath)
    Finally
      Initialization.ReleaseCOMObject(FCursOut)
      Initialization.ReleaseCOMObject(FCursOutL)
      Initialization.ReleaseCOMObject(FCursIn)
      If bBnd Then Initialization.ReleaseCOMObject(FCursBnd)
      StatusMessage = ""
      InformProgress(0)
    End Try
    Return (NumPath)
  End Function
#End Region

End Class


End Namespace
