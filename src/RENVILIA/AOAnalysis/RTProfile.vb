' Builds a profile of raster values along one row or one column for every band and hands it to R
' as a matrix named rasterprofile. It can save that matrix to a file, and it draws a PNG line plot
' that is written to the output document. The Row or Column property picks the line, SetInput
' supplies the RTRasterReader, and SetOutput gives an optional save path. Calculate then checks
' these, fills the matrix with cell-centre coordinates and band values, and runs the R code.
' Problems are reported through MsgLog or the global error flags.
Option Strict On

Namespace RENVILIA.AOAnalysis

    ' --------------------------------------------------------
    ' Class RTProfile
    ' --------------------------------------------------------
    Friend Class RTProfile

        ' --------------------------------------------------------
        ' inherit
        ' --------------------------------------------------------
        Inherits BTProgressMonitor

        ' --------------------------------------------------------
        ' private vars
        ' --------------------------------------------------------
        Private RR As RTRasterReader
        ''' <summary>
        ''' Zero-based column and row indexes; only the one that matches the active flag is read.
        ''' </summary>
        Private c As Integer
        Private r As Integer
        ''' <summary>
        ''' At most one of bRow and bCol is True, because the last of Row or Column to be set
        ''' decides the profile direction.
        ''' </summary>
        Private bRow As Boolean = False
        Private bCol As Boolean = False
        ''' <summary>
        ''' An empty path means the profile is not saved to a file.
        ''' </summary>
        Private sFullPath As String = ""

        ' --------------------------------------------------------
        ' constructor
        ' --------------------------------------------------------
        Friend Sub New()
        End Sub

        ' --------------------------------------------------------
        ' variable input and options; (sub)procedures
        ' --------------------------------------------------------
        Friend Sub SetInput(ByVal RasterReader As RTRasterReader)
            If Not RasterReader Is Nothing Then
                RR = RasterReader
            Else
                MsgLog.AddMessage("The input raster could not " & _
                    "be read (null RasterReader).", _
                    SEMessageType.mtError)
            End If
        End Sub

        Friend Sub SetOutput(ByVal FullPath As String)
            sFullPath = FullPath
        End Sub

        Friend WriteOnly Property Row() As Integer
            Set(ByVal value As Integer)
                ' Converts the 1-based row to a 0-based index, so 1 becomes 0 and 0 becomes -1,
                ' which Calculate rejects.
                r = value - 1
                bRow = True
                bCol = False
            End Set
        End Property

        Friend WriteOnly Property Column() As Integer
            Set(ByVal value As Integer)
                c = value - 1
                bCol = True
                bRow = False
            End Set
        End Property

        ' --------------------------------------------------------
        ' main 
        ' --------------------------------------------------------
        Friend Function Calculate() As Boolean
            ' Stops at once if an earlier step has already set the global error flag.
            If G_ERROR Then Return False
            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been " & _
                    "correctly defined, or could not be read.", _
                    SEMessageType.mtError)
                Return False
            End If
            ' Both indexes are checked, so a value below 1 given for either Row or Column is
            ' refused.
            If c < 0 Or r < 0 Then
                MsgLog.AddMessage("An invalid row or column was " & _
                    "specified.", SEMessageType.mtError)
                Return False
            End If

            ' progress
            StatusMessage = "Profiling..."
            InformProgress(0)

            ' determine number of cells
            Dim iNumCells As Integer
            ' A row profile has one value per column, and a column profile has one value per row.
            If bRow Then
                iNumCells = RR.Columns
            ElseIf bCol Then
                iNumCells = RR.Rows
            End If

            ' declare variables
            Dim RPX(,) As Double  ' raster profile coordinates
            Dim i As Integer
            Dim bNoData(iNumCells - 1) As Boolean
            Dim dVals(iNumCells - 1) As Double

            Try
                ' redim array
                ReDim RPX(iNumCells - 1, RR.BandCount + 1)

                ' set the x coordinates
                If bRow Then
                    ' Example: XMin 100 and cell size 10 give x values 105, 115, 125 and so on,
                    ' all at the y of the chosen row's centre.
                    RPX(0, 0) = RR.XMin + (RR.CellSizeX / 2)
                    RPX(0, 1) = RR.YMax - (RR.CellSizeX / 2) - r * RR.CellSizeY
                    For i = 1 To iNumCells - 1
                        RPX(i, 0) = RPX(0, 0) + i * RR.CellSizeX
                        RPX(i, 1) = RPX(0, 1)
                    Next
                Else
                    RPX(0, 0) = RR.XMin + (RR.CellSizeX / 2) + c * RR.CellSizeX
                    ' A column profile starts at the top row, where its values are read from,
                    ' and its y values decrease with i.
                    RPX(0, 1) = RR.YMax - (RR.CellSizeX / 2)
                    For i = 1 To iNumCells - 1
                        RPX(i, 0) = RPX(0, 0)
                        RPX(i, 1) = RPX(0, 1) - i * RR.CellSizeY
                    Next
                End If

                ' set the raster values
                For b As Integer = 0 To RR.BandCount - 1

                    ' set the band index; must be the first thing to do 
                    RR.BandIndex = b

                    ' read row or column
                    If bRow Then
                        RR.ReadOneRow(dVals, bNoData, r)
                    ElseIf bCol Then
                        RR.ReadOneColumn(dVals, bNoData, c)
                    End If

                    ' set the y coordinates
                    For i = 0 To iNumCells - 1
                        ' NoData cells get -9999 instead of a read value.
                        If bNoData(i) Then
                            RPX(i, b + 2) = -9999
                        Else
                            RPX(i, b + 2) = dVals(i)
                        End If
                    Next
                Next

                ' create and send object to R; code is embedded
                If Not G_RI.SetSymbol("rasterprofile", RPX, "-9999") Then
                    Return False
                End If

                ' write file to specified path
                If sFullPath <> "" Then
                    ' Backslashes are doubled and double quotes escaped so the path stays valid
                    ' inside an R string literal.
                    If Not G_RI.EvaluateNoReturn("save(rasterprofile, file=""" & sFullPath.Replace("\", "\\").Replace("""", "\""") & """)") Then
                        Return False
                    End If
                End If

                ' set image name
                Dim sImageName As String = G_GUI_CMDFRM.OutputWriter.GetTempImageNameRoot + ".png"
                ' The same escaping is applied because the folder is placed inside the R png
                ' filename string.
                Dim sNormalFolder As String = G_GUI_CMDFRM.OutputWriter.OutputFolder.Replace("\", "\\").Replace("""", "\""")

                ' prepare the code for the plot
                Dim RS(7) As String
                RS(0) = "cols <- c(""blue"",""green3"",""red"",""orange"",""purple"",""grey50"",""pink"")"
                RS(1) = "png(filename = """ & sNormalFolder & "\\" & sImageName & """, width = 600, height = 400)"
                RS(2) = "par(mar = c(4.2, 4.2, 1, 0.5))"
                ' In a column profile the first and last x values are equal, so the plot runs
                ' along y; otherwise it runs along x.
                RS(3) = "if (rasterprofile[1,1]==rasterprofile[length(rasterprofile[,1]),1]) { rpx <- rasterprofile[,2] } else { rpx <- rasterprofile[,1] }"
                ' Draws empty axes whose y range covers all band columns (column 3 onward in R's
                ' 1-based indexing), ignoring NA.
                RS(4) = "plot(rpx,rasterprofile[,3],type=""n"",main="""",ylim=range(rasterprofile[,c(3:length(rasterprofile[1,]))], na.rm=T),xlab=""space"",ylab=""raster value"")"
                ' Draws one coloured line per band, using the seven-colour palette defined in
                ' RS(0).
                RS(5) = "for (i in 3:length(rasterprofile[1,])){ lines(rpx,rasterprofile[,i],col=cols[i-2]) }"
                ' A legend is drawn only when there is more than one band, that is, more than
                ' three matrix columns.
                RS(6) = "if (length(rasterprofile[1,])>3) { legend(""topright"",lty=1,col=cols[1:(length(rasterprofile[1,])-2)],legend=c(1:(length(rasterprofile[1,])-2)),title=""band"") }"
                ' Closing the device finishes writing the PNG file before WriteImage references
                ' it.
                RS(7) = "dev.off()"

                ' send the code to R
                G_RI.EvaluateNoReturn(RS)

                ' write figure to html
                If bRow Then
                    ' The title adds 1 back, so it shows the same 1-based index that was set.
                    G_GUI_CMDFRM.OutputWriter.WriteImage(sImageName, "Profile of raster values (row: " & CStr(r + 1) & ")")
                Else
                    G_GUI_CMDFRM.OutputWriter.WriteImage(sImageName, "Profile of raster values (column: " & CStr(c + 1) & ")")
                End If

            Catch ex As Exception
                ' Errors set the global flag. In debug mode they are shown; otherwise they are
                ' rethrown to the caller.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Runs on success and on error alike, clearing the status text and the progress.
                StatusMessage = ""
                InformProgress(0)
            End Try

            ' return true
            Return True

        End Function

    End Class

End Namespace
