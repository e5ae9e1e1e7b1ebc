' Fills a new single-band integer raster with a Julia set escape-time image. Each cell's
' coordinates seed the iteration z -> z² + c, where c is built from two parameters, and the cell
' stores ten times the number of steps taken to escape. The output path, extent, cell size and
' parameters are set before Calculate runs. Calculate opens an RTRasterWriter, fills its pixel
' blocks window by window, writes each block back, and then computes statistics and a histogram.
' Defaults are c = -0.7 - 0.4i over the square -2 to 2 with a cell size of 0.0025.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
Friend Class RTFractalJuliaSet
    Inherits BTProgressMonitor
    Private RW As RTRasterWriter
    Private sOutpath As String = ""
    Private sDir As String = ""
    Private sPrefix As String = ""
    Private EXMin, EXMax, EYMin, EYMax, Res As Double
    Private pSR As ISpatialReference = Nothing
    Private ParamA, ParamB As Double
    Friend Sub New()
        ParamA = -0.7
        ParamB = -0.4
        EXMin = -2
        EXMax = 2
        EYMin = -2
        EYMax = 2
        Res = 0.0025
    End Sub
    Friend Sub SetOutput(ByVal sFullPath As String)
        sOutpath = sFullPath
    End Sub
    Friend Sub SetOutput(ByVal FolderPath As String, ByVal Prefix As String)
        sDir = FolderPath
        sPrefix = Prefix
    End Sub
    ''' <summary>
    ''' Each bound is accepted only when it lies strictly between -2 and 2; otherwise the previous
    ''' value stays.
    ''' </summary>
    Friend Sub SetLimits(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double)
        If XMin < 2 AndAlso XMin > -2 Then EXMin = XMin
        If XMax > -2 AndAlso XMax < 2 Then EXMax = XMax
        If YMin < 2 AndAlso YMin > -2 Then EYMin = YMin
        If YMax > -2 AndAlso YMax < 2 Then EYMax = YMax
    End Sub
    ''' <summary>
    ''' Zero and negative sizes are ignored.
    ''' </summary>
    Friend WriteOnly Property CellSize() As Double
        Set(ByVal Value As Double)
            If Value > 0 Then Res = Value
        End Set
    End Property
    Friend Sub SetParameters(ByVal ParameterA As Double, ByVal ParameterB As Double)
        ParamA = ParameterA
        ParamB = ParameterB
    End Sub
    Friend Function Calculate() As Boolean
        Try
            Dim i, j As Integer
            Dim fACtr As Double
            Dim C As Integer
            Dim MaxStep As Integer = 80
            ' With the defaults, 4 / 0.0025 gives 1600 columns and 1600 rows, which is 2.56
            ' million cells.
            Dim lCols As Integer = CInt((EXMax - EXMin) / Res)
            Dim lRows As Integer = CInt((EYMax - EYMin) / Res)
            Dim lTargetCount As Integer
            ' The product is taken as Long so it cannot overflow Integer before the comparison.
            If CLng(lRows) * lCols > 100000000 Then
                MsgLog.AddMessage("The specified resolution is too fine and results in a raster with over 100 million pixels. Please specify a larger resolution or a smaller extent.", SEMessageType.mtError)
                Return False
            End If
            Dim pPB As IPixelBlock3
            Dim XXold, YYold As Double
            Dim XX, YY As Double
            Dim XXtrans, YYtrans As Double
            Dim rNumberOfIterations As Integer
            Dim dTarget As Double
            Dim pPTTarget As rstPixelType = rstPixelType.PT_LONG
            Dim o As Object
            ' Without a spatial reference, the output gets an unknown coordinate system.
            If pSR Is Nothing Then pSR = New UnknownCoordinateSystemClass
            RW = New RTRasterWriter(MsgLog)
            RW.OpenRasterDataset(sOutpath, pPTTarget, 1, Res, Res, lRows, lCols, EXMin, EYMin, pSR)
            If G_ERROR = True Then Return False
            MyBase.StatusMessage = "Calculating..."

            For j = 0 To RW.WriterWindowCount - 1
                pPB = RW.GetWriterWindow(j, False)
                ' o is the array for plane 0, indexed (column, row); it is put back into the block
                ' only after the whole window is filled.
                o = pPB.PixelData(0)
                If j = 0 Then
                    ' The first window's row count is used as the vertical stride when placing
                    ' later windows.
                    lTargetCount = RW.WriterWindowSizeRows
                End If
                For YTarget = 0 To RW.WriterWindowSizeRows - 1
                    C += 1
                    MyBase.InformProgress(Int(C * 100 / lRows))
                    ' Y is taken at the row's top edge, counted down from EYMax with the first
                    ' window's height as the offset per earlier window.
                    YYold = EYMax - (j * lTargetCount) * Res - YTarget * Res
                    For i = 0 To RW.WriterWindowSizeColumns - 1
                        ' X is the cell centre; with the defaults, column 0 gives -2 + 0.00125.
                        XXold = EXMin + (Res / 2.0) + i * Res
                        rNumberOfIterations = 0
                        dTarget = 0.0
                        XX = XXold
                        YY = YYold
                        Do
                            ' One step of z² + c in real arithmetic: (x + iy)² = x² - y² + 2ixy,
                            ' then A is added to the real part and B to the imaginary part.
                            XXtrans = XX ^ 2 - YY ^ 2 + ParamA
                            YYtrans = 2.0 * XX * YY + ParamB
                            dTarget = XXtrans ^ 2 + YYtrans ^ 2
                            XX = XXtrans
                            YY = YYtrans
                            rNumberOfIterations += 1
                            ' Stops after 80 steps or once |z|² reaches 4, the square of escape
                            ' radius 2.
                            If Not ((rNumberOfIterations < MaxStep) And (dTarget < 4.0)) Then
                                Exit Do
                            End If
                        Loop
                        ' Points still bounded after 80 steps get (80 + 1) * 10 = 810, above the
                        ' largest escape value of 800. An escape after 3 steps stores 30.
                        If dTarget < 4.0 Then
                            fACtr = (MaxStep + 1) * 10
                        Else
                            fACtr = rNumberOfIterations * 10
                        End If
                        o(i, YTarget) = fACtr
                    Next i
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Exit For
                    Else
                        System.Windows.Forms.Application.DoEvents()
                    End If
                Next YTarget

                ' On a cancel, the current window is not written and the loop ends, yet statistics
                ' are still computed and True is returned.
                If G_CANCEL_ALL_PROCESSING = True Then
                    Exit For
                End If
                pPB.PixelData(0) = o
                RW.WriteWindowPixelBlock(pPB)
            Next j
            o = Nothing
            RW.ComputeStatsAndHistogram(True)
            Return True
        Catch Ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(Ex)
            Else
                Throw
            End If
        Finally
            If RW IsNot Nothing Then
                RW.ReleaseCOMObjects()
            End If
            StatusMessage = ""
            MyBase.InformProgress(0)
        End Try
        ' Reached only when an exception was shown in debug mode instead of being rethrown.
        Return False
    End Function
End Class
End Namespace
