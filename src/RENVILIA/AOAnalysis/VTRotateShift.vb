' Copies the features of an input feature class into an output class of the same shape type after
' rotating and/or moving each geometry. Setters and the two Sub methods store constant amounts or
' field names and raise the bRot and bShift flags. Calculate then validates the sources and fields
' and can map attribute fields across. It fixes one pivot for the whole dataset, or picks one per
' feature from that feature's envelope. The transformed shapes go through a buffered insert cursor
' in load-only edit mode. Rotation angles are in degrees, and the order of rotation and shift can
' be chosen.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' A class designed to shift or rotate a point or polygon feature class (or polylines).
''' </summary>
Friend Class VTRotateShift : Inherits BTProgressMonitor

  Private FCI As UTFeatureClassInterface
  Private FCIOut As UTFeatureClassInterface

  ''' <summary>
  ''' These are the constant amounts; when the matching field flag is set they are overwritten for
  ''' each feature, and null field values become 0.
  ''' </summary>
  Private dRot As Double, dShiftX As Double, dShiftY As Double
  Private sFldRot As String = "", sFldShiftX As String = "", sFldShiftY As String = ""
  Private bShiftFld As Boolean = False, bRotFld As Boolean = False
  ''' <summary>
  ''' By default the rotation is applied before the shift.
  ''' </summary>
  Private bRotFirst As Boolean = True

  ''' <summary>
  ''' Once a global pivot is set by coordinates or by a definition, it replaces the per-feature
  ''' pivot for every feature; a non-empty definition takes precedence over the coordinates.
  ''' </summary>
  Private dGlobalPivotX As Double, dGlobalPivotY As Double
  Private bGlobalPivot As Boolean = False

  Private bRot As Boolean = False, bShift As Boolean = False
  ''' <summary>
  ''' Both definitions are stored upper-cased, so "nw" and "NW" select the same case.
  ''' </summary>
  Private sPivotDef As String = "", sGlobalPivotDef As String = ""
  Private bCopyFlds As Boolean = False

  Friend Sub New()

  End Sub

  Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      ' A Nothing value is ignored, and any earlier source is kept.
      If Not Value Is Nothing Then
        FCI = Value
      End If
    End Set
  End Property

  Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
    Set(ByVal Value As UTFeatureClassInterface)
      If Not Value Is Nothing Then
        FCIOut = Value
      End If
    End Set
  End Property

  Friend WriteOnly Property Rotation() As Double
    Set(ByVal Value As Double)
      dRot = Value
      bRot = True
    End Set
  End Property

  ''' <summary>
  ''' Either shift method turns shifting on; ShiftFields also makes Calculate read the distances
  ''' from fields for each feature.
  ''' </summary>
  Friend Sub ShiftConstants(ByVal XDistance As Double, ByVal YDistance As Double)
    dShiftX = XDistance
    dShiftY = YDistance
    bShift = True
  End Sub

  Friend Sub ShiftFields(ByVal XDistanceField As String, ByVal YDistanceField As String)
    sFldShiftX = XDistanceField
    sFldShiftY = YDistanceField
    bShiftFld = True
    bShift = True
  End Sub

  ''' <summary>
  ''' An empty name is ignored, so rotation stays as the Rotation property left it.
  ''' </summary>
  Friend WriteOnly Property RotationField() As String
    Set(ByVal Value As String)
      If Value <> "" Then
        sFldRot = Value
        bRotFld = True
        bRot = True
      End If
    End Set
  End Property

  Friend Sub GlobalPivotCoordinates(ByVal X As Double, ByVal Y As Double)
    dGlobalPivotX = X
    dGlobalPivotY = Y
    bGlobalPivot = True
  End Sub

  Friend WriteOnly Property GlobalPivotDefinition() As String
    Set(ByVal Value As String)
      sGlobalPivotDef = Value.ToUpper
      bGlobalPivot = True
    End Set
  End Property

  Friend WriteOnly Property RotateThenShift() As Boolean
    Set(ByVal Value As Boolean)
      bRotFirst = Value
    End Set
  End Property

  Friend WriteOnly Property CopyFields() As Boolean
    Set(ByVal Value As Boolean)
      bCopyFlds = Value
    End Set
  End Property

  Friend WriteOnly Property PivotDefinition() As String
    Set(ByVal Value As String)
      sPivotDef = Value.ToUpper
    End Set
  End Property

  ''' <summary>
  ''' Returns the number of features read, which includes features skipped for an empty shape, or 0
  ''' when validation fails.
  ''' </summary>
  Friend Function Calculate() As Integer

    Dim FCur As IFeatureCursor = Nothing
    Dim FCurOut As IFeatureCursor = Nothing
    Dim FBuf As IFeatureBuffer = Nothing

    Dim LocX, LocY, LocRot As Integer
    Dim iU As Integer
    Dim i As Integer
    Dim CountCheck As Integer
    Dim bEditing As Boolean = False

    Try

      '//ensure data is correctly set up
      If FCI Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The input feature source has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If
      '//we'll only check for output feature class
      If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
        ErrorCode = 1
        MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
        Return 0
      End If
      'make sure feature types coincide
      If FCIOut.FeatureClass.ShapeType <> FCI.FeatureClass.ShapeType Then
        MsgLog.AddMessage("The input and output feature data sources are not of the same type.", SEMessageType.mtError)
        Return 0
      End If
      ' Projections are compared only by their factory codes.
      If FCI.SpatialReference.FactoryCode <> FCIOut.SpatialReference.FactoryCode Then
        MsgLog.AddMessage("The projections of the input and output data sources must be identical for this tool.", SEMessageType.mtError)
        Return 0
      End If

      If bShiftFld Then
        'check that the specified fields are in the input data source
        LocX = FCI.FeatureClass.FindField(sFldShiftX)
        LocY = FCI.FeatureClass.FindField(sFldShiftY)
        If LocX = -1 Or LocY = -1 Then
          MsgLog.AddMessage("One or both of the specified fields containing the x and y shift distances could not be found.", SEMessageType.mtError)
          Return 0
        End If
      End If
      If bRotFld Then
        LocRot = FCI.FeatureClass.FindField(sFldRot)
        If LocRot = -1 Then
          MsgLog.AddMessage("The specified fields containing the rotation angles could not be found.", SEMessageType.mtError)
          Return 0
        End If
      End If

      Dim FMap(,) As Integer = Nothing
      ' bCopyFlds is cleared and raised again only when CopyFCFieldsToNewFC returns a map, so a
      ' failed mapping lets the run continue without attributes; each map row pairs an input index
      ' (column 0) with an output index (column 1).
      If bCopyFlds Then
        Dim tFlds As IFields = FCI.FeatureClass.Fields
        bCopyFlds = False
        FMap = CopyFCFieldsToNewFC(FCI, FCIOut)
        If FMap IsNot Nothing Then
          bCopyFlds = True
          iU = FMap.GetUpperBound(0)
          'provide alert about potentially inaccurate field output
          MsgLog.AddMessage("The values in the copied fields may not accurately reflect values for the adjusted features. It is recommended you review those fields and update them if appropriate.", SEMessageType.mtWarning)
        End If
      End If

      Dim pivPnt As IPoint = New PointClass
      ' The global pivot is fixed once from the input extent, before the loop; for example, "NE"
      ' on an extent of x 0..100 and y 0..50 gives (100, 50).
      If bGlobalPivot Then
        If sGlobalPivotDef = "" Then
          'use specified fixed coordinates
          pivPnt.PutCoords(dGlobalPivotX, dGlobalPivotY)
        Else
          'get the corner coordinate
          Dim ds As IGeoDataset = CType(FCI.FeatureClass, IGeoDataset)
          Select Case sGlobalPivotDef
            Case "UL", "NW"
              pivPnt.PutCoords(ds.Extent.Envelope.XMin, ds.Extent.Envelope.YMax)
            Case "UR", "NE"
              pivPnt.PutCoords(ds.Extent.Envelope.XMax, ds.Extent.Envelope.YMax)
            Case "LR", "SE"
              pivPnt.PutCoords(ds.Extent.Envelope.XMax, ds.Extent.Envelope.YMin)
            Case "LL", "SW"
              pivPnt.PutCoords(ds.Extent.Envelope.XMin, ds.Extent.Envelope.YMin)
            Case "CENTRE", "CENTER", "C", "MIDDLE", "M"
              pivPnt.PutCoords((ds.Extent.Envelope.XMin + ds.Extent.Envelope.XMax) / 2, (ds.Extent.Envelope.YMin + ds.Extent.Envelope.YMax) / 2)
            Case Else
              MsgLog.AddMessage("The global pivot point definition was not recognized. The centre of the dataset was used.", SEMessageType.mtWarning)
              pivPnt.PutCoords((ds.Extent.Envelope.XMin + ds.Extent.Envelope.XMax) / 2, (ds.Extent.Envelope.YMin + ds.Extent.Envelope.YMax) / 2)
          End Select
        End If
      End If

      Me.StatusMessage = "Adjusting features..."
      '//start the cursors
      FCur = FCI.GetFeatureCursor(Nothing)
      Dim ThisFeat As IFeature = FCur.NextFeature
      Dim iFeatCount As Integer = FCI.FeatureCount
      ' bEditing records that edit mode was entered, so the Finally block ends it only in that
      ' case.
      FCurOut = FCIOut.FeatureClass.Insert(True)
      FBuf = FCIOut.FeatureClass.CreateFeatureBuffer()
      FCIOut.StartEditing()
      FCIOut.StartLoadOnlyMode()
      bEditing = True

      i = 1
      Do Until ThisFeat Is Nothing
        Me.InformProgress(CInt(Int(i * 100 / iFeatCount)))

        ' A feature with a null or empty shape writes nothing, but it still counts in i.
        If Not ThisFeat.Shape Is Nothing AndAlso ThisFeat.Shape.IsEmpty = False Then

          If bShiftFld Then
            dShiftX = If(IsDBNull(ThisFeat.Value(LocX)), 0.0, CType(ThisFeat.Value(LocX), Double))
            dShiftY = If(IsDBNull(ThisFeat.Value(LocY)), 0.0, CType(ThisFeat.Value(LocY), Double))
          End If
          If bRotFld Then dRot = If(IsDBNull(ThisFeat.Value(LocRot)), 0.0, CType(ThisFeat.Value(LocRot), Double))

          '//create a transform copy
          Dim pGeo As IGeometry = ThisFeat.Shape
          Dim pTrans As ITransform2D = pGeo

          If bRot Then
            If Not bGlobalPivot Then
              'no global pivot specified, get pivot point for individual features
              Select Case sPivotDef
                Case "UL", "NW"
                  pivPnt.PutCoords(pGeo.Envelope.XMin, pGeo.Envelope.YMax)
                Case "UR", "NE"
                  pivPnt.PutCoords(pGeo.Envelope.XMax, pGeo.Envelope.YMax)
                Case "LR", "SE"
                  pivPnt.PutCoords(pGeo.Envelope.XMax, pGeo.Envelope.YMin)
                Case "LL", "SW"
                  pivPnt.PutCoords(pGeo.Envelope.XMin, pGeo.Envelope.YMin)
                Case "CENTRE", "CENTER", "C", "MIDDLE", "M"
                  pivPnt.PutCoords((pGeo.Envelope.XMin + pGeo.Envelope.XMax) / 2, (pGeo.Envelope.YMin + pGeo.Envelope.YMax) / 2)
                Case Else
                  MsgLog.AddMessage("The pivot point definition was not recognized. The centre of the feature was used.", SEMessageType.mtWarning)
                  pivPnt.PutCoords((pGeo.Envelope.XMin + pGeo.Envelope.XMax) / 2, (pGeo.Envelope.YMin + pGeo.Envelope.YMax) / 2)
              End Select
            End If
          End If

          ' When all three amounts are zero, the shape is written unchanged.
          If Not (dShiftX = 0 And dShiftY = 0 And dRot = 0) Then
            If bRot Then
              If bShift Then
                ' For example, with point (10,0), pivot (0,0), 90 degrees and shift (5,0):
                ' rotating first gives (0,-10) and then (5,-10); shifting first gives (15,0) and
                ' then (0,-15).
                If bRotFirst Then
                  ' The angle is negated, and ITransform2D turns counterclockwise for positive
                  ' angles, so positive degree values turn features clockwise.
                  pTrans.Rotate(pivPnt, -DegreesToRadians(dRot))
                  pTrans.Move(dShiftX, dShiftY)
                Else
                  pTrans.Move(dShiftX, dShiftY)
                  pTrans.Rotate(pivPnt, -DegreesToRadians(dRot))
                End If
              Else
                pTrans.Rotate(pivPnt, -DegreesToRadians(dRot))
              End If
            Else
              pTrans.Move(dShiftX, dShiftY)
            End If
          End If

          '//add shape to the feature buffer
          FBuf.Shape = pGeo

          '//copy fields if necessary
          If bCopyFlds Then
            ' Each row copies one input value to its mapped output field.
            For P As Integer = 0 To iU
              'don't check for persistence since it should be ok
              FBuf.Value(FMap(P, 1)) = ThisFeat.Value(FMap(P, 0))
            Next P
          End If

          '//write the feature
          FCurOut.InsertFeature(FBuf)

          ' CountCheck starts at 0, so the first flush follows the 501st insert, and later flushes
          ' follow every 500 inserts after that.
          If CountCheck = 500 Then
            FCurOut.Flush()
            CountCheck = 0
          End If
          CountCheck += 1

          pGeo = Nothing
          pTrans = Nothing

        End If

        i += 1
        ' Each feature is released before the next is fetched, which keeps only one COM feature
        ' open at a time.
        ReleaseCOMObject(ThisFeat)
        ThisFeat = FCur.NextFeature

        If G_CANCEL_ALL_PROCESSING Then Exit Do
        ' DoEvents lets the window process messages between features.
        System.Windows.Forms.Application.DoEvents()
      Loop

      '//release the cursors
      FCurOut.Flush()

    Catch ex As Exception
      G_ERROR = True
      If G_DEBUG Then ShowErrorMessage(ex) Else Throw
    Finally
      If bEditing Then
        FCIOut.StopLoadOnlyMode()
        FCIOut.StopEditing()
      End If
      ReleaseCOMObject(FCur)
      ReleaseCOMObject(FBuf)
      ReleaseCOMObject(FCurOut)
      Me.StatusMessage = ""
      Me.InformProgress(0)
    End Try

    ' i was incremented once for each feature read, including the feature read before a cancel, so
    ' i - 1 is the number of features visited.
    Return i - 1

  End Function

End Class
End Namespace
