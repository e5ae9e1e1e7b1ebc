Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Vector analysis"

    ''' <summary>
    ''' Buffers every feature of "in" into a polygon of "out". "dist" is a number, or the name of
    ''' the field that holds each feature's distance; "lengthunits" converts it as c(from, to);
    ''' "donut" keeps only the ring outside a polygon; "copyfields" copies the attributes.
    ''' </summary>
    Private Sub Cmd_buffer()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim BF As VTBufferFeatures = New VTBufferFeatures
        Dim UC As UTUnitConverter = Nothing
        Dim sOut As String = "", sDist As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "dist"
                        sDist = Arguments(i)
                    Case "lengthunits"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("Both the from and to units must be specified.", SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            UC = New UTUnitConverter
                            UC.SetLengthUnits(ParameterArray(0), ParameterArray(1))
                        End If
                    Case "donut"
                        BF.DonutPolygons = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "copyfields"
                        BF.CopyAttributeFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sDist = "" Then
                MsgLog.AddMessage("The buffer distance has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If UC IsNot Nothing Then
                For i = 0 To UC.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(UC.MsgLog.MessageText(i), UC.MsgLog.MessageType(i))
                Next
            End If

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            BF.InputFeatureClassInterface = FCI
            BF.OutputFeatureClassInterface = FCIOut
            ' A number is one distance for every feature; any other text names the field that holds
            ' each feature's distance.
            If IsNumeric(sDist) Then
                BF.BufferDistanceConstant = CDbl(sDist)
            Else
                BF.BufferDistanceField = sDist
            End If
            BF.UnitConverter = UC
            N = BF.Calculate()

            For i = 0 To BF.MsgLog.MessageCount - 1
                MsgLog.AddMessage(BF.MsgLog.MessageText(i), BF.MsgLog.MessageType(i))
                If BF.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " buffer polygons written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes a polyline to "out" for each pair of neighbouring polygons of "in" (within
    ''' "tolerance"), with its LENGTH and the "uidfield" values of both polygons.
    ''' </summary>
    Private Sub Cmd_calcsharedborders()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim SB As VTCalcSharedBorders = New VTCalcSharedBorders
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        SB.UIDField = Arguments(i)
                    Case "tolerance"
                        SB.ToleranceDistance = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            SB.InputFeatureClassInterface = FCI
            SB.OutputFeatureClassInterface = FCIOut
            N = SB.Calculate()

            For i = 0 To SB.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SB.MsgLog.MessageText(i), SB.MsgLog.MessageType(i))
                If SB.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " shared border lines written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds "field" to the "in" polygons and fills it with the number of "pnt" points in each
    ''' polygon, or with the sum of their "weightfield" values.
    ''' </summary>
    Private Sub Cmd_countpointsinpolygons()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIPnt As UTFeatureClassInterface = Nothing
        Dim CP As VTCountPointsInPolygons = New VTCountPointsInPolygons
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "pnt"
                        FCIPnt = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCIPnt Is Nothing OrElse FCIPnt.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        CP.OutputField = Arguments(i)
                    Case "weightfield"
                        CP.WeightField = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCIPnt Is Nothing Then
                MsgLog.AddMessage("The input polygon (in) and point (pnt) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            CP.PolygonFeatureClassInterface = FCI
            CP.PointFeatureClassInterface = FCIPnt
            N = CP.Calculate()

            For i = 0 To CP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CP.MsgLog.MessageText(i), CP.MsgLog.MessageType(i))
                If CP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIPnt IsNot Nothing Then FCIPnt.ReleaseCOMObjects()
            FCIPnt = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to "out" the parts of the "in" features that lie inside the "clip" polygons, with
    ''' the input's attributes.
    ''' </summary>
    Private Sub Cmd_geomclip()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIClip As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim PC As VTGeomPolygonClip = New VTGeomPolygonClip
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "clip"
                        FCIClip = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIClip Is Nothing OrElse FCIClip.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCIClip Is Nothing Then
                MsgLog.AddMessage("The input (in) and clip polygon (clip) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, FCI.FeatureClass.ShapeType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            PC.SourceFeatureClassInterface = FCI
            PC.ClipFeatureClassInterface = FCIClip
            PC.OutputFeatureClassInterface = FCIOut
            N = PC.Clip()

            For i = 0 To PC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PC.MsgLog.MessageText(i), PC.MsgLog.MessageType(i))
                If PC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " clip polygons processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIClip IsNot Nothing Then FCIClip.ReleaseCOMObjects()
            FCIClip = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Erases the "clip" polygons from the "in" features, editing "in" itself: features wholly
    ''' inside a clip polygon are deleted. With "singlepart" each remaining piece becomes its own
    ''' feature.
    ''' </summary>
    Private Sub Cmd_geomdifference()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIClip As UTFeatureClassInterface = Nothing
        Dim PC As VTGeomPolygonClip = New VTGeomPolygonClip
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "clip"
                        FCIClip = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIClip Is Nothing OrElse FCIClip.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "singlepart"
                        PC.ForceSingepartGeometry = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCIClip Is Nothing Then
                MsgLog.AddMessage("The input (in) and clip polygon (clip) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            PC.SourceFeatureClassInterface = FCI
            PC.ClipFeatureClassInterface = FCIClip
            N = PC.Difference()

            For i = 0 To PC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PC.MsgLog.MessageText(i), PC.MsgLog.MessageType(i))
                If PC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " clip polygons processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIClip IsNot Nothing Then FCIClip.ReleaseCOMObjects()
            FCIClip = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes polygon components of "in" to "out": with "type" OUTERMOST (default) each outermost
    ''' component, with EXTERIOR the exterior rings of each feature (holes dropped), with INTERIOR
    ''' the holes of each exterior ring as polygons.
    ''' </summary>
    Private Sub Cmd_geomextractpolygoncomponents()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim EC As VTGeomPolygonExtractComponents = New VTGeomPolygonExtractComponents
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "type"
                        Select Case Arguments(i).ToUpper
                            Case "OUTERMOST" : EC.ExtractOutermost = True
                            Case "EXTERIOR" : EC.ExtractExteriorAll = True
                            Case "INTERIOR" : EC.ExtractInteriorAll = True
                            Case Else
                                MsgLog.AddMessage("The component type was not recognised (OUTERMOST, EXTERIOR or INTERIOR): " & Arguments(i), SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case "copyfields"
                        EC.CopyFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            EC.InputFeatureClassInterface = FCI
            EC.OutputFeatureClassInterface = FCIOut
            N = EC.Calculate()

            For i = 0 To EC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(EC.MsgLog.MessageText(i), EC.MsgLog.MessageType(i))
                If EC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the overlap of every pair of "in" polygons to "out", with the "uidfield" values of
    ''' both in REFUID and CLIPUID.
    ''' </summary>
    Private Sub Cmd_geompolygonintersections()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim PI As VTGeomPolygonIntersections = New VTGeomPolygonIntersections
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        PI.FieldUID = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            PI.SourceFeatureClassInterface = FCI
            PI.OutputFeatureClassInterface = FCIOut
            N = PI.Calculate()

            For i = 0 To PI.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PI.MsgLog.MessageText(i), PI.MsgLog.MessageType(i))
                If PI.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons compared.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to "out" the longest straight line inside each "in" polygon (its fetch) between two
    ''' of its vertices, with the polygon's "uidfield" value.
    ''' </summary>
    Private Sub Cmd_geompolygonfetch()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim PF As VTPolygonFetch = New VTPolygonFetch
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        PF.PolygonUIDField = Arguments(i)
                    Case "interval"
                        PF.SamplingInterval = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            PF.InputFeatureClassInterface = FCI
            PF.OutputFeatureClassInterface = FCIOut
            N = PF.Calculate()

            For i = 0 To PF.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PF.MsgLog.MessageText(i), PF.MsgLog.MessageType(i))
                If PF.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to "out" the back and front outlines of each "in" polygon as seen from the
    ''' "source" point c(x, y) (Front 0 and 1), with the polygon's FID in PolyFID.
    ''' </summary>
    Private Sub Cmd_geompolygonfrontback()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim FB As VTPolygonFrontBackSides = New VTPolygonFrontBackSides
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "source"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("The source point must be given as c(x, y).", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf Not G_ERROR Then
                            FB.SetSourceCoordinates(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                        End If
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            FB.InputFeatureClassInterface = FCI
            FB.OutputFeatureClassInterface = FCIOut
            N = FB.Calculate()

            For i = 0 To FB.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FB.MsgLog.MessageText(i), FB.MsgLog.MessageType(i))
                If FB.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " lines written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the "in" polygons with the "line" polylines that cross them. The pieces, and the
    ''' polygons no line touches, go to "out" with the attributes; with "update" TRUE the pieces
    ''' replace the polygons in "in" itself.
    ''' </summary>
    Private Sub Cmd_geomsplitpolysbylines()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCILine As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim SP As VTGeomSplitPolysByLines = New VTGeomSplitPolysByLines
        Dim sOut As String = ""
        Dim bUpdate As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "line"
                        FCILine = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, True, True)
                        If FCILine Is Nothing OrElse FCILine.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "update"
                        bUpdate = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCILine Is Nothing Then
                MsgLog.AddMessage("The input polygon (in) and line (line) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" And Not bUpdate Then
                MsgLog.AddMessage("The output feature source has not been specified (or use update=TRUE to split the input polygons in place).", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If sOut <> "" And Not bUpdate Then
                FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
                If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                SP.OutputFeatureClassInterface = FCIOut
            End If

            SP.PolygonFeatureClassInterface = FCI
            SP.LineFeatureClassInterface = FCILine
            ' Set after the output: setting an output turns in-place mode off.
            SP.ModifySourceInputFCI = bUpdate
            N = SP.Calculate()

            For i = 0 To SP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SP.MsgLog.MessageText(i), SP.MsgLog.MessageType(i))
                If SP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then
                If bUpdate Then
                    MsgLog.AddMessage(N & " line features processed.", SEMessageType.mtMessage)
                Else
                    MsgLog.AddMessage(N & " polygons processed.", SEMessageType.mtMessage)
                End If
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCILine IsNot Nothing Then FCILine.ReleaseCOMObjects()
            FCILine = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to "out" where the features of "in" intersect one another, or the features of
    ''' "in2", as points ("dim" 0, default), lines (1) or polygons (2), with the "uidfield" (and
    ''' "uidfield2") values of both features; "copyfields" copies the attributes of "in".
    ''' </summary>
    Private Sub Cmd_isectfeatures()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCI2 As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim IFs As VTIntersectFeatures = New VTIntersectFeatures
        Dim sOut As String = "", sUID As String = "", sUID2 As String = ""
        Dim OutType As esriGeometryType = esriGeometryType.esriGeometryPoint
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "in2"
                        FCI2 = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI2 Is Nothing OrElse FCI2.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "uidfield2"
                        sUID2 = Arguments(i)
                    Case "out"
                        sOut = Arguments(i)
                    Case "dim"
                        ' The output geometry type follows the dimension of the intersections.
                        Select Case Arguments(i)
                            Case "0" : OutType = esriGeometryType.esriGeometryPoint
                            Case "1" : OutType = esriGeometryType.esriGeometryPolyline
                            Case "2" : OutType = esriGeometryType.esriGeometryPolygon
                            Case Else
                                MsgLog.AddMessage("The supported output dimension values are 0, 1 and 2", SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                        If Not G_ERROR Then IFs.OutputDimension = CInt(Arguments(i))
                    Case "copyfields"
                        IFs.CopyAttributeFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, OutType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            If FCI2 Is Nothing Then
                IFs.SetOneInputFeatureClassInterface(FCI, sUID)
            Else
                IFs.SetTwoInputFeatureClassInterfaces(FCI, sUID, FCI2, sUID2)
            End If
            IFs.OutputFeatureClassInterface = FCIOut
            N = IFs.Calculate()

            For i = 0 To IFs.MsgLog.MessageCount - 1
                MsgLog.AddMessage(IFs.MsgLog.MessageText(i), IFs.MsgLog.MessageType(i))
                If IFs.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " intersection features written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCI2 IsNot Nothing Then FCI2.ReleaseCOMObjects()
            FCI2 = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies the values of "field" (one name or a c(...) list) of the "poly" polygon each "in"
    ''' point falls in onto the point, adding the fields to "in".
    ''' </summary>
    Private Sub Cmd_isectpntpoly()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIPoly As UTFeatureClassInterface = Nothing
        Dim PP As VTIsectPntPoly = New VTIsectPntPoly
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "poly"
                        FCIPoly = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIPoly Is Nothing OrElse FCIPoly.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field", "fields"
                        If Arguments(i).StartsWith("c(") Then
                            PP.SummaryField = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        Else
                            PP.SummaryField = New String() {Arguments(i)}
                        End If
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCIPoly Is Nothing Then
                MsgLog.AddMessage("The input point (in) and polygon (poly) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            PP.FeatureClassInterfacePoint = FCI
            PP.FeatureClassInterfacePolygon = FCIPoly
            N = PP.Calculate()

            For i = 0 To PP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PP.MsgLog.MessageText(i), PP.MsgLog.MessageType(i))
                If PP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " points processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIPoly IsNot Nothing Then FCIPoly.ReleaseCOMObjects()
            FCIPoly = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Summarises "field" of the "poly" polygons overlapping each "in" zone polygon into new
    ''' fields of "in" named "prefix" plus AWM (area-weighted mean), MIN, MAX and AWS (apportioned
    ''' sum), each of which can be turned off; with "thematic" the area of each class (V plus the
    ''' value), with "proportion" as a share of the zone.
    ''' </summary>
    Private Sub Cmd_isectpolypoly()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIPoly As UTFeatureClassInterface = Nothing
        Dim PP As VTIsectPolyPoly = New VTIsectPolyPoly
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "poly"
                        FCIPoly = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIPoly Is Nothing OrElse FCIPoly.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        PP.SummaryField = Arguments(i)
                    Case "prefix"
                        PP.SetPrefix(Arguments(i))
                    Case "thematic"
                        PP.Thematic = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "proportion"
                        PP.Proportion = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "awm"
                        PP.IncludeAreaWeightedMeanField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "min"
                        PP.IncludeMinimumField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "max"
                        PP.IncludeMaximumField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "aws"
                        PP.IncludeAreaWeightedSumField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCIPoly Is Nothing Then
                MsgLog.AddMessage("The zone polygon (in) and summary polygon (poly) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            PP.ZonalFeatureClassInterface = FCI
            PP.SummaryFeatureClassInterface = FCIPoly
            N = PP.Calculate()

            For i = 0 To PP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PP.MsgLog.MessageText(i), PP.MsgLog.MessageType(i))
                If PP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " zone polygons processed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIPoly IsNot Nothing Then FCIPoly.ReleaseCOMObjects()
            FCIPoly = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to "out" the area visible within "radius" of the "source" (a point data source, or
    ''' c(x, y)) past the "in" barrier polygons. For a point source, "where" selects the points,
    ''' "mode" gives one polygon per point (INDEPENDENT, default) or their UNION or INTERSECT, and
    ''' "uidfield" names the output field that takes each point's FID.
    ''' </summary>
    Private Sub Cmd_lineofsight2d()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCISource As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim LOS As VTLineOfSight2D = New VTLineOfSight2D
        Dim sOut As String = ""
        Dim bSource As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "source"
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                            If ParameterArray.GetUpperBound(0) <> 1 Then
                                MsgLog.AddMessage("The source point must be given as c(x, y).", SEMessageType.mtError)
                                G_ERROR = True
                            ElseIf Not G_ERROR Then
                                LOS.SetSourceCoorindates(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            End If
                        Else
                            FCISource = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                            If FCISource Is Nothing OrElse FCISource.FeatureClass Is Nothing Then
                                G_ERROR = True
                                MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                                Exit Sub
                            End If
                            LOS.SourcePointsVisibleFeatureClassInterface = FCISource
                        End If
                        bSource = True
                    Case "out"
                        sOut = Arguments(i)
                    Case "radius"
                        LOS.SetRadius = CDbl(Arguments(i))
                    Case "uidfield"
                        LOS.SourceUIDField = Arguments(i)
                    Case "where"
                        LOS.WhereClause = Arguments(i)
                    Case "mode"
                        Select Case Arguments(i).ToUpper
                            Case "INDEPENDENT" : LOS.VisibilityPolygonsIndependent = True
                            Case "UNION" : LOS.VisibilityPolygonsUnion = True
                            Case "INTERSECT" : LOS.VisibilityPolygonsIntersect = True
                            Case Else
                                MsgLog.AddMessage("The mode was not recognised (INDEPENDENT, UNION or INTERSECT): " & Arguments(i), SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The barrier polygon feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bSource Then
                MsgLog.AddMessage("The source point(s) have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            LOS.BarrierFeatureClassInterface = FCI
            LOS.OutputVisibleFeatureClassInterface = FCIOut
            LOS.Calculate()

            For i = 0 To LOS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(LOS.MsgLog.MessageText(i), LOS.MsgLog.MessageType(i))
                If LOS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Visibility polygons written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCISource IsNot Nothing Then FCISource.ReleaseCOMObjects()
            FCISource = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the text file "out" the "uidfield2" values of the features of "in2" (or of "in"
    ''' itself) that meet each feature of "in" by the spatial "relationship" (INTERSECTS by
    ''' default): one line per feature with the count, or with "linear" one line per pair.
    ''' </summary>
    Private Sub Cmd_listintersectingfeatures()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCI2 As UTFeatureClassInterface = Nothing
        Dim LI As VTListIntersectingFeatures = New VTListIntersectingFeatures
        Dim sOut As String = "", sUID As String = "", sUID2 As String = ""
        Dim bLinear As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "in2"
                        FCI2 = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI2 Is Nothing OrElse FCI2.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "uidfield2"
                        sUID2 = Arguments(i)
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "linear"
                        bLinear = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "relationship"
                        Select Case Arguments(i).ToUpper
                            Case "INTERSECTS" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelIntersects
                            Case "ENVELOPEINTERSECTS" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects
                            Case "TOUCHES" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelTouches
                            Case "OVERLAPS" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelOverlaps
                            Case "CROSSES" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelCrosses
                            Case "WITHIN" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelWithin
                            Case "CONTAINS" : LI.SetSpatialRelationship = esriSpatialRelEnum.esriSpatialRelContains
                            Case Else
                                MsgLog.AddMessage("The spatial relationship was not recognised (INTERSECTS, ENVELOPEINTERSECTS, TOUCHES, OVERLAPS, CROSSES, WITHIN or CONTAINS): " & Arguments(i), SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If FCI2 Is Nothing Then
                LI.SetOneInputFeatureClassInterface(FCI, sUID)
            Else
                LI.SetTwoInputFeatureClassInterfaces(FCI, sUID, FCI2, sUID2)
            End If
            LI.SetOutput(sOut, bLinear)
            ' The list takes the delimiter the "delimiter" command sets for the program's text
            ' tables.
            LI.DelimitingCharacter = G_DELIMITER
            N = LI.Calculate()

            For i = 0 To LI.MsgLog.MessageCount - 1
                MsgLog.AddMessage(LI.MsgLog.MessageText(i), LI.MsgLog.MessageType(i))
                If LI.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features listed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCI2 IsNot Nothing Then FCI2.ReleaseCOMObjects()
            FCI2 = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Measures the distances between the points of "in", or from each point of "in" to each
    ''' point of "in2", labelled by "uidfield" and "uidfield2" (default FID). "out" takes the
    ''' distances in "format" LIST (default), MATRIX or SUMMARY ("median" adds the median);
    ''' "nnout" takes each point's "nn" nearest neighbours. "multiplier" scales the distances.
    ''' </summary>
    Private Sub Cmd_pointdistances()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCI2 As UTFeatureClassInterface = Nothing
        Dim PD As VTDistanceBetweenPoints = New VTDistanceBetweenPoints
        Dim TF As VTDistanceBetweenPoints.TableFormat = VTDistanceBetweenPoints.TableFormat.tableformat1D
        Dim sOut As String = "", sNNOut As String = "", sUID As String = "FID", sUID2 As String = "FID"
        Dim iNN As Integer = 0
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "in2"
                        FCI2 = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI2 Is Nothing OrElse FCI2.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "uidfield2"
                        sUID2 = Arguments(i)
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "format"
                        Select Case Arguments(i).ToUpper
                            Case "LIST" : TF = VTDistanceBetweenPoints.TableFormat.tableformat1D
                            Case "MATRIX" : TF = VTDistanceBetweenPoints.TableFormat.tableformat2D
                            Case "SUMMARY" : TF = VTDistanceBetweenPoints.TableFormat.tableformatSummary
                            Case Else
                                MsgLog.AddMessage("The table format was not recognised (LIST, MATRIX or SUMMARY): " & Arguments(i), SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case "nn"
                        iNN = CInt(Arguments(i))
                    Case "nnout"
                        sNNOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "median"
                        PD.CalculateMedian = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "multiplier"
                        PD.Multiplier = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If iNN > 0 And sNNOut = "" Then
                MsgLog.AddMessage("The nearest neighbour output file (nnout) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            PD.InputFeatureClassInterface(FCI, sUID)
            If FCI2 IsNot Nothing Then PD.InputFeatureClassInterface2(FCI2, sUID2)
            If sOut <> "" Then PD.SetDistanceMatrix(TF, sOut)
            PD.SetNearestNeighbours(iNN, sNNOut)
            N = PD.Calculate()

            For i = 0 To PD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PD.MsgLog.MessageText(i), PD.MsgLog.MessageType(i))
                If PD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " points read.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCI2 IsNot Nothing Then FCI2.ReleaseCOMObjects()
            FCI2 = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Ripley's K and L functions of the "in" points inside each "poly" polygon (labelled by
    ''' "uidfield") at the distances "scale" c(min, max, interval), with a confidence envelope
    ''' from "iters" random patterns, written to RipleysK.csv in the "out" folder.
    ''' </summary>
    Private Sub Cmd_ripleysk()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIPoly As UTFeatureClassInterface = Nothing
        Dim RK As ANRipleysK = New ANRipleysK
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPoint, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "poly"
                        FCIPoly = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIPoly Is Nothing OrElse FCIPoly.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "uidfield"
                        RK.PolyonUniqueIDField = Arguments(i)
                    Case "scale"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 2 Then
                            MsgLog.AddMessage("The scale must be given as c(minimum distance, maximum distance, interval).", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf Not G_ERROR Then
                            RK.SetScale(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)))
                        End If
                    Case "iters"
                        RK.ConfidenceIntervalIterations = CInt(Arguments(i))
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCIPoly Is Nothing Then
                MsgLog.AddMessage("The input point (in) and polygon (poly) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" OrElse Not Directory.Exists(sOut) Then
                MsgLog.AddMessage("The output folder has not been specified or does not exist.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            RK.InputPointFeatureClassInterface = FCI
            RK.InputPolyFeatureClassInterface = FCIPoly
            RK.OutputFolder = sOut
            N = RK.Calculate()

            For i = 0 To RK.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RK.MsgLog.MessageText(i), RK.MsgLog.MessageType(i))
                If RK.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons analysed.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIPoly IsNot Nothing Then FCIPoly.ReleaseCOMObjects()
            FCIPoly = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the "in" features to "out" rotated clockwise by "rotation" degrees (a number or a
    ''' field name) and shifted by "shift" c(dx, dy) (numbers or two field names). Each feature
    ''' turns about its own "pivot" (UL, UR, LL, LR or CENTRE) unless "globalpivot" (one of those
    ''' for the dataset, or c(x, y)) is given; "rotatefirst" FALSE shifts before rotating.
    ''' </summary>
    Private Sub Cmd_shiftrotate()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim RS As VTRotateShift = New VTRotateShift
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "rotation"
                        If IsNumeric(Arguments(i)) Then
                            RS.Rotation = CDbl(Arguments(i))
                        Else
                            RS.RotationField = Arguments(i)
                        End If
                    Case "shift"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("The shift must be given as c(dx, dy): two numbers or two field names.", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf IsNumeric(ParameterArray(0)) And IsNumeric(ParameterArray(1)) Then
                            RS.ShiftConstants(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                        Else
                            RS.ShiftFields(ParameterArray(0), ParameterArray(1))
                        End If
                    Case "pivot"
                        RS.PivotDefinition = Arguments(i)
                    Case "globalpivot"
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                            If ParameterArray.GetUpperBound(0) <> 1 Then
                                MsgLog.AddMessage("The global pivot must be given as c(x, y) or as a corner keyword.", SEMessageType.mtError)
                                G_ERROR = True
                            ElseIf Not G_ERROR Then
                                RS.GlobalPivotCoordinates(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            End If
                        Else
                            RS.GlobalPivotDefinition = Arguments(i)
                        End If
                    Case "rotatefirst"
                        RS.RotateThenShift = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "copyfields"
                        RS.CopyFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, FCI.FeatureClass.ShapeType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            RS.InputFeatureClassInterface = FCI
            RS.OutputFeatureClassInterface = FCIOut
            N = RS.Calculate()

            For i = 0 To RS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RS.MsgLog.MessageText(i), RS.MsgLog.MessageType(i))
                If RS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the "in" polygons or polylines to "out" with their vertices thinned by Douglas-Peucker
    ''' at "tolerance"; "copyfields" copies the attributes.
    ''' </summary>
    Private Sub Cmd_simplify()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim SI As VTSimplify = New VTSimplify
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "tolerance"
                        SI.Tolerance = CDbl(Arguments(i))
                    Case "copyfields"
                        SI.CopyFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, FCI.FeatureClass.ShapeType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            SI.InputFeatureClassInterface = FCI
            SI.OutputFeatureClassInterface = FCIOut
            N = SI.Calculate()

            For i = 0 To SI.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SI.MsgLog.MessageText(i), SI.MsgLog.MessageType(i))
                If SI.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features simplified: " & SI.VertexCountOriginal & " vertices reduced to " & SI.VertexCountSimplified & ".", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes the "in" points to "out", each moved onto the nearest "snap" feature within
    ''' "tolerance"; SNAPDST holds the distance moved (0 already on a feature, -999 not moved).
    ''' </summary>
    Private Sub Cmd_snappoints()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCISnap As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim SN As VTSnapPntsToLines = New VTSnapPntsToLines
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "snap"
                        FCISnap = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCISnap Is Nothing OrElse FCISnap.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "tolerance"
                        SN.SnapTolerance = CDbl(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCISnap Is Nothing Then
                MsgLog.AddMessage("The input point (in) and snap (snap) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            SN.PointFeatureClassInterface = FCI
            SN.SnapFeatureClassInterface = FCISnap
            SN.OutputFeatureClassInterface = FCIOut
            N = SN.Calculate()

            For i = 0 To SN.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SN.MsgLog.MessageText(i), SN.MsgLog.MessageType(i))
                If SN.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " points written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCISnap IsNot Nothing Then FCISnap.ReleaseCOMObjects()
            FCISnap = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes into "field" of the "in" polygons the total length of the "line" polylines inside
    ''' each, each part multiplied by the line's "weightfield" value when given; "update" lets an
    ''' existing field be overwritten.
    ''' </summary>
    Private Sub Cmd_sumlinelengthsinpolys()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCILine As UTFeatureClassInterface = Nothing
        Dim SL As VTSumLineLengthsInPolys = New VTSumLineLengthsInPolys
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "line"
                        FCILine = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCILine Is Nothing OrElse FCILine.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        SL.OutputField = Arguments(i)
                    Case "weightfield"
                        SL.WeightField = Arguments(i)
                    Case "update"
                        SL.UpdateField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCILine Is Nothing Then
                MsgLog.AddMessage("The input polygon (in) and line (line) feature sources must both be specified.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            SL.PolygonFeatureClassInterface = FCI
            SL.LineFeatureClassInterface = FCILine
            N = SL.Calculate()

            For i = 0 To SL.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SL.MsgLog.MessageText(i), SL.MsgLog.MessageType(i))
                If SL.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCILine IsNot Nothing Then FCILine.ReleaseCOMObjects()
            FCILine = Nothing
        End Try
    End Sub

#End Region

End Class
End Namespace
