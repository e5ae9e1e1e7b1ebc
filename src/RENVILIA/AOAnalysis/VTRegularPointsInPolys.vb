' Lays a regular grid of points over each input polygon and writes the points that fall inside it
' to an output point feature class. The write-only properties store sources, field names,
' constants and flags, and Calculate must be called after them. Calculate validates the sources
' and fields and opens a buffered insert cursor in load-only edit mode. For each polygon it
' resolves spacing and rotation, then calls GetRegularPointsInPolygon. That function aligns the
' polygon with the grid, walks the grid from the top-left of its envelope, keeps contained points
' that no exclusion polygon intersects, and turns them back. Each output point stores the
' polygon's ID and a 1-based point number.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTRegularPointsInPolys : Inherits BTProgressMonitor

  Private FCIOut As UTFeatureClassInterface
  Private FCI As UTFeatureClassInterface
  Private FCIEx As UTFeatureClassInterface

  ''' <summary>
  ''' Only the exclusion setter raises bFCIEx, so exclusion testing happens only after a source has
  ''' been assigned; assigning Nothing still raises it, and Calculate then stops with an error.
  ''' </summary>
  Private bFCIEx As Boolean = False
  Private sUIDFld As String = ""
  Private sXDistFld As String = "", sYDistFld As String = "", sRotFld As String = ""
  ''' <summary>
  ''' These flags switch Calculate from the constant distances to per-polygon field values; the
  ''' setters raise them for any name, including an empty one.
  ''' </summary>
  Private bXFld As Boolean = False, bYFld As Boolean = False, bRotFld As Boolean = False
  Private bRot As Boolean = False
  ''' <summary>
  ''' XDist, YDist and Rot hold the constant settings, but they are overwritten for each polygon
  ''' when the matching field flag is set, so after a run they keep the last polygon's values; Rot
  ''' is read as radians.
  ''' </summary>
  Private XDist As Double, YDist As Double, Rot As Double = 0
  ''' <summary>
  ''' With bRnd True, which is the default, each polygon's grid gets a random offset of up to one
  ''' spacing, so the grids of neighbouring polygons need not line up.
  ''' </summary>
  Private bRnd As Boolean = True

  Friend Sub New()

  End Sub

  Friend WriteOnly Property FeatureClassInterfaceInput() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      FCI = Value
    End Set
  End Property

  Friend WriteOnly Property FeatureClassInterfaceOutput() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      FCIOut = Value
    End Set
  End Property

  Friend WriteOnly Property FeatureClassInterfaceExclusion() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      FCIEx = Value
      bFCIEx = True
    End Set
  End Property

  Friend WriteOnly Property PolygonFieldUID() As String
    Set(ByVal Value As String)
      sUIDFld = Value
    End Set
  End Property

  Friend WriteOnly Property PolygonFieldXDist() As String
    Set(ByVal Value As String)
      sXDistFld = Value
      bXFld = True
    End Set
  End Property

  Friend WriteOnly Property PolygonFieldYDist() As String
    Set(ByVal Value As String)
      sYDistFld = Value
      bYFld = True
    End Set
  End Property

  Friend WriteOnly Property PolygonFieldRotation() As String
    Set(ByVal Value As String)
      sRotFld = Value
      bRot = True : bRotFld = True
    End Set
  End Property

  Friend WriteOnly Property SamplingDistanceX() As Double
    Set(ByVal Value As Double)
      XDist = Value
    End Set
  End Property

  Friend WriteOnly Property SamplingDistanceY() As Double
    Set(ByVal Value As Double)
      YDist = Value
    End Set
  End Property

  Friend WriteOnly Property SamplingRotation() As Double
    Set(ByVal Value As Double)
      Rot = Value
    End Set
  End Property

  Friend WriteOnly Property RandomizeAlignment() As Boolean
    Set(ByVal Value As Boolean)
      bRnd = Value
    End Set
  End Property

  ''' <summary>
  ''' Returns the number of points inserted, or 0 after logging an error when any source or field
  ''' fails validation.
  ''' </summary>
  Friend Function Calculate() As Integer

    Dim nPntCount As Integer
    Dim nFlushCount As Integer

    '//check for valid data sources
    If (FCI Is Nothing) OrElse (FCI.FeatureClass Is Nothing) Then
      MsgLog.AddMessage("The input polygon data source has not been correctly specified.", SEMessageType.mtError)
      Return 0
    End If
    If (FCIOut Is Nothing) OrElse (FCIOut.FeatureClass Is Nothing) Then
      MsgLog.AddMessage("The output point data source has not been correctly specified.", SEMessageType.mtError)
      Return 0
    End If
    If bFCIEx Then
      If (FCIEx Is Nothing) OrElse (FCIEx.FeatureClass Is Nothing) Then
        MsgLog.AddMessage("The exclusion polygon data source has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If
    End If

    '//get field indexes and check for validity
    Dim UFMOut As New UTFieldManager(MsgLog)
    ' The UID field is required in every case; FindField returns -1 when the name is absent.
    Dim nUIDFld As Integer = FCI.FeatureClass.FindField(sUIDFld)
    If nUIDFld = -1 Then
      MsgLog.AddMessage("The specified unique polygon ID field could not be found (" & sUIDFld & ").", SEMessageType.mtError)
      Return 0
    End If
    Dim nXDistFld As Integer
    ' A named distance field takes precedence; the constant must be positive only when no field is
    ' named, because field values are checked per polygon inside the loop.
    If sXDistFld <> "" Then
      nXDistFld = FCI.FeatureClass.FindField(sXDistFld)
      If nXDistFld = -1 Then
        MsgLog.AddMessage("The specified x-distance field could not be found (" & sXDistFld & ").", SEMessageType.mtError)
        Return 0
      End If
    Else
      If XDist <= 0 Then
        MsgLog.AddMessage("The specified x-distance is not valud (" & CStr(XDist) & ").", SEMessageType.mtError)
        Return 0
      End If
    End If
    Dim nYDistFld As Integer
    If sYDistFld <> "" Then
      nYDistFld = FCI.FeatureClass.FindField(sYDistFld)
      If nYDistFld = -1 Then
        MsgLog.AddMessage("The specified y-distance field could not be found (" & sYDistFld & ").", SEMessageType.mtError)
        Return 0
      End If
    Else
      If YDist <= 0 Then
        MsgLog.AddMessage("The specified y-distance is not valud (" & CStr(YDist) & ").", SEMessageType.mtError)
        Return 0
      End If
    End If
    Dim nRotFld As Integer
    If sRotFld <> "" Then
      nRotFld = FCI.FeatureClass.FindField(sRotFld)
      If nRotFld = -1 Then
        MsgLog.AddMessage("The specified rotation field could not be found (" & sRotFld & ").", SEMessageType.mtError)
        Return 0
      End If
    End If

    '//create new output fields
    UFMOut.FeatureClassInterface = FCIOut
    ' The output ID field takes the input field's type so that ID values carry over unchanged;
    ' GetFieldIndex finds or adds the field and returns -1 on failure.
    Dim nUIDFldOut As Integer = UFMOut.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(nUIDFld).Type, "", 30)
    Dim nPntIDFldOut As Integer = UFMOut.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)
    'create/test for intermediary fields
    nUIDFldOut = UFMOut.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(nUIDFld).Type, "", 30)
    nPntIDFldOut = UFMOut.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)
    'check if output fields are ok
    If nUIDFldOut = -1 Then
      MsgLog.AddMessage("The unique ID field could not be added to or located in the output data source.", SEMessageType.mtError)
      Return 0
    End If
    If nPntIDFldOut = -1 Then
      MsgLog.AddMessage("The new point ID field could not be added to or located in the output data source.", SEMessageType.mtError)
      Return 0
    End If

    '//set up cursor
    Dim FCurC As IFeatureCursor = Nothing
    Dim FBuf As IFeatureBuffer = Nothing
    Dim FCurILines As IFeatureCursor = Nothing

    Dim sPolyIDInsert As String = ""

    FCurC = FCI.GetFeatureCursor(Nothing)
    Dim lNumFeat As Integer = FCI.FeatureCount
    ' The cursor is read one feature ahead so that the loop can stop as soon as NextFeature
    ' returns Nothing.
    Dim ThisFeat As IFeature = FCurC.NextFeature
    Dim i As Integer = 1

    '//create output cursor
    FCIOut.StartEditing()
    FCIOut.StartLoadOnlyMode()
    FCurILines = FCIOut.FeatureClass.Insert(True)
    ' A single feature buffer is reused for every point and refilled before each InsertFeature.
    FBuf = FCIOut.FeatureClass.CreateFeatureBuffer

    Me.StatusMessage = "Generating points..."

    Try

      '//loop through features
      Do Until ThisFeat Is Nothing
        ' i counts every feature read, including empty ones; for example, the 3rd of 8 features
        ' reports Int(37.5) = 37 percent.
        Me.InformProgress(CInt(Int(i * 100 / lNumFeat)))

        If (ThisFeat.Shape Is Nothing = False) AndAlso (ThisFeat.Shape.IsEmpty = False) Then

          Dim GoodToGo As Boolean = True

          '//create a clean polygon copy
          Dim ThisPoly As IPolygon4 = CType(ThisFeat.ShapeCopy, IPolygon4)
          ThisPoly.SimplifyPreserveFromTo()
          sPolyIDInsert = CType(ThisFeat.Value(nUIDFld), String)
          'get parameter values
          If bXFld Then XDist = If(IsDBNull(ThisFeat.Value(nXDistFld)), 0.0#, CType(ThisFeat.Value(nXDistFld), Double))
          If bYFld Then YDist = If(IsDBNull(ThisFeat.Value(nYDistFld)), 0.0#, CType(ThisFeat.Value(nYDistFld), Double))
          If XDist <= 0 OrElse YDist <= 0 Then
            MsgLog.AddMessage("Invalid sampling distances. Skipping polygon id: " & sPolyIDInsert, SEMessageType.mtWarning)
            GoodToGo = False
          End If
          If bRotFld Then Rot = CType(ThisFeat.Value(nRotFld), Double)
          ' Angles outside ±2π only raise a warning; the polygon is still processed with that
          ' angle.
          If Rot < -2 * Math.PI Or Rot > 2 * Math.PI Then MsgLog.AddMessage("Unexpected rotation angle detected - please check rotation angles have been specified in radians", SEMessageType.mtWarning)

          '//get the points
          Dim Pnts() As IPoint = Nothing
          ' For a skipped polygon Pnts stays Nothing, and nothing is written for it.
          If GoodToGo Then Pnts = GetRegularPointsInPolygon(ThisPoly, XDist, YDist, Rot)

          '//write to file
          If Pnts IsNot Nothing Then
            ' Pnts can be a zero-length array when no grid point was kept; GetUpperBound then
            ' returns -1 and the loop body does not run.
            For j As Integer = 0 To Pnts.GetUpperBound(0)
              '//add shape and values
              FBuf.Shape = Pnts(j)
              FBuf.Value(nUIDFldOut) = sPolyIDInsert
              ' PNTID is j + 1, so numbering restarts at 1 in each polygon and runs without gaps
              ' over the kept points only.
              FBuf.Value(nPntIDFldOut) = j + 1
              '//write it to output cursor
              FCurILines.InsertFeature(FBuf)
              nFlushCount += 1
              nPntCount += 1
            Next j
          End If

          'do a periodic flush to hold in memory
          If nFlushCount > 500 Then
            FCurILines.Flush()
            nFlushCount = 0
          End If

          ' Cancellation is checked only after polygons that have a non-empty shape.
          If G_CANCEL_ALL_PROCESSING Then Exit Do

        End If

        ThisFeat = FCurC.NextFeature()
        i += 1
      Loop

      ReleaseCOMObject(ThisFeat)
      ' The last flush writes whatever is still held in the buffered insert cursor.
      FCurILines.Flush()

    Catch ex As Exception
      G_ERROR = True
      ' In debug mode the error is shown and Calculate returns the points counted so far;
      ' otherwise the exception propagates after the Finally cleanup.
      If G_DEBUG Then ShowErrorMessage(ex) Else Throw
    Finally
      FCIOut.StopLoadOnlyMode()
      FCIOut.StopEditing()
      ReleaseCOMObject(ThisFeat)
      ReleaseCOMObject(FCurC)
      ReleaseCOMObject(FBuf)
      ReleaseCOMObject(FCurILines)
      Me.StatusMessage = ""
      Me.InformProgress(0)
    End Try

    Return nPntCount

  End Function


  ''' <summary>
  ''' Returns the kept grid points, an empty array when none qualify, or Nothing after an error is
  ''' shown in debug mode; pPoly is rotated in place, so the caller passes a copy.
  ''' </summary>
  Friend Function GetRegularPointsInPolygon(ByVal pPoly As IPolygon4, ByVal dXDist As Double, ByVal dYDist As Double, ByVal dRot As Double) As IPoint()
    Try
      '//a holder array
      Dim ThesePoints() As IPoint = Nothing
      'a point moving point
      Dim pTestPoint As IPoint
      'a ref point for rotation
      Dim rPnt As IPoint = Nothing
      '//relational operator for fast testing
      Dim rOp As IRelationalOperator
      Dim pSFilt As ISpatialFilter = Nothing
      Dim pTrans As ITransform2D
      Dim PolyXMin, PolyXMax, PolyYMin, PolyYMax, PolyXStart, PolyYStart As Double
      Dim nX, nY As Integer
      Dim n As Integer
      ' The spatial filter is built once per polygon, and only its geometry changes per point;
      ' Intersects means a point on an exclusion boundary is dropped too.
      If bFCIEx Then
        pSFilt = New SpatialFilter
        pSFilt.GeometryField = FCIEx.FeatureClass.ShapeFieldName
        pSFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
      End If

      'perform initial rotation to get the search box
      If Rot <> 0.0# Then
        rPnt = New PointClass
        rPnt.PutCoords(pPoly.Envelope.XMin, pPoly.Envelope.YMin)
        pTrans = pPoly
        pTrans.Rotate(rPnt, -dRot)
      End If

      '//initialize the basic parts
      rOp = pPoly
      'grab initial search box
      PolyXMin = pPoly.Envelope.XMin
      PolyXMax = pPoly.Envelope.XMax
      PolyYMin = pPoly.Envelope.YMin
      PolyYMax = pPoly.Envelope.YMax

      'calculate the randomized start location if specified
      If bRnd Then
        ' The start moves right from XMin and down from YMax by a random fraction of the XDist and
        ' YDist fields; for example, spacing 10 and a draw of 0.25 start 2.5 units in.
        PolyXStart = PolyXMin + (G_MASTER_RANDOM.NextDouble * XDist)
        PolyYStart = PolyYMax - (G_MASTER_RANDOM.NextDouble * YDist)
      Else
        PolyXStart = PolyXMin
        PolyYStart = PolyYMax
      End If

      'calculate the number of points
      nX = CInt(Int((PolyXMax - PolyXMin) / dXDist) + 1)
      nY = CInt(Int((PolyYMax - PolyYMin) / dYDist) + 1)
      ' The array has room for every grid position plus one; it is trimmed to the kept count after
      ' the loop.
      ReDim ThesePoints(nY * nX)

      '//iterate
      n = 0
      For y As Integer = 0 To nY - 1
        For x As Integer = 0 To nX - 1
          'set the moving point
          pTestPoint = New PointClass
          ' Columns run left to right, and rows run from the top down because y is subtracted.
          pTestPoint.PutCoords(PolyXStart + (x * dXDist), PolyYStart - (y * dYDist))
          'test for containment
          If rOp.Contains(pTestPoint) = True Then
            If Rot <> 0.0# Then
              pTrans = pTestPoint
              ' Rotating by +dRot about the same corner returns the point to the polygon's
              ' original coordinates, where the exclusion test and the output take place; for
              ' example, with pivot (0,0) and dRot π/2, the point (10,0) becomes (0,10).
              pTrans.Rotate(rPnt, dRot)
            End If
            Dim bContain As Boolean = True
            'check if in exclusion polygons
            If bFCIEx Then
              pSFilt.Geometry = pTestPoint
              ' Any exclusion feature that intersects the point rejects it.
              If FCIEx.FeatureClass.FeatureCount(pSFilt) > 0 Then
                'point is in an exclusion polygon
                bContain = False
              End If
            End If
            If bContain Then
              'add the point to the list
              ThesePoints(n) = pTestPoint
              n = n + 1
            End If
          End If
        Next x
      Next y

      'redim the list accordingly
      ReDim Preserve ThesePoints(n - 1)

      Return ThesePoints

    Catch ex As Exception
      G_ERROR = True
      If G_DEBUG Then ShowErrorMessage(ex) Else Throw
    End Try

    ' This is reached only after the debug branch has shown an error; the caller then writes no
    ' points for this polygon.
    Return Nothing

  End Function

End Class

End Namespace
