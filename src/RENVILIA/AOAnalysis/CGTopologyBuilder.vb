' Builds polygon features from boundary segments given on an integer grid and writes them to a
' feature class. AddSegment creates the target polygon on first use, maps each segment endpoint to
' a node ID in a collection shared by all polygons, and hands the node pair with its left and
' right polygon IDs to that polygon. WritePolygons then asks each polygon for its ordered node
' list, converts the grid nodes to map coordinates with the reference parameters, and inserts one
' feature per polygon. All segments and the reference parameters must therefore be set before
' WritePolygons runs.
Option Explicit On

Imports GardaTia.RENVILIA.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
	Friend Class CGTopologyBuilder
		Inherits BTProgressMonitor

#Region "Variable Declarations"

		''' <summary>
		''' Nodes live in one collection across all polygons, so a vertex shared by neighbouring
		''' polygons keeps a single node ID.
		''' </summary>
		Private PC As New CGPolygonCollection
		Private NC As New CGNodeICCollection
		Private HasIC As Boolean = False
		Private TLX As Double = 0 : Private TLY As Double = 0
		''' <summary>
		''' The defaults of offset 0 and factor 1 keep X as it is and only negate Y on output.
		''' </summary>
		Private MultX As Double = 1 : Private MultY As Double = 1

#End Region


#Region "Constructors"

		Public Sub New(Optional ByVal HasIntegerCoordinates As Boolean = False)
			HasIC = HasIntegerCoordinates
		End Sub

#End Region

#Region "Public Functions"

		Friend Sub SetReferenceParameters(ByVal TopLeftX As Double, ByVal TopLeftY As Double, _
										   ByVal MultiplierX As Double, ByVal MultiplierY As Double)
			TLX = TopLeftX : TLY = TopLeftY
			MultX = MultiplierX : MultY = MultiplierY
		End Sub

		Friend Function AddPolygon() As Integer
			Return PC.Add
		End Function

		Friend Sub AddSegment(ByVal PolyID As Integer, ByVal X1 As Integer, _
							   ByVal Y1 As Integer, ByVal X2 As Integer, _
							   ByVal Y2 As Integer, ByVal LeftPoly As Integer, _
							   ByVal RightPoly As Integer, Optional ByVal LeftArc As Boolean = True)

			Dim P As CGPolygon = PC.GetPolygonByID(PolyID)
			'add the polygon if it has not been added to the collection yet
			If P Is Nothing Then
				P = New CGPolygon : P.ID = PolyID : PC.Add(P)
			End If
			Dim N1 As Integer = NC.FindNodeID(X1, Y1)
			' Integer.MinValue is the not-found result of FindNodeID; only then is a new node
			' added.
			If N1 = Integer.MinValue Then N1 = NC.Add(X1, Y1)
			Dim N2 As Integer = NC.FindNodeID(X2, Y2)
			If N2 = Integer.MinValue Then N2 = NC.Add(X2, Y2)
			' A rejected segment is only logged; the call still returns normally.
			If Not P.AddSegment(N1, N2, LeftPoly, RightPoly) Then
				MsgLog.AddMessage("Logical error in topology builder (" & _
										 PolyID & ", " & N1 & ", " & N2 & ", " & LeftPoly & ", " & RightPoly & ")", _
									  SEMessageType.mtError)
			End If
		End Sub

		Friend Function WritePolygons(ByVal FCI As UTFeatureClassInterface) As Integer
			Dim PID As Integer
			Dim PFB As IFeatureBuffer = Nothing, PFC As IFeatureCursor = Nothing
			Dim Poly As CGPolygon
			Dim nPoly As Integer, tcPoly As Integer
			Dim tNode As CGNodeIC, tArray() As Integer
			Dim PT As IPoint = Nothing : Dim PtC As IPointCollection = Nothing, Poly2 As IPolygon = Nothing
			' Editing and LoadOnly record which modes were entered, so the Catch block closes only
			' those.
			Dim Editing As Boolean = False, LoadOnly As Boolean = False

			Try
				'get the index of the polygon id in the output feature class
				PID = FCI.FeatureClass.FindField("POLYID")
				If PID = -1 Then PID = AddNewField("POLYID", FCI, esriFieldType.esriFieldTypeInteger, 0, 0)

				'set the FCI into edit mode
				FCI.StartEditing() : Editing = True
				FCI.StartLoadOnlyMode() : LoadOnly = True

				'get the cursor to write features and create the feature buffer
				PFC = FCI.FeatureClass.Insert(True) : PFB = FCI.FeatureClass.CreateFeatureBuffer
				'loop through all polygons and construct point collections
				For nPoly = 0 To PC.Count - 1
					Poly = PC.Item(nPoly) : tArray = Poly.GetOrderedNodeIDList
					Poly2 = New PolygonClass : PtC = Poly2
					For tcPoly = 0 To tArray.GetUpperBound(0)
						PT = New PointClass
						tNode = NC.FindNode(tArray(tcPoly))
						' Grid Y grows downward from the top-left corner, hence the subtraction;
						' e.g. TLX 100, TLY 500, both factors 10 and node (3, 4) give the point
						' (130, 460).
						PT.X = TLX + tNode.X * MultX : PT.Y = TLY - tNode.Y * MultY
						PtC.AddPoint(PT)
					Next
					' The same buffer is reused for every polygon, with its shape and POLYID
					' overwritten on each pass.
					PFB.Shape = Poly2 : PFB.Value(PID) = Poly.ID
					PFC.InsertFeature(PFB)
				Next nPoly
				'flush the buffers and set back into non-edit mode
				PFC.Flush() : FCI.StopLoadOnlyMode() : LoadOnly = False : FCI.StopEditing() : Editing = False
			Catch f As Exception
				' The error is reported here and not rethrown.
				ShowErrorMessage(f)
				If LoadOnly Then FCI.StopLoadOnlyMode()
				If Editing Then FCI.StopEditing()
			Finally
				ReleaseCOMObject(PFB) : ReleaseCOMObject(PFC)
				StatusMessage = "" : InformProgress(0)
			End Try
		End Function

#End Region

	End Class
End Namespace
