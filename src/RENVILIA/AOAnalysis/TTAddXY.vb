' Writes coordinate values into attribute fields of a point, polyline or polygon feature class.
' The caller sets the input feature class interface and the option flags through write-only
' properties, then calls Calc. Calc checks the geometry type and options, then finds or creates
' the double fields named from the prefix. It then walks an update cursor inside an edit session
' and writes the values for each feature it reaches. Progress and status go through the inherited
' BTProgressMonitor members, and G_CANCEL_ALL_PROCESSING is checked after each row.
Option Explicit On
Option Strict On

Imports GardaTia.RENVILIA
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Namespace RENVILIA.AOAnalysis
Friend Class TTAddXY
  Inherits BTProgressMonitor
  Private FCI As UTFeatureClassInterface
  ''' <summary>
  ''' By default envelope and centroid are off and label and ends are on, so a polygon layer gets
  ''' label points and a line layer gets end points unless the caller changes these.
  ''' </summary>
  Private bEnv As Boolean = False
  Private bCentroid As Boolean = False
  Private bLabel As Boolean = True
  Private bEnds As Boolean = True
  ''' <summary>
  ''' With an empty prefix the field names are the bare suffixes, such as X, MINX or LABY.
  ''' </summary>
  Private sPrefix As String = ""
  Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal value As UTFeatureClassInterface)
      ' A Nothing value is ignored and any earlier feature class is kept; if none was ever set,
      ' Calc returns 0 at once.
      If Not value Is Nothing Then
        FCI = value
      End If
    End Set
  End Property
  Friend WriteOnly Property ParamEnv() As Boolean
    Set(ByVal value As Boolean)
      bEnv = value
    End Set
  End Property
  Friend WriteOnly Property ParamCentroid() As Boolean
    Set(ByVal value As Boolean)
      bCentroid = value
    End Set
  End Property
  Friend WriteOnly Property ParamLabel() As Boolean
    Set(ByVal value As Boolean)
      bLabel = value
    End Set
  End Property
  Friend WriteOnly Property ParamEnds() As Boolean
    Set(ByVal value As Boolean)
      bEnds = value
    End Set
  End Property
  Friend WriteOnly Property ParamPrefix() As String
    Set(ByVal value As String)
      ' Calc may shorten this value in place, so the shortened prefix is what later calls see.
      sPrefix = value
    End Set
  End Property

  ''' <summary>
  ''' Returns the number of rows visited, which counts empty-shape rows too. It returns 0 after a
  ''' validation or field-creation failure, or after an exception caught in debug mode; outside
  ''' debug mode exceptions are rethrown once Finally has run.
  ''' </summary>
  Friend Function Calc() As Integer
    If FCI Is Nothing Then Return 0
    Dim bPts As Boolean, bLine As Boolean, bPoly As Boolean
    Dim piplCursor As IFeatureCursor = Nothing
    Dim pipxNewFeature As IFeature = Nothing
    Dim piFC As IFeatureClass
    Dim bEditing As Boolean = False
    bPts = False
    bLine = False
    bPoly = False

    'Look at the Geometry type and see if we actually need to do anything:
    Dim pAVar(15) As Integer, lCount As Integer, i As Integer, lRecord As Integer
    'This array holds the integer indexes of the various fields that we need to
    'find or create: pAVar(0) = X, pAVar(1) = Y, pAVar(2) = MIN_X, pAVar(3) = MIN_Y,
    'pAVar(4) = MAX_X, pAVar(5) = MAX_Y, pAVar(6) = MID_X, pAVar(7) = MID_Y,
    'pAVar(8) = CENT_X, pAVar(9) = CENT_Y, pAVar(10) = LAB_X, pAVar(11) = LAB_Y,
    'pAVar(12) = BEG_X, pAVar(13) = BEG_Y, pAVar(14) = END_X, pAVar(15) = END_Y
    For i = 0 To 15
      ' -1 is the same value FindField gives for a missing field, so one check after AddNewField
      ' catches both a missing field and a failed add.
      pAVar(i) = -1
    Next
    Try 'Find what we're dealing with: point, line, or poly
      piFC = FCI.FeatureClass
      ' Any other shape type, such as multipoint, is rejected before any field is touched.
      If piFC.ShapeType = esriGeometryType.esriGeometryPoint Then
        bPts = True
      ElseIf piFC.ShapeType = esriGeometryType.esriGeometryPolyline Then
        bLine = True
      ElseIf piFC.ShapeType = esriGeometryType.esriGeometryPolygon Then
        bPoly = True
      Else
        MsgLog.AddMessage("This geometry type is not supported with this tool (must be point, polyline, or polygon).", SEMessageType.mtError)
        Return 0
      End If
      ' Points need no options. Polygons need at least one of envelope, centroid or label, and
      ' lines need envelope or ends. Centroid and label are ignored for lines and ends is ignored
      ' for polygons. Since bLabel defaults to True, a polygon layer passes this check unless
      ' label was turned off.
      If bPoly And Not bEnv And Not bCentroid And Not bLabel Then
        MsgLog.AddMessage("A polygon layer has been specified but no options have been set (nothing to do). Please see the command syntax for the addxy command for further details.", SEMessageType.mtError)
        Return 0
      End If
      If bLine And Not bEnv And Not bEnds Then
        MsgLog.AddMessage("A polyline layer has been specified but no options have been set (nothing to do). Please see the command syntax for the addxy command for further details.", SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Processing..."
      If bPts Then
        'For a point layer, get the X/Y field indexes:
        If sPrefix.Length > 9 Then sPrefix = sPrefix.Substring(0, 9)
        ' The prefix was cut to 9 characters so the name with its one-letter suffix has at most
        ' 10, e.g. "ABCDEFGHIJK" becomes "ABCDEFGHI", giving the field "ABCDEFGHIX".
        pAVar(0) = piFC.FindField(sPrefix & "X")
        pAVar(1) = piFC.FindField(sPrefix & "Y")

        'Add the X/Y fields if they don't exist:
        If pAVar(0) = -1 Then pAVar(0) = AddNewField(sPrefix & "X", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
        If pAVar(1) = -1 Then pAVar(1) = AddNewField(sPrefix & "Y", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
        If pAVar(0) = -1 Or pAVar(1) = -1 Then
          MsgLog.AddMessage("Could not add a new field to this feature class. It may be locked, or you may not have permissions to edit it.", SEMessageType.mtError)
          Return 0
        End If
      ElseIf bLine Then
        ' Six characters plus the four-letter suffixes such as MINX also give names of at most 10
        ' characters.
        If sPrefix.Length > 6 Then sPrefix = sPrefix.Substring(0, 6)
        'For a line layer, get the ENV and ENDS field indexes:
        If bEnv Then
          ' Fields that already exist are reused, so running the tool again overwrites their
          ' values instead of adding more columns.
          pAVar(2) = piFC.FindField(sPrefix & "MINX")
          pAVar(3) = piFC.FindField(sPrefix & "MINY")
          pAVar(4) = piFC.FindField(sPrefix & "MAXX")
          pAVar(5) = piFC.FindField(sPrefix & "MAXY")
          pAVar(6) = piFC.FindField(sPrefix & "MIDX")
          pAVar(7) = piFC.FindField(sPrefix & "MIDY")

          'Add the non-existing envelope fields:
          If pAVar(2) = -1 Then pAVar(2) = AddNewField(sPrefix & "MINX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(3) = -1 Then pAVar(3) = AddNewField(sPrefix & "MINY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(4) = -1 Then pAVar(4) = AddNewField(sPrefix & "MAXX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(5) = -1 Then pAVar(5) = AddNewField(sPrefix & "MAXY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(6) = -1 Then pAVar(6) = AddNewField(sPrefix & "MIDX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(7) = -1 Then pAVar(7) = AddNewField(sPrefix & "MIDY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          ' Fields added before a failed add stay in the schema; only the row update is skipped.
          If pAVar(2) = -1 Or pAVar(3) = -1 Or pAVar(4) = -1 Or pAVar(5) = -1 Or pAVar(6) = -1 Or pAVar(7) = -1 Then
            MsgLog.AddMessage("Could not add a new field to this feature class. It may be locked, or you may not have permissions to edit it.", SEMessageType.mtError)
            Return 0
          End If
        End If
        If bEnds Then
          pAVar(12) = piFC.FindField(sPrefix & "BEGX")
          pAVar(13) = piFC.FindField(sPrefix & "BEGY")
          pAVar(14) = piFC.FindField(sPrefix & "ENDX")
          pAVar(15) = piFC.FindField(sPrefix & "ENDY")

          'Add the non-existing from/to fields:
          If pAVar(12) = -1 Then pAVar(12) = AddNewField(sPrefix & "BEGX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(13) = -1 Then pAVar(13) = AddNewField(sPrefix & "BEGY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(14) = -1 Then pAVar(14) = AddNewField(sPrefix & "ENDX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(15) = -1 Then pAVar(15) = AddNewField(sPrefix & "ENDY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(12) = -1 Or pAVar(13) = -1 Or pAVar(14) = -1 Or pAVar(15) = -1 Then
            MsgLog.AddMessage("Could not add a new field to this feature class. It may be locked, or you may not have permissions to edit it.", SEMessageType.mtError)
            Return 0
          End If
        End If
      ElseIf bPoly Then
        If sPrefix.Length > 6 Then sPrefix = sPrefix.Substring(0, 6)
        'For a polygon layer, get the indexes to any of the required fields:
        If bEnv Then
          pAVar(2) = piFC.FindField(sPrefix & "MINX")
          pAVar(3) = piFC.FindField(sPrefix & "MINY")
          pAVar(4) = piFC.FindField(sPrefix & "MAXX")
          pAVar(5) = piFC.FindField(sPrefix & "MAXY")
          pAVar(6) = piFC.FindField(sPrefix & "MIDX")
          pAVar(7) = piFC.FindField(sPrefix & "MIDY")

          'Add the non-existing envelope fields:
          If pAVar(2) = -1 Then pAVar(2) = AddNewField(sPrefix & "MINX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(3) = -1 Then pAVar(3) = AddNewField(sPrefix & "MINY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(4) = -1 Then pAVar(4) = AddNewField(sPrefix & "MAXX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(5) = -1 Then pAVar(5) = AddNewField(sPrefix & "MAXY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(6) = -1 Then pAVar(6) = AddNewField(sPrefix & "MIDX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(7) = -1 Then pAVar(7) = AddNewField(sPrefix & "MIDY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(2) = -1 Or pAVar(3) = -1 Or pAVar(4) = -1 Or pAVar(5) = -1 Or pAVar(6) = -1 Or pAVar(7) = -1 Then
            MsgLog.AddMessage("Could not add a new field to this feature class. It may be locked, or you may not have permissions to edit it.", SEMessageType.mtError)
            Return 0
          End If
        End If
        If bCentroid Then
          pAVar(8) = piFC.FindField(sPrefix & "CENX")
          pAVar(9) = piFC.FindField(sPrefix & "CENY")

          'Add the non-existing fields:
          If pAVar(8) = -1 Then pAVar(8) = AddNewField(sPrefix & "CENX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(9) = -1 Then pAVar(9) = AddNewField(sPrefix & "CENY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(8) = -1 Or pAVar(9) = -1 Then
            MsgLog.AddMessage("Could not add a new field to this feature class. It may be locked, or you may not have permissions to edit it.", SEMessageType.mtError)
            Return 0
          End If
        End If
        If bLabel Then
          pAVar(10) = piFC.FindField(sPrefix & "LABX")
          pAVar(11) = piFC.FindField(sPrefix & "LABY")

          'Add the non-existing fields:
          If pAVar(10) = -1 Then pAVar(10) = AddNewField(sPrefix & "LABX", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(11) = -1 Then pAVar(11) = AddNewField(sPrefix & "LABY", FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
          If pAVar(10) = -1 Or pAVar(11) = -1 Then
            MsgLog.AddMessage("Could not add a new field to this feature class. It may be locked, or you may not have permissions to edit it.", SEMessageType.mtError)
            Return 0
          End If
        End If
      End If

      'If we've got feature class:
      lRecord = 0
      ' The edit session opens only after all schema changes are done. bEditing is set at once so
      ' that Finally closes the session if anything below throws.
      FCI.StartEditing()
      bEditing = True
      ' No filter is passed, so the cursor covers every row. Recycling is False, so each returned
      ' feature is its own object and is released one by one after its update.
      piplCursor = piFC.Update(Nothing, False)
      lCount = piFC.FeatureCount(Nothing)
      pipxNewFeature = piplCursor.NextFeature
      ' Percent done is reported before each row is handled, e.g. 25 rows done of 200 gives
      ' Int(2500 / 200) = 12.
      Do While Not (pipxNewFeature Is Nothing)
        'Report on %-done:
        InformProgress(CInt(Int((lRecord * 100) / lCount)))
        ' DoEvents lets the UI process pending messages between rows during long runs.
        Application.DoEvents()

        'Handle empty geometries gracefully:
        If pipxNewFeature.Shape Is Nothing Then GoTo skipEmptyGeometry
        ' Each branch fills only the fields whose option is on, so the pAVar entries left at -1
        ' are never used as field indexes.
        If bPts Then
          Dim pipPT As ESRI.ArcGIS.Geometry.IPoint
          pipPT = CType(pipxNewFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPoint)
          pipxNewFeature.Value(pAVar(0)) = pipPT.X
          pipxNewFeature.Value(pAVar(1)) = pipPT.Y
          pipPT = Nothing
        ElseIf bLine Then
          Dim pipPolyline As IPolyline
          pipPolyline = CType(pipxNewFeature.ShapeCopy, IPolyline)
          If bEnv Then
            pipxNewFeature.Value(pAVar(2)) = pipPolyline.Envelope.XMin
            pipxNewFeature.Value(pAVar(3)) = pipPolyline.Envelope.YMin
            pipxNewFeature.Value(pAVar(4)) = pipPolyline.Envelope.XMax
            pipxNewFeature.Value(pAVar(5)) = pipPolyline.Envelope.YMax
            ' The middle is the centre of the bounding box, not a point along the line, e.g. XMin
            ' 10 and XMax 30 give 20.
            pipxNewFeature.Value(pAVar(6)) = (pipPolyline.Envelope.XMin + pipPolyline.Envelope.XMax) / 2
            pipxNewFeature.Value(pAVar(7)) = (pipPolyline.Envelope.YMin + pipPolyline.Envelope.YMax) / 2
          End If
          If bEnds Then
            ' FromPoint and ToPoint follow vertex order, so reversing a line swaps its BEG and END
            ' values.
            pipxNewFeature.Value(pAVar(12)) = pipPolyline.FromPoint.X
            pipxNewFeature.Value(pAVar(13)) = pipPolyline.FromPoint.Y
            pipxNewFeature.Value(pAVar(14)) = pipPolyline.ToPoint.X
            pipxNewFeature.Value(pAVar(15)) = pipPolyline.ToPoint.Y
          End If
          pipPolyline = Nothing
        ElseIf bPoly Then
          Dim pipPolygon As IPolygon
          Dim pipArea As IArea
          pipPolygon = CType(pipxNewFeature.ShapeCopy, IPolygon)
          If bEnv Then
            pipxNewFeature.Value(pAVar(2)) = pipPolygon.Envelope.XMin
            pipxNewFeature.Value(pAVar(3)) = pipPolygon.Envelope.YMin
            pipxNewFeature.Value(pAVar(4)) = pipPolygon.Envelope.XMax
            pipxNewFeature.Value(pAVar(5)) = pipPolygon.Envelope.YMax
            pipxNewFeature.Value(pAVar(6)) = (pipPolygon.Envelope.XMin + pipPolygon.Envelope.XMax) / 2
            pipxNewFeature.Value(pAVar(7)) = (pipPolygon.Envelope.YMin + pipPolygon.Envelope.YMax) / 2
          End If
          If bCentroid Or bLabel Then
            ' LabelPoint is a point inside the polygon, whereas Centroid can fall outside a
            ' concave or multipart shape.
            pipArea = CType(pipPolygon, IArea)
            If bCentroid Then
              pipxNewFeature.Value(pAVar(8)) = pipArea.Centroid.X
              pipxNewFeature.Value(pAVar(9)) = pipArea.Centroid.Y
            End If
            If bLabel Then
              pipxNewFeature.Value(pAVar(10)) = pipArea.LabelPoint.X
              pipxNewFeature.Value(pAVar(11)) = pipArea.LabelPoint.Y
            End If
            pipArea = Nothing
          End If
          pipPolygon = Nothing
        End If
' Rows with no shape jump here and are still counted and passed to UpdateFeature with their field
' values unchanged.
skipEmptyGeometry:
        lRecord += 1
        ' Each row is written back before the cursor moves on, and the feature is then released
        ' because recycling is off.
        piplCursor.UpdateFeature(pipxNewFeature)
        ReleaseCOMObject(pipxNewFeature)
        pipxNewFeature = piplCursor.NextFeature
        ' Cancellation is checked only after a row is stored, so rows already written keep their
        ' values. The edit session is still stopped and the partial count returned.
        If G_CANCEL_ALL_PROCESSING Then Exit Do
      Loop
      ReleaseCOMObject(piplCursor)
      ' bEditing is cleared before StopEditing so that Finally does not stop the session a second
      ' time.
      bEditing = False
      FCI.StopEditing()
      Return lRecord
    Catch myException As Exception
      ' In debug mode the error is shown and execution falls through to the final Return 0;
      ' otherwise it is rethrown after Finally has run.
      G_ERROR = True
      If G_DEBUG Then
        ShowErrorMessage(myException)
      Else
        Throw
      End If
    Finally
      ' These releases matter when an exception leaves the loop early, while the current feature
      ' and the cursor are still held.
      If Not pipxNewFeature Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(pipxNewFeature) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pipxNewFeature)
      If Not piplCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(piplCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(piplCursor)
      ' A row that failed to read or write left the edit session open; it is ended here.
      If bEditing Then FCI.StopEditing()
      ' Status text and progress are reset on every exit path, including the early returns from
      ' validation.
      StatusMessage = ""
      InformProgress(0)
    End Try
    ' This line is reached only when an exception was caught and shown in debug mode.
    Return 0
  End Function
End Class
End Namespace
