' Builds one polygon per distinct value of a UID field in a point feature class and writes it,
' with its UID, to a polygon output class. For each value it queries the matching points, sorts
' them by a numeric order field and joins them into a closed ring. Callers set both feature class
' interfaces and the two field names through the write-only properties before calling Calculate,
' which returns the number of polygons written. Output goes through one buffered insert cursor
' inside an edit session and load-only mode, and Finally ends both if an error interrupts the run.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTConvertPointsToPolygons
  Inherits BTProgressMonitor
  Dim FCI As UTFeatureClassInterface
  Dim FCIOut As UTFeatureClassInterface
  Private sUIDFld As String = ""
  Private sOrderFld As String = ""

  ''' <summary>
  ''' Nothing is ignored, so a null assignment keeps whatever input was set before; Calculate
  ''' reports a missing input itself.
  ''' </summary>
  Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Value Is Nothing = False Then
        FCI = Value
      End If
    End Set
  End Property

  Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Value Is Nothing = False Then
        FCIOut = Value
      End If
    End Set
  End Property

  Friend WriteOnly Property SetInputUIDField() As String
    Set(ByVal Value As String)
      sUIDFld = Value
    End Set
  End Property

  Friend WriteOnly Property SetInputOrderField() As String
    Set(ByVal Value As String)
      sOrderFld = Value
    End Set
  End Property

  ''' <summary>
  ''' Each validation failure logs a message and returns 0 before any edit session starts, and
  ''' Finally still clears the status and progress.
  ''' </summary>
  Friend Function Calculate() As Integer
    Dim ioinC As Integer
    Dim iUIDFld As Integer
    Dim iSortFld As Integer
    Dim iCurrentField As Integer
    Dim pFeatureCursor As IFeatureCursor = Nothing
    Dim pFC2 As IFeatureCursor = Nothing
    Dim pFeature As IFeature = Nothing
    Dim pFeatBuf As IFeatureBuffer = Nothing
    Dim pFieldManager As UTFieldManager
    Dim pFilt As IQueryFilter
    Dim sUIDValues() As String
    Dim iRecordCount As Integer
    Dim j As Integer
    Dim s As Integer
    Dim ptarray() As IPoint
    Dim dsorter() As Double
    Dim p4 As IPolygon4
    Dim pPtColl As IPointCollection
    Dim bEditing As Boolean = False
    Dim bLoadOnly As Boolean = False

    ioinC = 0
    Try

      If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If

      If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If

      If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
        MsgLog.AddMessage("Output feature class is not a polygon feature class.", SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Converting..."
      iUIDFld = FCI.FeatureClass.FindField(sUIDFld)
      iSortFld = FCI.FeatureClass.FindField(sOrderFld)

      If iUIDFld = -1 Then
        MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
        Return 0
      End If

      If iSortFld = -1 Then
        MsgLog.AddMessage("Input order field could not be found.", SEMessageType.mtError)
        Return 0
      End If

      ' Order values are read into a Double array used as the sort key. Only string and geometry
      ' types, and date types, are rejected here.
      If FCI.FeatureClass.Fields.Field(iSortFld).Type = esriFieldType.esriFieldTypeString Or FCI.FeatureClass.Fields.Field(iSortFld).Type = esriFieldType.esriFieldTypeGeometry Or FCI.FeatureClass.Fields.Field(iSortFld).Type = esriFieldType.esriFieldTypeDate Then
        MsgLog.AddMessage("The order field must be numeric.", SEMessageType.mtError)
        Return 0
      End If

      pFieldManager = New UTFieldManager(MsgLog)
      pFieldManager.FeatureClassInterface = FCIOut
      ' Resolves the output column for the UID from the input field's name and type; each
      ' polygon's UID value is written to this index.
      iCurrentField = pFieldManager.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(iUIDFld).Type, "", 30)
      pFilt = New QueryFilter
      FCIOut.StartEditing()
      bEditing = True
      FCIOut.StartLoadOnlyMode()
      bLoadOnly = True
      ' Insert(True) gives a buffered insert cursor, so features can stay in memory until Flush;
      ' the single pFeatBuf is reused for every insert.
      pFC2 = FCIOut.FeatureClass.Insert(True)
      pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
      ' Distinct UID values, held as strings; one polygon is attempted per entry.
      sUIDValues = Utilities.VectorUniqueValues(FCI, sUIDFld, 0)

      For s = 0 To sUIDValues.GetUpperBound(0)
        ' Progress is the share of UID values done: with 4 values, s = 1 reports 25.
        InformProgress(Int((s * 100) / (sUIDValues.GetUpperBound(0) + 1)))
        If FCI.FeatureClass.Fields.Field(iUIDFld).Type = esriFieldType.esriFieldTypeString Then
          ' Quotes inside string UIDs are doubled so the literal stays valid, e.g. A'B becomes
          ' 'A''B'; numeric UIDs are inserted unquoted.
          pFilt.WhereClause = sUIDFld & " = '" & Replace(sUIDValues(s), "'", "''") & "'"
        Else
          pFilt.WhereClause = sUIDFld & " = " & sUIDValues(s)
        End If
        pFeatureCursor = FCI.FeatureClass.Search(pFilt, False)
        ' The count comes from the same filter before shapes and order values are checked, so a
        ' UID with two records, one of them without a shape, still passes this test and yields a
        ' single point.
        iRecordCount = FCI.FeatureClass.FeatureCount(pFilt)
        If iRecordCount = 1 Then
          MsgLog.AddMessage("Warning: a unique ID corresponded to only one record in the point dataset, so a line could not be created. Please ensure the uidfield you specified corresponds to the collection of points that make up a line, and is not a unique ID for each point", SEMessageType.mtWarning)
          ' Jumps to the cursor release and cancel check, not past them.
          GoTo NextPoly
        End If
        ' Arrays are sized for every matched record, but only the first j slots get filled below.
        ReDim ptarray(iRecordCount - 1)
        ReDim dsorter(iRecordCount - 1)

        ' j counts only features with a non-empty shape and a non-null order value.
        j = 0
        pFeature = pFeatureCursor.NextFeature
        Do While pFeature Is Nothing = False
          If pFeature.Shape Is Nothing = False Then
            If pFeature.Shape.IsEmpty = False AndAlso Not IsDBNull(pFeature.Value(iSortFld)) Then
              ' ShapeCopy keeps the point usable after the feature is released below.
              ptarray(j) = pFeature.ShapeCopy
              dsorter(j) = pFeature.Value(iSortFld)
              j += 1
            End If
          End If
          ReleaseCOMObject(pFeature)
          pFeature = pFeatureCursor.NextFeature
        Loop

        iRecordCount = j
        ' Sorts only the filled slots and reorders ptarray in step with its keys: keys 3,1,2 with
        ' points A,B,C give B,C,A.
        Array.Sort(dsorter, ptarray, 0, iRecordCount)
        p4 = New PolygonClass
        pPtColl = p4
        For j = 0 To iRecordCount - 1
          pPtColl.AddPoint(ptarray(j))
        Next
        ' Close joins the last point back to the first; the simplify step then makes the ring
        ' topologically valid while keeping its start and end point.
        p4.Close()

        p4.SimplifyPreserveFromTo()
        ' When no point was added, for instance because every match had an empty shape or a null
        ' order value, the polygon is empty and only the warning is logged.
        If pPtColl Is Nothing = False AndAlso pPtColl.PointCount <> 0 Then
          pFeatBuf.Shape = p4
          pFeatBuf.Value(iCurrentField) = sUIDValues(s)
          pFC2.InsertFeature(pFeatBuf)
          ' Flushed after every polygon, so features already written survive a later cancel.
          pFC2.Flush()
          ioinC += 1
        Else
          MsgLog.AddMessage("Unable to create polygon: no points detected. Please check the output of this command carefully.", SEMessageType.mtWarning)
        End If

NextPoly:
        ReleaseCOMObject(pFeatureCursor)
        ' Pending UI messages are processed before the cancel flag is read.
        System.Windows.Forms.Application.DoEvents()
        If G_CANCEL_ALL_PROCESSING Then
          Exit For
        End If
      Next s
      ' The final flush comes before leaving load-only mode and the edit session; each flag is
      ' cleared before its stop call so Finally does not repeat it.
      pFC2.Flush()
      bLoadOnly = False
      FCIOut.StopLoadOnlyMode()
      bEditing = False
      FCIOut.StopEditing()
    Catch myex As Exception
      G_ERROR = True
      ' In debug mode the error is shown and swallowed and the partial count is returned;
      ' otherwise it is rethrown after Finally runs.
      If G_DEBUG Then
        ShowErrorMessage(myex)
      Else
        Throw
      End If
    Finally
      ' A flag is still set here only when an exception skipped the normal shutdown.
      If bLoadOnly Then FCIOut.StopLoadOnlyMode()
      If bEditing Then FCIOut.StopEditing()
      ReleaseCOMObject(pFeature)
      ReleaseCOMObject(pFeatBuf)
      ReleaseCOMObject(pFC2)
      ReleaseCOMObject(pFeatureCursor)
      StatusMessage = ""
      InformProgress(0)
    End Try
    Return ioinC
  End Function
End Class
End Namespace
