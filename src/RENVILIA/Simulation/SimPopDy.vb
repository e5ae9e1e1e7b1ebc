Imports System.IO
Imports System.Globalization

Namespace RENVILIA.Simulation

    ''' <summary>
    ''' Class for simulating population dynamics from a stochastic growth/decline model with explicit time
    ''' </summary>
    Friend Class SimPopDy
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Per-individual rates: a population of N has a total birth rate of b*N. In the
        ''' exponential model its total death rate is d*N.
        ''' </summary>
        Private b As Double ' Input birth rate
        Private d As Double ' Input death rate
        Private K As Double ' Carrying capacity
        Private duration As Double ' Simulation duration
        Private intvl As Double ' Summary interval
        Private Iters As Integer ' Number of simulations
        ''' <summary>
        ''' Set to True only by assigning CarryingCapacity; nothing here turns it back off.
        ''' </summary>
        Private bLogistic As Boolean = False ' Whether to run "logistic model"

        Private N0 As Integer
        ''' <summary>
        ''' Rows 0..nrint are summary times. Column 0 holds the time and column i the population of
        ''' iteration i.
        ''' </summary>
        Private PopData As Double(,)
        Private bHasData As Boolean = False

        Private SimulatedEventCnt As Long = 0

        ''' <summary>
        ''' One entry per iteration, at index i-1. An iteration that does not die out keeps 0, and
        ''' Plot filters those zeros out.
        ''' </summary>
        Private ExtinctionT As Double()
        Private ExtinctionCnt As Integer = 0

        Friend WriteOnly Property BirthRate() As Double
            Set(ByVal value As Double)
                b = value
            End Set
        End Property

        Friend WriteOnly Property DeathRate() As Double
            Set(ByVal value As Double)
                d = value
            End Set
        End Property

        Friend WriteOnly Property CarryingCapacity() As Double
            Set(ByVal value As Double)
                K = value
                ' Assigning any capacity switches Calculate to the logistic model.
                bLogistic = True
            End Set
        End Property

        Friend WriteOnly Property SimulationDuration() As Double
            Set(ByVal value As Double)
                duration = value
            End Set
        End Property

        Friend WriteOnly Property SummaryInterval() As Double
            Set(ByVal value As Double)
                intvl = value
            End Set
        End Property

        Friend WriteOnly Property InitialPopulationSize() As Integer
            Set(ByVal value As Integer)
                N0 = value
            End Set
        End Property

        Friend WriteOnly Property Iterations() As Integer
            Set(ByVal value As Integer)
                Iters = value
            End Set
        End Property

        Friend ReadOnly Property SimulatedData() As Double(,)
            Get
                If bHasData Then
                    Return PopData
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Friend ReadOnly Property SimulatedEventCount() As Integer
            Get
                Return SimulatedEventCnt
            End Get
        End Property

        Friend ReadOnly Property ExtinctionTimes() As Double()
            Get
                Return ExtinctionT
            End Get
        End Property

        ''' <summary>
        ''' Run the simulation
        ''' </summary>
        ''' <returns>A <c>Boolean</c> stating whether the simulation was successful</returns>
        ''' <remarks></remarks>
        Friend Function Calculate() As Boolean
            Dim lambda As Math.Exponential = New Math.Exponential(1.0)

            Try
                Dim R As Double
                Dim cumprob(1) As Double
                Dim i, j As Integer
                Dim bPop As Integer
                Dim nRates As Integer = 2

                ' Total rate and exponentially distributed duration before the next event
                Dim changerate(nRates - 1) As Double
                Dim totrate As Double
                Dim nextdT As Double

                ' Current time
                Dim t As Double

                Dim currentint As Integer
                Dim previntpk As Integer

                Dim tmpdata(,) As Double

                ' Summary time intervals
                Dim nrint As Integer = Fix(duration / intvl)
                duration = nrint * intvl

                bHasData = False
                ExtinctionCnt = 0
                SimulatedEventCnt = 0
                ' Reallocated on every run, so every entry starts at 0.
                ReDim ExtinctionT(Iters - 1)

                ' ReDim zero-fills, and later steps rely on that: the time in row 0 stays 0, and
                ' rows after an extinction stay 0 without being written.
                ReDim PopData(nrint, Iters)

                ' Set summary times as the rows in time (at global level)
                For i = 1 To nrint
                    PopData(i, 0) = intvl * i
                Next i

                If bLogistic Then
                    MsgLog.AddMessage("Logistic growth model. Parameters: b=" & b & ", d=" & d & ", K=" & K & _
                                      ", T=" & duration & ", interval=" & intvl & ", iterations: " & Iters, SEMessageType.mtInformation)
                Else
                    MsgLog.AddMessage("Exponential growth model. Parameters: b=" & b & ", d=" & d & _
                                      ", T=" & duration & ", interval=" & intvl & ", iterations: " & Iters, SEMessageType.mtInformation)
                End If

                ' Do the simulation
                If bLogistic Then ' Logistic model
                    For i = 1 To Iters
                        ' Initialize simulation
                        bPop = N0
                        t = 0.0#
                        currentint = 0
                        previntpk = 0 ' Internal index of previous summary interval
                        PopData(0, i) = N0

                        StatusMessage = "Simulating (iteration " & i & " of " & Iters & ")"
                        InformProgress(Int(currentint * 100 / nrint))

                        ' Do the simulation
                        Do While (True)
                            InformProgress(t * 100 / duration)

                            changerate(0) = b * bPop
                            ' The per-capita death rate d + (b-d)*N/K equals b at N = K, so births
                            ' and deaths balance there. For example, b=0.5, d=0.1, K=100, N=100
                            ' gives 0.1+0.4 = 0.5. Max stops the added term from going below 0
                            ' when b < d.
                            changerate(1) = (d + System.Math.Max(0#, (b - d) * bPop / K)) * bPop

                            ' Total rate and exponentially distributed duration before the next event
                            totrate = changerate(0) + changerate(1)
                            ' With a zero total rate no event can occur; the rows of this column
                            ' after row 0 keep their default 0.
                            If totrate = 0 Then Exit Do

                            ' 1/totrate is the mean waiting time of an exponential with rate
                            ' totrate. N=10, b=0.3, d=0.2 gives rate 5 and mean 0.2.
                            nextdT = lambda.NextValue(1 / totrate)

                            ' Update current time
                            t = t + nextdT

                            ' Check whether we have exceeded the duration
                            If t > duration Then
                                ' Set the current population size to the duration of the time interval
                                If previntpk < nrint Then
                                    ' The event that crosses the end is discarded. The size held
                                    ' since the last event fills every summary row not yet
                                    ' written.
                                    For j = previntpk + 1 To nrint
                                        PopData(j, i) = bPop
                                    Next j
                                End If
                                Exit Do
                            End If

                            ' Cumulative probability of the two change types: b:d
                            cumprob(0) = changerate(0) / totrate
                            ' cumprob(1) works out to 1 and is never read; only cumprob(0) decides
                            ' the event type.
                            cumprob(1) = cumprob(0) + changerate(1) / totrate

                            ' Simulate event type randomly according to transition probabilities
                            R = G_MASTER_RANDOM.NextDouble
                            ' A birth happens with probability b*N/totrate. In the exponential
                            ' model that is b/(b+d), e.g. 0.3/0.5 = 0.6.
                            If R <= cumprob(0) Then
                                ' Birth
                                bPop = bPop + 1
                            Else
                                ' Death
                                bPop = bPop - 1
                            End If

                            ' Increment simulated event count
                            SimulatedEventCnt = SimulatedEventCnt + 1

                            ' Determine current time interval index
                            currentint = Fix(t / intvl) + 1

                            ' Store the change in the output data matrix
                            If currentint > previntpk Then
                                ' currentint is the row of the first summary time after t (intvl
                                ' 1, t 2.4 gives row 3). Rows skipped since the last event keep
                                ' the size held before it, and a later event in the same interval
                                ' overwrites row currentint.
                                For j = previntpk + 1 To currentint - 1
                                    PopData(j, i) = PopData(previntpk, i)
                                Next j
                                PopData(currentint, i) = bPop
                                ' previntpk only grows, so rows already passed are never
                                ' revisited.
                                previntpk = currentint
                            Else
                                PopData(currentint, i) = bPop
                            End If

                            ' Check for population extinction
                            If bPop = 0 Then
                                ExtinctionCnt = ExtinctionCnt + 1
                                ' Only extinct iterations get a time here. Later rows keep their
                                ' zero default, which matches an extinct population.
                                ExtinctionT(i - 1) = t
                                Exit Do
                            End If

                            ' DoEvents lets the UI repaint and the cancel flag be set. Cancelling
                            ' returns False and leaves bHasData False.
                            System.Windows.Forms.Application.DoEvents()
                            If (G_CANCEL_ALL_PROCESSING) Then
                                Return False
                            End If
                        Loop
                    Next i
                Else ' Exponential model: Generally, this should be of little relevance in homeland security type applications
                    ' Same loop as the logistic branch, but with constant per-capita rates b and
                    ' d.
                    For i = 1 To Iters
                        ' Initialize simulation
                        bPop = N0
                        t = 0.0#
                        currentint = 0
                        previntpk = 0 ' Internal index of previous summary interval
                        PopData(0, i) = N0

                        StatusMessage = "Simulating (iteration " & i & " of " & Iters & ")"

                        ' Do the simulation
                        Do While (True)
                            InformProgress(t * 100 / duration)

                            changerate(0) = b * bPop
                            changerate(1) = d * bPop

                            ' Total rate and exponentially distributed duration before the next event
                            totrate = changerate(0) + changerate(1)
                            If totrate = 0 Then Exit Do

                            nextdT = lambda.NextValue(1 / totrate)

                            ' Update current time
                            t = t + nextdT

                            ' Check whether we have exceeded the duration
                            If t > duration Then
                                ' Set the current population size to the duration of the time interval
                                If previntpk < nrint Then
                                    For j = previntpk + 1 To nrint
                                        PopData(j, i) = bPop
                                    Next j
                                End If
                                Exit Do
                            End If

                            ' Cumulative probability of the two change types: b:d
                            cumprob(0) = changerate(0) / totrate
                            cumprob(1) = cumprob(0) + changerate(1) / totrate

                            ' Simulate event type randomly according to transition probabilities
                            R = G_MASTER_RANDOM.NextDouble
                            If R <= cumprob(0) Then
                                ' Birth
                                bPop = bPop + 1
                            Else
                                ' Death
                                bPop = bPop - 1
                            End If

                            ' Increment simulated event count
                            SimulatedEventCnt = SimulatedEventCnt + 1

                            ' Determine current time interval index
                            currentint = Fix(t / intvl) + 1

                            ' Store the change in the output data matrix
                            If currentint > previntpk Then
                                For j = previntpk + 1 To currentint - 1
                                    PopData(j, i) = PopData(previntpk, i)
                                Next j
                                PopData(currentint, i) = bPop
                                previntpk = currentint
                            Else
                                PopData(currentint, i) = bPop
                            End If

                            ' Check for population extinction
                            If bPop = 0 Then
                                ExtinctionCnt = ExtinctionCnt + 1
                                ExtinctionT(i - 1) = t
                                Exit Do
                            End If

                            System.Windows.Forms.Application.DoEvents()
                            If (G_CANCEL_ALL_PROCESSING) Then
                                Return False
                            End If
                        Loop
                    Next i
                End If

                ' Trimming happens only when every iteration went extinct; with any survivor,
                ' every column runs to the end.
                If ExtinctionCnt = Iters Then
                    ' Trim simulated data set to remove rows (at the end) that are all zeroes
                    Dim iTrimLastRow As Integer = nrint
                    Dim sumrow As Double

                    ' Scan up from the last row for the first row with a nonzero sum, and keep one
                    ' row past it so the drop to zero stays visible. With nrint 10 and last
                    ' nonzero row 6, iTrimLastRow is 7 and rows 0..7 are kept. A nonzero last row
                    ' gives nrint+1 and no trim; if all rows are zero it stays at nrint.
                    For j = 0 To nrint
                        sumrow = 0
                        For i = 1 To Iters
                            sumrow = sumrow + PopData(nrint - j, i)
                        Next i
                        If sumrow > 0 Then
                            iTrimLastRow = nrint - j + 1
                            Exit For
                        End If
                    Next j

                    If iTrimLastRow < nrint Then
                        ReDim tmpdata(iTrimLastRow, Iters)
                        For j = 0 To iTrimLastRow
                            ' Starts at 0 so the time column is carried over too.
                            For i = 0 To Iters
                                tmpdata(j, i) = PopData(j, i)
                            Next i
                        Next j
                        PopData = tmpdata
                    End If
                End If

                MsgLog.AddMessage("Number of population extinctions: " & ExtinctionCnt & " among " & Iters & " iterations", SEMessageType.mtInformation)
                ' With r = b-d < 0, N0*exp(r*T) falls to 1 at T = -ln(N0)/r. N0 100, b 0.1, d 0.2
                ' gives ln(100)/0.1 ≈ 46.1.
                If d > b Then MsgLog.AddMessage("Given d > b, a simple deterministic expectation of the time to population extinction, T=-ln(N0)/r, is: " & (-System.Math.Log(N0)) / (b - d), SEMessageType.mtInformation)

                ' Cleared when a run starts and set only after a full run, so a cancelled or
                ' failed run exposes no half-filled data.
                bHasData = True
                Return True
            Catch ex As Exception
                ' In debug mode the error is shown and the function returns False; otherwise the
                ' exception is rethrown.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function

        ''' <summary>
        ''' Creates/updates a plot of the simulated population data to the display device
        ''' </summary>
        ''' <returns>A <c>Boolean</c> stating whether the plot was successful</returns>
        ''' <remarks></remarks>
        Friend Function Plot() As Boolean
            Try
                If Not bHasData Then Return False

                StatusMessage = "Plotting data..."
                InformProgress(10)

                Dim sImg As String
                Dim sRCmds As String()
                Dim sFolder As String

                ' In R the matrix is 1-based: column 1 is time and columns 2 onward are the
                ' iterations.
                If Not G_RI.SetSymbol("popdata", PopData, "") Then Return False

                ' Create the histogram
                sImg = G_GUI_CMDFRM.OutputWriter.GetTempImageNameRoot & ".png"
                ' Backslashes are doubled because the path is placed inside an R string literal,
                ' where a single backslash starts an escape.
                sFolder = G_GUI_CMDFRM.OutputWriter.OutputFolder.Replace("\", "\\")
                ' The plot starts empty (type "n") with ylim spanning all iteration columns, so
                ' every path drawn by lines fits.
                sRCmds = {"setwd(""" & sFolder & """)", _
                          "png(filename = """ & sImg & """, width = 600, height = 400)", _
                          "par(mar = c(4.2, 4.2, 1, 0.5))", _
                          "plot(popdata[,1],popdata[,2],type=""n"",main="""",xlab=""time"",ylab=""population"",ylim=range(popdata[,-1]))", _
                          "for (i in 2:length(popdata[1,])) { lines(popdata[,1],popdata[,i],col=""blue"") }", _
                          "dev.off()"}
                G_RI.EvaluateNoReturn(sRCmds)
                G_GUI_CMDFRM.OutputWriter.WriteImage(sImg, "Stochastic simulation of population dynamics model")

                ' The histogram is drawn only if at least one iteration went extinct.
                If ExtinctionCnt > 0 Then
                    InformProgress(50)

                    If Not G_RI.SetSymbol("extinctiontimes", ExtinctionT, "") Then Return False

                    sImg = G_GUI_CMDFRM.OutputWriter.GetTempImageNameRoot & ".png"
                    ' Iterations that did not die out hold 0 and are dropped before the histogram
                    ' and the mean.
                    sRCmds = {"extt <- extinctiontimes[which(extinctiontimes>0)]", _
                              "setwd(""" & sFolder & """)", _
                              "png(filename = """ & sImg & """, width = 300, height = 300)", _
                              "par(mar = c(4.2, 4.2, 1, 0.5))", _
                              "hist(extt, col=""grey50"", main="""", xlab=""extinction time"", ylab=""density"", freq=F)", _
                              "abline(v=mean(extt), lty=2)", _
                              "dev.off()"}
                    G_RI.EvaluateNoReturn(sRCmds)
                    G_GUI_CMDFRM.OutputWriter.WriteImage(sImg, "Distribution of extinction times (dashed vertical line: mean extinction time)")
                End If

                Return True
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function

        ''' <summary>
        ''' Writes the simulated population data to a CSV file.
        ''' </summary>
        ''' <param name="sFullPath">A <c>String</c> containing the path name of the CSV file to be created</param>
        ''' <returns>A <c>Boolean</c> stating whether file creation was successful</returns>
        ''' <remarks></remarks>
        Friend Function WriteDataPopulation(ByVal sFullPath As String) As Boolean
            Dim csvStream As FileStream = Nothing
            Dim csvWriter As StreamWriter = Nothing

            Try
                Dim i, j As Integer
                Dim sLine As String

                If bHasData Then
                    StatusMessage = "Writing data..."
                    InformProgress(50)

                    ' FileMode.CreateNew throws if the file already exists, so an existing file is
                    ' never overwritten.
                    sLine = ""

                    ' Write CSV file
                    csvStream = New FileStream(sFullPath, FileMode.CreateNew)
                    csvWriter = New StreamWriter(csvStream)

                    ' Write header row
                    sLine = "TIMESTEP"
                    For j = 1 To PopData.GetUpperBound(1)
                        sLine = sLine & ",ITER" & j
                    Next j
                    csvWriter.WriteLine(sLine)

                    ' Write data rows
                    For i = 0 To PopData.GetUpperBound(0)
                        ' One row per summary time: the time first, then one value per iteration,
                        ' matching the ITER header.
                        sLine = PopData(i, 0).ToString(CultureInfo.InvariantCulture)
                        For j = 1 To PopData.GetUpperBound(1)
                            sLine = sLine & "," & PopData(i, j).ToString(CultureInfo.InvariantCulture)
                        Next j
                        csvWriter.WriteLine(sLine)
                    Next i

                    csvWriter.Close()
                    ' Set to Nothing so Finally does not close them again; Finally closes them
                    ' only when an exception cut the write short.
                    csvWriter = Nothing
                    csvStream.Close()
                    csvStream = Nothing

                    Return True
                Else
                    ' Returns False without creating a file when no run has completed.
                    Return False
                End If
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                If csvWriter IsNot Nothing Then
                    csvWriter.Close()
                    csvWriter = Nothing
                End If
                If csvStream IsNot Nothing Then
                    csvStream.Close()
                    csvStream = Nothing
                End If

                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function

        ''' <summary>
        ''' Writes the simulated extinction times to a CSV file.
        ''' </summary>
        ''' <param name="sFullPath">A <c>String</c> containing the path name of the CSV file to be created</param>
        ''' <returns>A <c>Boolean</c> stating whether file creation was successful</returns>
        ''' <remarks></remarks>
        Friend Function WriteDataExtinction(ByVal sFullPath As String) As Boolean
            Dim csvStream As FileStream = Nothing
            Dim csvWriter As StreamWriter = Nothing

            Try
                Dim i As Integer
                Dim sLine As String

                If bHasData Then
                    StatusMessage = "Writing data..."
                    InformProgress(50)

                    ' As above, CreateNew refuses to overwrite an existing file.
                    sLine = ""

                    ' Write CSV file
                    csvStream = New FileStream(sFullPath, FileMode.CreateNew)
                    csvWriter = New StreamWriter(csvStream)

                    ' Write header row
                    sLine = "ITER,EXTINCTIONTIME"
                    csvWriter.WriteLine(sLine)

                    ' Write data rows
                    For i = 0 To ExtinctionT.GetUpperBound(0)
                        ' ITER numbers match the ITERn columns of the population file; 0 means
                        ' that iteration did not go extinct.
                        csvWriter.WriteLine(i + 1 & "," & ExtinctionT(i).ToString(CultureInfo.InvariantCulture))
                    Next i

                    csvWriter.Close()
                    csvWriter = Nothing
                    csvStream.Close()
                    csvStream = Nothing

                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                If csvWriter IsNot Nothing Then
                    csvWriter.Close()
                    csvWriter = Nothing
                End If
                If csvStream IsNot Nothing Then
                    csvStream.Close()
                    csvStream = Nothing
                End If

                StatusMessage = ""
                InformProgress(0)
            End Try
        End Function

    End Class

End Namespace
