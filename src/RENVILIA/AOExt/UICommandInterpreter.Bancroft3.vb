' Computes, for each tracked individual, a time-windowed kernel density estimate and writes the
' results to a CSV summary. The command arguments are parsed into local settings first, and any
' parsing error stops the command before the database is opened. The Access database is then
' opened, the unique IDs are read from the table, and each ID's location time series is loaded in
' turn. For every point after the first time step, the earlier points within one time step form
' the KDE input. The density at that point's coordinates is written as one row of summary.csv.
Imports GardaTia.RENVILIA.AOParameterClasses

Namespace RENVILIA.AOExt
    Partial Friend Class UICommandInterpreter

#Region "MRPDE Commands"

        ''' <summary>
        ''' Parameters and Arguments are read as parallel arrays: the name at position i pairs with
        ''' the value at the same position.
        ''' </summary>
        Private Sub Cmd_bancroft3()

            Dim i As Integer
            Dim PRM_INPUT As String = ""
            Dim PRM_UIDFIELD As String = ""
            Dim PRM_XFIELD As String = ""
            Dim PRM_YFIELD As String = ""
            Dim PRM_DATETIMEFIELD As String = ""
            Dim PRM_WEIGHTFIELD As String = ""
            Dim PRM_TIMESTEPUNIT As String = ""
            Dim PRM_OUTDIR As String = ""
            Dim PRM_TABLE As String = ""
            ' Kernel and scaling factor have defaults, so both arguments may be omitted; the other
            ' numeric settings start at zero.
            Dim PRM_KERNEL As String = "GAUSSIAN"
            Dim PRM_CELLSIZE As Double
            Dim PRM_SCALAR As Double = 1000000
            Dim PRM_TIMESTEPUNIT_VALID As Boolean = False
            Dim PRM_TIMESTEP As Double
            Dim PRM_TIMEINCREMENT As Double
            Dim bandwidth() As Double
            Dim IsParsed As Boolean = False
            Dim TimeUnit As DateInterval

            ' Holds the three values passed to KDE.SetBandwidth. They stay zero unless a bandwidth
            ' argument with exactly three values is given.
            ReDim bandwidth(2)

            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        PRM_INPUT = Arguments(i)
                    Case "table"
                        PRM_TABLE = Arguments(i)
                    Case "uidfield"
                        PRM_UIDFIELD = Arguments(i)
                    Case "xfield"
                        PRM_XFIELD = Arguments(i)
                    Case "yfield"
                        PRM_YFIELD = Arguments(i)
                    Case "datetimefield"
                        PRM_DATETIMEFIELD = Arguments(i)
                    Case "weightfield"
                        PRM_WEIGHTFIELD = Arguments(i)
                    Case "timestepunit"
                        PRM_TIMESTEPUNIT = Arguments(i)
                        ' Maps the short unit codes onto DateInterval for the DateAdd calls below.
                        ' An unknown code sets G_ERROR, so the command stops after parsing.
                        Select Case PRM_TIMESTEPUNIT
                            Case "s"
                                TimeUnit = DateInterval.Second
                            Case "m"
                                TimeUnit = DateInterval.Minute
                            Case "h"
                                TimeUnit = DateInterval.Hour
                            Case "d"
                                TimeUnit = DateInterval.Day
                            Case "mo"
                                TimeUnit = DateInterval.Month
                            Case "y"
                                TimeUnit = DateInterval.Year
                            Case Else
                                PRM_TIMESTEPUNIT = ""
                                IsParsed = False
                                G_ERROR = True
                                MsgLog.AddMessage("Time step unit is not recognized.", SEMessageType.mtError)
                        End Select
                        ' PRM_TIMESTEPUNIT is blanked for an unknown code, so IsParsed becomes
                        ' True only for a recognized unit.
                        If PRM_TIMESTEPUNIT <> "" Then IsParsed = True
                    Case "timestep"
                        PRM_TIMESTEP = CDbl(Arguments(i))
                    Case "timeincrement"
                        PRM_TIMEINCREMENT = CDbl(Arguments(i))
                    Case "out"
                        PRM_OUTDIR = Arguments(i)
                    Case "bandwidth"
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        ' A list of any other length is ignored and the bandwidths keep their
                        ' previous values.
                        If ParameterArray.GetUpperBound(0) = 2 Then
                            bandwidth(0) = CDbl(ParameterArray(0))
                            bandwidth(1) = CDbl(ParameterArray(1))
                            bandwidth(2) = CDbl(ParameterArray(2))
                        End If
                    Case "cellsize"
                        PRM_CELLSIZE = CDbl(Arguments(i))
                    Case "scalingfactor"
                        PRM_SCALAR = CDbl(Arguments(i))
                    Case "kernel"
                        ' The kernel is upper-cased so it can be matched regardless of case; only
                        ' GAUSSIAN and QUARTIC are accepted later when configuring the KDE.
                        PRM_KERNEL = Arguments(i).ToUpper
                        If Not PRM_KERNEL = "GAUSSIAN" And Not PRM_KERNEL = "QUARTIC" Then
                            G_ERROR = True
                            MsgLog.AddMessage("Kernel type is not recognized.", SEMessageType.mtError)
                        End If
                    Case Else
                        ' An unknown argument only produces a warning and does not set G_ERROR.
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If G_ERROR Then Exit Sub

            Dim db As New DB.UTADO

            Try
                ' A missing input file is logged as a plain message, and "Processing complete." is
                ' still reported below.
                If Not IO.File.Exists(PRM_INPUT) Then
                    MsgLog.AddMessage("The specified input database does not exist.", SEMessageType.mtMessage)
                Else
                    db.ConnectAccess(PRM_INPUT)

                    Dim TagList() As String
                    TagList = db.UniqueValueList(PRM_TABLE, PRM_UIDFIELD)

                    If TagList Is Nothing Then
                        MsgLog.AddMessage("Could not obtain list of unique values from the specified table and unique ID field.", SEMessageType.mtMessage)
                        Exit Sub
                    End If

                    ' summary.csv is created, or overwritten, in the output directory. The Finally
                    ' block closes the file even if processing throws.
                    Dim fp As New IO.FileStream(PRM_OUTDIR & "\summary.csv", IO.FileMode.Create)
                    Dim sw As New IO.StreamWriter(fp)
                    Try
                    sw.WriteLine(PRM_UIDFIELD & "," & "TIME" & "," & "PNTCNT" & "," & "DENSITY")
                    Dim TagIndex As Integer
                    Dim lor As Geometry.UTLocationTimeSeriesData
                    For TagIndex = 0 To TagList.GetUpperBound(0)
                        ' Loads one individual's points. The window logic below depends on
                        ' ItemDate rising with the index.
                        lor = db.GetLocationTimeSeries(PRM_TABLE, PRM_UIDFIELD, TagList(TagIndex), PRM_XFIELD, PRM_YFIELD, PRM_DATETIMEFIELD, False, "")
                        If lor.Count > 0 Then
                            Dim currentTime As DateTime
                            Dim startTime As DateTime
                            Dim stopTime As DateTime
                            Dim startIndex As Integer
                            currentTime = lor.ItemDate(0)
                            stopTime = lor.ItemDate(lor.Count - 1)
                            Dim targetTime As DateTime
                            Dim [index] As Integer
                            ' Points up to one full time step after the first fix get no row,
                            ' because their look-back window would not be complete. Example: with
                            ' a step of 2 and unit h, and fixes at 08:00, 09:00, 10:00 and 11:00,
                            ' targetTime is 10:00. The loop skips the first three points, so the
                            ' first row is written for 11:00.
                            targetTime = DateAdd(TimeUnit, PRM_TIMESTEP, currentTime)
                            startIndex = 0
                            index = 0
                            Do While index < lor.Count AndAlso lor.ItemDate(index) <= targetTime
                                index += 1
                            Loop
                            For [index] = index To lor.Count - 1
                                currentTime = lor.ItemDate(index)
                                ' The window is [currentTime − step, currentTime). For the 11:00
                                ' fix above it spans 09:00 to just before 11:00.
                                startTime = DateAdd(TimeUnit, -PRM_TIMESTEP, currentTime)
                                Dim el As New AOAnalysis.UTCoordinateCollection(False, 1000)
                                Dim count As Integer
                                count = count + 1
                                Dim j As Integer
                                ' Scans only the earlier points, starting at startIndex. The
                                ' current point and any point with the same timestamp are excluded
                                ' by the strict comparison. Points older than the window move
                                ' startIndex forward, so later iterations skip them. In the
                                ' example, the 08:00 fix falls outside, and 09:00 and 10:00 are
                                ' added with weight 1.
                                For j = startIndex To [index] - 1
                                    If lor.ItemDate(j) >= startTime Then
                                        If lor.ItemDate(j) < currentTime Then
                                            el.AddCoordinate(lor.ItemX(j), lor.ItemY(j), 1)
                                        End If
                                    Else
                                        startIndex = j
                                    End If
                                Next
                                ' A point with no earlier fixes in its window produces no CSV row.
                                If el.Count > 0 Then
                                    Dim KDE As New AOAnalysis.RTKDE
                                    KDE.SetBandwidth(bandwidth(0), bandwidth(1), bandwidth(2))
                                    KDE.SetCellSize(PRM_CELLSIZE)
                                    KDE.SetInput(el)
                                    ' With Normalize off, the density is not normalized by the
                                    ' KDE, and SetMultiplier applies the scaling factor (default
                                    ' 1,000,000) instead.
                                    KDE.Normalize = False
                                    If PRM_KERNEL = "GAUSSIAN" Then
                                        KDE.SetKernelType(SE_KERNEL_TYPE.GAUSSIAN)
                                    ElseIf PRM_KERNEL = "QUARTIC" Then
                                        KDE.SetKernelType(SE_KERNEL_TYPE.QUARTIC)
                                    End If
                                    KDE.SetMultiplier(PRM_SCALAR)
                                    Dim density As Double
                                    ' Evaluates the surface from the window's points at the
                                    ' current fix's location, so each density measures how much
                                    ' earlier use surrounds that position.
                                    density = KDE.PointDensityEstimate(lor.ItemX(index), lor.ItemY(index))
                                    ' The row holds the ID, the fix time, the number of window
                                    ' points and the density, matching the header written above.
                                    sw.WriteLine(TagList(TagIndex) & "," & CStr(lor.ItemDate(index)) & "," & CStr(el.Count) & "," & CStr(density))
                                    Dim j2 As Integer
                                    ' Copies the KDE's own messages into the command log so its
                                    ' warnings reach the user.
                                    For j2 = 0 To KDE.MsgLog.MessageCount - 1
                                        MsgLog.AddMessage(KDE.MsgLog.MessageText(j2), KDE.MsgLog.MessageType(j2))
                                    Next
                                End If
                            Next
                        End If
                        ' Clears the series before the next ID is loaded, and flushes the writer
                        ' so each individual's rows reach disk as it completes.
                        lor.Clear()
                        sw.Flush()
                    Next
                    Finally
                    sw.Close()
                    sw = Nothing
                    fp.Close()
                    fp = Nothing
                    End Try
                End If

                MsgLog.AddMessage("Processing complete.", SEMessageType.mtMessage)
            Catch ex As Exception
                G_ERROR = True
                ' Any failure sets G_ERROR. In debug mode the error is shown; otherwise it is
                ' rethrown to the caller.
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try

        End Sub

#End Region

    End Class
End Namespace
