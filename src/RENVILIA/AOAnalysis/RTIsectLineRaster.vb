' Summarises raster cell values along each polyline feature and writes the results into fields of
' that line feature class. A caller supplies the raster and band through SetInput, the field
' prefix through SetPrefix and the lines through LineFeatureClassInterface, picks the mode with
' Thematic and Proportion, and then calls Calculate. In thematic mode each unique raster value
' gets the length of line lying on it. Otherwise the fields get a length-weighted mean, a minimum
' and a maximum. Both modes also store the first and last cell values met, inside an edit session
' opened in load-only mode.
Option Strict On
Option Explicit On
Option Infer Off

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
  Friend Class RTIsectLineRaster
    Inherits BTProgressMonitor

#Region "Members"

    ''' <summary>
    ''' Band passed to the reader for unique values and line intersections.
    ''' </summary>
    Private lBand As Integer
    Private RR As RTRasterReader
    Private sPrefix As String
    Private FCI As UTFeatureClassInterface
    Private bThematic As Boolean = False
    Private bProportion As Boolean = False
    ''' <summary>
    ''' Per unique value, the summed intersected length for the current feature; index matches UV.
    ''' </summary>
    Private TSL() As Double
    Private UV() As Integer
    ''' <summary>
    ''' Rows returned by IntersectLineRaster, where column 0 is a piece length and column 1 is the
    ''' cell value under it.
    ''' </summary>
    Private ILR(,) As Double
    ''' <summary>
    ''' SSV and SSL are parallel arrays of the values and lengths of every piece of the current
    ''' line, with SSCnt entries in use.
    ''' </summary>
    Private SSV() As Double
    Private SSL() As Double
    Private SSCnt As Integer
    Private bUpdate As Boolean = False

#End Region

#Region "Properties"

#End Region

#Region "Methods"

    ''' <summary>
    ''' A Nothing reader is ignored, so any earlier reader and band stay in place.
    ''' </summary>
    Friend Sub SetInput(ByVal RasterReader As RTRasterReader, Optional ByVal Band As Integer = 0)
      If RasterReader Is Nothing Then Exit Sub

      RR = RasterReader
      lBand = Band

    End Sub

    ''' <summary>
    ''' Prepended to every output field name, so separate runs can write to distinct fields.
    ''' </summary>
    Friend Sub SetPrefix(ByVal Prefix As String)

      sPrefix = Prefix

    End Sub

    Friend WriteOnly Property LineFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal Value As UTFeatureClassInterface)
        If Value Is Nothing Then Exit Property

        FCI = Value

      End Set
    End Property

    Friend Property Thematic() As Boolean
      Get
        Return bThematic
      End Get
      Set(ByVal Value As Boolean)
        bThematic = Value
      End Set
    End Property

    Friend Property Proportion() As Boolean
      Get
        Return bProportion
      End Get
      Set(ByVal Value As Boolean)
        bProportion = Value
      End Set
    End Property

    Friend WriteOnly Property UpdateField() As Boolean
      Set(ByVal Value As Boolean)
        bUpdate = Value
      End Set
    End Property

    Friend Function Calculate() As Integer
      Dim j, k, i, m, n As Integer
      Dim FCursor As IFeatureCursor = Nothing
      Dim iFields() As Integer
      Dim FieldManager As UTFieldManager
      Dim Feature As IFeature
      Dim Polyline As IPolyline
      Dim SegColl As ISegmentCollection
      Dim dTotalValue As Double
      Dim dEndDist As Double
      Dim dStartDist As Double
      Dim dMinValue As Double
      Dim dMaxValue As Double
      Dim Pos As Double
      Dim bEditing As Boolean = False

      Try
        If FCI Is Nothing Then
          MsgLog.AddMessage("The input line feature source has not been correctly specified.", SEMessageType.mtError)
          Return 0
        End If
        If RR Is Nothing Then
          MsgLog.AddMessage("The input raster data source has not been correctly specified.", SEMessageType.mtError)
          Return 0
        End If
        If bThematic Then

          ' Thematic fields are named after integer cell values, so pixel type codes above 8 are
          ' refused here.
          If RR.PixelType > 8 Then
            MsgLog.AddMessage("The input raster is not an integer raster and therefore cannot be treated as a thematic raster.", SEMessageType.mtError)
            Return 0
          End If

        End If

        ' Build the required data fields
        FieldManager = New UTFieldManager(MsgLog)
        FieldManager.FeatureClassInterface = FCI
        If bThematic Then

          UV = RR.GetUniqueValues(lBand)
          If UV Is Nothing Then
            MsgLog.AddMessage("Unable to obtain a list of unique values from the specified raster. Check that the format is fully supported and the source was correctly specified.", SEMessageType.mtError)
            Return 0
          End If

          ' One slot per unique value, then BEG and END in the last two slots. For UV = {3, 7} the
          ' array has 4 slots: V3 at 0, V7 at 1, BEG at 2 and END at 3. After the loop, k is one
          ' past the last value index, which is where BEG goes.
          ReDim iFields(UV.GetUpperBound(0) + 2)
          For k = 0 To UV.GetUpperBound(0)
            iFields(k) = FieldManager.GetFieldIndex(sPrefix & "V" & UV(k), esriFieldType.esriFieldTypeDouble, "", 30)
          Next k
          iFields(k) = FieldManager.GetFieldIndex(sPrefix & "BEG", esriFieldType.esriFieldTypeInteger, "", 30)
          iFields(k + 1) = FieldManager.GetFieldIndex(sPrefix & "END", esriFieldType.esriFieldTypeInteger, "", 30)
          For k = 0 To UV.GetUpperBound(0)
            iFields(k) = FieldManager.GetFieldIndex(sPrefix & "V" & UV(k), esriFieldType.esriFieldTypeDouble, "", 30)
          Next k
          iFields(k) = FieldManager.GetFieldIndex(sPrefix & "BEG", esriFieldType.esriFieldTypeInteger, "", 30)
          iFields(k + 1) = FieldManager.GetFieldIndex(sPrefix & "END", esriFieldType.esriFieldTypeInteger, "", 30)

        Else

          ' Slots are fixed: 0 mean, 1 minimum, 2 maximum, 3 start value, 4 end value.
          ReDim iFields(4)
          iFields(0) = FieldManager.GetFieldIndex(sPrefix & "LWM", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(1) = FieldManager.GetFieldIndex(sPrefix & "MIN", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(2) = FieldManager.GetFieldIndex(sPrefix & "MAX", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(3) = FieldManager.GetFieldIndex(sPrefix & "BEG", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(4) = FieldManager.GetFieldIndex(sPrefix & "END", esriFieldType.esriFieldTypeDouble, "", 30)

          iFields(0) = FieldManager.GetFieldIndex(sPrefix & "LWM", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(1) = FieldManager.GetFieldIndex(sPrefix & "MIN", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(2) = FieldManager.GetFieldIndex(sPrefix & "MAX", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(3) = FieldManager.GetFieldIndex(sPrefix & "BEG", esriFieldType.esriFieldTypeDouble, "", 30)
          iFields(4) = FieldManager.GetFieldIndex(sPrefix & "END", esriFieldType.esriFieldTypeDouble, "", 30)

        End If

        FCursor = FCI.GetUpdateCursor(Nothing)
        ' Feature count is only the denominator of the progress percentage.
        i = FCI.FeatureCount

        ' Excute transaction wrapped by start/stop editing
        FCI.StartEditing()

        ' Run in "Load only" mode to prevent ArcMap obtaining a schema lock
        FCI.StartLoadOnlyMode()
        ' Tells Finally that the session is still open, so it is closed there only when the loop
        ' did not reach the normal stop calls.
        bEditing = True

        Feature = FCursor.NextFeature()
        ' j counts fetched features, including those with no shape; it starts at 1 so the result
        ' is j - 1, for example 5 features leave j at 6 and return 5.
        j = 1
        StatusMessage = "Processing..."
        Do Until Feature Is Nothing

          ' With j = 3 and 12 features this reports 25 percent.
          InformProgress(CInt(Int(CDbl(j * 100) / CDbl(i))))
          If (Not (Feature.Shape Is Nothing)) AndAlso (Not Feature.Shape.IsEmpty) Then
            Polyline = CType(Feature.Shape, IPolyline)
            ' If either the line or its bounding rectangle lies outside the raster datasource extents then set all values to NULL.
            If Polyline.Envelope.XMin < RR.XMin OrElse Polyline.Envelope.XMax > RR.XMax OrElse Polyline.Envelope.YMin < RR.YMin OrElse Polyline.Envelope.YMax > RR.YMax Then
              ' Integer.MinValue marks a line not fully inside the raster extent; the feature is
              ' still written back below.
              If bThematic Then

                For k = 0 To UV.GetUpperBound(0)
                  Feature.Value(iFields(k)) = Integer.MinValue
                Next k
                ' The last two slots hold BEG and END, whatever the number of unique values.
                Feature.Value(iFields(iFields.GetUpperBound(0) - 1)) = Integer.MinValue
                Feature.Value(iFields(iFields.GetUpperBound(0))) = Integer.MinValue

              Else

                Feature.Value(iFields(0)) = Integer.MinValue
                Feature.Value(iFields(1)) = Integer.MinValue
                Feature.Value(iFields(2)) = Integer.MinValue
                Feature.Value(iFields(3)) = Integer.MinValue
                Feature.Value(iFields(4)) = Integer.MinValue

              End If

            Else
              ' Process the line
              SegColl = CType(Polyline, ISegmentCollection)
              If bThematic Then

                ' loop through segment collection and calculate statistics for each Segment in turn
                ReDim TSL(UV.GetUpperBound(0))
                ' Integer.MinValue stays as the start or end value when the relevant segment
                ' returns no rows.
                dStartDist = Integer.MinValue
                dEndDist = Integer.MinValue
                For k = 0 To SegColl.SegmentCount - 1
                  ' Get the line-area and values for this segment
                  ILR = RR.IntersectLineRaster(SegColl.Segment(k).FromPoint, SegColl.Segment(k).ToPoint, lBand)
                  ' Only the first row of the first segment supplies the start value.
                  If k = 0 Then
                    If Not ILR Is Nothing Then
                      dStartDist = ILR(0, 1)
                    End If
                  End If
                  If Not ILR Is Nothing Then
                    For m = 0 To ILR.GetUpperBound(0)
                      For n = 0 To UV.GetUpperBound(0)
                        ' Lengths whose cell value matches none of the unique values are not
                        ' counted.
                        If ILR(m, 1) = UV(n) Then
                          TSL(n) += ILR(m, 0)
                          Exit For
                        End If
                      Next n
                    Next m
                  End If
                Next k
                ' After the loop ILR holds the last segment's rows, so the end value comes from
                ' its last row.
                If Not ILR Is Nothing Then
                  dEndDist = ILR(ILR.GetUpperBound(0), 1)
                End If
                ' Set field values
                For n = 0 To UV.GetUpperBound(0)
                  If bProportion Then
                    ' Gives the share of the line on each value, for example 25 on a line of
                    ' length 100 gives 0.25.
                    Feature.Value(iFields(n)) = TSL(n) / Polyline.Length
                  Else
                    Feature.Value(iFields(n)) = TSL(n)
                  End If
                Next n
                Feature.Value(iFields(iFields.GetUpperBound(0) - 1)) = dStartDist
                Feature.Value(iFields(iFields.GetUpperBound(0))) = dEndDist

              Else

                ' Loop through segment collection and calculate statistics for each Segment in turn
                SSCnt = 0
                ' Starts with room for 101 pieces and grows by 100 whenever SSCnt passes the upper
                ' bound.
                ReDim SSV(100)
                ReDim SSL(100)
                dStartDist = Integer.MinValue
                dEndDist = Integer.MinValue
                For k = 0 To SegColl.SegmentCount - 1
                  ' Get the line-area and values for this segment
                  ILR = RR.IntersectLineRaster(SegColl.Segment(k).FromPoint, SegColl.Segment(k).ToPoint, lBand)
                  If k = 0 Then
                    If Not ILR Is Nothing Then
                      dStartDist = ILR(0, 1)
                    End If
                  End If
                  If Not ILR Is Nothing Then
                    For m = 0 To ILR.GetUpperBound(0)
                      If SSCnt > SSV.GetUpperBound(0) Then
                        ReDim Preserve SSV(SSV.GetUpperBound(0) + 100)
                        ReDim Preserve SSL(SSL.GetUpperBound(0) + 100)
                      End If
                      SSV(SSCnt) = ILR(m, 1)
                      SSL(SSCnt) = ILR(m, 0)
                      SSCnt += 1
                    Next m
                  End If
                Next k
                If Not ILR Is Nothing Then
                  dEndDist = ILR(ILR.GetUpperBound(0), 1)
                End If

                ' Calculate the statistics
                If (SSCnt = 0) Then
                  dMinValue = Double.MinValue
                  dMaxValue = Double.MinValue
                  dTotalValue = Double.MinValue
                  Pos = 1
                Else
                  dMinValue = SSV(0)
                  dMaxValue = SSV(0)
                  ' Values 10 over length 2 and 20 over length 3 give a total of 80 over Pos 5, so
                  ' the mean is 16, the minimum 10 and the maximum 20.
                  dTotalValue = SSV(0) * SSL(0)
                  Pos = SSL(0)
                  For m = 1 To SSCnt - 1
                    If SSV(m) < dMinValue Then dMinValue = SSV(m)
                    If SSV(m) > dMaxValue Then dMaxValue = SSV(m)
                    dTotalValue += SSV(m) * SSL(m)
                    Pos += SSL(m)
                  Next m
                End If

                ' Set field values
                Feature.Value(iFields(0)) = dTotalValue / Pos
                Feature.Value(iFields(1)) = dMinValue
                Feature.Value(iFields(2)) = dMaxValue
                Feature.Value(iFields(3)) = dStartDist
                Feature.Value(iFields(4)) = dEndDist

              End If

            End If

            ' Only features with a non-empty shape are written back; others are just counted.
            FCursor.UpdateFeature(Feature)

          End If

          ReleaseCOMObject(Feature)
          Feature = FCursor.NextFeature()
          j += 1
          ' Cancel is checked after j is incremented, so the count returned includes the feature
          ' just handled.
          If G_CANCEL_ALL_PROCESSING Then Exit Do
          System.Windows.Forms.Application.DoEvents()

        Loop

        FCI.StopLoadOnlyMode()
        FCI.StopEditing()
        bEditing = False

      Catch ex As System.Exception
        G_ERROR = True
        ' In debug mode the error is shown and the method goes on to return the count so far;
        ' otherwise it is rethrown to the caller.
        If G_DEBUG Then
          ShowErrorMessage(ex)
        Else
          Throw
        End If
      Finally
        InformProgress(0)
        StatusMessage = ""
        ReleaseCOMObject(FCursor)
        ' Closes the load-only mode and the edit session if an exception or early return left them
        ' open.
        If bEditing Then
          FCI.StopLoadOnlyMode()
          FCI.StopEditing()
        End If
      End Try

      Return j - 1

    End Function

#End Region

  End Class
End Namespace
