' Randomly picks plots stratified by zone and plot type, marks each pick with 1 in a new integer
' field, and writes per-zone, per-type plot area summaries to a delimited text file.
' VTZonalPlotSelection reads every plot's zone, PlotID, type and FID into an in-memory table once.
' Then, for each plot type in shuffled order, it chooses up to NZ zones holding at least NP plots
' of that type and NP plots within each, and writes the marks back by PlotID. VTZonalPlotSummary
' queries the plot features zone by zone and type by type, sums their areas and converts them with
' UTUnitConverter. Both classes are configured through write-only properties before Calculate is
' called, and both report through the inherited MsgLog, StatusMessage and InformProgress members.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Namespace RENVILIA.AOAnalysis
	''' <summary>
	''' Setters fill the fields below, and Calculate validates them and does all the work in one
	''' call. Every exit, including success, returns 0, so callers learn the outcome from MsgLog,
	''' ErrorCode and the new field rather than from the return value.
	''' </summary>
	Friend Class VTZonalPlotSelection
		Inherits BTProgressMonitor
		
		Private FCIP As UTFeatureClassInterface
		''' <summary>
		''' Name of the field that defines plot types; its values must convert to Integer, because
		''' they are stored in an Integer table and compared as integers.
		''' </summary>
		Private sTypeFld As String = ""
		''' <summary>
		''' Name of the field to be created; Calculate refuses to run if a field of this name
		''' already exists.
		''' </summary>
		Private sNewFld As String = ""
		''' <summary>
		''' NZ is the number of zones to draw per plot type and NP the number of plots to draw per
		''' chosen zone; a zero in either stops Calculate before anything is touched.
		''' </summary>
		Private NZ, NP As Integer
		''' <summary>
		''' True lets a zone be drawn for several plot types; False gives each zone to at most one
		''' plot type.
		''' </summary>
		Private bSWR As Boolean = True
		Friend WriteOnly Property InputPlotFeatureClassInterface() As UTFeatureClassInterface
			Set(ByVal Value As UTFeatureClassInterface)
				If Not Value Is Nothing Then
					FCIP = Value
				End If
			End Set
		End Property
		Friend WriteOnly Property PlotTypeField() As String
			Set(ByVal Value As String)
				sTypeFld = Value
			End Set
		End Property
		Friend WriteOnly Property OutputField() As String
			Set(ByVal Value As String)
				sNewFld = Value
			End Set
		End Property
		Friend WriteOnly Property SampleSizeZones() As Integer
			Set(ByVal Value As Integer)
				NZ = Value
			End Set
		End Property
		Friend WriteOnly Property SampleSizePlotsPerZone() As Integer
			Set(ByVal Value As Integer)
				NP = Value
			End Set
		End Property
		Friend WriteOnly Property SampleZonesWithReplacement() As Boolean
			Set(ByVal Value As Boolean)
				bSWR = Value
			End Set
		End Property
		Friend Function Calculate() As Integer
			Dim i, j, k, iFID As Integer
			Dim iFCount As Integer
			Dim S(,) As Integer
			Dim iPlotType, iPlotID, iZoneID, iNewFldIdx, iCnt As Integer
			Dim ilResult(), ilTypeOrder() As Integer
			
			Dim pFeat As IFeature
			Dim pFCurs As IFeatureCursor = Nothing
			Dim uqf As IQueryFilter
			
			Dim ilRandom() As Integer
			Dim slPTs() As String
			Dim slZones() As String
			
			Dim uidtSelectedPlots As New UTUIDTracker
			Dim uidtPlots As UTUIDTracker
			Dim uidtZones As UTUIDTracker
			Dim uidtSelectedZone As UTUIDTracker
			Dim uidtUsedZones As UTUIDTracker
			
			uidtSelectedPlots = New UTUIDTracker(1000)
			
			Dim sMsg As String
			
			Try
				' These checks run before any field is added, so a bad setting leaves the feature
				' class unchanged.
				If (NZ = 0) Or (NP = 0) Then
					MsgLog.AddMessage("The sample sizes have not been specified correctly", SEMessageType.mtError)
					Return 0
				End If
				If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
					ErrorCode = 1
					MsgLog.AddMessage("The input plot feature class has not been correctly specified.", SEMessageType.mtError)
					Return 0
				End If
				If sNewFld = "" Then
					ErrorCode = 1
					MsgLog.AddMessage("The output field has not been correctly specified.", SEMessageType.mtError)
					Return 0
				End If
				If sTypeFld = "" Then
					ErrorCode = 1
					MsgLog.AddMessage("The plot type field has not been correctly specified.", SEMessageType.mtError)
					Return 0
				End If
				
				StatusMessage = "Merging plots..."
				sMsg = ""
				iCnt = NZ * NP
				
				sMsg = "PROCESSING REPORT: PLOT SELECTION TOOL<br>"
				
				' ZoneID, PlotID and FID are looked up by fixed names, and only the type and
				' output fields are configurable. A missing field stops the run with a message box
				' and sets no ErrorCode.
				iZoneID = FCIP.FeatureClass.FindField("ZoneID")
				iPlotID = FCIP.FeatureClass.FindField("PlotID")
				iFID = FCIP.FeatureClass.FindField("FID")
				iPlotType = FCIP.FeatureClass.FindField(sTypeFld)
				iNewFldIdx = FCIP.FeatureClass.FindField(sNewFld)
				
				If iZoneID = -1 Then
					MsgBox("Error: could not find the ZoneID field in the specified plot file.", MsgBoxStyle.Exclamation, "Error")
					Exit Function
				End If
				If iPlotID = -1 Then
					MsgBox("Error: could not find the PlotID field in the specified plot file.", MsgBoxStyle.Exclamation, "Error")
					Exit Function
				End If
				If iFID = -1 Then
					MsgBox("Error: could not find the FID field in the specified plot file.", MsgBoxStyle.Exclamation, "Error")
					Exit Function
				End If
				If iPlotType = -1 Then
					MsgBox("Error: could not find the plot type field in the specified plot file.", MsgBoxStyle.Exclamation, "Error")
					Exit Function
				End If
				' The output field must be new; AddNewField creates it as an integer field, and
				' the writing loop below sets it to 1 for selected plots.
				If iNewFldIdx <> -1 Then
					MsgBox("Error: the output field already exists. You must use a new field name for this output field, or delete the existing field yourself before running this tool.", MsgBoxStyle.Exclamation, "Error")
					Exit Function
				End If
				
				iNewFldIdx = AddNewField(sNewFld, FCIP, esriFieldType.esriFieldTypeInteger, 0, 0)
				
				slPTs = VectorUniqueValues(FCIP, sTypeFld, 0)
				
				' Shuffles the order in which plot types are processed; without replacement this
				' matters, because types handled first claim zones that later types can no longer
				' use.
				ilTypeOrder = RandomSeriesArray(0, UBound(slPTs), UBound(slPTs) + 1)
				slZones = VectorUniqueValues(FCIP, "ZoneID", 0)
				
				uqf = New QueryFilter
				' A cursor over all features; the table is sized by FeatureCount with an empty
				' filter, which counts the same full set.
				pFCurs = FCIP.FeatureClass.Search(Nothing, False)
				pFeat = pFCurs.NextFeature
				
				iFCount = FCIP.FeatureClass.FeatureCount(uqf)
				' One row per feature: column 0 zone, 1 PlotID, 2 plot type, 3 FID. iCnt, which
				' held NZ*NP above, is reused as the row index.
				ReDim S(iFCount - 1, 4)
				iCnt = 0
				Do Until pFeat Is Nothing
					S(iCnt, 0) = pFeat.Value(iZoneID) 'This order must match the top
					S(iCnt, 1) = pFeat.Value(iPlotID) 'of the Elseif statements in order
					S(iCnt, 2) = pFeat.Value(iPlotType) 'for access to have the correct
					S(iCnt, 3) = pFeat.Value(iFID) 'fields pulled.
					ReleaseCOMObject(pFeat)
					pFeat = pFCurs.NextFeature
					iCnt += 1
				Loop
				ReleaseCOMObject(pFCurs)


				uidtUsedZones = New UTUIDTracker
				For i = 0 To UBound(slPTs)
					' Progress spans the plot types plus one extra slot; with three types (UBound
					' 2) it reports 25, 50 and 75.
					Call InformProgress(Int(((i + 1) * 100) / (UBound(slPTs) + 2)))
					' The shuffled index picks this pass's type; the string from the unique-value
					' list is converted implicitly to Integer for the comparisons against column
					' 2.
					iPlotType = slPTs(ilTypeOrder(i))
					
					If bSWR Then 'Sampling with replacement:  If a zone meets the sample size requireemnt for a particular plot type, it can be picked again
						
						sMsg = sMsg & "Plot type: " & iPlotType & "<br>"
						' Recreated for every plot type, so the IsUIDListed check below never
						' excludes a zone, and each zone with enough plots stays eligible for
						' every type.
						uidtUsedZones = New UTUIDTracker
						' ilResult(j) counts plots of the current type in zone slZones(j) by
						' scanning the whole table once per zone.
						ReDim ilResult(UBound(slZones))
						For j = 0 To UBound(ilResult)
							For k = 0 To iFCount - 1
								If S(k, 0) = CDbl(slZones(j)) Then 'use CDbl because the results of the unique value query are always returned as a string
									If S(k, 2) = iPlotType Then
										ilResult(j) = ilResult(j) + 1
									End If
								End If
							Next
						Next
						'Now, ilResult(j) holds a count of the properly typed plots in the jth zone
						
						uidtSelectedZone = New UTUIDTracker
						For j = 0 To UBound(ilResult)
							' A zone qualifies only with at least NP plots of this type, which
							' guarantees the per-zone draw below has enough plots.
							If ilResult(j) >= NP Then 'This zone is eligable for sampling, and has at least NP plots
								If uidtUsedZones.IsUIDListed(CInt(slZones(j))) = False Then uidtSelectedZone.Add(CInt(slZones(j)))
							End If
						Next j
						sMsg = sMsg & "Number of eligable zones: " & uidtSelectedZone.Count & "<br>"
						
						uidtZones = New UTUIDTracker
						' There are three cases. Fewer eligible zones than NZ, or exactly NZ,
						' keeps them all and logs a warning; more draws NZ of them. For example,
						' NZ = 4 with 10 eligible zones calls RandomSeriesArray(0, 9, 4) and uses
						' those four positions.
						If NZ > uidtSelectedZone.Count Then
							sMsg = sMsg & "Warning: Number of eligable zones does not meet specified sample size. All eligable zones will be returned (no sampling has taken place).<br>"
							' Assigns the same tracker object, so uidtZones and uidtSelectedZone
							' then refer to one list.
							uidtZones = uidtSelectedZone
						ElseIf NZ = uidtSelectedZone.Count Then
							sMsg = sMsg & "Warning: Number of eligable zones equals specified sample size. All eligable zones will be returned (no sampling has taken place).<br>"
							uidtZones = uidtSelectedZone
						Else
							ilRandom = RandomSeriesArray(0, uidtSelectedZone.Count - 1, NZ)
							For j = 0 To (NZ - 1)
								uidtZones.Add(uidtSelectedZone.GetValue(ilRandom(j)))
							Next
							sMsg = sMsg & "Randomly selected " & NZ & " zones<br>"
						End If
						
						For j = 0 To uidtZones.Count - 1
							' Recording the zone as used does not affect later types in this
							' branch, because the tracker is replaced at the start of each type.
							uidtUsedZones.Add(uidtZones.GetValue(j))
							uidtPlots = New UTUIDTracker
							For k = 0 To iFCount - 1
								' Gathers the PlotIDs of this zone's plots of the current type.
								If (S(k, 0) = uidtZones.GetValue(j)) Then
									If S(k, 2) = iPlotType Then
										uidtPlots.Add(S(k, 1))
									End If
								End If
							Next
							' Since the zone qualified, Count is at least NP. When they are equal
							' every plot is taken; otherwise NP positions are drawn, e.g. 7 plots
							' and NP = 3 call RandomSeriesArray(0, 6, 3).
							If NP = uidtPlots.Count Then
								sMsg = sMsg & "Used all " & NP & " eligable plots (no sampling)<br>"
								
								For k = 0 To (uidtPlots.Count - 1)
									uidtSelectedPlots.Add(uidtPlots.GetValue(k))
								Next k
							Else
								ilRandom = RandomSeriesArray(0, uidtPlots.Count - 1, NP)
								For k = 0 To NP - 1
									uidtSelectedPlots.Add(uidtPlots.GetValue(ilRandom(k)))
								Next
								sMsg = sMsg & "Randomly selected " & NP & " plots<br>"
							End If
						Next
						
					Else 'Sampling without replacement:  Any zone that gets picked for a first, second, third, etc., plot type won't be used again
						
						sMsg = sMsg & "Plot type: " & iPlotType & "<br>"
						
						ReDim ilResult(UBound(slZones))
						For j = 0 To UBound(ilResult)
							For k = 0 To iFCount - 1
								If S(k, 0) = CDbl(slZones(j)) Then 'use CDbl because the results of the unique value query are always returned as a string
									If S(k, 2) = iPlotType Then
										ilResult(j) = ilResult(j) + 1
									End If
								End If
							Next
						Next
						'Now, ilResult(j) holds a count of the properly typed plots in the jth zone
						
						uidtZones = New UTUIDTracker
						For j = 0 To UBound(ilResult)
							' Without replacement a zone is eligible only if it has at least NP
							' plots of this type and was not chosen for any earlier type.
							If ilResult(j) >= NP And uidtUsedZones.IsUIDListed(CInt(slZones(j))) = False Then
								uidtZones.Add(CInt(slZones(j)))
							End If
						Next
						sMsg = sMsg & "Number of eligable zones: " & uidtZones.Count & "<br>"
						uidtSelectedZone = New UTUIDTracker
						If NZ > uidtZones.Count Then
							sMsg = sMsg & "Warning: Number of eligable zones does not meet specified sample size. All eligable zones will be returned (no sampling has taken place).<br>"
							uidtSelectedZone = uidtZones
						ElseIf NZ = uidtZones.Count Then
							sMsg = sMsg & "Warning: Number of eligable zones equals specified sample size. All eligable zones will be returned (no sampling has taken place).<br>"
							uidtSelectedZone = uidtZones
						Else
							ilRandom = RandomSeriesArray(0, uidtZones.Count - 1, NZ)
							For j = 0 To (NZ - 1)
								uidtSelectedZone.Add(uidtZones.GetValue(ilRandom(j)))
							Next
							sMsg = sMsg & "Randomly selected " & NZ & " zones<br>"
						End If
						
						For j = 0 To uidtSelectedZone.Count - 1
							' Marking the zone as used here is what excludes it from every later
							' plot type.
							uidtUsedZones.Add(uidtSelectedZone.GetValue(j))
							uidtPlots = New UTUIDTracker
							For k = 0 To iFCount - 1
								If S(k, 0) = uidtSelectedZone.GetValue(j) Then
									If S(k, 2) = iPlotType Then
										uidtPlots.Add(S(k, 1))
									End If
								End If
							Next
							' Same draw as in the replacement branch: all plots when the count
							' equals NP, otherwise NP random positions.
							If NP = uidtPlots.Count Then
								sMsg = sMsg & "Used all " & NP & " eligable plots (no sampling)<br>"
								For k = 0 To (uidtPlots.Count - 1)
									uidtSelectedPlots.Add(uidtPlots.GetValue(k))
								Next
							Else
								ilRandom = RandomSeriesArray(0, uidtPlots.Count - 1, NP)
								For k = 0 To NP - 1
									uidtSelectedPlots.Add(uidtPlots.GetValue(ilRandom(k)))
								Next
								sMsg = sMsg & "Randomly selected " & NP & " plots<br>"
							End If
						Next
					End If
					
				Next i
				
				StatusMessage = "Writing..."
				' Writes the marks one PlotID at a time with an update cursor, flushing and
				' releasing each cursor before the next query.
				For i = 0 To uidtSelectedPlots.Count - 1
					Call InformProgress(Int((i * 100) / uidtSelectedPlots.Count))
					
					' Only the first feature the cursor returns for the PlotID is marked. A PlotID
					' with no match adds a failure line to the report instead of stopping the run.
					uqf.WhereClause = "PlotID = " & uidtSelectedPlots.GetValue(i)
					pFCurs = FCIP.FeatureClass.Update(uqf, False)
					pFeat = pFCurs.NextFeature
					
					If pFeat Is Nothing Then
						sMsg = sMsg & "FATAL ERROR: attempt to record a plot selection failed. Treat this data with suspision. (PlotID: " & uidtSelectedPlots.GetValue(i) & ")<br>"
					Else
						pFeat.Value(iNewFldIdx) = 1
						pFCurs.UpdateFeature(pFeat)
					End If
					
					Call ReleaseCOMObject(pFeat)
					pFCurs.Flush()
					Call ReleaseCOMObject(pFCurs)
					pFCurs = Nothing
					
				Next i
				
				
				' The whole report goes to the log as one plain-text message, with <br> separating
				' its lines.
				MsgLog.AddMessage(sMsg, SEMessageType.mtPlainText)
				
			Catch ex As Exception
				' Sets the global error flag; in debug mode the error is shown and the function
				' returns 0, otherwise it is rethrown to the caller.
				G_ERROR = True
				If G_DEBUG = True Then
					ShowErrorMessage(ex)
				Else
					Throw
				End If
			Finally
				' Runs on every exit, so the cursor is released and the status and progress are
				' reset even after an early return or exception.
				Call ReleaseCOMObject(pFCurs)
				StatusMessage = "" 'reset the status bar to empty
				InformProgress(0) 'reset the progress bar to empty
			End Try
			
		End Function
		
	End Class
	
	''' <summary>
	''' Writes one delimited line per zone and plot type that has at least one plot, giving the
	''' summed plot area in the chosen units and the plot count. Zone IDs come from the zone feature
	''' class, and areas and counts from the plot feature class.
	''' </summary>
	Friend Class VTZonalPlotSummary
		Inherits BTProgressMonitor
		
		Private FCIP As UTFeatureClassInterface
		Private FCIZ As UTFeatureClassInterface
		Private sFile As String = ""
		Private sFld As String = ""
		''' <summary>
		''' Units of the data's coordinate system; Calculate expands the default "M" to METERS
		''' SQUARED.
		''' </summary>
		Private sCSUnits As String = "M"
		Private sAUnits As String = ""
		Friend WriteOnly Property InputPlotFeatureClassInterface() As UTFeatureClassInterface
			Set(ByVal Value As UTFeatureClassInterface)
				If Not Value Is Nothing Then
					FCIP = Value
				End If
			End Set
		End Property
		Friend WriteOnly Property InputZoneFeatureClassInterface() As UTFeatureClassInterface
			Set(ByVal Value As UTFeatureClassInterface)
				If Not Value Is Nothing Then
					FCIZ = Value
				End If
			End Set
		End Property
		Friend WriteOnly Property CoordinateSystemUnits() As String
			Set(ByVal Value As String)
				sCSUnits = Value.ToUpper
			End Set
		End Property
		Friend WriteOnly Property AreaUnits() As String
			Set(ByVal Value As String)
				sAUnits = Value.ToUpper
				' Known aliases map to the unit converter's name. Any other text passes through uppercased.
				Select Case sAUnits
					Case "M2", "M^2", "SQUARE METERS"
						sAUnits = "METERS SQUARED"
					Case "FT2", "FT^2", "SQUARE FEET"
						sAUnits = "FEET SQUARED"
					Case "MI2", "MI^2", "SQUARE MILES"
						sAUnits = "MILES SQUARED"
					Case "KM2", "KM^2", "SQUARE KILOMETERS"
						sAUnits = "KILOMETERS SQUARED"
					Case "A", "ACRES"
						sAUnits = "ACRES"
					Case "H", "HECTARES"
						sAUnits = "HECTARES"
				End Select
			End Set
		End Property
		Friend WriteOnly Property OutputFile() As String
			Set(ByVal Value As String)
				sFile = Value
			End Set
		End Property
		Friend WriteOnly Property PlotTypeField() As String
			Set(ByVal Value As String)
				sFld = Value
			End Set
		End Property
		Friend Function Calculate() As Integer
			Dim i, j As Integer
			Dim d As Double
			Dim pQueryFilter As IQueryFilter = Nothing
			Dim pFCurs As IFeatureCursor = Nothing
			Dim pFeat As IFeature = Nothing
			Dim pArea As IArea = Nothing
			Dim fsOut As System.IO.FileStream
			Dim sw As System.IO.StreamWriter
			Dim sPlots() As String
			Dim sZones() As String
			Dim iPCnt As Integer
			
			Dim uc As New UTUnitConverter
			
			Try
				
				If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
					ErrorCode = 1
					MsgLog.AddMessage("The input plot feature class has not been correctly specified.", SEMessageType.mtError)
					Return 0
				End If
				If FCIZ Is Nothing OrElse FCIZ.FeatureClass Is Nothing Then
					ErrorCode = 1
					MsgLog.AddMessage("The input zone feature class has not been correctly specified.", SEMessageType.mtError)
					Return 0
				End If
				If sFile = "" Then
					MsgLog.AddMessage("The output file has not been correctly specified.", SEMessageType.mtError)
					Return 0
				End If
				If FCIP.FeatureClass.FindField(sFld) = -1 Then
					MsgLog.AddMessage("The specified plot type field could not be found.", SEMessageType.mtError)
					Return 0
				End If
				
				StatusMessage = "Creating summary..."
				
				' FileMode.Create replaces any existing file with the same name.
				fsOut = New System.IO.FileStream(sFile, IO.FileMode.Create)
				sw = New System.IO.StreamWriter(fsOut)
				
				sw.WriteLine("ZONE" & G_DELIMITER & "PLOTTYPE" & G_DELIMITER & "AREA" & G_DELIMITER & "PLOTCNT")
				
				sZones = VectorUniqueValues(FCIZ, "ZoneID", 0)
				sPlots = VectorUniqueValues(FCIP, sFld, 0)
				
				pQueryFilter = New QueryFilter
				
				' Turns linear unit names into area names, e.g. "FEET" becomes "FEET SQUARED",
				' while names already ending in SQUARED pass unchanged. With no AreaUnits set,
				' output stays in coordinate-system units.
				If sCSUnits = "M" Then sCSUnits = "METERS SQUARED"
				If sCSUnits.EndsWith("SQUARED") = False Then sCSUnits = sCSUnits & " SQUARED"
				If sAUnits = "" Then sAUnits = sCSUnits
				uc.SetAreaUnits(sCSUnits.Trim, sAUnits)
				For i = 0 To UBound(sZones)
					
					' Progress is reported per zone, e.g. i = 4 of 20 zones shows 20.
					Call InformProgress(Int((i * 100) / (UBound(sZones) + 1)))
					
					For j = 0 To UBound(sPlots)
						
						' Zone and type values are inserted without quotes, so the clause treats
						' them as numeric literals.
						pQueryFilter.WhereClause = "ZoneID = " & sZones(i) & " AND " & sFld & " = " & sPlots(j)
						pFCurs = FCIP.FeatureClass.Search(pQueryFilter, False)
						
						pFeat = pFCurs.NextFeature
						d = 0.0
						iPCnt = 0
						
						Do Until pFeat Is Nothing
							
							' Each shape must support IArea. Areas are summed in coordinate-system
							' units and converted only once per zone and type, when the line is
							' written.
							pArea = pFeat.ShapeCopy
							d = d + pArea.Area
							iPCnt = iPCnt + 1
							
							Call ReleaseCOMObject(pFeat)
							pFeat = pFCurs.NextFeature
							
						Loop
						
						Call ReleaseCOMObject(pFCurs)
						
						'Report the plot area for this zone - But only if a hit - we will exclude zeros for these summaries
						If iPCnt > 0 Then
							sw.WriteLine(sZones(i) & G_DELIMITER & sPlots(j) & G_DELIMITER & uc.ConvertArea(d) & G_DELIMITER & iPCnt)
						End If
						
					Next j
				Next i
				
				sw.Close()
				sw = Nothing
				fsOut.Close()
				fsOut = Nothing
				
				Dim iLastMessage, k As Integer
				' Copies any messages the unit converter logged into this tool's log after the
				' file is closed.
				iLastMessage = uc.MsgLog.MessageCount - 1
				For k = 0 To iLastMessage
					MsgLog.AddMessage(uc.MsgLog.MessageText(k), uc.MsgLog.MessageType(k))
				Next k
				
			Catch ex As Exception
				G_ERROR = True
				If G_DEBUG = True Then
					ShowErrorMessage(ex)
				Else
					Throw
				End If
			Finally
				Call ReleaseCOMObject(pFCurs)
				StatusMessage = "" 'reset the status bar to empty
				InformProgress(0) 'reset the progress bar to empty
			End Try
			
		End Function
		
	End Class
	
	
End Namespace
