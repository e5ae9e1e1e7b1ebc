' Converts each polygon feature of the input class into a polyline of its outline and writes it,
' with the input UID value, to a polyline output class. The conversion is done by
' VUConvertGeometry.PolygonToPolyline. Calculate reads every input feature through one cursor and
' inserts through one buffered insert cursor inside an edit session and load-only mode. It returns
' the number of input features read, which includes features that had no shape or gave no line.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTConvertPolysToLines
  Inherits BTProgressMonitor
  Private FCI As UTFeatureClassInterface
  Private FCIOut As UTFeatureClassInterface
  Private sUIDFld As String = ""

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

  Friend Function Calculate() As Integer
    Dim ioinC As Integer
    Dim iUIDFld As Integer
    Dim pFeatureCursor As IFeatureCursor = Nothing
    Dim pFC2 As IFeatureCursor = Nothing
    Dim pFeature As IFeature = Nothing
    Dim pFeatBuf As IFeatureBuffer = Nothing
    Dim iCurrentField As Integer
    Dim pFieldManager As UTFieldManager
    Dim pConversionUtility As VUConvertGeometry
    Dim iFeatCount As Integer
    Dim pPline As IPolyline
    Dim pPoly As IPolygon
    Dim i As Integer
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

      If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
        MsgLog.AddMessage("Output feature class is not a polyline feature class.", SEMessageType.mtError)
        Return 0
      End If

      StatusMessage = "Converting..."
      iUIDFld = FCI.FeatureClass.FindField(sUIDFld)

      If iUIDFld = -1 Then
        MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
        Return 0
      End If

      pFieldManager = New UTFieldManager(MsgLog)
      pFieldManager.FeatureClassInterface = FCIOut
      ' Output UID column, resolved from the input field's name and type.
      iCurrentField = pFieldManager.GetFieldIndex(sUIDFld, FCI.FeatureClass.Fields.Field(iUIDFld).Type, "", 30)
      pConversionUtility = New VUConvertGeometry
      pFeatureCursor = FCI.GetFeatureCursor(Nothing)
      ' Used only to scale progress: after 50 of 200 features it reports 25.
      iFeatCount = FCI.FeatureCount
      FCIOut.StartEditing()
      bEditing = True
      FCIOut.StartLoadOnlyMode()
      bLoadOnly = True
      pFC2 = FCIOut.FeatureClass.Insert(True)
      pFeatBuf = FCIOut.FeatureClass.CreateFeatureBuffer
      pFeature = pFeatureCursor.NextFeature
      Do While pFeature Is Nothing = False
        InformProgress(Int((ioinC * 100) / iFeatCount))
        If pFeature.Shape Is Nothing = False Then
          ' The shape is taken as a polygon; a geometry that cannot be cast to IPolygon fails here
          ' and ends the run through Catch.
          pPoly = pFeature.Shape
          pPline = pConversionUtility.PolygonToPolyline(pPoly)
          ' A null result writes nothing for this feature, but it is still counted in ioinC.
          If pPline Is Nothing = False Then
            pFeatBuf.Shape = pPline
            pFeatBuf.Value(iCurrentField) = pFeature.Value(iUIDFld)
            pFC2.InsertFeature(pFeatBuf)
            i = i + 1
            ' Buffered inserts are flushed once the counter passes 500, that is every 501 lines,
            ' and pending UI messages are processed.
            If i > 500 Then
              pFC2.Flush()
              i = 0
              System.Windows.Forms.Application.DoEvents()
            End If
          End If
          pPline = Nothing
        End If
        ioinC += 1
        ReleaseCOMObject(pFeature)
        pFeature = pFeatureCursor.NextFeature
        ' Read after the next feature is fetched; a cancel leaves the lines already inserted,
        ' which the final flush writes out.
        If G_CANCEL_ALL_PROCESSING Then
          Exit Do
        End If
      Loop

      pConversionUtility = Nothing
      ' Writes the last partial batch before load-only mode and the edit session end.
      pFC2.Flush()
      FCIOut.StopLoadOnlyMode()
      bLoadOnly = False
      FCIOut.StopEditing()
      bEditing = False
    Catch myex As Exception
      G_ERROR = True
      ' Debug mode shows the error and returns the partial count; otherwise it is rethrown.
      If G_DEBUG Then
        ShowErrorMessage(myex)
      Else
        Throw
      End If
    Finally
      ReleaseCOMObject(pFeature)
      ReleaseCOMObject(pFeatBuf)
      ReleaseCOMObject(pFC2)
      ReleaseCOMObject(pFeatureCursor)
      ' These flags stay set only when an exception skipped the normal shutdown.
      If bLoadOnly Then
        FCIOut.StopLoadOnlyMode()
      End If
      If bEditing Then
        FCIOut.StopEditing()
      End If
      StatusMessage = ""
      InformProgress(0)
    End Try
    Return ioinC
  End Function
End Class
End Namespace
