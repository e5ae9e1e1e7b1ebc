' Builds and runs an R script that renders one graph to an image file. Callers load data into
' named R symbols (SMEX, SMEY, LVL, EBAR and numbered PMPX/PMPY pairs) through the Set… methods
' and AddPointsToPlot, set style and layout properties, then call CreateGraph. CreateGraph picks
' an output name and calls MakeGraph, which assembles the command list in sRGCmds for the chosen
' graph type and sends it to R in one evaluation. CreateGraph then reports success from the file's
' write time. The has-data flags set while loading data decide which graphs MakeGraph will
' attempt, and a readable copy of the commands is logged and cleared after each run.
Imports System.IO

Namespace RENVILIA.R
Class R_SimpleGraph

    Inherits BTProgressMonitor

#Region "Class Constants"
    ''' <summary>
    ''' Target width for wrapped axis labels. AdjustLabelText searches for a space within 37
    ''' characters either side of this position, since Int(50 × 0.75) = 37.
    ''' </summary>
    Private Const MAX_LABEL_CHARS_PER_LINE As Integer = 50

    ''' <summary>
    ''' MakeGraph emits drawing commands for the XYPlot, BarPlot and Histogram kinds.
    ''' </summary>
    Friend Enum RGraphType
        XYPlot = 1
        BarPlot = 2
        BoxPlot = 3
        Histogram = 4
        Pie = 5
    End Enum

    ''' <summary>
    ''' The chosen type selects the R device function in MakeGraph (bmp, jpeg or png) and the
    ''' extension used for file names.
    ''' </summary>
    Friend Enum RGraphFileType
        jpg = 1
        bmp = 2
        png = 3
    End Enum

    ''' <summary>
    ''' MakeGraph passes the lowercased member name as lty, so each name must match an R line type
    ''' name; for example, DotDash becomes dotdash.
    ''' </summary>
    Friend Enum RLineTypes
        Blank = 0
        Solid = 1
        Dashed = 2
        Dotted = 3
        DotDash = 4
        LongDash = 5
        TwoDash = 6
    End Enum

#End Region

#Region "Class Variables"
    Private vResponse As Object
    Private sOutputFolder As String
    Private sOutputFile As String
    Private sFileExt As String
    Private bTempFile As Boolean
    ''' <summary>
    ''' Scratch holder for the command just built, reused for each step in MakeGraph.
    ''' </summary>
    Private sRCmd As String = ""
    Private sCmdHist As String = ""
    Private sXLab As String
    Private sYLab As String
    Private sMainTitle As String
    Private sSubTitle As String
    Private FileType As RGraphFileType
    Private PlotType As RGraphType
    Private lWidth As Integer
    Private lHeight As Integer
    Private byJPGQuality As Byte
    Private byPointSize As Byte
    ''' <summary>
    ''' Zero means R chooses the histogram breaks.
    ''' </summary>
    Private lHistBreaks As Integer = 0
    Private bHistAsFreq As Boolean = True
    ''' <summary>
    ''' Raw R text inserted right after the graphics device opens and before any plot call.
    ''' </summary>
    Private sPrePlotCommands As String = ""
    Private sPlotEqnLine As String = ""
    Private sPlotABLine As String = ""
    ''' <summary>
    ''' Human-readable log of the current run's commands, joined with &lt;br&gt; or line breaks.
    ''' MakeGraph writes it to the message log and empties it at the end of every run.
    ''' </summary>
    Private sRCmdSeq As String = ""
    Private bXAxisContinuous As Boolean
    Private bXAxisAsDate As Boolean
    ''' <summary>
    ''' Each of these four flags holds the result of the matching SetSymbol call, and MakeGraph uses
    ''' them to decide which graphs and extras it can draw.
    ''' </summary>
    Private bHasXData As Boolean
    Private bHasYData As Boolean
    Private bHasErrorBarData As Boolean
    Private bHasLevelData As Boolean
    Private bLabelXAxisAsMonths As Boolean
    Private bShowGrid As Boolean
    Private bShowErrorBars As Boolean
    Private bShowLines As Boolean
    Private bShowPoints As Boolean
    ''' <summary>
    ''' The PlotEqnLine and PlotABLine setters turn these on, and nothing in this class turns them
    ''' off again.
    ''' </summary>
    Private bPlotEqnLine As Boolean
    Private bPlotABLine As Boolean
    Private LType As RLineTypes = RLineTypes.Dotted
    Private sLineCol As String = "green4"
    Private sFillCol As String = "lightgreen"

    ''' <summary>
    ''' These fields track extra point series added by AddPointsToPlot. Index n of each style array
    ''' holds the pch, cex and colour text for the R symbols PMPXn and PMPYn, and lPMPCnt counts the
    ''' series stored so far.
    ''' </summary>
    Private bPlotManyPoints As Boolean
    Private aPMPPch() As String
    Private aPMPCex() As String
    Private aPMPCol() As String
    Private lPMPCnt As Integer = 0

    Private bHasLevels As Boolean

    ''' <summary>
    ''' Command list sent to R as one batch. MakeGraph resizes it to 101 empty slots (indices 0 to
    ''' 100) each run and fills it from index 0.
    ''' </summary>
    Private sRGCmds() As String

#End Region

#Region "Public properties"
    Friend Property OutputFolder() As String
        Get
            Return Me.sOutputFolder
        End Get
        Set(ByVal Value As String)
            ' A folder that does not exist is ignored and the previous folder kept, but the
            ' temporary-file flag is cleared either way.
            If System.IO.Directory.Exists(Value) Then Me.sOutputFolder = Value
            bTempFile = False
        End Set
    End Property

    Friend Property OutputFilename() As String
        Get
            Return Me.sOutputFile
        End Get
        Set(ByVal Value As String)
            ' Replaces any extension with the current file type's extension, so set OutputFileType
            ' first; setting the type afterwards clears the name again.
            Me.sOutputFile = GetOutputFileName(Value)
            bTempFile = False
        End Set
    End Property

    ''' <summary>
    ''' Cuts the name at its first dot and appends the current extension; with png selected,
    ''' result.data.txt becomes result.png. An empty name instead gets a fresh numbered name in the
    ''' output folder from GetUniqueGraphicName.
    ''' </summary>
    Private Function GetOutputFileName(name As String) As String
        If name.Length = 0 Then
            Return GetUniqueGraphicName(Me.sOutputFolder)
        Else
            Dim lIdx As Integer
            lIdx = InStr(name, ".")
            Dim strBaseName As String
            If lIdx > 0 Then
                strBaseName = Left(name, lIdx - 1)
            Else
                strBaseName = name
            End If
            Return strBaseName & "." & sFileExt
        End If


    End Function

    Friend Property OutputFileType() As RGraphFileType
        Get
            Return Me.FileType
        End Get
        Set(ByVal Value As RGraphFileType)
            Me.FileType = Value
            ' Each branch also clears the output name, so CreateGraph generates a new one with the
            ' matching extension instead of reusing a name with the old extension.
            Select Case Me.FileType
                Case RGraphFileType.jpg
                    Me.sFileExt = "jpg"
                    sOutputFile = ""
                Case RGraphFileType.bmp
                    Me.sFileExt = "bmp"
                    sOutputFile = ""
                Case RGraphFileType.png
                    Me.sFileExt = "png"
                    sOutputFile = ""
            End Select
        End Set
    End Property

    Friend Property GraphType() As RGraphType
        Get
            Return Me.PlotType
        End Get
        Set(ByVal Value As RGraphType)
            Me.PlotType = Value
        End Set
    End Property

    Friend Property ShowErrorBars() As Boolean
        Get
            Return Me.bShowErrorBars
        End Get
        Set(ByVal value As Boolean)
            Me.bShowErrorBars = value
        End Set
    End Property

    Friend Property ShowLines() As Boolean
        Get
            Return Me.bShowLines
        End Get
        Set(ByVal value As Boolean)
            Me.bShowLines = value
        End Set
    End Property

    Friend Property SetLineType() As RLineTypes
        Get
            Return Me.LType
        End Get
        Set(ByVal value As RLineTypes)
            Me.LType = value
        End Set
    End Property

    Friend Property SetLineColour() As String
        Get
            Return Me.sLineCol
        End Get
        Set(ByVal value As String)
            Me.sLineCol = value
        End Set
    End Property

    Friend Property SetFillColour() As String
        Get
            Return Me.sFillCol
        End Get
        Set(ByVal value As String)
            Me.sFillCol = value
        End Set
    End Property

    Friend Property ShowPoints() As Boolean
        Get
            Return Me.bShowPoints
        End Get
        Set(ByVal value As Boolean)
            Me.bShowPoints = value
        End Set
    End Property

    Friend Property ShowGrid() As Boolean
        Get
            Return Me.bShowGrid
        End Get
        Set(ByVal value As Boolean)
            Me.bShowGrid = value
        End Set
    End Property

    Friend Property LabelXAxisAsMonths() As Boolean
        Get
            Return Me.bLabelXAxisAsMonths
        End Get
        Set(ByVal Value As Boolean)
            Me.bLabelXAxisAsMonths = Value
        End Set
    End Property

    Friend Property PreplotCommands As String
        Get
            Return sPrePlotCommands
        End Get
        Set(ByVal value As String)
            sPrePlotCommands = value
        End Set
    End Property

    Friend Property MainTitle() As String
        Get
            Return Me.sMainTitle
        End Get
        Set(ByVal Value As String)
            Me.sMainTitle = Value
        End Set
    End Property

    Friend Property SubTitle() As String
        Get
            Return Me.sSubTitle
        End Get
        Set(ByVal Value As String)
            Me.sSubTitle = Value
        End Set
    End Property

    Friend Property XAxisLabel() As String
        Get
            Return Me.sXLab
        End Get
        Set(ByVal Value As String)
            Me.sXLab = Value
        End Set
    End Property

    Friend Property YAxisLabel() As String
        Get
            Return Me.sYLab
        End Get
        Set(ByVal Value As String)
            Me.sYLab = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores the label as wrapped by AdjustLabelText, so the getter returns the text with its
    ''' inserted \n breaks rather than the original.
    ''' </summary>
    Friend Property XAxisLabelAutoAdjusted() As String
        Get
            Return Me.sXLab
        End Get
        Set(ByVal Value As String)
            Me.sXLab = AdjustLabelText(Value)
        End Set
    End Property

    ''' <summary>
    ''' Applies the same wrapping as XAxisLabelAutoAdjusted, for the y label.
    ''' </summary>
    Friend Property YAxisLabelAutoAdjusted() As String
        Get
            Return Me.sYLab
        End Get
        Set(ByVal Value As String)
            Me.sYLab = AdjustLabelText(Value)
        End Set
    End Property

    Friend Property WidthInPixels() As Integer
        Get
            Return Me.lWidth
        End Get
        Set(ByVal Value As Integer)
            Me.lWidth = Value
        End Set
    End Property

    Friend Property HeightInPixels() As Integer
        Get
            Return Me.lHeight
        End Get
        Set(ByVal Value As Integer)
            Me.lHeight = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent to R's jpeg device as quality; the other file types do not pass it.
    ''' </summary>
    Friend Property JPGQuality() As Byte
        Get
            Return Me.byJPGQuality
        End Get
        Set(ByVal Value As Byte)
            Me.byJPGQuality = Value
        End Set
    End Property

    ''' <summary>
    ''' Passed as pointsize to the device call, which sets the base size of all text on the graph.
    ''' </summary>
    Friend Property TextPointSize() As Byte
        Get
            Return Me.byPointSize
        End Get
        Set(ByVal Value As Byte)
            Me.byPointSize = Value
        End Set
    End Property

    ''' <summary>
    ''' Any assignment, even an empty string, turns the equation line on. MakeGraph evaluates the
    ''' text as the right-hand side of B &lt;- and draws B against 51 evenly spaced values in A, so
    ''' the expression should yield one value per element of A.
    ''' </summary>
    Friend Property PlotEqnLine() As String
        Get
            Return sPlotEqnLine
        End Get
        Set(ByVal value As String)
            sPlotEqnLine = value
            bPlotEqnLine = True
        End Set
    End Property

    Friend Property PlotABLine() As String
        Get
            Return sPlotABLine
        End Get
        Set(ByVal value As String)
            sPlotABLine = value
            bPlotABLine = True
        End Set
    End Property

    ''' <summary>
    ''' MakeGraph empties the log text in its Finally block, so after CreateGraph returns this
    ''' property reads as empty.
    ''' </summary>
    Friend ReadOnly Property RCommandSequence() As String
        Get
            Return Me.sRCmdSeq
        End Get
    End Property

    Friend Property HistogramBreakCount() As Integer
        Get
            Return lHistBreaks
        End Get
        Set(ByVal value As Integer)
            ' Values of 1 or less leave the previous count in place.
            If value > 1 Then lHistBreaks = value
        End Set
    End Property

    Friend Property HistogramAsFrequency() As Boolean
        Get
            Return bHistAsFreq
        End Get
        Set(ByVal value As Boolean)
            bHistAsFreq = value
        End Set
    End Property

#End Region

#Region "Class Creation and Destruction"
    ''' <summary>
    ''' Sets the defaults: png output of 480 by 480 pixels, 9-point text, generic axis labels, grid
    ''' and points shown, lines and error bars hidden, and a temporary output folder.
    ''' </summary>
    Friend Sub New()
        ErrorCode = BTErrorCodes.NoError
        Me.GraphType = RGraphType.XYPlot
        Me.FileType = R_SimpleGraph.RGraphFileType.png
        Me.sFileExt = "png"
        Me.lWidth = 480
        Me.lHeight = 480
        Me.byJPGQuality = 100
        Me.byPointSize = 9
        Me.sXLab = "x axis"
        Me.sYLab = "y axis"
        Me.bShowGrid = True
        Me.bShowErrorBars = False
        Me.bShowPoints = True
        Me.bShowLines = False
        sOutputFolder = GardaTia.RENVILIA.AOAnalysis.ModVectorTools.GetTemporaryOutputFolder()
        Me.bTempFile = True
        ReDim sRGCmds(100)
    End Sub

#End Region

    ''' <summary>
    ''' Copies the array into R as SMEX, passing NoDataValueOverride through to SetSymbol, and
    ''' records SetSymbol's Boolean result in bHasXData.
    ''' </summary>
    Friend Sub SetXData(data As System.Array, Optional NoDataValueOverride As Double = -9999)
        Try
            bHasXData = G_RI.SetSymbol("SMEX", data, NoDataValueOverride)

        Catch ex As Exception
            MsgLog.AddMessage(
               "An error was encountered while trying to set x axis data in R for graphing purposes", SEMessageType.mtError)
            ' In debug mode the error is shown and swallowed, leaving bHasXData as it was;
            ' otherwise it is rethrown after logging.
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Points SMEX at an expression already defined in R. bHasXData is left unchanged, so
    ''' MakeGraph's data checks still rely on an earlier SetXData or SetXYData.
    ''' </summary>
    Friend Sub SetXDataBySymbol(XSymbol As String)
        G_RI.EvaluateNoReturn("SMEX <- " & XSymbol)
    End Sub

    ''' <summary>
    ''' Stores one extra point series in R under a numbered name and remembers its style, so
    ''' MakeGraph can draw every stored series on an XYPlot with points().
    ''' </summary>
    Friend Sub AddPointsToPlot(xdata As System.Array, ydata As System.Array, Optional pch As String = ".",
                        Optional cex As String = "1.0", Optional col As String = "burlywood1",
                        Optional NoDataValueOverride As Double = -9999)

        Try

            ' Both arrays must be one-dimensional and of equal length; otherwise a message box is
            ' shown and nothing is stored or counted.
            If xdata.Length = ydata.Length And xdata.Rank = 1 And ydata.Rank = 1 Then

                bPlotManyPoints = True

                ' The first series allocates eleven slots (indices 0 to 10) per style array, and
                ' later series fill the following slots.
                If lPMPCnt = 0 Then
                    ReDim aPMPPch(10)
                    ReDim aPMPCex(10)
                    ReDim aPMPCol(10)
                End If

                ' Grows the style arrays when the next index would fall past their end.
                If lPMPCnt > aPMPPch.GetUpperBound(0) Then
                    ReDim Preserve aPMPPch(aPMPPch.GetUpperBound(0) + 10)
                    ReDim Preserve aPMPCex(aPMPPch.GetUpperBound(0) + 10)
                    ReDim Preserve aPMPCol(aPMPPch.GetUpperBound(0) + 10)
                End If

                ' The series number becomes part of the R symbol name; for example, the third call
                ' creates PMPX2 and PMPY2.
                G_RI.SetSymbol("PMPX" & lPMPCnt, xdata, NoDataValueOverride)
                G_RI.SetSymbol("PMPY" & lPMPCnt, ydata, NoDataValueOverride)

                ' Numeric symbols such as 19 are passed to R bare, so they select a plotting
                ' symbol by number. Anything else, including values starting with a dot such as .
                ' or .5, is wrapped in double quotes as an R string.
                If IsNumeric(pch) And Left(pch, 1) <> "." Then
                    aPMPPch(lPMPCnt) = pch
                Else
                    aPMPPch(lPMPCnt) = Chr(34) & pch & Chr(34)
                End If

                aPMPCex(lPMPCnt) = cex
                aPMPCol(lPMPCnt) = col

                ' The count rises only after both symbols are set, so if SetSymbol throws, the
                ' count is unchanged and the next call reuses the same index.
                lPMPCnt += 1

            Else
                MsgBox("Error: dimensions of x and y point data is not equal - cannot plot", MsgBoxStyle.Exclamation, "Error")
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Works like SetXData but stores SMEY and bHasYData, and also raises G_ERROR on failure.
    ''' </summary>
    Friend Sub SetYData(data As System.Array, Optional NoDataValueOverride As Double = -9999)
        Try
            bHasYData = G_RI.SetSymbol("SMEY", data, NoDataValueOverride)
        Catch ex As Exception
            MsgLog.AddMessage(
               "An error was encountered while trying to set y axis data in R for graphing purposes", SEMessageType.mtError)
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Works like SetXDataBySymbol but for SMEY, leaving bHasYData unchanged.
    ''' </summary>
    Friend Sub SetYDataBySymbol(YSymbol As String)
        G_RI.EvaluateNoReturn("SMEY <- " & YSymbol)
    End Sub

    ''' <summary>
    ''' Stores per-point integer levels as LVL. When present, MakeGraph colours and shapes XY points
    ''' by level and draws one line and one legend entry per level.
    ''' </summary>
    Friend Sub SetLevelData(data As Integer(), Optional NoDataValueOverride As Double = -9999)
        Try
            bHasLevelData = G_RI.SetSymbol("LVL", data, NoDataValueOverride)
        Catch ex As Exception
            MsgLog.AddMessage(
               "An error was encountered while trying to set level data in R for graphing purposes", SEMessageType.mtError)
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores per-point error bar half-widths as EBAR, which are added to and subtracted from SMEY
    ''' when error bars are drawn.
    ''' </summary>
    Friend Sub SetErrorBarData(data As Double(), Optional NoDataValueOverride As Double = -9999)
        Try
            bHasErrorBarData = G_RI.SetSymbol("EBAR", data, NoDataValueOverride)
        Catch ex As Exception
            MsgLog.AddMessage(
               "An error was encountered while trying to set error bar data in R for graphing purposes", SEMessageType.mtError)
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Splits a two-row array into SMEX (row 0) and SMEY (row 1), taking columns in order; an array
    ''' with rows 1,2,3 and 4,5,6 yields SMEX = 1,2,3 and SMEY = 4,5,6. Arrays of any other rank are
    ''' ignored and neither flag is set.
    ''' </summary>
    Friend Sub SetXYData(data As System.Array, Optional NoDataValueOverride As Double = -9999)
        If data.Rank = 2 Then
            ' Zero-based buffer sized to the column count, filled through a separate counter so a
            ' non-zero column lower bound still lands at index 0.
            Dim dX(data.GetLength(1) - 1) As Double
            Dim iIdy As Int64
            iIdy = 0

            For jX As Int64 = data.GetLowerBound(1) To data.GetUpperBound(1)
                dX(iIdy) = data(0, jX)
                iIdy += 1
            Next
            bHasXData = G_RI.SetSymbol("SMEX", dX, NoDataValueOverride)

            ReDim dX(data.GetLength(1) - 1)
            iIdy = 0

            For jX As Int64 = data.GetLowerBound(1) To data.GetUpperBound(1)
                dX(iIdy) = data(1, jX)
                iIdy += 1
            Next
            bHasYData = G_RI.SetSymbol("SMEY", dX, NoDataValueOverride)

        End If
    End Sub

    ''' <summary>
    ''' Returns True only when the expected file exists after MakeGraph and its write time changed.
    ''' If the data a graph type needs is missing, MakeGraph returns early and the result is False.
    ''' </summary>
    Friend Function CreateGraph() As Boolean
        CreateGraph = False

        ' Generates a numbered name when none is set, for example after OutputFileType cleared it.
        If sOutputFile = "" Then sOutputFile = GetUniqueGraphicName(Me.sOutputFolder)

        ' A file left by an earlier call counts only if this call rewrites it.
        Dim dtBefore As DateTime = File.GetLastWriteTimeUtc(sOutputFolder + "\" + sOutputFile)

        MakeGraph()

        ' GetLastWriteTimeUtc gives a fixed placeholder time for a missing file, so a newly
        ' created file always differs from dtBefore.
        If File.Exists(sOutputFolder + "\" + sOutputFile) AndAlso File.GetLastWriteTimeUtc(sOutputFolder + "\" + sOutputFile) <> dtBefore Then Return True
    End Function

    ''' <summary>
    ''' Builds the full R command list for the current graph type in sRGCmds, runs it in one
    ''' EvaluateNoReturn call, and logs the readable copy. The XY, bar and histogram paths each open
    ''' a device, draw, and end with dev.off().
    ''' </summary>
    Private Sub MakeGraph()
        ' Stops before touching R when the data a type needs is missing: XY needs both x and y,
        ' bar needs y, and histogram needs x.
        Select Case Me.PlotType
            Case RGraphType.XYPlot
                If bHasXData = False Or bHasYData = False Then Exit Sub
            Case RGraphType.BarPlot
                If bHasYData = False Then Exit Sub
            Case RGraphType.Histogram

                If bHasXData = False Then Exit Sub
        End Select

        ' Switches error bars off on the instance, not just for this run, so after a later
        ' SetErrorBarData the ShowErrorBars property must be set again.
        If bShowErrorBars And bHasErrorBarData = False Then
            'Can't plot error bars if not data available
            bShowErrorBars = False
        End If

        ' Starts a fresh 101-slot list each run, so commands from an earlier graph are not resent.
        ReDim sRGCmds(100)
        Dim lRgc As Integer = 0

        ' Defines A as 51 evenly spaced points across the x range (x from 0 to 10 gives steps of
        ' 0.2), then B from the stored expression. These run before the device opens, and the
        ' curve is drawn near the end of the XY path.
        If bPlotEqnLine And bHasXData Then
            sRGCmds(lRgc) = "A <- seq(from=min(SMEX), to=max(SMEX), by=(max(SMEX) - min(SMEX))/50);" & _
                                "B <- " & sPlotEqnLine
            lRgc += 1
            sRCmdSeq = sRCmdSeq & "A <- seq(from=min(SMEX), to=max(SMEX), by=(max(SMEX) - min(SMEX))/50)<br>" & _
                    "B <- " & sPlotEqnLine & "<br>"
        End If

        Dim lIdx As Integer
        Dim strVars As String = ""

        Try
            ' graphics is loaded first because it provides plot, axis, hist and the other drawing
            ' functions used below.
            sRCmd = "library(graphics)"
            sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
            sRGCmds(lRgc) = "library(graphics)"
            lRgc += 1

            ' Backslashes are doubled because the path sits inside an R string literal; folder
            ' C:\Temp and file graphic001.png become file="C:\\Temp\\graphic001.png".
            Dim strFileVars As String = "file=" & Chr(34) & Replace(sOutputFolder, "\", "\\") & "\\" & sOutputFile & Chr(34) & ", width=" & lWidth & _
                ", height=" & lHeight & ", pointsize=" & byPointSize
            Select Case Me.FileType
                Case RGraphFileType.bmp
                    sRCmd = "bmp(" & strFileVars & ")"
                Case RGraphFileType.jpg
                    sRCmd = "jpeg(" & strFileVars & ", quality=" & byJPGQuality & ")"
                Case RGraphFileType.png
                    sRCmd = "png(" & strFileVars & ")"
            End Select

            sRGCmds(lRgc) = sRCmd
            lRgc += 1

            sRCmdSeq = sRCmdSeq & sRCmd & "<br>"

            ' Caller-supplied R text runs after the device is open, so it can set par() options or
            ' other state that the plot call below picks up.
            If sPrePlotCommands.Length > 0 Then
                sRGCmds(lRgc) = sPrePlotCommands
                lRgc += 1
                sRCmdSeq = sRCmdSeq & sPrePlotCommands & "<br>"
            End If

            Select Case Me.GraphType
                Case RGraphType.XYPlot

                    ' Palette of 25 entries repeating eight colours, indexed by level number for
                    ' points, lines and the legend.
                    If bHasLevelData = True Then
                        sRGCmds(lRgc) = "tpal <- c(" & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                        Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                        Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                        Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                        Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                        Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                        Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ")"
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & vbCrLf & "tpal <- c(" & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                        Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                        Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                        Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                        Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                        Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                        Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ")"

                    End If

                    ' Optional arguments are collected in strVars, each starting with a comma, and
                    ' appended after the fixed arguments of the plot call.
                    If Len(sYLab) > 0 Then
                        strVars = strVars & ", ylab=" & Chr(34) & sYLab & Chr(34)
                    End If

                    If Len(sXLab) > 0 Then
                        strVars = strVars & ", xlab=" & Chr(34) & sXLab & Chr(34)
                    End If

                    ' Widens the y range by the largest error bar on both sides so no bar is
                    ' clipped; y from 2 to 8 with a largest EBAR of 1 gives ylim 1 to 9.
                    If bShowErrorBars Then
                        strVars = strVars & ", ylim=c(min(SMEY)-max(EBAR), max(SMEY)+max(EBAR))"
                    End If
                    ' type="n" with axes=FALSE sets up scales, labels and an empty frame only.
                    ' Axes, grid, points and lines are layered on afterwards, so they are drawn
                    ' above the grid.
                    If bHasLevelData = True Then
                        sRGCmds(lRgc) = "plot(SMEX, SMEY, pch=as.numeric(" & "LVL" & "), cex=1.3, type=" & Chr(34) & "n" & Chr(34) & ", axes=FALSE, col=tpal[unclass(" & "LVL" & ")]" & strVars & ")"
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & vbCrLf & "plot(SMEX, SMEY, pch=as.numeric(" & "LVL" & "), cex=1.3, type=" & Chr(34) & "n" & Chr(34) & ", axes=FALSE, col=tpal[unclass(" & "LVL" & ")]" & strVars & ")"
                    Else
                        sRCmd = "plot(SMEX, SMEY, pch=20, cex=1.3, type=" & Chr(34) & "n" & Chr(34) & ", axes=FALSE, col=" & Chr(34) & "black" & Chr(34) & strVars & ")"
                        sRGCmds(lRgc) = sRCmd
                        lRgc += 1

                        sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                    End If

                    ' Month names go on ticks at x = 1 to 12, so the x values are expected to be
                    ' month numbers.
                    If bLabelXAxisAsMonths = True Then
                        sRCmd = "axis(1, at=c(1:12), labels=c(" & Chr(34) & "JAN" & Chr(34) & ", " & Chr(34) & "FEB" & Chr(34) & ", " & Chr(34) & "MAR" & _
                                Chr(34) & ", " & Chr(34) & "APR" & Chr(34) & ", " & Chr(34) & "MAY" & Chr(34) & ", " & Chr(34) & "JUN" & Chr(34) & ", " & _
                                Chr(34) & "JUL" & Chr(34) & ", " & Chr(34) & "AUG" & Chr(34) & ", " & Chr(34) & "SEP" & Chr(34) & ", " & Chr(34) & "OCT" & Chr(34) & ", " & _
                                Chr(34) & "NOV" & Chr(34) & ", " & Chr(34) & "DEC" & Chr(34) & "))"
                        sRGCmds(lRgc) = sRCmd
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                    Else
                        sRCmd = "axis(1)"
                        sRGCmds(lRgc) = sRCmd
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                    End If
                    sRCmd = "axis(2)"
                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                    If bShowGrid Then
                        sRCmd = "grid()"
                        sRGCmds(lRgc) = sRCmd
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                    End If

                    ' Every series stored by AddPointsToPlot is drawn in the order added, each
                    ' with its own symbol, size and lowercased colour.
                    If bPlotManyPoints Then
                        For lIdx = 0 To lPMPCnt - 1
                            sRGCmds(lRgc) = "points(PMPX" & lIdx & ", PMPY" & lIdx & ", pch=" & _
                                Me.aPMPPch(lIdx) & ", cex=" & _
                                Me.aPMPCex(lIdx) & ", col=" & Chr(34) & LCase(Me.aPMPCol(lIdx)) & Chr(34) & ")"
                            lRgc += 1
                            sRCmdSeq = sRCmdSeq & vbCrLf & "points(PMPX" & lIdx & ", PMPY" & lIdx & ", pch=" & _
                                Me.aPMPPch(lIdx) & ", cex=" & _
                                Me.aPMPCex(lIdx) & ", col=" & Chr(34) & LCase(Me.aPMPCol(lIdx)) & Chr(34) & ")"
                        Next
                    End If

                    ' box() draws the frame that axes=FALSE left out.
                    sRCmd = "box()"
                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"

                    If bShowLines = True Then
                        If bHasLevelData = True Then
                            ' Draws one dotted line per level from 1 to max(LVL), each passing
                            ' only through that level's points and drawn in its palette colour.
                            sRGCmds(lRgc) = "for(i in 1:max(" & "LVL" & ")) lines(SMEX[" & "LVL" & " == i], SMEY[" & "LVL" & " == i], col=tpal[i], lty=" & Chr(34) & "dotted" & Chr(34) & ")"
                            lRgc += 1
                            sRCmdSeq = sRCmdSeq & vbCrLf & "for(i in 1:max(" & "LVL" & ")) lines(SMEX[" & "LVL" & " == i], SMEY[" & "LVL" & " == i], col=tpal[i], lty=" & Chr(34) & "dotted" & Chr(34) & ")"
                        Else
                            sRGCmds(lRgc) = "lines(SMEX, SMEY, col=" & Chr(34) & sLineCol & Chr(34) & _
                            ", lty=" & Chr(34) & LCase(LType.ToString) & Chr(34) & ")"
                            lRgc += 1
                            sRCmdSeq = sRCmdSeq & vbCrLf & "lines(SMEX, SMEY, col=" & Chr(34) & sLineCol & Chr(34) & _
                            ", lty=" & Chr(34) & LCase(LType.ToString) & Chr(34) & ")"
                        End If
                    End If

                    If bShowErrorBars Then

                        ' Draws vertical bars from SMEY - EBAR to SMEY + EBAR with flat caps;
                        ' angle 90 turns the arrowheads into caps, and code 3 puts one at each
                        ' end.
                        sRGCmds(lRgc) = "arrows(SMEX, SMEY + EBAR, SMEX, " & _
                            "SMEY - EBAR, length = 0.05, angle = 90, code = 3, col = " & Chr(34) & "grey50" & Chr(34) & ")"
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & vbCrLf & "arrows(SMEX, SMEY + EBAR, SMEX, " & _
                            "SMEY - EBAR, length = 0.05, angle = 90, code = 3, col = " & Chr(34) & "grey50" & Chr(34) & ")"
                    End If

                    If bShowPoints Then
                        If bHasLevelData = True Then
                            ' Level n is drawn with plotting symbol n and colour tpal[n].
                            sRCmd = "points(SMEX, SMEY, pch=as.numeric(" & "LVL" & "), cex=1.3, col=tpal[unclass(" & _
                                    "LVL" & ")])"
                            sRGCmds(lRgc) = sRCmd
                            lRgc += 1
                            sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                        Else
                            ' Symbol 21 is an open circle, outlined here in the line colour.
                            sRCmd = "points(SMEX, SMEY, pch=21, cex=1.3, col=" & Chr(34) & sLineCol & Chr(34) & ")"
                            sRGCmds(lRgc) = sRCmd
                            lRgc += 1
                            sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                        End If
                    End If

                    ' Draws the curve prepared at the start as a thick red line.
                    If bPlotEqnLine And bHasXData Then
                        sRGCmds(lRgc) = "lines(A, B, lwd=2, col=" & Chr(34) & "red" & Chr(34) & ")"
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & vbCrLf & "lines(A, B)"

                    End If

                    ' xpd=TRUE lets the legend below be drawn outside the plot region, in the
                    ' right margin.
                    sRCmd = "par(xpd=TRUE)"
                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"

                    If bHasLevelData = True Then

                        ' Anchors the legend just right of the plot's right edge (usr[2] + 0.16 in
                        ' x units) at the top of the y range, with one entry per level from 1 to
                        ' max(LVL).
                        sRGCmds(lRgc) = "legend(par(" & Chr(34) & "usr" & Chr(34) & ")[2] + 0.16, par(" & Chr(34) & "usr" & Chr(34) & ")[4], as.character(c(1:max(" & "LVL" & "))), col=tpal, cex=1.3, pch=1:max(" & "LVL" & "))"
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & vbCrLf & "legend(par(" & Chr(34) & "usr" & Chr(34) & ")[2] + 0.16, par(" & Chr(34) & "usr" & Chr(34) & ")[4], as.character(c(1:max(" & "LVL" & "))), col=tpal, cex=1.3, pch=1:max(" & "LVL" & "))"

                    End If

                    sRCmd = "title(" & Chr(34) & sMainTitle & Chr(34) & ")"

                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1

                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"

                    ' dev.off() closes the device, which writes the image file; CreateGraph's file
                    ' check depends on this being the last command.
                    sRCmd = "dev.off()"
                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1

                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"


                Case RGraphType.BarPlot
                    If bHasLevelData = True Then
                        sRGCmds(lRgc) = "tpal <- c(" & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                            Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                            Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                            Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                            Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                            Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                            Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ")"
                        lRgc += 1
                        sRCmdSeq = sRCmdSeq & vbCrLf & "tpal <- c(" & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                            Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                            Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                            Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                            Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ", " & Chr(34) & "green3" & Chr(34) & ", " & Chr(34) & "blue" & Chr(34) & ", " & _
                            Chr(34) & "magenta" & Chr(34) & ", " & Chr(34) & "cyan" & Chr(34) & ", " & Chr(34) & "black" & Chr(34) & ", " & Chr(34) & "gray" & Chr(34) & ", " & _
                            Chr(34) & "orange" & Chr(34) & ", " & Chr(34) & "red" & Chr(34) & ")"
                    End If
                    ' barplot2 comes from the gplots package, which must be installed in R.
                    sRGCmds(lRgc) = "library(gplots)"
                    lRgc += 1

                    ' Sets the confidence limits for barplot2 to SMEY ± EBAR. ylim starts at zero
                    ' and ends 5% above the highest upper limit, so a top limit of 20 gives ylim 0
                    ' to 21.
                    If bShowErrorBars And bHasErrorBarData Then
                        sRGCmds(lRgc) = "ci.l <- (SMEY - EBAR)"
                        lRgc += 1
                        sRGCmds(lRgc) = "ci.h <- (SMEY + EBAR)"
                        lRgc += 1
                        strVars = strVars & ", plot.ci = TRUE, ci.l = ci.l, ci.u = ci.h, ylim = c(0, (max(ci.h) * 1.05))"
                    End If
                    If bShowGrid Then strVars = strVars & ", plot.grid = TRUE, grid.col = " & Chr(34) & "lightgrey" & Chr(34)

                    ' Bar names come from SMEX, so an SMEX symbol must exist in R even though only
                    ' y data is checked. Axes and annotation are turned off here and added back by
                    ' the commands that follow.
                    sRGCmds(lRgc) = "barplot2(SMEY, names=as.character(SMEX)" & ", col=" & Chr(34) & "lightgreen" & _
                        Chr(34) & ", axes=FALSE, ann=FALSE" & strVars & ")"
                    lRgc += 1

                    sRGCmds(lRgc) = "axis(2)"
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & vbCrLf & "axis(2)"

                    sRGCmds(lRgc) = "box()"
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & vbCrLf & "box()"

                    sRGCmds(lRgc) = "title(ylab = " & Chr(34) & sYLab & Chr(34) & ")"
                    lRgc += 1
                    sRGCmds(lRgc) = "title(xlab = " & Chr(34) & sXLab & Chr(34) & ")"
                    lRgc += 1
                    sRGCmds(lRgc) = "title(" & Chr(34) & sMainTitle & Chr(34) & ")"
                    lRgc += 1
                    sRGCmds(lRgc) = "dev.off()"
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & vbCrLf & "title(ylab = " & Chr(34) & sYLab & Chr(34) & ")" & vbCrLf & _
                        "title(xlab = " & Chr(34) & sXLab & Chr(34) & ")" & vbCrLf & "title(" & Chr(34) & sMainTitle & Chr(34) & ")" & vbCrLf & _
                        "dev.off()"
                Case RGraphType.BoxPlot

                Case RGraphType.Histogram

                    If Len(sYLab) > 0 Then
                        strVars = strVars & ", ylab=" & Chr(34) & sYLab & Chr(34)
                    End If

                    If Len(sXLab) > 0 Then
                        strVars = strVars & ", xlab=" & Chr(34) & sXLab & Chr(34)
                    End If

                    strVars = strVars & ", main=" & Chr(34) & sMainTitle & Chr(34)

                    ' When no break count is set, R chooses the breaks. freq is written as TRUE or
                    ' FALSE from the Boolean's text, so True becomes TRUE.
                    If lHistBreaks > 0 Then
                        sRCmd = "hist(SMEX, breaks=" & lHistBreaks & ", freq=" & bHistAsFreq.ToString.ToUpper & ", col=" & Chr(34) & sFillCol & Chr(34) & strVars & ")"
                    Else
                        sRCmd = "hist(SMEX, freq=" & bHistAsFreq.ToString.ToUpper & ", col=" & Chr(34) & sFillCol & Chr(34) & strVars & ")"
                    End If

                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"
                    sRCmd = "dev.off()"
                    sRGCmds(lRgc) = sRCmd
                    lRgc += 1
                    sRCmdSeq = sRCmdSeq & sRCmd & "<br>"

            End Select

            ' Sends the whole list to R in one call, including unused trailing slots; a failure in
            ' any command surfaces here as one exception.
            G_RI.EvaluateNoReturn(sRGCmds)

        Catch ex As Exception
            ' In debug mode the error is shown and swallowed; otherwise it is rethrown after the
            ' Finally block logs the commands.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' Logs whatever was assembled, even on failure, then empties the text so the next run
            ' starts clean.
            MsgLog.AddMessage(sRCmdSeq, SEMessageType.mtROutput)
            sRCmdSeq = ""
        End Try
    End Sub

    ''' <summary>
    ''' Wraps label text for R by inserting the two-character sequence \n, which R reads as a
    ''' newline inside a string. A space at position 50 becomes the break. Otherwise it searches
    ''' outward, checking 50+k before 50-k for k up to 37, and breaks at the first space found. For
    ''' a 70-character label with spaces at 46 and 55, k = 4 finds 46, giving the first 45
    ''' characters, \n, then the remaining 24 characters, which are wrapped again in the same way.
    ''' </summary>
    Private Function AdjustLabelText(str As String) As String
        Try

            Dim lPos As Long

            ' Text shorter than 50 characters is returned unchanged, which also ends the recursion
            ' on each remainder.
            If str.Length >= MAX_LABEL_CHARS_PER_LINE Then

                If Mid(str, MAX_LABEL_CHARS_PER_LINE, 1) = " " Then
                    AdjustLabelText = Left(str, MAX_LABEL_CHARS_PER_LINE - 1) & "\n" & AdjustLabelText(Right(str, Len(str) - MAX_LABEL_CHARS_PER_LINE))
                    Exit Function
                Else

                    For lPos = 1 To Int(MAX_LABEL_CHARS_PER_LINE * 0.75)

                        If MAX_LABEL_CHARS_PER_LINE + lPos <= Len(str) Then
                            If Mid(str, MAX_LABEL_CHARS_PER_LINE + lPos, 1) = " " Then
                                AdjustLabelText = Left(str, MAX_LABEL_CHARS_PER_LINE + lPos - 1) & "\n" & AdjustLabelText(Right(str, Len(str) - (MAX_LABEL_CHARS_PER_LINE + lPos)))
                                Exit Function
                            End If
                        End If

                        If MAX_LABEL_CHARS_PER_LINE - lPos > 0 Then
                            If Mid(str, MAX_LABEL_CHARS_PER_LINE - lPos, 1) = " " Then
                                AdjustLabelText = Left(str, MAX_LABEL_CHARS_PER_LINE - lPos - 1) & "\n" & AdjustLabelText(Right(str, Len(str) - (MAX_LABEL_CHARS_PER_LINE - lPos)))
                                Exit Function
                            End If
                        End If

                    Next

                    ' With no space between positions 13 and 87, the text is cut after 50
                    ' characters and marked with a hyphen before the break.
                    AdjustLabelText = Left(str, MAX_LABEL_CHARS_PER_LINE) & "-\n" & AdjustLabelText(Right(str, Len(str) - MAX_LABEL_CHARS_PER_LINE))
                    Exit Function

                End If
            Else
                AdjustLabelText = str
                Exit Function
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

        ' Reached only after a swallowed error in debug mode, giving an empty label.
        Return ""
    End Function

    ''' <summary>
    ''' Builds graphicNNN names from the global counter G_R_GRAPHIC_NUMBER, padded to three digits,
    ''' and returns the first name not already present in strDir. The counter advances after every
    ''' check, including the successful one. For example, counter 7 with graphic007.png already
    ''' present returns graphic008.png and leaves the counter at 9.
    ''' </summary>
    Private Function GetUniqueGraphicName(ByVal strDir As String) As String
        ' An empty folder falls back to the temporary output folder for the existence check.
        If strDir.Length = 0 Then
            strDir = GardaTia.RENVILIA.AOAnalysis.ModVectorTools.GetTemporaryOutputFolder()
        End If

        Dim strFileName As String = ""
        Dim strPrefixZeroes As String = ""
        Dim bGotFile As Boolean = False
        Dim lName As Integer = 1

        Try
            lName = G_R_GRAPHIC_NUMBER.ToString.Length
            ' The zero padding is worked out once, from the counter's starting value.
            Select Case lName
                Case 1
                    strPrefixZeroes = "00"
                Case 2
                    strPrefixZeroes = "0"
                Case Else
                    strPrefixZeroes = ""
            End Select

            Do While bGotFile = False
                strFileName = "graphic" & strPrefixZeroes & G_R_GRAPHIC_NUMBER & "." & sFileExt
                If Not File.Exists(strDir & "\" & strFileName) Then
                    bGotFile = True
                End If
                G_R_GRAPHIC_NUMBER += 1
            Loop
        Catch ex As Exception
            MsgLog.AddMessage(
               "An error was encountered generating a new unique graphic file name", SEMessageType.mtError)
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

        GetUniqueGraphicName = strFileName
    End Function

End Class
End Namespace
