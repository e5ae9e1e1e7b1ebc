' Reads point features, drops repeated coordinate pairs, and hands the X and Y values to R's
' deldir package to build a Delaunay triangulation, a Dirichlet tessellation, or both. Each
' resulting segment is written as a two-point polyline into its own output feature class. Callers
' set the input and at least one output through the write-only properties, may set UseSelected and
' SetExtent, and then call Calculate. The R session carries state between steps through the
' globals x, y, tmpdd, tmp1 and tmp2, so each evaluation depends on the ones before it. Progress
' and status go through the inherited StatusMessage and InformProgress.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.DevTools

Namespace RENVILIA.AOAnalysis
    Friend Class R_Deldir
        Inherits BTProgressMonitor


#Region "Class Level Declarations"
        ''' <summary>
        ''' Only the X and Y of each input shape are read; features whose shape is Nothing are
        ''' skipped.
        ''' </summary>
        Private FCIIn As UTFeatureClassInterface
        Private FCIDel As UTFeatureClassInterface
        Private FCIDir As UTFeatureClassInterface
        ''' <summary>
        ''' These flags are set only by the output setters, and Calculate refuses to run unless at
        ''' least one is True.
        ''' </summary>
        Private bDelaunay As Boolean = False
        Private bDirichlet As Boolean = False

        ''' <summary>
        ''' True only after SetExtent has accepted a box; it makes Calculate pass rw to deldir.
        ''' </summary>
        Private bExtent As Boolean = False

        ''' <summary>
        ''' Copied to FCIIn.UseSelectedFeaturesOnly at the start of Calculate, so it must be set
        ''' before that call.
        ''' </summary>
        Private bUseSel As Boolean = False

        ''' <summary>
        ''' Kept in the order deldir's rw argument takes them: xmin, xmax, ymin, ymax.
        ''' </summary>
        Private BXMin As Double
        Private BXMax As Double
        Private BYMin As Double
        Private BYMax As Double
#End Region


        ''' <summary>
        ''' Nothing is ignored, so any input set earlier stays in place.
        ''' </summary>
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Value Is Nothing Then Return
                FCIIn = Value
            End Set
        End Property

        ''' <summary>
        ''' A non-Nothing value both stores the target and enables Delaunay output, and nothing here
        ''' turns that output off again on the same instance.
        ''' </summary>
        Friend WriteOnly Property OutputDelaunayFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Value Is Nothing Then Return
                FCIDel = Value
                bDelaunay = True
            End Set
        End Property

        Friend WriteOnly Property OutputDirichletFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Value Is Nothing Then Return
                FCIDir = Value
                bDirichlet = True
            End Set
        End Property

        Friend Property UseSelected() As Boolean
            Get
                Return bUseSel
            End Get
            Set(ByVal Value As Boolean)
                bUseSel = Value
            End Set
        End Property

        ''' <summary>
        ''' The box is kept only when it has positive width and height. For example, XMin=5 and
        ''' XMax=5 is silently rejected, and the earlier extent, or none, stays in effect.
        ''' </summary>
        Friend Sub SetExtent(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double)
            If (XMin < XMax And YMin < YMax) Then
                BXMin = XMin
                BXMax = XMax
                BYMin = YMin
                BYMax = YMax
                bExtent = True
            End If
        End Sub

        ''' <summary>
        ''' Returns the number of features written to both outputs combined. Validation, cursor and
        ''' R failures leave through Exit Function, which returns 0, while a missing deldir package
        ''' returns -1.
        ''' </summary>
        Friend Function Calculate() As Integer
            If FCIIn Is Nothing Then
                MsgLog.AddMessage("The input feature class has not been set.", SEMessageType.mtError)
                ErrorCode = 2
                Exit Function
            End If

            If bDirichlet = False And bDelaunay = False Then
                MsgLog.AddMessage("The output feature class has not been specified.", SEMessageType.mtError)
                ErrorCode = 3
                Exit Function
            End If

            Dim bPointFound As Boolean
            Dim ptCurr As IPoint
            Dim polyline As IPolyline
            Dim tmppoint1 As IPoint
            Dim tmppoint2 As IPoint
            Dim dblTemp(,), dblExtent() As Double
            Dim XTemp, YTemp As Double
            Dim lTemp As Integer

            Dim cnt1, cnt2, cntFeat As Integer
            Dim fBuff As IFeatureBuffer = Nothing
            Dim f As IFeature
            Dim c As IFeatureCursor

            Dim dblX() As Double = Nothing
            Dim dblY() As Double = Nothing

            dblTemp = Nothing
            dblExtent = Nothing

            Try

                StatusMessage = "Calculating..."
                InformProgress(10)

                ' The selection mode is set before the cursor is requested, so GetFeatureCursor
                ' reads the intended set of features.
                FCIIn.UseSelectedFeaturesOnly = bUseSel
                ' This count sizes the coordinate arrays as an upper bound. Fewer than three
                ' features stops the run, because deldir needs at least three points.
                lTemp = FCIIn.FeatureClass.FeatureCount(Nothing)
                If lTemp = 0 Then
                    MsgLog.AddMessage("There are no points in the specified input feature class.", SEMessageType.mtError)
                    Exit Function
                ElseIf lTemp < 3 Then
                    MsgLog.AddMessage("There are less than 3 points to work with in the specified input feature class (no calculation possible).", SEMessageType.mtError)
                    Exit Function
                End If

                c = FCIIn.GetFeatureCursor(Nothing)

                ReDim dblX(0 To lTemp - 1)
                ReDim dblY(0 To lTemp - 1)

                If c Is Nothing Then
                    MsgLog.AddMessage("Could not obtain the input data (no feature cursor).", SEMessageType.mtError)
                    ErrorCode = 6
                    Exit Function
                End If

                cnt1 = 0

                Try
                f = c.NextFeature
                Do While Not f Is Nothing
                    ptCurr = f.Shape

                    If Not ptCurr Is Nothing Then
                        XTemp = ptCurr.X
                        YTemp = ptCurr.Y

                        'Check to see if a duplicate coordinate pair is already in the list
                        bPointFound = False
                        ' Exact equality is checked against the unique points kept so far, so
                        ' points that differ by any amount are both kept. For example, (1,2),
                        ' (3,4), (1,2) leaves cnt1=2.
                        For cnt2 = 0 To cnt1 - 1
                            If dblX(cnt2) = XTemp And dblY(cnt2) = YTemp Then
                                bPointFound = True
                                Exit For
                            End If
                        Next

                        'If this is a unique coordinate pair then add it to the list
                        If bPointFound = False Then
                            dblX(cnt1) = XTemp
                            dblY(cnt1) = YTemp
                            cnt1 += 1
                        End If
                    End If

                    ' Each feature is released before the next one is fetched, and the Finally
                    ' below releases the last one even if the loop throws.
                    ReleaseCOMObject(f)
                    f = c.NextFeature
                Loop
                Finally
                    ReleaseCOMObject(f)
                    ReleaseCOMObject(c)
                End Try

                ' Trims the arrays to the unique points, so R receives no zero-filled slots that
                ' would act as extra points at the origin.
                If cnt1 < lTemp Then
                    ReDim Preserve dblX(0 To cnt1 - 1)
                    ReDim Preserve dblY(0 To cnt1 - 1)
                End If

                InformProgress(20)
                Application.DoEvents()

                ' This check returns -1 rather than 0, so callers can tell a missing package apart
                ' from other failures.
                If Not G_RI.IsRLibraryInstalled("deldir") Then
                    MsgLog.AddMessage("The deldir library does not appear to be installed in R. Please install it and rerun this command.", SEMessageType.mtError)
                    G_ERROR = True
                    Return -1
                End If

                ' x and y become R globals that the deldir call below reads by name.
                If (G_RI.SetSymbol("x", dblX, "") = False OrElse G_RI.SetSymbol("y", dblY, "") = False) Then Exit Function

                Application.DoEvents()

                ' InvariantCulture keeps a dot as the decimal separator. A comma culture would
                ' turn 1234.5 into "1234,5", which R would read as two arguments.
                If bExtent Then
                    If G_RI.EvaluateNoReturn("require(deldir);" & "tmpdd <- deldir(x, y, rw=c(" & BXMin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & BXMax.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & BYMin.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", " & BYMax.ToString(System.Globalization.CultureInfo.InvariantCulture) & "))") = False Then Exit Function
                Else
                    If G_RI.EvaluateNoReturn("require(deldir);" & "tmpdd <- deldir(x, y)") = False Then Exit Function
                End If

                InformProgress(50)
                Application.DoEvents()

                If bDelaunay Then
                    ' Columns 1 to 4 of delsgs hold x1, y1, x2, y2 for each segment, so each row
                    ' of dblTemp becomes one polyline. delsgs is a data frame, which GetSymbol does
                    ' not read, so the columns are bound into a plain numeric matrix as for dirsgs.
                    If G_RI.EvaluateNoReturn("tmp1 <- cbind(tmpdd$delsgs[,1], tmpdd$delsgs[,2], tmpdd$delsgs[,3], tmpdd$delsgs[,4])") = False Then Exit Function
                    ReDim dblTemp(0, 0)
                    ' Read as doubles: whole-number coordinates would otherwise come back as an
                    ' integer matrix, which dblTemp cannot hold.
                    If G_RI.GetSymbol("tmp1", dblTemp, True) = False Then Exit Function

                    Try
                        ' An edit session and load-only mode wrap a buffered insert cursor
                        ' (Insert(True)), so Flush must run before load-only mode and editing are
                        ' stopped.
                        FCIDel.StartEditing()

                        FCIDel.StartLoadOnlyMode()
                        fBuff = FCIDel.FeatureClass.CreateFeatureBuffer
                        c = FCIDel.FeatureClass.Insert(True)

                        ' Each row of tmp1 becomes one polyline, and cntFeat counts it.
                        For cnt1 = 0 To dblTemp.GetUpperBound(0)
                            tmppoint1 = New PointClass
                            tmppoint2 = New PointClass
                            polyline = New PolylineClass

                            tmppoint1.PutCoords(dblTemp(cnt1, 0), dblTemp(cnt1, 1))
                            tmppoint2.PutCoords(dblTemp(cnt1, 2), dblTemp(cnt1, 3))

                            polyline.FromPoint = tmppoint1
                            polyline.ToPoint = tmppoint2
                            fBuff.Shape = polyline
                            c.InsertFeature(fBuff)
                            cntFeat += 1
                        Next

                        c.Flush()
                        FCIDel.StopLoadOnlyMode()
                        FCIDel.StopEditing()


                    Catch exc As Exception
                        ' Stopping load-only mode and editing is wrapped in a Try that swallows
                        ' errors, so a second failure cannot hide the first. In debug the error is
                        ' shown and the run carries on; otherwise it is rethrown to the outer
                        ' handler.
                        G_ERROR = True
                        Try
                            FCIDel.StopLoadOnlyMode()
                            FCIDel.StopEditing()
                        Catch
                        End Try
                        If G_DEBUG Then ShowErrorMessage(exc) Else Throw
                    Finally
                        ' fBuff and c are reused by the Dirichlet block, so they are released
                        ' here.
                        ReleaseCOMObject(fBuff)
                        ReleaseCOMObject(c)
                    End Try
                End If
                InformProgress(80)
                Application.DoEvents()

                If bDirichlet Then
                    ' dirsgs rows also hold x1, y1, x2, y2 in their first four columns, here for
                    ' the Dirichlet edges clipped to the rectangular window rw.
                    If G_RI.EvaluateNoReturn("tmp2 <- cbind(tmpdd$dirsgs[,1][], tmpdd$dirsgs[,2][], tmpdd$dirsgs[,3][], tmpdd$dirsgs[,4][])") = False Then Exit Function
                    ReDim dblTemp(0, 0)
                    If G_RI.GetSymbol("tmp2", dblTemp, True) = False Then Exit Function
                    ' rw is read back from R, so the frame matches the window deldir actually
                    ' used, including its own default when SetExtent was not called.
                    ReDim dblExtent(0)
                    ' G_ERROR is saved and cleared, so only a failure in Evaluate_VectorDouble is
                    ' detected here. On failure the Delaunay count so far is returned; otherwise
                    ' the earlier value is restored.
                    Dim bPrevError As Boolean = G_ERROR
                    G_ERROR = False
                    dblExtent = G_RI.Evaluate_VectorDouble("tmpdd$rw")
                    If G_ERROR Then Return cntFeat
                    G_ERROR = bPrevError

                    Try

                        FCIDir.StartEditing()

                        FCIDir.StartLoadOnlyMode()
                        fBuff = FCIDir.FeatureClass.CreateFeatureBuffer
                        c = FCIDir.FeatureClass.Insert(True)

                        For cnt1 = 0 To dblTemp.GetUpperBound(0)
                            tmppoint1 = New PointClass
                            tmppoint2 = New PointClass
                            polyline = New PolylineClass

                            tmppoint1.PutCoords(dblTemp(cnt1, 0), dblTemp(cnt1, 1))
                            tmppoint2.PutCoords(dblTemp(cnt1, 2), dblTemp(cnt1, 3))

                            polyline.FromPoint = tmppoint1
                            polyline.ToPoint = tmppoint2
                            fBuff.Shape = polyline
                            c.InsertFeature(fBuff)
                            cntFeat += 1
                        Next

                        ' Four extra segments outline rw as a closed rectangle, using dblExtent as
                        ' (xmin, xmax, ymin, ymax). With rw=(0,10,0,5) they run (0,0)-(0,5),
                        ' (0,5)-(10,5), (10,5)-(10,0) and (10,0)-(0,0).
                        tmppoint1 = New PointClass
                        tmppoint2 = New PointClass
                        polyline = New PolylineClass

                        tmppoint1.PutCoords(dblExtent(0), dblExtent(2))
                        tmppoint2.PutCoords(dblExtent(0), dblExtent(3))

                        polyline.FromPoint = tmppoint1
                        polyline.ToPoint = tmppoint2
                        fBuff.Shape = polyline
                        c.InsertFeature(fBuff)
                        cntFeat += 1

                        tmppoint1 = New PointClass
                        tmppoint2 = New PointClass
                        polyline = New PolylineClass

                        tmppoint1.PutCoords(dblExtent(0), dblExtent(3))
                        tmppoint2.PutCoords(dblExtent(1), dblExtent(3))

                        polyline.FromPoint = tmppoint1
                        polyline.ToPoint = tmppoint2
                        fBuff.Shape = polyline
                        c.InsertFeature(fBuff)
                        cntFeat += 1

                        tmppoint1 = New PointClass
                        tmppoint2 = New PointClass
                        polyline = New PolylineClass

                        tmppoint1.PutCoords(dblExtent(1), dblExtent(3))
                        tmppoint2.PutCoords(dblExtent(1), dblExtent(2))

                        polyline.FromPoint = tmppoint1
                        polyline.ToPoint = tmppoint2
                        fBuff.Shape = polyline
                        c.InsertFeature(fBuff)
                        cntFeat += 1

                        tmppoint1 = New PointClass
                        tmppoint2 = New PointClass
                        polyline = New PolylineClass

                        tmppoint1.PutCoords(dblExtent(1), dblExtent(2))
                        tmppoint2.PutCoords(dblExtent(0), dblExtent(2))

                        polyline.FromPoint = tmppoint1
                        polyline.ToPoint = tmppoint2
                        fBuff.Shape = polyline
                        c.InsertFeature(fBuff)
                        cntFeat += 1

                        ' The same order as the Delaunay block applies: Flush first, then stop
                        ' load-only mode, then stop editing.
                        c.Flush()
                        FCIDir.StopLoadOnlyMode()
                        FCIDir.StopEditing()
                    Catch exc As Exception
                        G_ERROR = True
                        Try
                            FCIDir.StopLoadOnlyMode()
                            FCIDir.StopEditing()
                        Catch
                        End Try
                        If G_DEBUG Then ShowErrorMessage(exc) Else Throw
                    Finally
                        ReleaseCOMObject(fBuff)
                        ReleaseCOMObject(c)
                    End Try
                End If

                ' Sums both outputs and the frame. For example, 12 Delaunay segments plus 20
                ' Dirichlet segments plus 4 frame edges gives 36.
                Return cntFeat

            Catch exc As Exception
                G_ERROR = True
                ' In debug the error is only shown, and the function falls through to return 0.
                If G_DEBUG Then ShowErrorMessage(exc) Else Throw
            Finally
                ' Runs on every exit path, including the early Exit Function and Return -1, so
                ' status and progress are always reset.
                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function

    End Class
End Namespace
