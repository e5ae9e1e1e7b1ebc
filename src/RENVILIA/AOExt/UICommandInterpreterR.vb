' Runs R-backed graph commands over feature class data: an XY scatter plot of two fields and a
' histogram of one field, both built with R_SimpleGraph. Cmd_Rgraphsettings writes its settings
' into shared G_R_* globals, and the plot commands read those globals when they configure each
' graph. The pending x label, y label and title are consumed by the next graph and then cleared.
' Size, point size, colours and file type stay in force until changed. Each plot command follows
' the same path: parse parameters, resolve the feature class, look up the fields, configure the
' graph, apply an optional where clause, read the data arrays, render, and copy R_SimpleGraph's
' messages into the command log.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.R
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "R commands (specific)"

    ''' <summary>
    ''' Plots the numeric field named by "yfield" against the one named by "xfield", using optional
    ''' "in" and "where" parameters. Configuration and parameter errors set G_ERROR and skip
    ''' rendering. Exceptions are shown when G_DEBUG is set and are otherwise rethrown.
    ''' </summary>
    Private Sub Cmd_Rplotxy()

        Dim i As Integer
        Dim sExpY As String = "", sExpX As String = ""
        ' FCI starts as a fresh object rather than Nothing. If "in" is never given, it is the
        ' FeatureClass test further down that reports the missing source.
        Dim FCI As UTFeatureClassInterface = New UTFeatureClassInterface
        Dim RGraph As R_SimpleGraph = New R_SimpleGraph
        Dim nXFld As Integer, nYFld As Integer
        Dim dX() As Double, dY() As Double
        Dim sWhere As String = ""

        Try

            'Get the parameters
            For i = 0 To Parameters.GetUpperBound(0)

                Select Case Parameters(i)

                    Case "in"
                        ' A source that cannot be resolved ends the command at once, so later
                        ' parameters are not parsed. The Finally block still releases FCI.
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified feature data source could not be found", SEMessageType.mtError)
                            Return
                        End If

                    Case "xfield"
                        sExpX = Arguments(i)

                    Case "yfield"
                        sExpY = Arguments(i)

                    Case "where"
                        sWhere = Arguments(i)

                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)

                End Select

            Next i

            If sExpX = "" Or sExpY = "" Then
                MsgLog.AddMessage("The x and/or y field name has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' This catches the case where no "in" parameter was supplied, because the fresh FCI
            ' has no feature class.
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input data source has not been correctly specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If Not G_ERROR Then

                ' FindField returns -1 for an unknown name. Both fields are checked before
                ' stopping, so a bad x name and a bad y name are reported together.
                nXFld = FCI.FeatureClass.FindField(sExpX)
                If nXFld = -1 Then
                    MsgLog.AddMessage("The specified x field cannot be found.", SEMessageType.mtError)
                    G_ERROR = True
                End If
                nYFld = FCI.FeatureClass.FindField(sExpY)
                If nYFld = -1 Then
                    MsgLog.AddMessage("The specified y field cannot be found.", SEMessageType.mtError)
                    G_ERROR = True
                End If

                If Not G_ERROR Then

                    Try

                        ' Labels queued by Cmd_Rgraphsettings override the defaults and are
                        ' cleared once used. For example, after xlab=Depth this plot's x axis
                        ' reads Depth, and the next plot falls back to its x field name.
                        RGraph.GraphType = R_SimpleGraph.RGraphType.XYPlot

                        'Set up plot settings
                        If G_R_NEXTYLAB = "" Then
                            RGraph.YAxisLabel = sExpY
                        Else
                            RGraph.YAxisLabel = G_R_NEXTYLAB
                            G_R_NEXTYLAB = ""
                        End If
                        If G_R_NEXTXLAB = "" Then
                            RGraph.XAxisLabel = sExpX
                        Else
                            RGraph.XAxisLabel = G_R_NEXTXLAB
                            G_R_NEXTXLAB = ""
                        End If
                        If G_R_NEXTMAIN = "" Then
                            ' With no queued title, the main title is set to empty rather than
                            ' left at whatever R_SimpleGraph holds.
                            RGraph.MainTitle = ""
                        Else
                            RGraph.MainTitle = G_R_NEXTMAIN
                            G_R_NEXTMAIN = ""
                        End If
                        RGraph.WidthInPixels = G_R_GRAPHICPIXELSX
                        RGraph.HeightInPixels = G_R_GRAPHICPIXELSY
                        ' CByte throws OverflowException for a point size outside 0 to 255, for
                        ' example 300. The inner Catch handles that exception.
                        RGraph.TextPointSize = CByte(G_R_POINTSIZE)
                        RGraph.SetFillColour = G_R_DEFAULTFILLCOLOUR
                        RGraph.SetLineColour = G_R_DEFAULTLINECOLOUR
                        ' Cmd_Rgraphsettings only ever stores png, jpg or bmp. Any other value
                        ' would leave OutputFileType at R_SimpleGraph's own setting.
                        Select Case G_R_FILETYPE
                            Case "png"
                                RGraph.OutputFileType = R_SimpleGraph.RGraphFileType.png
                            Case "bmp"
                                RGraph.OutputFileType = R_SimpleGraph.RGraphFileType.bmp
                            Case "jpg"
                                RGraph.OutputFileType = R_SimpleGraph.RGraphFileType.jpg
                        End Select
                        ' The output folder is read from the command form's writer even when
                        ' G_SILENT suppresses writing the image.
                        RGraph.OutputFolder = G_GUI_CMDFRM.OutputWriter.OutputFolder

                        If sWhere <> "" Then
                            ' The where clause is set on FCI before the data read below, so the
                            ' read is made with it in place.
                            FCI.WhereClause = sWhere
                            MsgLog.AddMessage("WHERE clause: " & sWhere, SEMessageType.mtInformation)
                        End If

                        'Get data and run analysis
                        ReDim dX(0), dY(0)
                        ' dX and dY are allocated with one element each before the call. Their
                        ' contents after the call become the plot data. A False return stops the
                        ' command, and Finally still releases FCI.
                        If Not GardaTia.RENVILIA.AOAnalysis.ModVectorTools.GetDataArrays2DFromFCI(FCI, nXFld, nYFld, dX, dY, False) Then
                            MsgLog.AddMessage("A problem was encountered while acquiring the data from the feature data source", SEMessageType.mtError)
                            G_ERROR = True
                            Return
                        End If
                        ' The same -9999 argument is passed with both arrays.
                        RGraph.SetXData(dX, -9999)
                        RGraph.SetYData(dY, -9999)

                        ' The image is handed to the output writer only when not running silently.
                        ' The log message is written either way.
                        If RGraph.CreateGraph() Then
                            MsgLog.AddMessage("Graph created successfully", SEMessageType.mtMessage)
                            If Not G_SILENT Then
                                G_GUI_CMDFRM.OutputWriter.WriteImage(RGraph.OutputFilename, "Plot of " & sExpY & " against " & sExpX)
                            End If
                        Else
                            MsgLog.AddMessage("A problem was encountered while creating the graph", SEMessageType.mtError)
                        End If

                        ' R_SimpleGraph keeps its own log, so its messages are copied after the
                        ' summary line, whether or not the graph was created.
                        For i = 0 To RGraph.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(RGraph.MsgLog.MessageText(i), RGraph.MsgLog.MessageType(i))
                        Next i

                    Catch ex As Exception

                        ' The graph's messages are copied before handling the exception, so R-side
                        ' detail is not lost when the error is rethrown.
                        For i = 0 To RGraph.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(RGraph.MsgLog.MessageText(i), RGraph.MsgLog.MessageType(i))
                        Next i

                        G_ERROR = True
                        ' In debug mode the exception is shown and swallowed. Otherwise it is
                        ' rethrown to the outer Catch, which sets G_ERROR again and rethrows to
                        ' the caller.
                        If G_DEBUG Then
                            ShowErrorMessage(ex)
                        Else
                            Throw
                        End If

                    End Try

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
            ' Finally runs on every exit, including the early Returns, so FCI's COM objects are
            ' always released.
            If Not FCI Is Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            RGraph = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Stores graph settings in shared globals for later plot commands and draws nothing itself.
    ''' The xlab, ylab and main values apply to the next graph only. The others persist across
    ''' graphs.
    ''' </summary>
    Private Sub Cmd_Rgraphsettings()

        Dim i As Integer

        For i = 0 To Parameters.GetUpperBound(0)

            Select Case Parameters(i)

                ' Queued labels are cleared by whichever graph command consumes them first.
                Case "xlab"
                    G_R_NEXTXLAB = Arguments(i)

                Case "ylab"
                    G_R_NEXTYLAB = Arguments(i)

                Case "main"
                    G_R_NEXTMAIN = Arguments(i)

                ' CInt rounds to the nearest even integer, so "600.5" becomes 600. Non-numeric
                ' text throws InvalidCastException, which nothing in this method catches.
                Case "width"
                    G_R_GRAPHICPIXELSX = CInt(Arguments(i))

                Case "height"
                    G_R_GRAPHICPIXELSY = CInt(Arguments(i))

                Case "pointsize"
                    ' This value is later converted with CByte, so it must fit in 0 to 255 when a
                    ' graph is drawn.
                    G_R_POINTSIZE = CInt(Arguments(i))

                Case "fillcol"
                    G_R_DEFAULTFILLCOLOUR = Arguments(i)

                Case "linecol"
                    G_R_DEFAULTLINECOLOUR = Arguments(i)

                Case "filetype"
                    ' Any unrecognised file type falls back to png. For example, "tif" is stored
                    ' as png.
                    Select Case Arguments(i)
                        Case "jpg"
                            G_R_FILETYPE = "jpg"
                        Case "bmp"
                            G_R_FILETYPE = "bmp"
                        Case Else
                            G_R_FILETYPE = "png"
                    End Select

                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)

            End Select

        Next i

    End Sub

    ''' <summary>
    ''' Draws a histogram of the field named by "field", with optional "in", "breaks", "freq" and
    ''' "where" parameters. Error handling and cleanup follow Cmd_Rplotxy.
    ''' </summary>
    Private Sub Cmd_Rhist()

        Dim i As Integer
        Dim sExpr As String = ""
        ' Unlike Cmd_Rplotxy, FCI starts as Nothing. The Is Nothing test further down then catches
        ' a missing "in" parameter.
        Dim FCI As UTFeatureClassInterface = Nothing
        ' A break count of zero means none was requested, and the graph keeps R_SimpleGraph's own
        ' break setting.
        Dim nBreaks As Integer = 0
        Dim bFreq As Boolean = True
        Dim RGraph As R_SimpleGraph = New R_SimpleGraph
        Dim nFld As Integer
        Dim dX() As Double
        Dim sWhere As String = ""

        Try

            'Get the parameters
            For i = 0 To Parameters.GetUpperBound(0)

                Select Case Parameters(i)

                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified feature data source could not be found", SEMessageType.mtError)
                            Return
                        End If

                    Case "field"
                        sExpr = Arguments(i)

                    Case "breaks"
                        ' IsNumeric accepts decimals, which CInt rounds, so "7.6" gives 8 breaks.
                        ' A bad value sets G_ERROR but parsing continues, so other parameter
                        ' errors are still reported.
                        If IsNumeric(Arguments(i)) Then
                            nBreaks = CInt(Arguments(i))
                        Else
                            MsgLog.AddMessage("The number of breaks must be numeric.", SEMessageType.mtError)
                            G_ERROR = True
                        End If

                    Case "freq"
                        ' Any value beginning with T or t means frequency. Everything else,
                        ' including "yes" or an empty string, selects probability.
                        If Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t") Then
                            bFreq = True
                        Else
                            bFreq = False
                        End If

                    Case "where"
                        sWhere = Arguments(i)

                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)

                End Select

            Next i

            If sExpr = "" Then
                MsgLog.AddMessage("The field name has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input data source has not been correctly specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If Not G_ERROR Then

                nFld = FCI.FeatureClass.FindField(sExpr)
                If nFld = -1 Then
                    MsgLog.AddMessage("The specified field cannot be found.", SEMessageType.mtError)
                    G_ERROR = True
                End If

                If Not G_ERROR Then

                    Try

                        RGraph.GraphType = R_SimpleGraph.RGraphType.Histogram

                        'Set up plot settings
                        If nBreaks > 0 Then RGraph.HistogramBreakCount = nBreaks
                        ' The default y label follows the freq setting ("Frequency" or
                        ' "Probability"). A queued ylab replaces it and is then cleared.
                        RGraph.HistogramAsFrequency = bFreq
                        If G_R_NEXTYLAB = "" Then
                            If bFreq Then
                                RGraph.YAxisLabel = "Frequency"
                            Else
                                RGraph.YAxisLabel = "Probability"
                            End If
                        Else
                            RGraph.YAxisLabel = G_R_NEXTYLAB
                            G_R_NEXTYLAB = ""
                        End If
                        ' A queued x label replaces the field name for this histogram only.
                        If G_R_NEXTXLAB = "" Then
                            RGraph.XAxisLabel = sExpr
                        Else
                            RGraph.XAxisLabel = G_R_NEXTXLAB
                            G_R_NEXTXLAB = ""
                        End If
                        If G_R_NEXTMAIN = "" Then
                            RGraph.MainTitle = ""
                        Else
                            RGraph.MainTitle = G_R_NEXTMAIN
                            G_R_NEXTMAIN = ""
                        End If
                        RGraph.WidthInPixels = G_R_GRAPHICPIXELSX
                        RGraph.HeightInPixels = G_R_GRAPHICPIXELSY
                        ' As in Cmd_Rplotxy, a point size outside 0 to 255 makes CByte throw into
                        ' the inner Catch.
                        RGraph.TextPointSize = CByte(G_R_POINTSIZE)
                        RGraph.SetFillColour = G_R_DEFAULTFILLCOLOUR
                        RGraph.SetLineColour = G_R_DEFAULTLINECOLOUR
                        Select Case G_R_FILETYPE
                            Case "png"
                                RGraph.OutputFileType = R_SimpleGraph.RGraphFileType.png
                            Case "bmp"
                                RGraph.OutputFileType = R_SimpleGraph.RGraphFileType.bmp
                            Case "jpg"
                                RGraph.OutputFileType = R_SimpleGraph.RGraphFileType.jpg
                        End Select
                        ' Configuration mirrors Cmd_Rplotxy so both commands honour the same
                        ' persistent settings.
                        RGraph.OutputFolder = G_GUI_CMDFRM.OutputWriter.OutputFolder

                        If sWhere <> "" Then
                            FCI.WhereClause = sWhere
                            MsgLog.AddMessage("WHERE clause: " & sWhere, SEMessageType.mtInformation)
                        End If

                        'Get data and run analysis
                        dX = GardaTia.RENVILIA.AOAnalysis.ModVectorTools.GetDataArray1DFromFCI(FCI, nFld, False)
                        ' Only an x series is supplied because a histogram needs one variable. The
                        ' array comes back as the function's return value, not through a
                        ' parameter.
                        RGraph.SetXData(dX, -9999)

                        If RGraph.CreateGraph() Then
                            MsgLog.AddMessage("Graph created successfully", SEMessageType.mtMessage)
                            If Not G_SILENT Then
                                G_GUI_CMDFRM.OutputWriter.WriteImage(RGraph.OutputFilename, "Histogram of " & sExpr)
                            End If
                        Else
                            MsgLog.AddMessage("A problem was encountered while creating the graph", SEMessageType.mtError)
                        End If

                        For i = 0 To RGraph.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(RGraph.MsgLog.MessageText(i), RGraph.MsgLog.MessageType(i))
                        Next i

                    Catch ex As Exception

                        ' The graph's messages are preserved before the exception is shown or
                        ' rethrown.
                        For i = 0 To RGraph.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(RGraph.MsgLog.MessageText(i), RGraph.MsgLog.MessageType(i))
                        Next i

                        G_ERROR = True
                        If G_DEBUG Then
                            ShowErrorMessage(ex)
                        Else
                            Throw
                        End If

                    End Try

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
            ' Releases the feature class interface on every exit path, including the early Return
            ' during parameter parsing.
            If Not FCI Is Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            RGraph = Nothing
        End Try

    End Sub

#End Region

End Class
End Namespace
