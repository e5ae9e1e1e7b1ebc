Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Conversion"

    ''' <summary>
    ''' Writes one point per vertex of each "in" polyline into "out"; every point carries the
    ''' line's "uidfield" value.
    ''' </summary>
    Private Sub Cmd_convertlinestopoints()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CLP As VTConvertLinesToPoints = New VTConvertLinesToPoints
        Dim sOut As String = "", sUID As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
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
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CLP.InputFeatureClassInterface = FCI
            CLP.OutputFeatureClassInterface = FCIOut
            CLP.SetInputUIDField = sUID
            N = CLP.Calculate()

            For i = 0 To CLP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CLP.MsgLog.MessageText(i), CLP.MsgLog.MessageType(i))
                If CLP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " lines converted to points.", SEMessageType.mtMessage)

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
    ''' Joins the "in" points that share a "uidfield" value, in ascending "orderfield" order, into
    ''' one polyline per value, or into two-point segments with "split" TRUE.
    ''' </summary>
    Private Sub Cmd_convertpointstolines()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CPL As VTConvertPointsToLines = New VTConvertPointsToLines
        Dim sOut As String = "", sUID As String = "", sOrder As String = ""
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
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "orderfield"
                        sOrder = Arguments(i)
                    Case "split"
                        CPL.SplitLinesIntoSegments = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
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
            If sUID = "" Or sOrder = "" Then
                MsgLog.AddMessage("Both the unique ID field (uidfield) and the order field (orderfield) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CPL.InputFeatureClassInterface = FCI
            CPL.OutputFeatureClassInterface = FCIOut
            CPL.SetInputUIDField = sUID
            CPL.SetInputOrderField = sOrder
            N = CPL.Calculate()

            For i = 0 To CPL.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CPL.MsgLog.MessageText(i), CPL.MsgLog.MessageType(i))
                If CPL.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " lines created.", SEMessageType.mtMessage)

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
    ''' Builds one polygon per "uidfield" value of the "in" points, taking the points as vertices
    ''' in ascending "orderfield" order.
    ''' </summary>
    Private Sub Cmd_convertpointstopolygons()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CPP As VTConvertPointsToPolygons = New VTConvertPointsToPolygons
        Dim sOut As String = "", sUID As String = "", sOrder As String = ""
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
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "orderfield"
                        sOrder = Arguments(i)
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
            If sUID = "" Or sOrder = "" Then
                MsgLog.AddMessage("Both the unique ID field (uidfield) and the order field (orderfield) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CPP.InputFeatureClassInterface = FCI
            CPP.OutputFeatureClassInterface = FCIOut
            CPP.SetInputUIDField = sUID
            CPP.SetInputOrderField = sOrder
            N = CPP.Calculate()

            For i = 0 To CPP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CPP.MsgLog.MessageText(i), CPP.MsgLog.MessageType(i))
                If CPP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons created.", SEMessageType.mtMessage)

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
    ''' Writes the boundary of each "in" polygon into "out" as a polyline with the polygon's
    ''' "uidfield" value.
    ''' </summary>
    Private Sub Cmd_convertpolygonstolines()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CPL As VTConvertPolysToLines = New VTConvertPolysToLines
        Dim sOut As String = "", sUID As String = ""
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
                        sUID = Arguments(i)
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
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CPL.InputFeatureClassInterface = FCI
            CPL.OutputFeatureClassInterface = FCIOut
            CPL.SetInputUIDField = sUID
            N = CPL.Calculate()

            For i = 0 To CPL.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CPL.MsgLog.MessageText(i), CPL.MsgLog.MessageType(i))
                If CPL.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons converted to lines.", SEMessageType.mtMessage)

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
    ''' Writes every vertex of each "in" polygon into "out" as a point with the polygon's
    ''' "uidfield" value.
    ''' </summary>
    Private Sub Cmd_convertpolygonstopoints()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CPP As VTConvertPolysToPoints = New VTConvertPolysToPoints
        Dim sOut As String = "", sUID As String = ""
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
                        sUID = Arguments(i)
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
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CPP.InputFeatureClassInterface = FCI
            CPP.OutputFeatureClassInterface = FCIOut
            CPP.SetInputUIDField = sUID
            N = CPP.Calculate()

            For i = 0 To CPP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CPP.MsgLog.MessageText(i), CPP.MsgLog.MessageType(i))
                If CPP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " polygons converted to points.", SEMessageType.mtMessage)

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
    ''' Makes one straight line per row of the "in" table, from ("fromxfield", "fromyfield") to
    ''' ("toxfield", "toyfield"), with the row's "uidfield" value.
    ''' </summary>
    Private Sub Cmd_converttabletolines()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CTL As VTConvertTableToLines = New VTConvertTableToLines
        Dim sOut As String = "", sUID As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified table data source could not be found", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "fromxfield"
                        CTL.SetFieldFromX = Arguments(i)
                    Case "fromyfield"
                        CTL.SetFieldFromY = Arguments(i)
                    Case "toxfield"
                        CTL.SetFieldToX = Arguments(i)
                    Case "toyfield"
                        CTL.SetFieldToY = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If TI Is Nothing OrElse TI.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolyline, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CTL.InputTableInterface = TI
            CTL.OutputFeatureClassInterface = FCIOut
            CTL.SetInputUIDField = sUID
            N = CTL.Calculate()

            For i = 0 To CTL.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CTL.MsgLog.MessageText(i), CTL.MsgLog.MessageType(i))
                If CTL.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " lines created.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            TI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

#End Region

#Region "Generation"

    ''' <summary>
    ''' Fills each "in" polygon with a triangular lattice of circles of the given "radius", centres
    ''' "spacing" apart (default radius × √3); only circles wholly inside a polygon are written,
    ''' numbered CIRCLEID and with the polygon's "uidfield" value.
    ''' </summary>
    Private Sub Cmd_gencirclesinpolys()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim GC As VTGenCirclesInPoly = New VTGenCirclesInPoly
        Dim sOut As String = "", sUID As String = ""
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
                        sUID = Arguments(i)
                    Case "radius"
                        GC.SetRadius = CDbl(Arguments(i))
                    Case "spacing"
                        GC.SetSpacing = CDbl(Arguments(i))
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
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            GC.ReferenceFeatureClassInterface = FCI
            GC.OutputFeatureClassInterface = FCIOut
            GC.SetUIDField = sUID
            N = GC.Calculate()

            For i = 0 To GC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GC.MsgLog.MessageText(i), GC.MsgLog.MessageType(i))
                If GC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " circles generated.", SEMessageType.mtMessage)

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
    ''' Fills each "in" polygon with a staggered lattice of hexagons ("dimension" = centre to flat
    ''' side, "spacing" = gap between them); only hexagons wholly inside a polygon are written,
    ''' numbered HEXID and with the polygon's "uidfield" value.
    ''' </summary>
    Private Sub Cmd_genhexagonsinpolys()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim GH As VTGenHexagonsInPolys = New VTGenHexagonsInPolys
        Dim sOut As String = "", sUID As String = ""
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
                        sUID = Arguments(i)
                    Case "dimension"
                        GH.SetDimension = CDbl(Arguments(i))
                    Case "spacing"
                        GH.SetSpacing = CDbl(Arguments(i))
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
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            GH.ReferenceFeatureClassInterface = FCI
            GH.OutputFeatureClassInterface = FCIOut
            GH.SetUIDField = sUID
            N = GH.Calculate()

            For i = 0 To GH.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GH.MsgLog.MessageText(i), GH.MsgLog.MessageType(i))
                If GH.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " hexagons generated.", SEMessageType.mtMessage)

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
    ''' Writes "n" random points into "out": within the "extent" c(xmin, xmax, ymin, ymax), else
    ''' within the "in" polygons (those that match "where"), else within the cells of the "in"
    ''' raster (not NoData unless "preventnodata" is FALSE; weighted by the cell values with
    ''' "probsurface" TRUE). Points closer than "mindist" to an earlier point, or inside an
    ''' "exclude" polygon, are drawn again.
    ''' </summary>
    Private Sub Cmd_genrandompnts()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIEx As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim RR As RTRasterReader = Nothing
        Dim RP As VTRandomPoints = New VTRandomPoints
        Dim sOut As String = "", sWhere As String = ""
        Dim nSample As Integer = 0
        Dim bExtent As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        ' A raster gives points within its cells; any other data source is read
                        ' as polygons.
                        If GetLayerType(Arguments(i)) = Initialization.SE_LAYER_TYPE.RASTER Then
                            RR = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                            If RR Is Nothing Then
                                G_ERROR = True
                                MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                                Exit Sub
                            End If
                            RP.SetReferenceRaster(RR)
                        Else
                            FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                                G_ERROR = True
                                MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                                Exit Sub
                            End If
                            RP.SetPolygonFCI(FCI)
                        End If
                    Case "extent"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 3 Then
                            MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False Then
                            RP.SetExtentCoords(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)), CDbl(ParameterArray(3)))
                            bExtent = True
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "n"
                        nSample = CInt(Arguments(i))
                    Case "mindist"
                        RP.EnforceMinimumDistance(CDbl(Arguments(i)))
                    Case "exclude"
                        FCIEx = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIEx Is Nothing OrElse FCIEx.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified exclusion data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        RP.SetExclusionPolygonFCI(FCIEx)
                    Case "where"
                        sWhere = Arguments(i)
                    Case "probsurface"
                        RP.RasterIsProbabilitySurface = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "preventnodata"
                        RP.PreventNoDataCells = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If Not bExtent And FCI Is Nothing And RR Is Nothing Then
                MsgLog.AddMessage("Either the extent or the input polygon or raster data source (in) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' The points are drawn until n are found, so n must be positive.
            If nSample <= 0 Then
                MsgLog.AddMessage("The sample size (n) must be greater than 0.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If sWhere <> "" And FCI IsNot Nothing Then FCI.WhereClause = sWhere
            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            RP.SetSampleSizeConstant(nSample)
            RP.OutputFeatureClassInterface = FCIOut
            N = RP.Calculate()

            For i = 0 To RP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RP.MsgLog.MessageText(i), RP.MsgLog.MessageType(i))
                If RP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " random points generated.", SEMessageType.mtMessage)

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
            If FCIEx IsNot Nothing Then FCIEx.ReleaseCOMObjects()
            FCIEx = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
            If RR IsNot Nothing Then RR.ReleaseCOMObjects()
            RR = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes "n" (or "nfield" per feature) random points around each "in" point, offset by draws
    ''' from the bivariate "distribution": c(BVNORMAL, sd) or c(BVUNIFORM, [inner radius,] outer
    ''' radius). Each point carries the centre's "uidfield" value (default the object ID) and a
    ''' PNTID; "mindist" and "exclude" as for genrandompnts, the distance kept among the points of
    ''' one centre.
    ''' </summary>
    Private Sub Cmd_gencondrandompnts()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIEx As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim RNG As GardaTia.RENVILIA.Math.RandomNumberGenerator = Nothing
        Dim RP As VTRandomPoints = New VTRandomPoints
        Dim sOut As String = "", sUID As String = "", sNField As String = ""
        Dim nSample As Integer = 0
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
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "n"
                        nSample = CInt(Arguments(i))
                    Case "nfield"
                        sNField = Arguments(i)
                    Case "distribution"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        ' The offsets are drawn as x, y pairs, so only the bivariate
                        ' distributions serve.
                        If Not Arguments(i).StartsWith("c(") OrElse (ParameterArray(0).ToUpper <> "BVNORMAL" And ParameterArray(0).ToUpper <> "BVUNIFORM") Then
                            MsgLog.AddMessage("The distribution must be given as c(BVNORMAL, sd) or c(BVUNIFORM, [minimum,] maximum).", SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            RNG = GardaTia.RENVILIA.Math.MathFunctions.GetRandomNumberGeneratorFromCommandString(ParameterArray, MsgLog)
                            If RNG Is Nothing Then G_ERROR = True
                        End If
                    Case "mindist"
                        RP.EnforceMinimumDistance(CDbl(Arguments(i)))
                    Case "exclude"
                        FCIEx = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIEx Is Nothing OrElse FCIEx.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified exclusion data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        RP.SetExclusionPolygonFCI(FCIEx)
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
            If nSample <= 0 And sNField = "" Then
                MsgLog.AddMessage("Either the sample size (n) or the sample size field (nfield) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If RNG Is Nothing Then
                MsgLog.AddMessage("The distribution has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            RP.SetPointFCI(FCI, sUID)
            If sNField <> "" Then
                RP.SetSampleSizeField(sNField)
            Else
                RP.SetSampleSizeConstant(nSample)
            End If
            RP.SetConditionalSamplingPDF = RNG
            RP.Conditional = True
            ' A sample size field also switches stratified sampling on, which Calculate would run
            ' first.
            RP.Stratified = False
            RP.OutputFeatureClassInterface = FCIOut
            N = RP.Calculate()

            For i = 0 To RP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RP.MsgLog.MessageText(i), RP.MsgLog.MessageType(i))
                If RP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " random points generated.", SEMessageType.mtMessage)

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
            If FCIEx IsNot Nothing Then FCIEx.ReleaseCOMObjects()
            FCIEx = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes "n" (or "nfield" per polygon) random points inside each "in" polygon, each with the
    ''' polygon's "uidfield" value (default the object ID) and a PNTID from 1; "mindist" (kept
    ''' among the points of one polygon) and "exclude" as for genrandompnts.
    ''' </summary>
    Private Sub Cmd_genstratrandompnts()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIEx As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim RP As VTRandomPoints = New VTRandomPoints
        Dim sOut As String = "", sUID As String = "", sNField As String = ""
        Dim nSample As Integer = 0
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
                        sUID = Arguments(i)
                    Case "n"
                        nSample = CInt(Arguments(i))
                    Case "nfield"
                        sNField = Arguments(i)
                    Case "mindist"
                        RP.EnforceMinimumDistance(CDbl(Arguments(i)))
                    Case "exclude"
                        FCIEx = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIEx Is Nothing OrElse FCIEx.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified exclusion data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        RP.SetExclusionPolygonFCI(FCIEx)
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
            If nSample <= 0 And sNField = "" Then
                MsgLog.AddMessage("Either the sample size (n) or the sample size field (nfield) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            RP.SetPolygonFCI(FCI, sUID)
            If sNField <> "" Then
                RP.SetSampleSizeField(sNField)
            Else
                RP.SetSampleSizeConstant(nSample)
            End If
            RP.Stratified = True
            RP.OutputFeatureClassInterface = FCIOut
            N = RP.Calculate()

            For i = 0 To RP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RP.MsgLog.MessageText(i), RP.MsgLog.MessageType(i))
                If RP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " random points generated.", SEMessageType.mtMessage)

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
            If FCIEx IsNot Nothing Then FCIEx.ReleaseCOMObjects()
            FCIEx = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes a regular grid of points, "xdist" by "ydist" apart (or per polygon from "xdistfield"
    ''' and "ydistfield"), inside each "in" polygon, turned by "rotation" radians (or
    ''' "rotationfield"); the grid starts at a random offset unless "randomize" is FALSE. Points
    ''' inside an "exclude" polygon are left out. Each point carries the polygon's "uidfield" value
    ''' and a PNTID from 1.
    ''' </summary>
    Private Sub Cmd_genregularpntsinpolys()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIEx As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim RPP As VTRegularPointsInPolys = New VTRegularPointsInPolys
        Dim sOut As String = "", sUID As String = ""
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
                        sUID = Arguments(i)
                    Case "xdist"
                        RPP.SamplingDistanceX = CDbl(Arguments(i))
                    Case "ydist"
                        RPP.SamplingDistanceY = CDbl(Arguments(i))
                    Case "xdistfield"
                        RPP.PolygonFieldXDist = Arguments(i)
                    Case "ydistfield"
                        RPP.PolygonFieldYDist = Arguments(i)
                    Case "rotation"
                        RPP.SamplingRotation = CDbl(Arguments(i))
                    Case "rotationfield"
                        RPP.PolygonFieldRotation = Arguments(i)
                    Case "randomize"
                        RPP.RandomizeAlignment = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "exclude"
                        FCIEx = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIEx Is Nothing OrElse FCIEx.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified exclusion data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        RPP.FeatureClassInterfaceExclusion = FCIEx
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
            If sUID = "" Then
                MsgLog.AddMessage("The unique ID field (uidfield) has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            RPP.FeatureClassInterfaceInput = FCI
            RPP.FeatureClassInterfaceOutput = FCIOut
            RPP.PolygonFieldUID = sUID
            N = RPP.Calculate()

            For i = 0 To RPP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RPP.MsgLog.MessageText(i), RPP.MsgLog.MessageType(i))
                If RPP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " points generated.", SEMessageType.mtMessage)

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
            If FCIEx IsNot Nothing Then FCIEx.ReleaseCOMObjects()
            FCIEx = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one polygon of the given "shape" around each "in" point: "dim1" (and "dim2" for
    ''' diamond, rectangle and ellipse) are its half-width and half-height, or are read per point
    ''' from "dim1field" and "dim2field"; "rotation" (or "rotationfield") turns it by degrees.
    ''' Each polygon carries the point's object ID in Ref_ plus the OID field name.
    ''' </summary>
    Private Sub Cmd_genshapes()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim GS As VTGenShapes = New VTGenShapes
        Dim sOut As String = ""
        Dim bShape As Boolean = False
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
                    Case "out"
                        sOut = Arguments(i)
                    Case "shape"
                        If [Enum].IsDefined(GetType(SE_POLYGON_SHAPE), Arguments(i).ToUpper) Then
                            GS.SetShape = CInt([Enum].Parse(GetType(SE_POLYGON_SHAPE), Arguments(i).ToUpper))
                            bShape = True
                        Else
                            MsgLog.AddMessage("The shape is not recognized: " & Arguments(i) & ". Options: " & Join([Enum].GetNames(GetType(SE_POLYGON_SHAPE)), ", ") & ".", SEMessageType.mtError)
                            G_ERROR = True
                        End If
                    Case "dim1"
                        GS.SetDimension1 = CDbl(Arguments(i))
                    Case "dim2"
                        GS.SetDimension2 = CDbl(Arguments(i))
                    Case "dim1field"
                        GS.SetDimension1Field = Arguments(i)
                    Case "dim2field"
                        GS.SetDimension2Field = Arguments(i)
                    Case "rotation"
                        GS.SetRotation = CDbl(Arguments(i))
                    Case "rotationfield"
                        GS.SetRotationField = Arguments(i)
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
            If Not bShape And Not G_ERROR Then
                MsgLog.AddMessage("The shape has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            GS.InputFeatureClassInterface = FCI
            GS.OutputFeatureClassInterface = FCIOut
            N = GS.Calculate()

            For i = 0 To GS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GS.MsgLog.MessageText(i), GS.MsgLog.MessageType(i))
                If GS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " shapes generated.", SEMessageType.mtMessage)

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
    ''' Writes a grid of the given "type" (POINT, LINE or POLYGON, the default) over the "extent",
    ''' c(xmin, xmax, ymin, ymax) or a data source's extent, with cells "cellsize" wide and high (or
    ''' c(width, height)). "snap" rounds the extent outwards to a multiple; "overlap" TRUE keeps
    ''' only what meets the extent data source's features; "offset" TRUE staggers the rows of
    ''' points; "idfield" (default CELLID) numbers the features from "firstid" (default 1).
    ''' </summary>
    Private Sub Cmd_genvecgrid()
        Dim i As Integer
        Dim FCIRef As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim GVG As VTGenVectorGrid = New VTGenVectorGrid
        Dim sOut As String = "", sType As String = "POLYGON"
        Dim GeomType As esriGeometryType = esriGeometryType.esriGeometryPolygon
        Dim bExtent As Boolean = False, bCellSize As Boolean = False
        Dim bOverlap As Boolean = False, bOffset As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "extent"
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                            If ParameterArray.GetUpperBound(0) <> 3 Then
                                MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                                G_ERROR = True
                            ElseIf G_ERROR = False Then
                                GVG.SetExtentCoordinates(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)), CDbl(ParameterArray(3)))
                                bExtent = True
                            End If
                        Else
                            FCIRef = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                            If FCIRef Is Nothing OrElse FCIRef.FeatureClass Is Nothing Then
                                G_ERROR = True
                                MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                                Exit Sub
                            End If
                            GVG.ReferenceFeatureClassInterface = FCIRef
                            bExtent = True
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "type"
                        sType = Arguments(i).ToUpper
                        Select Case sType
                            Case "POINT" : GeomType = esriGeometryType.esriGeometryPoint
                            Case "LINE" : GeomType = esriGeometryType.esriGeometryPolyline
                            Case "POLYGON" : GeomType = esriGeometryType.esriGeometryPolygon
                            Case Else
                                MsgLog.AddMessage("The grid type must be POINT, LINE or POLYGON.", SEMessageType.mtError)
                                G_ERROR = True
                        End Select
                    Case "cellsize"
                        ' One value makes square cells.
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        Else
                            ParameterArray = New String() {Arguments(i), Arguments(i)}
                        End If
                        If ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("The cell size must be one value or c(width, height).", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False Then
                            GVG.SetDimensions(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            bCellSize = True
                        End If
                    Case "snap"
                        GVG.SnapToMajorCoord(CDbl(Arguments(i)))
                    Case "overlap"
                        bOverlap = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "offset"
                        bOffset = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "idfield"
                        GVG.SetIDFieldName(Arguments(i))
                    Case "firstid"
                        GVG.SetFirstIDNumber(CInt(Arguments(i)))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If Not bExtent Then
                MsgLog.AddMessage("The extent has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bCellSize Then
                MsgLog.AddMessage("The cell size has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ' Overlap is tested against the extent's own data source.
            If bOverlap And FCIRef IsNot Nothing Then GVG.TestOverlapFeatureClassInterface = FCIRef
            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, GeomType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            GVG.OutputFeatureClassInterface = FCIOut
            N = GVG.Calculate(sType, bOffset)

            For i = 0 To GVG.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GVG.MsgLog.MessageText(i), GVG.MsgLog.MessageType(i))
                If GVG.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " grid features generated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIRef IsNot Nothing Then FCIRef.ReleaseCOMObjects()
            FCIRef = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one point per "in" polygon: its label point (always inside), or its centroid with
    ''' "centroid" TRUE; "copyfields" TRUE copies the polygon's attributes.
    ''' </summary>
    Private Sub Cmd_genpointinpoly()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim PC As VTPolygonCentroid = New VTPolygonCentroid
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
                    Case "centroid"
                        PC.PointsAsCentroids = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "copyfields"
                        PC.CopyAttributeFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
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

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            PC.InputFeatureClassInterface = FCI
            PC.OutputFeatureClassInterface = FCIOut
            N = PC.Calculate()

            For i = 0 To PC.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PC.MsgLog.MessageText(i), PC.MsgLog.MessageType(i))
                If PC.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " points generated.", SEMessageType.mtMessage)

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
    ''' Writes the minimum convex polygon of the "in" points (those that match "where"): one for
    ''' all of them, or one per "uidfield" value with at least three points.
    ''' </summary>
    Private Sub Cmd_genmcp()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim MCP As VTMinimumConvexPolygon = New VTMinimumConvexPolygon
        Dim sOut As String = "", sWhere As String = ""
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
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        MCP.SetUIDField = Arguments(i)
                    Case "where"
                        sWhere = Arguments(i)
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

            If sWhere <> "" Then FCI.WhereClause = sWhere
            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            MCP.InputFeatureClassInterface = FCI
            MCP.OutputFeatureClassInterface = FCIOut
            N = MCP.Calculate()

            For i = 0 To MCP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(MCP.MsgLog.MessageText(i), MCP.MsgLog.MessageType(i))
                If MCP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " minimum convex polygons generated.", SEMessageType.mtMessage)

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

#End Region

#Region "Sample plots"

    ''' <summary>
    ''' Builds a grid of sample plots ("plotsize", one value or c(width, height)) over the "in"
    ''' polygons (those that match "where") or the "extent", keeping the plots that meet them, and
    ''' with "outzones" a grid of zones ("zonesize") whose ZoneID the plots inside them take. Plots
    ''' are cut by "barrierpolygons" and "barrierlines", pieces smaller than "minarea" (a share of
    ''' a whole plot, default 0.8) are merged into a neighbour ("tolerance" default 1), and with a
    ''' "suitability" raster plots without suitable cells (value 1) are dropped.
    ''' </summary>
    Private Sub Cmd_genregionsampleplots()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim FCIZn As UTFeatureClassInterface = Nothing
        Dim FCIBP As UTFeatureClassInterface = Nothing
        Dim FCIBL As UTFeatureClassInterface = Nothing
        Dim RRS As RTRasterReader = Nothing
        Dim GRSP As VTGenRegionSamplePlots = New VTGenRegionSamplePlots
        Dim sOut As String = "", sZones As String = ""
        Dim bExtent As Boolean = False, bPlotSize As Boolean = False, bZoneSize As Boolean = False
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
                        GRSP.ReferenceFeatureClassInterface = FCI
                    Case "extent"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 3 Then
                            MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False Then
                            GRSP.SetExtentCoordinates(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)), CDbl(ParameterArray(3)))
                            bExtent = True
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "outzones"
                        sZones = Arguments(i)
                    Case "plotsize", "zonesize"
                        ' One value makes square plots or zones.
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        Else
                            ParameterArray = New String() {Arguments(i), Arguments(i)}
                        End If
                        If ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("The " & Parameters(i) & " must be one value or c(width, height).", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False And Parameters(i) = "plotsize" Then
                            GRSP.SetDimensionsPlots(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            bPlotSize = True
                        ElseIf G_ERROR = False Then
                            GRSP.SetDimensionsZones(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            bZoneSize = True
                        End If
                    Case "snap"
                        GRSP.SnapToMajorCoord(CDbl(Arguments(i)))
                    Case "barrierpolygons"
                        FCIBP = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIBP Is Nothing OrElse FCIBP.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified barrier polygon data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        GRSP.BarrierPolygonFeatureClassInterface = FCIBP
                    Case "barrierlines"
                        FCIBL = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, True, True)
                        If FCIBL Is Nothing OrElse FCIBL.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified barrier line data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        GRSP.BarrierLineFeatureClassInterface = FCIBL
                    Case "suitability"
                        RRS = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RRS Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        GRSP.SuitabilityRaster = RRS
                    Case "tolerance"
                        GRSP.Tolerance = CDbl(Arguments(i))
                    Case "minarea"
                        GRSP.MinimumAreaThreshold = CDbl(Arguments(i))
                    Case "where"
                        GRSP.WhereClause = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            ' The plots are kept where they meet the reference polygons, so those are required.
            If FCI Is Nothing Then
                MsgLog.AddMessage("The input (reference) polygon data source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output plot feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bPlotSize Then
                MsgLog.AddMessage("The plot size has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sZones <> "" And Not bZoneSize Then
                MsgLog.AddMessage("The zone size has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If
            If sZones <> "" Then
                FCIZn = UICommandUtilities.GetFeatureClassInterface(MsgLog, sZones, esriGeometryType.esriGeometryPolygon, False, False)
                If FCIZn Is Nothing OrElse FCIZn.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output zone feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                GRSP.OutputZoneFeatureClassInterface = FCIZn
            End If

            GRSP.OutputPlotFeatureClassInterface = FCIOut
            N = GRSP.Calculate()

            For i = 0 To GRSP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(GRSP.MsgLog.MessageText(i), GRSP.MsgLog.MessageType(i))
                If GRSP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " sample plots written.", SEMessageType.mtMessage)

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
            If FCIZn IsNot Nothing Then FCIZn.ReleaseCOMObjects()
            FCIZn = Nothing
            If FCIBP IsNot Nothing Then FCIBP.ReleaseCOMObjects()
            FCIBP = Nothing
            If FCIBL IsNot Nothing Then FCIBL.ReleaseCOMObjects()
            FCIBL = Nothing
            If RRS IsNot Nothing Then RRS.ReleaseCOMObjects()
            RRS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies the "in" plots (as written by genregionsampleplots, with PlotArea, PrSuitHab and
    ''' ArSuitHab) to "out" and merges each plot whose ArSuitHab is below "minplotarea" into a
    ''' neighbour of its zone chosen by "plotrule": 1 the neighbour with the most suitable habitat,
    ''' 2 and 3 rules that read the "suitability" raster. With "outzones", the "inzones" are
    ''' copied and merged the same way ("minzonearea", "zonerule").
    ''' </summary>
    Private Sub Cmd_mergesampleplots()
        Dim i As Integer
        Dim FCIP As UTFeatureClassInterface = Nothing
        Dim FCIZ As UTFeatureClassInterface = Nothing
        Dim FCIOP As UTFeatureClassInterface = Nothing
        Dim FCIOZ As UTFeatureClassInterface = Nothing
        Dim RRS As RTRasterReader = Nothing
        Dim MSP As VTMergeSamplePlots = New VTMergeSamplePlots
        Dim sOut As String = "", sOutZones As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCIP = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        MSP.InputPlotFeatureClassInterface = FCIP
                    Case "inzones"
                        FCIZ = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIZ Is Nothing OrElse FCIZ.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified zone data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        MSP.InputZoneFeatureClassInterface = FCIZ
                    Case "out"
                        sOut = Arguments(i)
                    Case "outzones"
                        sOutZones = Arguments(i)
                    Case "plotrule"
                        MSP.MergeRuleCodePlot = CInt(Arguments(i))
                    Case "zonerule"
                        MSP.MergeRuleCodeZone = CInt(Arguments(i))
                    Case "minplotarea"
                        MSP.MinimumPlotArea = CDbl(Arguments(i))
                    Case "minzonearea"
                        MSP.MinimumZoneArea = CDbl(Arguments(i))
                    Case "suitability"
                        RRS = UICommandUtilities.GetRasterReader(MsgLog, Arguments(i), True)
                        If RRS Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified raster data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        MSP.SuitabilityRaster = RRS
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCIP Is Nothing Then
                MsgLog.AddMessage("The input plot feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output plot feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOP = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPolygon, False, False)
            If FCIOP Is Nothing OrElse FCIOP.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If
            MSP.OutputPlotFeatureClassInterface = FCIOP
            If sOutZones <> "" Then
                FCIOZ = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOutZones, esriGeometryType.esriGeometryPolygon, False, False)
                If FCIOZ Is Nothing OrElse FCIOZ.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output zone feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                MSP.OutputZoneFeatureClassInterface = FCIOZ
            End If

            N = MSP.Calculate()

            For i = 0 To MSP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(MSP.MsgLog.MessageText(i), MSP.MsgLog.MessageType(i))
                If MSP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If N = 1 And Not G_ERROR Then MsgLog.AddMessage(FCIOP.FeatureClass.FeatureCount(Nothing) & " plots after merging.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIP IsNot Nothing Then FCIP.ReleaseCOMObjects()
            FCIP = Nothing
            If FCIZ IsNot Nothing Then FCIZ.ReleaseCOMObjects()
            FCIZ = Nothing
            If FCIOP IsNot Nothing Then FCIOP.ReleaseCOMObjects()
            FCIOP = Nothing
            If FCIOZ IsNot Nothing Then FCIOZ.ReleaseCOMObjects()
            FCIOZ = Nothing
            If RRS IsNot Nothing Then RRS.ReleaseCOMObjects()
            RRS = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Divides each "in" section polygon into its sixteen quarter-quarter sections (QQSID SWSW …
    ''' SENE, QQSAREA); "copyfields" TRUE copies the section's attributes to each.
    ''' </summary>
    Private Sub Cmd_plssdividesections()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim PD As VTPLSSDivider = New VTPLSSDivider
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
                    Case "copyfields"
                        PD.CopyAttributeFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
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

            PD.InputFeatureClassInterface = FCI
            PD.OutputFeatureClassInterface = FCIOut
            N = PD.Calculate()

            For i = 0 To PD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(PD.MsgLog.MessageText(i), PD.MsgLog.MessageType(i))
                If PD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " sections divided.", SEMessageType.mtMessage)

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
    ''' Places stations every "interval" (or "intervalfield") along each "in" line, from a random
    ''' start or from "start", and writes a point on each side of the line at each of the
    ''' "distances", perpendicular to it (and the station itself with "linepoint" TRUE). Stations
    ''' with a point in an "exclude" polygon are dropped; with "screen" TRUE so are those with a
    ''' point nearer than the largest distance to earlier points or to other lines.
    ''' </summary>
    Private Sub Cmd_sampleperppointsalonglines()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIEx As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim SPP As VTSamplePerpPointsAlongLines = New VTSamplePerpPointsAlongLines
        Dim sOut As String = "", sUID As String = ""
        Dim dDist() As Double = Nothing
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolyline, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "uidfield"
                        sUID = Arguments(i)
                    Case "interval"
                        SPP.IntervalDistance = CDbl(Arguments(i))
                    Case "intervalfield"
                        SPP.IntervalDistanceField = Arguments(i)
                    Case "distances"
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        Else
                            ParameterArray = New String() {Arguments(i)}
                        End If
                        If G_ERROR = False Then
                            ReDim dDist(ParameterArray.GetUpperBound(0))
                            For j As Integer = 0 To ParameterArray.GetUpperBound(0)
                                dDist(j) = CDbl(ParameterArray(j))
                            Next
                        End If
                    Case "start"
                        SPP.StartDistance = CDbl(Arguments(i))
                    Case "linepoint"
                        SPP.OutputLinePoint = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "screen"
                        SPP.ScreenPointsForMinDistances = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "exclude"
                        FCIEx = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIEx Is Nothing OrElse FCIEx.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified exclusion data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                        SPP.ExclusionFeatureClassInterface = FCIEx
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
            If dDist Is Nothing Then
                MsgLog.AddMessage("The sampling distances from the lines (distances) have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, esriGeometryType.esriGeometryPoint, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            SPP.InputFeatureClassInterface = FCI
            SPP.OutputFeatureClassInterface = FCIOut
            SPP.LineUIDField = sUID
            SPP.LineSamplingDistance(dDist)
            N = SPP.Calculate()

            For i = 0 To SPP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SPP.MsgLog.MessageText(i), SPP.MsgLog.MessageType(i))
                If SPP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " sample points generated.", SEMessageType.mtMessage)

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
            If FCIEx IsNot Nothing Then FCIEx.ReleaseCOMObjects()
            FCIEx = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes to the "out" text file, for each zone of "inzones" and each value of the plot type
    ''' "field" of the "in" plots (both numeric), the summed plot area and the plot count. "units"
    ''' are the coordinate system's (default M) and "areaunits" the units of the sums.
    ''' </summary>
    Private Sub Cmd_zonalplotsummary()
        Dim i As Integer
        Dim FCIP As UTFeatureClassInterface = Nothing
        Dim FCIZ As UTFeatureClassInterface = Nothing
        Dim ZPS As VTZonalPlotSummary = New VTZonalPlotSummary
        Dim sOut As String = "", sField As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCIP = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "inzones"
                        FCIZ = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIZ Is Nothing OrElse FCIZ.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified zone data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "field"
                        sField = Arguments(i)
                    Case "units"
                        ZPS.CoordinateSystemUnits = Arguments(i)
                    Case "areaunits"
                        ZPS.AreaUnits = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCIP Is Nothing Or FCIZ Is Nothing Then
                MsgLog.AddMessage("Both the plot (in) and the zone (inzones) feature sources must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sField = "" Then
                MsgLog.AddMessage("The plot type field has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ZPS.InputPlotFeatureClassInterface = FCIP
            ZPS.InputZoneFeatureClassInterface = FCIZ
            ZPS.OutputFile = sOut
            ZPS.PlotTypeField = sField
            ZPS.Calculate()

            For i = 0 To ZPS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ZPS.MsgLog.MessageText(i), ZPS.MsgLog.MessageType(i))
                If ZPS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Plot summary written to " & sOut, SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIP IsNot Nothing Then FCIP.ReleaseCOMObjects()
            FCIP = Nothing
            If FCIZ IsNot Nothing Then FCIZ.ReleaseCOMObjects()
            FCIZ = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' For each value of the plot type "field" of the "in" plots (with ZoneID and PlotID), picks
    ''' "nzones" zones holding at least "nplots" plots of that type, then "nplots" plots in each,
    ''' and sets the new "outfield" to 1 for them. With "replacement" FALSE a zone is not picked
    ''' for a second type.
    ''' </summary>
    Private Sub Cmd_zonalplotselection()
        Dim i As Integer
        Dim FCIP As UTFeatureClassInterface = Nothing
        Dim ZPS As VTZonalPlotSelection = New VTZonalPlotSelection
        Dim sField As String = "", sOutField As String = ""

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCIP = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryPolygon, True, True)
                        If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        sField = Arguments(i)
                    Case "outfield"
                        sOutField = Arguments(i)
                    Case "nzones"
                        ZPS.SampleSizeZones = CInt(Arguments(i))
                    Case "nplots"
                        ZPS.SampleSizePlotsPerZone = CInt(Arguments(i))
                    Case "replacement"
                        ZPS.SampleZonesWithReplacement = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input plot feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sField = "" Or sOutField = "" Then
                MsgLog.AddMessage("Both the plot type field (field) and the output field (outfield) must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ZPS.InputPlotFeatureClassInterface = FCIP
            ZPS.PlotTypeField = sField
            ZPS.OutputField = sOutField
            ZPS.Calculate()

            For i = 0 To ZPS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(ZPS.MsgLog.MessageText(i), ZPS.MsgLog.MessageType(i))
                If ZPS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage("Selected plots flagged in field " & sOutField & ".", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCIP IsNot Nothing Then FCIP.ReleaseCOMObjects()
            FCIP = Nothing
        End Try
    End Sub

#End Region

#Region "R statistics"

    ''' <summary>
    ''' Groups the features of "in" into "clusters" (default 10) by R's kmeans over the numeric
    ''' "fields", at most "iters" (default 10) iterations, and writes each feature's cluster number
    ''' into "field" (default CLUSTER); "out" names a text file for the clusters' sizes,
    ''' within-cluster sums of squares and centres.
    ''' </summary>
    Private Sub Cmd_kmeans()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim KM As R_Kmeans = New R_Kmeans
        Dim bFields As Boolean = False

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
                    Case "fields"
                        If Arguments(i).StartsWith("c(") Then
                            KM.ClusterFields = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        Else
                            KM.ClusterFields = New String() {Arguments(i)}
                        End If
                        bFields = True
                    Case "clusters"
                        KM.NumberOfClusters = CInt(Arguments(i))
                    Case "iters"
                        KM.MaximumIterations = CInt(Arguments(i))
                    Case "field"
                        KM.ClusterFieldName = Arguments(i)
                    Case "out"
                        KM.OutputFileFullPath = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bFields Then
                MsgLog.AddMessage("The cluster fields (fields) have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' The tool marks itself when it was made without an R session to work in.
            If KM.ErrorCode = 1 Then
                MsgLog.AddMessage("R is not available. Please check the path to R (see r.setpath).", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            KM.InputFeatureClassInterface = FCI
            KM.Calculate()

            For i = 0 To KM.MsgLog.MessageCount - 1
                MsgLog.AddMessage(KM.MsgLog.MessageText(i), KM.MsgLog.MessageType(i))
                If KM.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(KM.NumberOfClusters & " clusters written to field " & KM.ClusterFieldName & ".", SEMessageType.mtMessage)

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
        End Try
    End Sub

    ''' <summary>
    ''' Runs R's deldir (package deldir) on the distinct "in" point locations and writes the edges
    ''' of the Delaunay triangulation into the "delaunay" lines and/or those of the Dirichlet
    ''' (Voronoi) tiles, with the sides of the enclosing rectangle, into the "dirichlet" lines. The
    ''' rectangle is the "extent" c(xmin, xmax, ymin, ymax), or deldir's own.
    ''' </summary>
    Private Sub Cmd_Rdeldir()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIDel As UTFeatureClassInterface = Nothing
        Dim FCIDir As UTFeatureClassInterface = Nothing
        Dim RD As R_Deldir = New R_Deldir
        Dim sDel As String = "", sDir As String = ""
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
                    Case "delaunay"
                        sDel = Arguments(i)
                    Case "dirichlet"
                        sDir = Arguments(i)
                    Case "extent"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 3 Then
                            MsgLog.AddMessage("Four values are required to set the extent: minimum x, maximum x, minimum y, maximum y", SEMessageType.mtError)
                            G_ERROR = True
                        ElseIf G_ERROR = False Then
                            RD.SetExtent(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)), CDbl(ParameterArray(2)), CDbl(ParameterArray(3)))
                        End If
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sDel = "" And sDir = "" Then
                MsgLog.AddMessage("Neither the Delaunay (delaunay) nor the Dirichlet (dirichlet) output has been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If sDel <> "" Then
                FCIDel = UICommandUtilities.GetFeatureClassInterface(MsgLog, sDel, esriGeometryType.esriGeometryPolyline, False, False)
                If FCIDel Is Nothing OrElse FCIDel.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                RD.OutputDelaunayFeatureClassInterface = FCIDel
            End If
            If sDir <> "" Then
                FCIDir = UICommandUtilities.GetFeatureClassInterface(MsgLog, sDir, esriGeometryType.esriGeometryPolyline, False, False)
                If FCIDir Is Nothing OrElse FCIDir.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                    Exit Sub
                End If
                RD.OutputDirichletFeatureClassInterface = FCIDir
            End If

            RD.InputFeatureClassInterface = FCI
            N = RD.Calculate()

            For i = 0 To RD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RD.MsgLog.MessageText(i), RD.MsgLog.MessageType(i))
                If RD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " line segments written.", SEMessageType.mtMessage)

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
            If FCIDel IsNot Nothing Then FCIDel.ReleaseCOMObjects()
            FCIDel = Nothing
            If FCIDir IsNot Nothing Then FCIDir.ReleaseCOMObjects()
            FCIDir = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Draws a random sample (through R) of "n" features, or a "proportion" of them, from "in"
    ''' (those that match "where") and sets the new "field" (default RNDSAMP) to 1 for them. With
    ''' "stratafield" the sample is drawn in each stratum ("nstrata" picks that many strata at
    ''' random); without it, "weightfield" weights the draw. "overwrite" TRUE replaces an existing
    ''' field; "verbose" TRUE lists what was drawn.
    ''' </summary>
    Private Sub Cmd_Rsample()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim VS As VTSample = New VTSample
        Dim sWhere As String = ""
        Dim bSize As Boolean = False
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
                    Case "field"
                        VS.OutputField = Arguments(i)
                    Case "n"
                        VS.SelectNumber(CInt(Arguments(i)))
                        bSize = True
                    Case "proportion"
                        VS.SelectProportion(CDbl(Arguments(i)))
                        bSize = True
                    Case "stratafield"
                        VS.StratifiedSelection(Arguments(i))
                    Case "nstrata"
                        VS.StrataLimitCount(CInt(Arguments(i)))
                    Case "weightfield"
                        VS.WeightField = Arguments(i)
                    Case "overwrite"
                        VS.OverWrite = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "verbose"
                        VS.Verbose = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "where"
                        sWhere = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bSize Then
                MsgLog.AddMessage("Either the number (n) or the proportion (proportion) of features to sample must be specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If sWhere <> "" Then FCI.WhereClause = sWhere
            VS.InputFeatureClassInterface = FCI
            N = VS.Calculate()

            For i = 0 To VS.MsgLog.MessageCount - 1
                MsgLog.AddMessage(VS.MsgLog.MessageText(i), VS.MsgLog.MessageType(i))
                If VS.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features sampled.", SEMessageType.mtMessage)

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
        End Try
    End Sub

#End Region

End Class
End Namespace
