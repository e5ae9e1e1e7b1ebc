' Merges sample plots whose ArSuitHab falls below a minimum into an edge-sharing neighbour. When
' an output zone class is given, it does the same for undersized zones, and all work is done on
' copies of the inputs. Calculate validates the settings made through the write-only properties
' and copies the input plots into the output plot class. It then lists every output plot under the
' threshold and, for each one, picks a neighbour by one of three rules. It unions that neighbour
' into the listed plot, recomputes area and suitability attributes, and flags the neighbour for a
' bulk delete after the loop. The zone stage runs only after plot merging, because each zone merge
' rewrites ZoneID on the already merged output plots so they point at the surviving zone. Rule 1
' picks the highest PrSuitHab, rule 2 the best suitable-count density along the shared edge, and
' rule 3 the side of the polygon whose two envelope quadrants hold the most suitable habitat.
Imports GardaTia.GEOPROC.CSharpWrapper
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports Microsoft.VisualBasic
Imports System.Math
Imports System.Runtime.InteropServices.Marshal

Namespace RENVILIA.AOAnalysis
  ''' <summary>
  ''' Callers set the properties and then call Calculate; results and problems are reported through
  ''' MsgLog, StatusMessage, ErrorCode and InformProgress, and the merged features are written
  ''' straight into the output classes.
  ''' </summary>
  Friend Class VTMergeSamplePlots
    Inherits BTProgressMonitor

    ' Feature class interfaces
    Private FCIP, FCIZ As UTFeatureClassInterface
    ''' <summary>
    ''' Output zone and plot classes, where all searching, merging, flagging and deleting happens.
    ''' FCIOZ is touched only when bZones is True.
    ''' </summary>
    Private FCIOZ, FCIOP As UTFeatureClassInterface

    ' Suitability raster
    Private RRS As RTRasterReader

    ''' <summary>
    ''' bZones turns on the zone stage and is set only by the output-zone setter; bSuitability
    ''' records that a raster was supplied.
    ''' </summary>
    Private bZones, bSuitability As Boolean
    ''' <summary>
    ''' Thresholds compared against ArSuitHab, not against plot or zone area: a feature is listed
    ''' when its ArSuitHab is strictly below the value. Left at the default 0, only features with a
    ''' negative ArSuitHab are listed.
    ''' </summary>
    Private dZMin, dPMin As Double
    ''' <summary>
    ''' Codes 1, 2 and 3 choose the neighbour rule and 0 means unset, which makes Calculate stop.
    ''' Any other value passes validation but matches no Case, so that stage copies and lists
    ''' features without merging them.
    ''' </summary>
    Private ZMergeRule, PMergeRule As Integer

    ''' <summary>
    ''' Both flags start False, so the zone stage and the raster stay off until their setters
    ''' receive a non-Nothing value.
    ''' </summary>
    Friend Sub New()
      bZones = False
      bSuitability = False
    End Sub

    ''' <summary>
    ''' Like every object setter in this class, a Nothing value is ignored and any earlier value is
    ''' kept.
    ''' </summary>
    Friend WriteOnly Property InputPlotFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal Value As UTFeatureClassInterface)
        If Value IsNot Nothing Then FCIP = Value
      End Set
    End Property

    Friend WriteOnly Property InputZoneFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal Value As UTFeatureClassInterface)
        If Value IsNot Nothing Then FCIZ = Value
      End Set
    End Property

    Friend WriteOnly Property OutputPlotFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal Value As UTFeatureClassInterface)
        If Value IsNot Nothing Then FCIOP = Value
      End Set
    End Property

    ''' <summary>
    ''' Supplying this class is what enables the zone stage; Calculate then also requires the input
    ''' zone class and a zone merge rule.
    ''' </summary>
    Friend WriteOnly Property OutputZoneFeatureClassInterface() As UTFeatureClassInterface
      Set(ByVal Value As UTFeatureClassInterface)
        If Value IsNot Nothing Then
          FCIOZ = Value
          bZones = True
        End If
      End Set
    End Property

    ''' <summary>
    ''' Needed whenever the plot or zone merge rule is 2 or 3.
    ''' </summary>
    Friend WriteOnly Property SuitabilityRaster() As RTRasterReader
      Set(ByVal Value As RTRasterReader)
        If Value IsNot Nothing Then
          RRS = Value
          bSuitability = True
        End If
      End Set
    End Property

    ''' <summary>
    ''' Plot threshold on ArSuitHab; it is formatted with the invariant culture when put into the
    ''' selection query.
    ''' </summary>
    Friend WriteOnly Property MinimumPlotArea() As Double
      Set(ByVal Value As Double)
        dPMin = Value
      End Set
    End Property

    Friend WriteOnly Property MinimumZoneArea() As Double
      Set(ByVal Value As Double)
        dZMin = Value
      End Set
    End Property

    Friend WriteOnly Property MergeRuleCodePlot() As Integer
      Set(ByVal Value As Integer)
        PMergeRule = Value
      End Set
    End Property

    Friend WriteOnly Property MergeRuleCodeZone() As Integer
      Set(ByVal Value As Integer)
        ZMergeRule = Value
      End Set
    End Property

    ''' <summary>
    ''' Returns 0 when a setting is missing and 1 when the run finishes or when a debug-mode
    ''' exception has been shown; other exceptions are rethrown. Plot merging always runs to
    ''' completion, including its deletions, before any zone is touched.
    ''' </summary>
    Friend Function Calculate() As Integer

      Dim FCT As ISpatialFilter = Nothing ' Spatial filter
      Dim QF As IQueryFilter = Nothing ' Query filter
      Dim FC As IFeatureCursor = Nothing ' Cursor
      Dim DF As IFeature = Nothing ' Feature
      ' TO1 is pointed at the current polygon each time so that Intersect and Union run on it.
      Dim TO1 As ITopologicalOperator = Nothing ' For topological union
      Dim PPg As IPolygon = Nothing ' For intersecting polygons
      Dim PZg As IPolygon = Nothing
      Dim pPgj As IPolygon = Nothing
      Dim PPgf As IPolygon = Nothing
      Dim pMPln As IPolyline = Nothing ' Polylines
      Dim I2 As ITable = Nothing ' For deleting features
      Dim pQPg As IPolygon = Nothing
      Dim pPC As IPointCollection = Nothing
      Dim pP1, pP2, pP3, pP4 As IPoint
      Try

        ' Checks run in order and stop at the first failure, returning 0 before anything is
        ' copied. Only the feature class checks set ErrorCode. Zone settings are checked only when
        ' bZones is True, so an unset zone rule is harmless without an output zone class.
        If PMergeRule = 0 Then
          MsgLog.AddMessage("The plot merge rule has not been specified", SEMessageType.mtError)
          Return 0
        ElseIf FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
          ErrorCode = 1
          MsgLog.AddMessage("The input plot feature class has not been correctly specified.", SEMessageType.mtError)
          Return 0
        ElseIf FCIOP Is Nothing OrElse FCIOP.FeatureClass Is Nothing Then
          ErrorCode = 1
          MsgLog.AddMessage("The output plot feature class has not been correctly specified.", SEMessageType.mtError)
          Return 0
        ElseIf (PMergeRule = 2 Or PMergeRule = 3) AndAlso RRS Is Nothing Then
          MsgLog.AddMessage("The suitability raster has not been specified. It is required for the specified merge rule.", SEMessageType.mtError)
          Return 0
        ElseIf bZones Then
          If ZMergeRule = 0 Then
            MsgLog.AddMessage("The plot merge rule has not been specified", SEMessageType.mtError)
            Return 0
          ElseIf FCIZ Is Nothing OrElse FCIZ.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The input zone feature class has not been correctly specified.", SEMessageType.mtError)
            Return 0
          ElseIf FCIOZ Is Nothing OrElse FCIOZ.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The output zone feature class has not been correctly specified.", SEMessageType.mtError)
            Return 0
          ElseIf (ZMergeRule = 2 Or ZMergeRule = 3) AndAlso RRS Is Nothing Then
            MsgLog.AddMessage("The suitability raster has not been specified. It is required for the specified merge rule.", SEMessageType.mtError)
            Return 0
          End If
        End If

        StatusMessage = "Merging plots..."

        Dim u, iPstat, fidfri, o, NOS As Integer
        Dim lpasp, lnib, ldf, lpzasp, lpa, lnrsa, nfrm, fidt, nib, npzaid As Integer
        Dim iLm, i As Integer
        ' pma and pmsha hold the listed plot's PlotArea and PrSuitHab, and cpa and cpsha hold
        ' those of the chosen neighbour. conps and nps, or pshex and pnhsha, hold the best and
        ' current neighbour scores for rules 2 and 3.
        Dim pma, pmsha, npsha, cpa, cpsha, conps, nps As Double
        Dim pnsha, pssha, pwsha, posha, pnhsha, pshex As Double
        ' Zone counterparts: pza and pzpsha belong to the listed zone, while npza, npzasha and
        ' npzaid belong to the chosen neighbour zone.
        Dim pza, pzpsha, npza, npzasha, nzsha As Double
        Dim pznsha, pzssha, pzwsha, pzosha, nhsha As Double

        ' ID tracker
        Dim UIDT As New UTUIDTracker(1000)

        ' Copy inputs
        Dim XCopy As New VTCopyFeatureDataset
        ' Everything after this edits the copy, so the output plot class starts as a duplicate of
        ' the input plots. The copier's log entries are forwarded into this object's MsgLog with
        ' their original message types.
        XCopy.InputFeatureClassInterface = FCIP
        XCopy.OutputFeatureClassInterface = FCIOP
        XCopy.Calculate()
        For i = 0 To XCopy.MsgLog.MessageCount - 1
          MsgLog.AddMessage(XCopy.MsgLog.MessageText(i), XCopy.MsgLog.MessageType(i))
        Next
        XCopy = Nothing

        ' Get indices
        QF = New QueryFilterClass

        ' ZoneID is looked up only when zones are merged. Otherwise lnib stays 0 and is never
        ' read, since every read of it is guarded by bZones.
        If bZones Then lnib = FCIOP.FeatureClass.FindField("ZoneID")
        lpzasp = FCIOP.FeatureClass.FindField("PrSuitHab")
        lpasp = FCIOP.FeatureClass.FindField("ArSuitHab")
        ' The FID value is what the UIDT list stores and what every per-feature query uses to find
        ' a plot again after cursors are released.
        fidfri = FCIOP.FeatureClass.FindField("FID")
        lpa = FCIOP.FeatureClass.FindField("PlotArea")
        iPstat = FCIOP.FeatureClass.FindField("MergeStat")
        ' FindField returns -1 for a missing field, so MergeStat is created on demand and the
        ' returned index is used instead.
        If iPstat = -1 Then
          iPstat = AddNewField("MergeStat", FCIOP, esriFieldType.esriFieldTypeSmallInteger, 0, 0)
        End If
        ' TmpDelRec is added on every run as a 0/1 flag. Neighbours absorbed by a merge get 1,
        ' candidate searches accept only 0, and the flagged plots and then the field itself are
        ' removed after the loop.
        ldf = AddNewField("TmpDelRec", FCIOP, esriFieldType.esriFieldTypeSmallInteger, 0, 0)

        ' Get plot list
        QF.WhereClause = "ArSuitHab < " & dPMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
        ' Collects the FID of every plot with ArSuitHab under dPMin. With dPMin = 2.5 the clause
        ' reads ArSuitHab < 2.5 in any locale, because the invariant culture always writes a
        ' period as the decimal separator.
        FC = FCIOP.FeatureClass.Search(QF, False)
        DF = FC.NextFeature
        Do Until DF Is Nothing
          UIDT.Add(CInt(DF.Value(fidfri)))
          ReleaseCOMObject(DF)
          DF = FC.NextFeature
        Loop

        o = 0
        ' NOS keeps the original list size for the logged count and for the progress percentage.
        NOS = UIDT.Count
        MsgLog.AddMessage(NOS & " plots identified for merging", SEMessageType.mtPlainText)
        ReleaseCOMObject(FC)
        ReleaseCOMObject(QF)
        ' Each Case repeats one loop shape: read the listed plot, scan its touching neighbours,
        ' then either merge with the best one or set MergeStat 9, and finally bulk-delete the
        ' flagged plots. Only the scoring of neighbours differs between the cases.
        Select Case PMergeRule
          Case 0
          Case 1 '#2
            FCT = New SpatialFilterClass
            QF = New QueryFilterClass

            ' Touches returns features that share boundary but not interior with the search shape,
            ' so the listed plot itself is not among the candidates.
            FCT.GeometryField = "SHAPE"
            FCT.SpatialRel = esriSpatialRelEnum.esriSpatialRelTouches
            u = 0
            ' A Do While re-reads UIDT.Count on every pass, so if AddAgain below lengthens the
            ' list, the new entries are still visited.
            Do While u < UIDT.Count
              o = o + 1
              ' Percentage of the original count: with NOS = 4, u = 0 gives 25 and u = 3 gives
              ' 100. DoEvents lets the window repaint between plots.
              InformProgress(Int(((u + 1) * 100) / NOS))
              System.Windows.Forms.Application.DoEvents()
              QF.WhereClause = "FID = " & UIDT.GetValue(u)
              FC = FCIOP.FeatureClass.Search(QF, False)
              DF = FC.NextFeature
              ' Make sure the current plot exists and is not marked
              If DF IsNot Nothing Then
                ' A plot flagged by an earlier merge is skipped, since its shape has already been
                ' absorbed into another plot.
                If DF.Value(ldf) = 0 Then  ' If the feature has not been marked for deletion yet
                  ' ShapeCopy gives a geometry detached from the feature, so it stays usable after
                  ' the feature and cursor are released on the next line.
                  PPg = DF.ShapeCopy
                  pma = DF.Value(lpa)
                  pmsha = CDbl(DF.Value(lpzasp))
                  If bZones Then nib = CInt(DF.Value(lnib))
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  If bZones Then
                    ' Candidates must be unflagged and, with zones, carry the same ZoneID as the
                    ' listed plot, so plots are never merged across zone boundaries.
                    FCT.WhereClause = "ZoneID = " & nib & " AND TmpDelRec = 0"
                  Else
                    FCT.WhereClause = "TmpDelRec = 0"
                  End If
                  FCT.Geometry = PPg
                  ' The search runs on the output class after earlier merges, so neighbours are
                  ' judged by their current, possibly already enlarged, shapes and attributes.
                  FC = FCIOP.FeatureClass.Search(FCT, False)
                  DF = FC.NextFeature
                  nfrm = 0
                  TO1 = PPg
                  Do Until DF Is Nothing
                    pPgj = DF.ShapeCopy
                    ' The 1-dimensional intersection is the shared boundary as a polyline.
                    ' Requiring a length above 1 map unit ignores corner contacts and tiny
                    ' slivers, so only real edge neighbours count.
                    pMPln = TO1.Intersect(pPgj, esriGeometryDimension.esriGeometry1Dimension)
                    If pMPln IsNot Nothing Then
                      If pMPln.Length > 1 Then ' If the two polygons share at least one edge segment
                        nfrm = nfrm + 1
                        ' The first qualifying neighbour is taken as-is, and later ones replace it
                        ' only with a strictly higher PrSuitHab, so on a tie the earlier neighbour
                        ' is kept.
                        If nfrm = 1 Then
                          cpa = CDbl(DF.Value(lpa))
                          cpsha = CDbl(DF.Value(lpzasp))
                          PPgf = pPgj
                          fidt = CInt(DF.Value(fidfri))
                        Else
                          npsha = CDbl(DF.Value(lpzasp))
                          If npsha > cpsha Then
                            cpsha = npsha
                            cpa = CDbl(DF.Value(lpa))
                            PPgf = pPgj
                            fidt = CInt(DF.Value(fidfri))
                          End If
                        End If
                      End If
                    End If
                    ReleaseCOMObject(DF)
                    DF = FC.NextFeature
                  Loop
                  TO1 = Nothing : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)

                  ' MergeStat 9 records that no edge neighbour qualified; the plot is left as it
                  ' is.
                  If nfrm = 0 Then ' No neighbor is found
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    ' Opened with Update because the plot is written; the earlier search cursor
                    ' has already been released.
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(iPstat) = 9 'No neighbor
                      FC.UpdateFeature(DF)
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  Else
                    TO1 = PPg
                    ' The listed plot survives and keeps its FID, receiving the union; the
                    ' neighbour is the one that will be deleted.
                    pPgj = TO1.Union(PPgf)
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Shape = pPgj
                      ' Update attributes: areas and associated suitabilities
                      DF.Value(lpzasp) = (cpa * cpsha + pma * pmsha) / (cpa + pma)
                      ' PrSuitHab becomes the area-weighted mean and ArSuitHab the summed suitable
                      ' area. Example: a neighbour of area 2.0 at 0.5 and a plot of 1.0 at 0.2
                      ' give PrSuitHab (1.0 + 0.2) / 3.0 = 0.4, PlotArea 3.0 and ArSuitHab 1.2.
                      DF.Value(lpa) = (cpa + pma)
                      DF.Value(lpasp) = cpa * cpsha + pma * pmsha
                      DF.Value(iPstat) = 1 'Successful merge
                      ' If the merged suitable area is still under dPMin, the plot's FID goes back
                      ' on the list; in the example above this happens whenever dPMin exceeds 1.2.
                      If cpa * cpsha + pma * pmsha < dPMin Then UIDT.AddAgain(CInt(DF.Value(fidfri)))

                      ' Fix the bounding box
                      For iLm = 0 To DF.Fields.FieldCount - 1
                        ' Envelope fields are written by name only when the class has them, and a
                        ' class without MinX to CenterY skips this. The centre is the envelope
                        ' midpoint, so XMin 10 and XMax 30 give CenterX 20.
                        Select Case DF.Fields.Field(iLm).Name
                          Case "MinX" : DF.Value(iLm) = pPgj.Envelope.XMin
                          Case "MaxX" : DF.Value(iLm) = pPgj.Envelope.XMax
                          Case "MinY" : DF.Value(iLm) = pPgj.Envelope.YMin
                          Case "MaxY" : DF.Value(iLm) = pPgj.Envelope.YMax
                          Case "CenterX" : DF.Value(iLm) = (pPgj.Envelope.XMin + pPgj.Envelope.XMax) / 2
                          Case "CenterY" : DF.Value(iLm) = (pPgj.Envelope.YMin + pPgj.Envelope.YMax) / 2
                        End Select
                      Next

                      FC.UpdateFeature(DF) : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                    Else
                      ' A failed re-read only shows a message box; the loop carries on and still
                      ' flags the neighbour below.
                      MsgBox("Error: could not update a polygon after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    'Mark the adjacent polygon for deletion
                    QF.WhereClause = "FID = " & fidt
                    ' The neighbour is only flagged here, not deleted, so the FIDs in the list
                    ' keep pointing at real rows; the TmpDelRec = 0 filter keeps it out of later
                    ' searches and the check above skips it if it is listed itself.
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(ldf) = 1 'To be deleted
                      FC.UpdateFeature(DF)
                    Else
                      MsgBox("Error: could not mark a plot for deletion after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  End If
                Else
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                End If
              End If

              ' Clearing these before the next pass stops the next plot from reusing this plot's
              ' geometry.
              PPg = Nothing : pPgj = Nothing : TO1 = Nothing
              u = u + 1
            Loop

            I2 = FCIOP.FeatureClass
            QF = New QueryFilterClass
            QF.WhereClause = "TmpDelRec = 1"
            ' Every neighbour absorbed under this rule is removed in one pass after the loop.
            I2.DeleteSearchedRows(QF)
          Case 2 '#1
            ' Rule 2 scores neighbours with RTRasterStats set up on the suitability raster.
            Dim RRS1 As New RTRasterStats
            RRS1.SetInput(RRS.RasterDataSet, 0)
            FCT = New SpatialFilterClass
            QF = New QueryFilterClass

            FCT.GeometryField = "SHAPE"
            FCT.SpatialRel = esriSpatialRelEnum.esriSpatialRelTouches
            u = 0
            Do While u < UIDT.Count
              o = o + 1
              InformProgress(Int(((u + 1) * 100) / NOS))
              System.Windows.Forms.Application.DoEvents()
              QF.WhereClause = "FID = " & UIDT.GetValue(u)
              FC = FCIOP.FeatureClass.Search(QF, False)
              DF = FC.NextFeature
              ' Make sure the current plot exists and is not marked
              If DF IsNot Nothing Then
                ' Same skip rule, candidate filter and edge test as rule 1; only the scoring below
                ' differs.
                If DF.Value(ldf) = 0 Then  ' If the feature has not been marked for deletion yet
                  PPg = DF.ShapeCopy
                  pma = DF.Value(lpa)
                  pmsha = CDbl(DF.Value(lpzasp))
                  If bZones Then nib = CInt(DF.Value(lnib))
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  If bZones Then
                    FCT.WhereClause = "ZoneID = " & nib & " AND TmpDelRec = 0"
                  Else
                    FCT.WhereClause = "TmpDelRec = 0"
                  End If
                  FCT.Geometry = PPg
                  FC = FCIOP.FeatureClass.Search(FCT, False)
                  DF = FC.NextFeature
                  nfrm = 0
                  TO1 = PPg
                  Do Until DF Is Nothing
                    pPgj = DF.ShapeCopy
                    pMPln = TO1.Intersect(pPgj, esriGeometryDimension.esriGeometry1Dimension)
                    If pMPln IsNot Nothing Then
                      If pMPln.Length > 1 Then ' If the two polygons share at least one edge segment
                        nfrm = nfrm + 1
                        If nfrm = 1 Then
                          ' The score is the suitable count along the shared edge divided by the
                          ' edge length, so 6 over a 12-unit edge gives 0.5. The highest score
                          ' wins and ties keep the earlier neighbour; PrSuitHab plays no part in
                          ' the choice.
                          conps = RRS1.GetPlotEdgeSuitabableCount(pMPln) / pMPln.Length
                          cpa = CDbl(DF.Value(lpa))
                          cpsha = CDbl(DF.Value(lpzasp))
                          PPgf = pPgj
                          fidt = CInt(DF.Value(fidfri))
                        Else
                          nps = RRS1.GetPlotEdgeSuitabableCount(pMPln) / pMPln.Length
                          If nps > conps Then
                            conps = nps
                            cpsha = CDbl(DF.Value(lpzasp))
                            cpa = CDbl(DF.Value(lpa))
                            PPgf = pPgj
                            fidt = CInt(DF.Value(fidfri))
                          End If
                        End If
                      End If
                    End If
                    ReleaseCOMObject(DF)
                    DF = FC.NextFeature
                  Loop
                  TO1 = Nothing : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)

                  If nfrm = 0 Then ' No neighbor is found
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(iPstat) = 9 'No neighbor
                      FC.UpdateFeature(DF)
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  Else
                    TO1 = PPg
                    pPgj = TO1.Union(PPgf)
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Shape = pPgj
                      ' Update attributes: areas and associated suitabilities
                      DF.Value(lpzasp) = (cpa * cpsha + pma * pmsha) / (cpa + pma)
                      DF.Value(lpa) = (cpa + pma)
                      ' Mean times total area, which equals the summed suitable area written by
                      ' rule 1.
                      DF.Value(lpasp) = ((cpa * cpsha + pma * pmsha) / (cpa + pma) * (cpa + pma))
                      DF.Value(iPstat) = 1 'Successful merge
                      If cpa * cpsha + pma * pmsha < dPMin Then UIDT.AddAgain(CInt(DF.Value(fidfri)))

                      ' Fix the bounding box
                      For iLm = 0 To DF.Fields.FieldCount - 1
                        Select Case DF.Fields.Field(iLm).Name
                          Case "MinX" : DF.Value(iLm) = pPgj.Envelope.XMin
                          Case "MaxX" : DF.Value(iLm) = pPgj.Envelope.XMax
                          Case "MinY" : DF.Value(iLm) = pPgj.Envelope.YMin
                          Case "MaxY" : DF.Value(iLm) = pPgj.Envelope.YMax
                          Case "CenterX" : DF.Value(iLm) = (pPgj.Envelope.XMin + pPgj.Envelope.XMax) / 2
                          Case "CenterY" : DF.Value(iLm) = (pPgj.Envelope.YMin + pPgj.Envelope.YMax) / 2
                        End Select
                      Next

                      FC.UpdateFeature(DF)
                      ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                    Else
                      MsgBox("Error: could not update a polygon after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    'Mark the adjacent polygon for deletion
                    QF.WhereClause = "FID = " & fidt
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(ldf) = 1 'To be deleted
                      FC.UpdateFeature(DF)
                    Else
                      MsgBox("Error: could not mark a plot for deletion after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  End If
                Else
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                End If
              End If

              PPg = Nothing : pPgj = Nothing : TO1 = Nothing
              u = u + 1
            Loop

            I2 = FCIOP.FeatureClass
            QF = New QueryFilterClass
            QF.WhereClause = "TmpDelRec  = 1"
            I2.DeleteSearchedRows(QF)
          Case 3 '#3
            Dim RRS1 As New RTRasterStats
            RRS1.SetInput(RRS.RasterDataSet, 0)
            ' Four reusable points are moved in place to outline each quarter of the listed plot's
            ' envelope in turn.
            pP1 = New PointClass
            pP2 = New PointClass
            pP3 = New PointClass
            pP4 = New PointClass
            FCT = New SpatialFilterClass
            QF = New QueryFilterClass

            FCT.GeometryField = "SHAPE"
            FCT.SpatialRel = esriSpatialRelEnum.esriSpatialRelTouches
            u = 0
            Do While u < UIDT.Count
              o = o + 1
              InformProgress(Int(((u + 1) * 100) / NOS))
              System.Windows.Forms.Application.DoEvents()
              QF.WhereClause = "FID = " & UIDT.GetValue(u)
              FC = FCIOP.FeatureClass.Search(QF, False)
              DF = FC.NextFeature
              ' Make sure the current plot exists and is not marked
              If DF IsNot Nothing Then
                If DF.Value(ldf) = 0 Then  ' If the feature has not been marked for deletion yet
                  PPg = DF.ShapeCopy
                  pma = DF.Value(lpa)
                  pmsha = CDbl(DF.Value(lpzasp))
                  If bZones Then nib = CInt(DF.Value(lnib))
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  ' A fresh polygon for each quarter; pPC views it as a point collection so the
                  ' ring can be built with AddPoint.
                  pQPg = New PolygonClass
                  pPC = pQPg

                  ' The first ring runs (XMax,YMax), (XMax,midY), (midX,midY), (midX,YMax) and
                  ' back to the start, which is the upper-right quarter. For an envelope of 0 to
                  ' 10 by 0 to 20 this is (10,20), (10,10), (5,10), (5,20).
                  pP1.X = PPg.Envelope.XMax : pP1.Y = PPg.Envelope.YMax
                  pP2.X = PPg.Envelope.XMax : pP2.Y = (PPg.Envelope.YMax + PPg.Envelope.YMin) / 2
                  pP3.X = (PPg.Envelope.XMax + PPg.Envelope.XMin) / 2 : pP3.Y = pP2.Y
                  pP4.X = pP3.X : pP4.Y = pP1.Y
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  ' Quarters are measured on the envelope, not the plot outline, so a quarter may
                  ' cover ground outside an irregular plot.
                  pnsha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pQPg = New PolygonClass
                  pPC = pQPg
                  ' Moving only the two top corners down to YMin turns the ring into the
                  ' lower-right quarter.
                  pP1.Y = PPg.Envelope.YMin : pP4.Y = pP1.Y
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  pssha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pQPg = New PolygonClass
                  pPC = pQPg
                  ' Moving the two right-hand points to XMin gives the lower-left quarter.
                  pP1.X = PPg.Envelope.XMin : pP2.X = pP1.X
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  pwsha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pQPg = New PolygonClass
                  pPC = pQPg
                  ' Restoring YMax on the two outer points gives the upper-left quarter, which
                  ' completes the four scores.
                  pP1.Y = PPg.Envelope.YMax : pP4.Y = pP1.Y
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  posha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pPC = Nothing : pQPg = Nothing
                  If bZones Then
                    FCT.WhereClause = "ZoneID = " & nib & " AND TmpDelRec = 0"
                  Else
                    FCT.WhereClause = "TmpDelRec = 0"
                  End If
                  FCT.Geometry = PPg
                  FC = FCIOP.FeatureClass.Search(FCT, False)
                  DF = FC.NextFeature
                  ' pnhsha is reset for each plot; pshex is set by the first neighbour before any
                  ' comparison is made.
                  pnhsha = 0 : nfrm = 0
                  TO1 = PPg
                  Do Until DF Is Nothing
                    pPgj = DF.ShapeCopy
                    pMPln = TO1.Intersect(pPgj, esriGeometryDimension.esriGeometry1Dimension)
                    If pMPln IsNot Nothing Then
                      If pMPln.Length > 1 Then ' If the two polygons share at least one edge segment
                        nfrm = nfrm + 1
                        If nfrm = 1 Then
                          ' A shared edge whose two end X values are equal counts as vertical. On
                          ' XMax it scores the two right-hand quarters, otherwise the two
                          ' left-hand ones. A horizontal edge on YMax scores the two upper
                          ' quarters, otherwise the two lower ones. Only the endpoints are
                          ' compared, so a bent edge is classed by its ends.
                          If pMPln.FromPoint.X = pMPln.ToPoint.X Then 'Vertical edge segment
                            If pMPln.FromPoint.X = PPg.Envelope.XMax Then
                              pshex = pnsha + pssha
                            Else
                              pshex = pwsha + posha
                            End If
                          Else 'Horizontal edge segment
                            If pMPln.FromPoint.Y = PPg.Envelope.YMax Then
                              pshex = pnsha + posha
                            Else
                              pshex = pssha + pwsha
                            End If
                          End If
                          cpa = CDbl(DF.Value(lpa))
                          cpsha = CDbl(DF.Value(lpzasp))
                          PPgf = pPgj
                          fidt = CInt(DF.Value(fidfri))
                        Else
                          If pMPln.FromPoint.X = pMPln.ToPoint.X Then 'Vertical edge segment
                            If pMPln.FromPoint.X = PPg.Envelope.XMax Then
                              pnhsha = pnsha + pssha
                            Else
                              pnhsha = pwsha + posha
                            End If
                          Else 'Horizontal edge segment
                            If pMPln.FromPoint.Y = PPg.Envelope.YMax Then
                              pnhsha = pnsha + posha
                            Else
                              pnhsha = pssha + pwsha
                            End If
                          End If
                          ' A later neighbour wins only with a strictly larger quarter sum: with
                          ' 0.7 for the first and 0.9 for the second, the second is chosen.
                          If pnhsha > pshex Then
                            pshex = pnhsha
                            cpsha = CDbl(DF.Value(lpzasp))
                            cpa = CDbl(DF.Value(lpa))
                            PPgf = pPgj
                            fidt = CInt(DF.Value(fidfri))
                          End If
                        End If
                      End If
                    End If
                    ReleaseCOMObject(DF)
                    DF = FC.NextFeature
                  Loop
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)

                  If nfrm = 0 Then ' No neighbor is found
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(iPstat) = 9 'No neighbor
                      FC.UpdateFeature(DF)
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  Else
                    TO1 = PPg
                    pPgj = TO1.Union(PPgf)
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Shape = pPgj
                      ' Update attributes: areas and associated suitabilities
                      DF.Value(lpzasp) = (cpa * cpsha + pma * pmsha) / (cpa + pma)
                      DF.Value(lpa) = (cpa + pma)
                      DF.Value(lpasp) = ((cpa * cpsha + pma * pmsha) / (cpa + pma) * (cpa + pma))
                      DF.Value(iPstat) = 1 'Successful merge
                      ' Only plot merges put their result back on the list; the zone merges below
                      ' have no such step.
                      If cpa * cpsha + pma * pmsha < dPMin Then UIDT.AddAgain(CInt(DF.Value(fidfri)))

                      ' Fix the bounding box
                      For iLm = 0 To DF.Fields.FieldCount - 1
                        Select Case DF.Fields.Field(iLm).Name
                          Case "MinX" : DF.Value(iLm) = pPgj.Envelope.XMin
                          Case "MaxX" : DF.Value(iLm) = pPgj.Envelope.XMax
                          Case "MinY" : DF.Value(iLm) = pPgj.Envelope.YMin
                          Case "MaxY" : DF.Value(iLm) = pPgj.Envelope.YMax
                          Case "CenterX" : DF.Value(iLm) = (pPgj.Envelope.XMin + pPgj.Envelope.XMax) / 2
                          Case "CenterY" : DF.Value(iLm) = (pPgj.Envelope.YMin + pPgj.Envelope.YMax) / 2
                        End Select
                      Next

                      FC.UpdateFeature(DF) : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                    Else
                      MsgBox("Error: could not update a polygon after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    'Mark the adjacent polygon for deletion
                    QF.WhereClause = "FID = " & fidt
                    FC = FCIOP.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(ldf) = 1 'To be deleted
                      FC.UpdateFeature(DF)
                    Else
                      MsgBox("Error: could not mark a plot for deletion after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  End If
                Else
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                End If
              End If

              PPg = Nothing : pPgj = Nothing : TO1 = Nothing
              u = u + 1
            Loop

            I2 = FCIOP.FeatureClass
            QF = New QueryFilterClass
            QF.WhereClause = "TmpDelRec  = 1"
            I2.DeleteSearchedRows(QF)
        End Select

        ' Delete unwanted field
        FCIOP.FeatureClass.DeleteField(FCIOP.FeatureClass.Fields.Field(ldf))

        ' The tracker is emptied so the zone stage starts with a fresh list. By this point the
        ' flagged plots and the TmpDelRec field are already gone.
        UIDT.Reset()

        ' The zone stage follows the same pattern on the output zone class, but it flags absorbed
        ' zones by writing -999 into ZoneID instead of using a separate flag field.
        If bZones = True Then
          StatusMessage = "Merging zones... "

          XCopy = New VTCopyFeatureDataset
          XCopy.InputFeatureClassInterface = FCIZ
          XCopy.OutputFeatureClassInterface = FCIOZ
          XCopy.Calculate()
          For i = 0 To XCopy.MsgLog.MessageCount - 1
            MsgLog.AddMessage(XCopy.MsgLog.MessageText(i), XCopy.MsgLog.MessageType(i))
          Next
          XCopy = Nothing

          ' Get indices
          QF = New QueryFilterClass

          ' ZoneArea takes the place of PlotArea as the area weight for zones.
          lnib = FCIOZ.FeatureClass.FindField("ZoneID")
          lpzasp = FCIOZ.FeatureClass.FindField("PrSuitHab")
          lpasp = FCIOZ.FeatureClass.FindField("ArSuitHab")
          fidfri = FCIOZ.FeatureClass.FindField("FID")
          lnrsa = FCIOZ.FeatureClass.FindField("ZoneArea")
          iPstat = FCIOZ.FeatureClass.FindField("MergeStat")
          If iPstat = -1 Then
            iPstat = AddNewField("MergeStat", FCIOZ, esriFieldType.esriFieldTypeSmallInteger, 0, 0)
          End If

          ' Get zone list
          QF.WhereClause = "ArSuitHab < " & dZMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
          ' Zones whose ArSuitHab is under dZMin are listed, using the same invariant-culture
          ' formatting as for plots.
          FC = FCIOZ.FeatureClass.Search(QF, False)
          DF = FC.NextFeature
          Do Until DF Is Nothing
            UIDT.Add(CInt(DF.Value(fidfri)))
            ReleaseCOMObject(DF)
            DF = FC.NextFeature
          Loop

          o = 0
          NOS = UIDT.Count
          MsgLog.AddMessage(NOS & " zones identified for merging", SEMessageType.mtPlainText)
          ReleaseCOMObject(DF)
          ReleaseCOMObject(FC)
          QF = Nothing

          ' The zone loops are For loops, whose upper bound is fixed on entry, and they never
          ' re-list a zone, so each listed zone is visited exactly once.
          Select Case ZMergeRule
            Case 0
            Case 1 '#2
              FCT = New SpatialFilterClass
              QF = New QueryFilterClass

              FCT.GeometryField = "SHAPE"
              FCT.SpatialRel = esriSpatialRelEnum.esriSpatialRelTouches
              For u = 0 To UIDT.Count - 1
                o = o + 1
                InformProgress(Int(((u + 1) * 100) / NOS))
                System.Windows.Forms.Application.DoEvents()
                QF.WhereClause = "FID = " & UIDT.GetValue(u)
                FC = FCIOZ.FeatureClass.Search(QF, False)
                DF = FC.NextFeature
                ' Make sure the current zone exists and is not marked
                If DF IsNot Nothing AndAlso Not DF.Value(lnib) = -999 Then
                  ' Reached only for a zone not yet absorbed; absorbed zones carry ZoneID -999 and
                  ' fail the test above.
                  PZg = DF.ShapeCopy
                  pza = CDbl(DF.Value(lnrsa))
                  pzpsha = CDbl(DF.Value(lpzasp))
                  nib = CInt(DF.Value(lnib))
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  ' ZoneID > 0 keeps absorbed zones (-999) out of the candidates, as well as any
                  ' zone whose ID is 0 or below.
                  FCT.WhereClause = "ZoneID > 0"
                  FCT.Geometry = PZg
                  FC = FCIOZ.FeatureClass.Search(FCT, False)
                  DF = FC.NextFeature
                  nfrm = 0
                  TO1 = PZg
                  Do Until DF Is Nothing
                    pPgj = DF.ShapeCopy
                    pMPln = TO1.Intersect(pPgj, esriGeometryDimension.esriGeometry1Dimension)
                    If pMPln IsNot Nothing Then
                      If pMPln.Length > 1 Then ' If the two polygons share at least one edge segment
                        nfrm = nfrm + 1
                        If nfrm = 1 Then
                          ' The first edge neighbour is kept, and later ones replace it only with
                          ' a strictly higher PrSuitHab. Its ZoneID is saved so that plots inside
                          ' it can be relinked after the merge.
                          npza = CDbl(DF.Value(lnrsa))
                          npzasha = CDbl(DF.Value(lpzasp))
                          npzaid = CInt(DF.Value(lnib))
                          PPgf = pPgj
                          fidt = CInt(DF.Value(fidfri))
                        Else
                          nzsha = CDbl(DF.Value(lpzasp))
                          If nzsha > npzasha Then
                            npzasha = nzsha
                            npza = CDbl(DF.Value(lnrsa))
                            npzaid = CInt(DF.Value(lnib))
                            PPgf = pPgj
                            fidt = CInt(DF.Value(fidfri))
                          End If
                        End If
                      End If
                    End If
                    ReleaseCOMObject(DF)
                    DF = FC.NextFeature
                  Loop
                  TO1 = Nothing : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)

                  If nfrm = 0 Then ' No neighbor is found
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(iPstat) = 9 'No neighbor
                      FC.UpdateFeature(DF)
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  Else
                    TO1 = PZg
                    ' The listed zone survives with its own ZoneID nib, and the neighbour's
                    ' geometry is merged into it.
                    PPg = TO1.Union(PPgf)
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Shape = PPg
                      ' Update suitabilities: average
                      DF.Value(lpzasp) = (pza * pzpsha + npza * npzasha) / (pza + npza)
                      ' Area-weighted mean again: a zone of 4.0 at 0.25 plus a neighbour of 6.0 at
                      ' 0.5 gives (1 + 3) / 10 = 0.4, ZoneArea 10 and ArSuitHab 4.0.
                      DF.Value(lnrsa) = pza + npza
                      DF.Value(lpasp) = ((pza * pzpsha + npza * npzasha) / (pza + npza) * (pza + npza))
                      DF.Value(iPstat) = 1 'Successful merge

                      ' Fix the bounding box
                      For iLm = 0 To DF.Fields.FieldCount - 1
                        Select Case DF.Fields.Field(iLm).Name
                          Case "MinX" : DF.Value(iLm) = PPg.Envelope.XMin
                          Case "MaxX" : DF.Value(iLm) = PPg.Envelope.XMax
                          Case "MinY" : DF.Value(iLm) = PPg.Envelope.YMin
                          Case "MaxY" : DF.Value(iLm) = PPg.Envelope.YMax
                          Case "CenterX" : DF.Value(iLm) = (PPg.Envelope.XMin + PPg.Envelope.XMax) / 2
                          Case "CenterY" : DF.Value(iLm) = (PPg.Envelope.YMin + PPg.Envelope.YMax) / 2
                        End Select
                      Next

                      FC.UpdateFeature(DF) : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                      ' Plots in the absorbed zone are moved to the surviving zone by rewriting
                      ' their ZoneID to nib in the output plot class, so plot-to-zone links stay
                      ' valid after the neighbour is deleted. iLm is reused here as the plot field
                      ' index.
                      QF.WhereClause = "ZoneID = " & npzaid
                      FC = FCIOP.FeatureClass.Update(QF, False)
                      DF = FC.NextFeature
                      iLm = FCIOP.FeatureClass.FindField("ZoneID")
                      Do Until DF Is Nothing ' Reset zone IDs
                        DF.Value(iLm) = nib
                        FC.UpdateFeature(DF)
                        ReleaseCOMObject(DF)
                        DF = FC.NextFeature
                      Loop
                      ReleaseCOMObject(FC)
                    Else
                      MsgBox("Error: could not update a polygon after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    'Mark the adjacent polygon for deletion
                    QF.WhereClause = "FID = " & fidt
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      ' -999 both hides the zone from later candidate searches and makes it match
                      ' the ZoneID < 0 delete after the loop.
                      DF.Value(lnib) = -999 'To be deleted
                      FC.UpdateFeature(DF)
                    Else
                      MsgBox("Error: could not mark a zone for deletion after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  End If
                Else
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                End If

                PZg = Nothing : PPg = Nothing : TO1 = Nothing
              Next u

              I2 = FCIOZ.FeatureClass
              QF = New QueryFilterClass
              QF.WhereClause = "ZoneID < 0"
              ' Removes every zone with a negative ZoneID, which covers all the -999 flags.
              I2.DeleteSearchedRows(QF)
            Case 2 '#1
              ' Same edge-density scoring as plot rule 2, applied to the boundary shared by two
              ' zones.
              Dim pzMnWk As New RTRasterStats : pzMnWk.SetInput(RRS.RasterDataSet, 0)
              FCT = New SpatialFilterClass
              QF = New QueryFilterClass

              FCT.GeometryField = "SHAPE"
              FCT.SpatialRel = esriSpatialRelEnum.esriSpatialRelTouches
              For u = 0 To UIDT.Count - 1
                o = o + 1
                InformProgress(Int(((u + 1) * 100) / NOS))
                System.Windows.Forms.Application.DoEvents()
                QF.WhereClause = "FID = " & UIDT.GetValue(u)
                FC = FCIOZ.FeatureClass.Search(QF, False)
                DF = FC.NextFeature
                ' Make sure the current zone exists and is not marked
                If DF IsNot Nothing AndAlso Not DF.Value(lnib) = -999 Then
                  PZg = DF.ShapeCopy
                  pza = CDbl(DF.Value(lnrsa))
                  pzpsha = CDbl(DF.Value(lpzasp))
                  nib = CInt(DF.Value(lnib))
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  FCT.WhereClause = "ZoneID > 0"
                  FCT.Geometry = PZg
                  FC = FCIOZ.FeatureClass.Search(FCT, False)
                  DF = FC.NextFeature
                  nfrm = 0
                  TO1 = PZg
                  Do Until DF Is Nothing
                    pPgj = DF.ShapeCopy
                    pMPln = TO1.Intersect(pPgj, esriGeometryDimension.esriGeometry1Dimension)
                    If pMPln IsNot Nothing Then
                      If pMPln.Length > 1 Then ' If the two polygons share at least one edge segment
                        nfrm = nfrm + 1
                        If nfrm = 1 Then
                          ' The score is the suitable count on the shared edge per unit of length;
                          ' the highest wins and ties keep the earlier neighbour.
                          conps = pzMnWk.GetPlotEdgeSuitabableCount(pMPln) / pMPln.Length
                          npza = CDbl(DF.Value(lnrsa))
                          npzasha = CDbl(DF.Value(lpzasp))
                          npzaid = CInt(DF.Value(lnib))
                          PPgf = pPgj
                          fidt = CInt(DF.Value(fidfri))
                        Else
                          nps = pzMnWk.GetPlotEdgeSuitabableCount(pMPln) / pMPln.Length
                          If nps > conps Then
                            conps = nps
                            npzasha = CDbl(DF.Value(lpzasp))
                            npza = CDbl(DF.Value(lnrsa))
                            npzaid = CInt(DF.Value(lnib))
                            PPgf = pPgj
                            fidt = CInt(DF.Value(fidfri))
                          End If
                        End If
                      End If
                    End If
                    ReleaseCOMObject(DF)
                    DF = FC.NextFeature
                  Loop
                  TO1 = Nothing : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)

                  ' No qualifying neighbour, so the zone gets MergeStat 9 and is left unchanged.
                  If nfrm = 0 Then ' No neighbor is found
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(iPstat) = 9 'No neighbor
                      FC.UpdateFeature(DF)
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  Else
                    TO1 = PZg
                    PPg = TO1.Union(PPgf)
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Shape = PPg
                      ' Update suitabilities: average
                      DF.Value(lpzasp) = (pza * pzpsha + npza * npzasha) / (pza + npza)
                      DF.Value(lnrsa) = pza + npza
                      DF.Value(lpasp) = ((pza * pzpsha + npza * npzasha) / (pza + npza) * (pza + npza))
                      DF.Value(iPstat) = 1 'Successful merge

                      ' Fix the bounding box
                      For iLm = 0 To DF.Fields.FieldCount - 1
                        Select Case DF.Fields.Field(iLm).Name
                          Case "MinX" : DF.Value(iLm) = PPg.Envelope.XMin
                          Case "MaxX" : DF.Value(iLm) = PPg.Envelope.XMax
                          Case "MinY" : DF.Value(iLm) = PPg.Envelope.YMin
                          Case "MaxY" : DF.Value(iLm) = PPg.Envelope.YMax
                          Case "CenterX" : DF.Value(iLm) = (PPg.Envelope.XMin + PPg.Envelope.XMax) / 2
                          Case "CenterY" : DF.Value(iLm) = (PPg.Envelope.YMin + PPg.Envelope.YMax) / 2
                        End Select
                      Next

                      FC.UpdateFeature(DF) : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                      ' Same relinking of output plots from the absorbed zone's ID to nib as in
                      ' zone rule 1.
                      QF.WhereClause = "ZoneID = " & npzaid
                      FC = FCIOP.FeatureClass.Update(QF, False)
                      DF = FC.NextFeature
                      iLm = FCIOP.FeatureClass.FindField("ZoneID")
                      Do Until DF Is Nothing ' Reset zone IDs
                        DF.Value(iLm) = nib
                        FC.UpdateFeature(DF)
                        ReleaseCOMObject(DF)
                        DF = FC.NextFeature
                      Loop
                      ReleaseCOMObject(FC)
                    Else
                      MsgBox("Error: could not update a polygon after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    'Mark the adjacent polygon for deletion
                    QF.WhereClause = "FID = " & fidt
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(lnib) = -999 'To be deleted
                      FC.UpdateFeature(DF)
                    Else
                      MsgBox("Error: could not mark a plot for deletion after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  End If
                Else
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                End If

                PZg = Nothing : PPg = Nothing : TO1 = Nothing
              Next u

              I2 = FCIOZ.FeatureClass
              QF = New QueryFilterClass
              QF.WhereClause = "ZoneID < 0"
              I2.DeleteSearchedRows(QF)
            Case 3 '#3
              Dim RRS1 As New RTRasterStats
              RRS1.SetInput(RRS.RasterDataSet, 0)
              pP1 = New PointClass
              pP2 = New PointClass
              pP3 = New PointClass
              pP4 = New PointClass
              FCT = New SpatialFilterClass
              QF = New QueryFilterClass

              FCT.GeometryField = "SHAPE"
              FCT.SpatialRel = esriSpatialRelEnum.esriSpatialRelTouches
              For u = 0 To UIDT.Count - 1
                o = o + 1
                InformProgress(Int(((u + 1) * 100) / NOS))
                System.Windows.Forms.Application.DoEvents()
                QF.WhereClause = "FID = " & UIDT.GetValue(u)
                FC = FCIOZ.FeatureClass.Search(QF, False)
                DF = FC.NextFeature
                ' Make sure the current zone exists and is not marked
                If DF IsNot Nothing AndAlso Not DF.Value(lnib) = -999 Then
                  PZg = DF.ShapeCopy
                  pza = CDbl(DF.Value(lnrsa))
                  pzpsha = CDbl(DF.Value(lpzasp))
                  nib = CInt(DF.Value(lnib))
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)

                  pQPg = New PolygonClass
                  pPC = pQPg

                  ' Same quarter scoring as plot rule 3, built on the zone's envelope:
                  ' upper-right, lower-right, lower-left and upper-left in turn.
                  pP1.X = PZg.Envelope.XMax : pP1.Y = PZg.Envelope.YMax
                  pP2.X = PZg.Envelope.XMax : pP2.Y = (PZg.Envelope.YMax + PZg.Envelope.YMin) / 2
                  pP3.X = (PZg.Envelope.XMax + PZg.Envelope.XMin) / 2 : pP3.Y = pP2.Y
                  pP4.X = pP3.X : pP4.Y = pP1.Y
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  pznsha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pQPg = New PolygonClass
                  pPC = pQPg
                  pP1.Y = PZg.Envelope.YMin : pP4.Y = pP1.Y
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  pzssha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pQPg = New PolygonClass
                  pPC = pQPg
                  pP1.X = PZg.Envelope.XMin : pP2.X = pP1.X
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  pzwsha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pQPg = New PolygonClass
                  pPC = pQPg
                  pP1.Y = PZg.Envelope.YMax : pP4.Y = pP1.Y
                  pPC.AddPoint(pP1) : pPC.AddPoint(pP2)
                  pPC.AddPoint(pP3) : pPC.AddPoint(pP4)
                  pPC.AddPoint(pP1)

                  pQPg.Close()
                  pzosha = RRS1.GetProportionSuitableHabitat(pQPg, True)

                  pPC = Nothing : pQPg = Nothing
                  FCT.WhereClause = "ZoneID > 0"
                  FCT.Geometry = PZg
                  FC = FCIOZ.FeatureClass.Search(FCT, False)
                  DF = FC.NextFeature
                  nhsha = 0 : nfrm = 0
                  TO1 = PZg
                  Do Until DF Is Nothing
                    pPgj = DF.ShapeCopy
                    pMPln = TO1.Intersect(pPgj, esriGeometryDimension.esriGeometry1Dimension)
                    If pMPln IsNot Nothing Then
                      If pMPln.Length > 1 Then ' If the two polygons share at least one edge segment
                        nfrm = nfrm + 1
                        If nfrm = 1 Then
                          ' The side of the shared edge picks which two quarters are summed for
                          ' this neighbour; conps holds the best sum so far.
                          If pMPln.FromPoint.X = pMPln.ToPoint.X Then 'Vertical edge segment
                            If pMPln.FromPoint.X = PZg.Envelope.XMax Then
                              conps = pznsha + pzssha
                            Else
                              conps = pzwsha + pzosha
                            End If
                          Else 'Horizontal edge segment
                            If pMPln.FromPoint.Y = PZg.Envelope.YMax Then
                              conps = pznsha + pzosha
                            Else
                              conps = pzssha + pzwsha
                            End If
                          End If
                          npza = CDbl(DF.Value(lnrsa))
                          npzasha = CDbl(DF.Value(lpzasp))
                          npzaid = CInt(DF.Value(lnib))
                          PPgf = pPgj
                          fidt = CInt(DF.Value(fidfri))
                        Else
                          If pMPln.FromPoint.X = pMPln.ToPoint.X Then 'Vertical edge segment
                            If pMPln.FromPoint.X = PZg.Envelope.XMax Then
                              nhsha = pznsha + pzssha
                            Else
                              nhsha = pzwsha + pzosha
                            End If
                          Else 'Horizontal edge segment
                            If pMPln.FromPoint.Y = PZg.Envelope.YMax Then
                              nhsha = pznsha + pzosha
                            Else
                              nhsha = pzssha + pzwsha
                            End If
                          End If
                          ' A strictly larger quarter sum is needed to replace the current choice.
                          If nhsha > conps Then
                            conps = nhsha
                            npzasha = CDbl(DF.Value(lpzasp))
                            npzaid = CInt(DF.Value(lnib))
                            npza = CDbl(DF.Value(lnrsa))
                            PPgf = pPgj
                            fidt = CInt(DF.Value(fidfri))
                          End If
                        End If
                      End If
                    End If
                    ReleaseCOMObject(DF) : DF = FC.NextFeature
                  Loop
                  ' DF is already Nothing when the loop ends, so only the cursor needs releasing.
                  TO1 = Nothing : ReleaseCOMObject(FC)

                  If nfrm = 0 Then ' No neighbor is found
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Value(iPstat) = 9 'No neighbor
                      FC.UpdateFeature(DF)
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  Else
                    TO1 = PZg
                    PPg = TO1.Union(PPgf)
                    QF.WhereClause = "FID = " & UIDT.GetValue(u)
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      DF.Shape = PPg
                      ' Update suitabilities: average
                      DF.Value(lpzasp) = (pza * pzpsha + npza * npzasha) / (pza + npza)
                      DF.Value(lnrsa) = pza + npza
                      DF.Value(lpasp) = ((pza * pzpsha + npza * npzasha) / (pza + npza) * (pza + npza))
                      DF.Value(iPstat) = 1 'Successful merge

                      ' Fix the bounding box
                      For iLm = 0 To DF.Fields.FieldCount - 1
                        Select Case DF.Fields.Field(iLm).Name
                          Case "MinX" : DF.Value(iLm) = PPg.Envelope.XMin
                          Case "MaxX" : DF.Value(iLm) = PPg.Envelope.XMax
                          Case "MinY" : DF.Value(iLm) = PPg.Envelope.YMin
                          Case "MaxY" : DF.Value(iLm) = PPg.Envelope.YMax
                          Case "CenterX" : DF.Value(iLm) = (PPg.Envelope.XMin + PPg.Envelope.XMax) / 2
                          Case "CenterY" : DF.Value(iLm) = (PPg.Envelope.YMin + PPg.Envelope.YMax) / 2
                        End Select
                      Next

                      FC.UpdateFeature(DF) : ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                      ' Plots in the absorbed zone are relinked to the surviving zone ID, as in
                      ' the other zone rules.
                      QF.WhereClause = "ZoneID = " & npzaid
                      FC = FCIOP.FeatureClass.Update(QF, False)
                      DF = FC.NextFeature
                      iLm = FCIOP.FeatureClass.FindField("ZoneID")
                      Do Until DF Is Nothing ' Reset zone IDs
                        DF.Value(iLm) = nib
                        FC.UpdateFeature(DF)
                        ReleaseCOMObject(DF)
                        DF = FC.NextFeature
                      Loop
                      ReleaseCOMObject(FC)
                    Else
                      MsgBox("Error: could not update a polygon after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    'Mark the adjacent polygon for deletion
                    QF.WhereClause = "FID = " & fidt
                    FC = FCIOZ.FeatureClass.Update(QF, False)
                    DF = FC.NextFeature
                    If DF IsNot Nothing Then
                      ' Same -999 flag as the other zone rules, which is picked up by the ZoneID <
                      ' 0 delete.
                      DF.Value(lnib) = -999 'To be deleted
                      FC.UpdateFeature(DF)
                    Else
                      MsgBox("Error: could not mark a plot for deletion after merging. The merging process has failed.", MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Error")
                    End If
                    ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                  End If
                Else
                  ReleaseCOMObject(DF) : ReleaseCOMObject(FC)
                End If

                PZg = Nothing : PPg = Nothing : TO1 = Nothing
              Next u

              I2 = FCIOZ.FeatureClass
              QF = New QueryFilterClass
              QF.WhereClause = "ZoneID < 0"
              I2.DeleteSearchedRows(QF)
          End Select
        End If

      Catch exc As Exception
        ' G_ERROR records the failure. In debug mode the exception is shown and 1 is returned;
        ' otherwise it propagates to the caller unchanged.
        G_ERROR = True
        If G_DEBUG = True Then
          ShowErrorMessage(exc)
          Return 1
        Else
          Throw
        End If
      Finally
        ' Runs on every exit, including the validation returns: it releases the last cursor and
        ' clears the status text and progress.
        ReleaseCOMObject(FC)
        StatusMessage = ""
        InformProgress(0)
      End Try

      ' 1 means the run completed, with merges, MergeStat marks and deletions already written to
      ' the output classes.
      Return 1

    End Function

  End Class
End Namespace
