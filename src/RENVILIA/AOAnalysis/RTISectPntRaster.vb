Option Strict On
Option Explicit On
Option Infer Off

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
  ''' <summary>
  ''' Writes the cell value under each point into one field per band. Points are projected into the
  ''' raster's spatial reference when the two differ.
  ''' </summary>
  Friend Class RTISectPntRaster
    Inherits BTProgressMonitor

    ' Uses an RTRasterReader to obtain cell values at given points, with coordinate transforms as required.

#Region "Members"

    Private RR As RTRasterReader = Nothing

#End Region

#Region "Properties"

#End Region

#Region "Methods"

    Friend Sub SetInputRaster(ByVal RasterReader As RTRasterReader)

      If RasterReader Is Nothing Then Exit Sub
      RR = RasterReader

    End Sub

    ''' <summary>
    ''' Returns the number of field writes over all bands, so 100 points on a 3-band raster give up
    ''' to 300. Validation failures return 0.
    ''' </summary>
    Friend Function Calculate(ByVal FCI As UTFeatureClassInterface, ByVal FieldName As String, Optional ByVal bUpdateField As Boolean = False) As Integer
      ' Get the raster values for each feature point and place in the required field. If bUpdateField is true then the field must exist and the existing
      ' values will be replaced by the result. If bUpdateField is false the field must not exist and the new files will be added.

      Dim i As Integer
      Dim iCount As Integer
      Dim iFIndex() As Integer
      Dim FT As esriFieldType
      Dim CProg As Integer
      Dim CCnt As Integer
      Dim Feature As IFeature
      Dim FCursor As IFeatureCursor = Nothing
      Dim PointOut As IPoint
      Dim Geometry As IGeometry
      Dim ImportClass As UTSRCoordinator = New UTSRCoordinator
      Dim UseProjection As Boolean = False

      If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then Return 0
      If RR Is Nothing Then
        MsgLog.AddMessage("The raster data source has not been specified.", SEMessageType.mtError)
        Return 0
      End If
      If (FieldName Is Nothing) OrElse (FieldName = "") Then
        MsgLog.AddMessage("An appropriate field name has not been specified.", SEMessageType.mtError)
        Return 0
      End If

      CProg = 0
      CCnt = 0
      ' Check if the field exists.
      FT = GetFieldTypeFromRaster(RR.PixelType)
      ' Pixel types that map to a string field are refused.
      If FT = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
        MsgLog.AddMessage("This special raster pixel type is not currently supported.", SEMessageType.mtError)
        Return 0
      End If
      ReDim iFIndex(RR.BandCount - 1)
      ' With more than one band, fields are named FieldName plus "B" and the band number, so
      ' "ELEV" gives ELEVB1, ELEVB2 and so on. A single band writes to FieldName itself.
      If RR.BandCount > 1 Then
        For i = 0 To RR.BandCount - 1
          iFIndex(i) = FCI.FeatureClass.FindField(FieldName & "B" & i + 1)
          ' These checks run before the Try, so a name clash returns without adding fields or
          ' opening an edit session.
          If iFIndex(i) > -1 AndAlso (Not bUpdateField) Then
            MsgLog.AddMessage("A field with that name (" & FieldName & "_b" & i + 1 & ") already exists. Please specify a new name.", SEMessageType.mtError)
            Return 0
          End If
        Next i
      Else
        iFIndex(0) = FCI.FeatureClass.FindField(FieldName)
        If iFIndex(0) > -1 AndAlso (Not bUpdateField) Then
          MsgLog.AddMessage("A field with that name (" & FieldName & ") already exists. Please specify a new name.", SEMessageType.mtError)
          Return 0
        End If
      End If

      Try

        ' When G_Ignore_SR is set no check runs, and point coordinates are read as if they were in
        ' the raster's system.
        If (Not G_Ignore_SR) Then

          'Check the raster and vector spatial references
          ImportClass.SetRasterVectorSpatialReferences(RR.SpatialReference, FCI.SpatialReference)
          'Check if projections exist
          If ImportClass.HasUnknownCoordinateSystems Then
            MsgLog.AddMessage("One or more data sources is missing projection information. If you wish to ignore projections you must activate the Ignore Spatial References option in the Preferences.", SEMessageType.mtError)
            Return 0
          End If
          ' If projections exists then check if they are the same
          If ImportClass.ProjectionsDifferent Then UseProjection = True

        End If

        If RR.BandCount = 1 Then

          ' if the field has not yet been added then do so here
          If iFIndex(0) = -1 Then iFIndex(0) = AddNewField(FieldName, FCI, FT, 0, 0)
          If iFIndex(0) = -1 Then
            MsgLog.AddMessage("The new field could not be added to the point data source.", SEMessageType.mtError)
            Return 0
          End If

        Else

          For i = 0 To RR.BandCount - 1
            ' if the field has not yet been added then do so here
            If iFIndex(i) = -1 Then iFIndex(i) = AddNewField(FieldName & "B" & i + 1, FCI, FT, 0, 0)
            If iFIndex(i) = -1 Then
              MsgLog.AddMessage("The new field could not be added to the point data source.", SEMessageType.mtError)
              Return 0
            End If
          Next i

        End If

        ' Fields are added before the edit session starts.
        FCI.StartEditing()
        FCI.StartLoadOnlyMode()

        CProg = 1

        ' For each raster band
        For i = 0 To RR.BandCount - 1

          ' Get an update cursor with no SQL
          FCursor = FCI.GetUpdateCursor(Nothing)
          iCount = FCI.FeatureCount
          Feature = FCursor.NextFeature()

          StatusMessage = "Intersecting points (band " & i + 1 & ")..."

          ' Set the band index
          RR.BandIndex = i

          ' Loop through each point
          If UseProjection Then

            Do Until Feature Is Nothing

              InformProgress(CInt(Int(CDbl(CProg * 100) / CDbl(iCount))))
              System.Windows.Forms.Application.DoEvents()
              If (Not (Feature.Shape Is Nothing)) AndAlso (Not Feature.Shape.IsEmpty) Then
                Geometry = Feature.ShapeCopy
                ' The projected geometry is used only for the lookup, and Feature.Shape is never
                ' assigned.
                ImportClass.ProjectGeometry(Geometry)
                ' The cast assumes point features.
                PointOut = CType(Geometry, IPoint)
                Feature.Value(iFIndex(i)) = RR.GetCellValue(PointOut.X, PointOut.Y)
                FCursor.UpdateFeature(Feature)
                CCnt += 1
              End If
              ReleaseCOMObject(Feature)
              Feature = FCursor.NextFeature()
              CProg += 1
              If G_CANCEL_ALL_PROCESSING Then Exit Do

            Loop

            ReleaseCOMObject(Feature)
            ReleaseCOMObject(FCursor)

          Else

            Do Until Feature Is Nothing

              InformProgress(CInt(Int(CDbl(CProg * 100) / CDbl(iCount))))
              System.Windows.Forms.Application.DoEvents()
              If (Not (Feature.Shape Is Nothing)) AndAlso (Not Feature.Shape.IsEmpty) Then
                PointOut = CType(Feature.Shape, IPoint)
                Feature.Value(iFIndex(i)) = RR.GetCellValue(PointOut.X, PointOut.Y)
                FCursor.UpdateFeature(Feature)
                CCnt += 1
              End If
              ReleaseCOMObject(Feature)
              Feature = FCursor.NextFeature()
              CProg += 1
              If G_CANCEL_ALL_PROCESSING Then Exit Do

            Loop

            ReleaseCOMObject(Feature)
            ReleaseCOMObject(FCursor)

          End If

          ' Progress restarts for each band.
          CProg = 0

          If G_CANCEL_ALL_PROCESSING Then Exit For

        Next i

      Catch ex As System.Exception
        G_ERROR = True
        If G_DEBUG Then
          ShowErrorMessage(ex)
        Else
          Throw
        End If
      Finally
        ' Finally runs on every exit from the Try, including the returns inside it.
        FCI.StopLoadOnlyMode()
        FCI.StopEditing()
        ReleaseCOMObject(FCursor)
        StatusMessage = ""
        InformProgress(0)
      End Try

      Return CCnt

    End Function

#End Region

  End Class
End Namespace
