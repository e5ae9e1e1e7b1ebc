Option Strict Off
Option Explicit On

Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.Simulation

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Population and patch simulation commands"

    ''' <summary>
    ''' Runs the stochastic birth-death model of one population (logistic when k is given) and
    ''' writes popdata.csv and extinctiontimes.csv into the output folder, then plots them in R.
    ''' </summary>
    Private Sub Cmd_simulationpopdy()
        Dim i As Integer
        Dim sOutDir As String = ""
        Dim dDuration As Double = 0
        Dim dInterval As Double = 0
        Dim Sim As New SimPopDy

        Try
            Sim.Iterations = 1
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "out"
                        sOutDir = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "birth"
                        Sim.BirthRate = CDbl(Arguments(i))
                    Case "death"
                        Sim.DeathRate = CDbl(Arguments(i))
                    Case "k"
                        Sim.CarryingCapacity = CDbl(Arguments(i))
                    Case "n0"
                        Sim.InitialPopulationSize = CInt(Arguments(i))
                    Case "duration"
                        dDuration = CDbl(Arguments(i))
                    Case "interval"
                        dInterval = CDbl(Arguments(i))
                    Case "iterations"
                        Sim.Iterations = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If sOutDir = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dDuration = 0 Then
                MsgLog.AddMessage("The duration parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If dInterval = 0 Then
                MsgLog.AddMessage("The interval parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub
            Sim.SimulationDuration = dDuration
            Sim.SummaryInterval = dInterval

            Directory.CreateDirectory(sOutDir)
            If File.Exists(sOutDir & "\popdata.csv") Or File.Exists(sOutDir & "\extinctiontimes.csv") Then
                MsgLog.AddMessage("The output files already exist in the output folder.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            If Sim.Calculate() Then
                Sim.WriteDataPopulation(sOutDir & "\popdata.csv")
                Sim.WriteDataExtinction(sOutDir & "\extinctiontimes.csv")
            End If
            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then
                MsgLog.AddMessage(Sim.SimulatedEventCount & " events simulated. Results written to: " & sOutDir, SEMessageType.mtMessage)
                Sim.Plot()
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Runs the birth, death and emigration model over the populations of a point feature class
    ''' (a value for every population, or a field per rate) and writes popdata.csv and
    ''' extinctiontimes.csv into the output folder, then plots the total population in R.
    ''' </summary>
    Private Sub Cmd_simulationmetapopdy()
        Dim i As Integer
        Dim sOutDir As String = ""
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim Sim As New SimMetaPopDy

        Try
            Sim.Iterations = 1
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
                        sOutDir = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "uidfield"
                        Sim.FieldUID = Arguments(i)
                    Case "birth"
                        Sim.BirthRate = CDbl(Arguments(i))
                    Case "birthfield"
                        Sim.FieldBirthRate = Arguments(i)
                    Case "death"
                        Sim.DeathRate = CDbl(Arguments(i))
                    Case "deathfield"
                        Sim.FieldDeathRate = Arguments(i)
                    Case "k"
                        Sim.CarryingCapacity = CDbl(Arguments(i))
                    Case "kfield"
                        Sim.FieldK = Arguments(i)
                    Case "n0"
                        Sim.InitialPopulationSize = CInt(Arguments(i))
                    Case "n0field"
                        Sim.FieldN0 = Arguments(i)
                    Case "emigration"
                        Sim.EmigrationRate = CDbl(Arguments(i))
                    Case "emigrationfield"
                        Sim.FieldEmigrationRate = Arguments(i)
                    Case "alpha"
                        Sim.AlphaRate = CDbl(Arguments(i))
                    Case "duration"
                        Sim.SimulationDuration = CDbl(Arguments(i))
                    Case "interval"
                        Sim.SummaryInterval = CDbl(Arguments(i))
                    Case "iterations"
                        Sim.Iterations = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing Then
                MsgLog.AddMessage("The input feature data source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOutDir = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            Directory.CreateDirectory(sOutDir)
            If File.Exists(sOutDir & "\popdata.csv") Or File.Exists(sOutDir & "\extinctiontimes.csv") Then
                MsgLog.AddMessage("The output files already exist in the output folder.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            Sim.InputFeatureClassInterface = FCI
            If Sim.Calculate() Then
                Sim.WriteDataPopulation(sOutDir & "\popdata.csv")
                Sim.WriteDataExtinction(sOutDir & "\extinctiontimes.csv")
            End If
            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then
                MsgLog.AddMessage(Sim.SimulatedEventCount & " events simulated. Results written to: " & sOutDir, SEMessageType.mtMessage)
                Sim.Plot()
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
        End Try

    End Sub

    ''' <summary>
    ''' Runs the spatial Levins occupancy model over the patches of a point feature class (R draws
    ''' the initially occupied patches) and writes popdata.csv (0/1 per patch and time step),
    ''' extinctiontimes.csv and meanoccupancy.csv into the output folder.
    ''' </summary>
    Private Sub Cmd_simulationlevinsspatial()
        Dim i As Integer
        Dim sOutDir As String = ""
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim Sim As New SimLevinsSpatial

        Try
            Sim.Iterations = 1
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
                        sOutDir = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "uidfield"
                        Sim.FieldUID = Arguments(i)
                    Case "size"
                        Sim.PatchSize = CInt(Arguments(i))
                    Case "sizefield"
                        Sim.FieldPatchSize = Arguments(i)
                    Case "zetaem"
                        Sim.ZetaEm = CDbl(Arguments(i))
                    Case "zetaim"
                        Sim.ZetaIm = CDbl(Arguments(i))
                    Case "zetaex"
                        Sim.ZetaEx = CDbl(Arguments(i))
                    Case "kappa"
                        Sim.DistanceFunctionKappa = CDbl(Arguments(i))
                    Case "erate"
                        Sim.ExtinctionRate = CDbl(Arguments(i))
                    Case "crate"
                        Sim.ColonisationRate = CDbl(Arguments(i))
                    Case "initocc"
                        Sim.InitialOccupancyCount = CInt(Arguments(i))
                    Case "burnin"
                        Sim.BurninDurationTime = CDbl(Arguments(i))
                    Case "duration"
                        Sim.SimulationDuration = CDbl(Arguments(i))
                    Case "interval"
                        Sim.SummaryInterval = CDbl(Arguments(i))
                    Case "iterations"
                        Sim.Iterations = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing Then
                MsgLog.AddMessage("The input feature data source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOutDir = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            Directory.CreateDirectory(sOutDir)
            If File.Exists(sOutDir & "\popdata.csv") Or File.Exists(sOutDir & "\extinctiontimes.csv") Or File.Exists(sOutDir & "\meanoccupancy.csv") Then
                MsgLog.AddMessage("The output files already exist in the output folder.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            Sim.InputFeatureClassInterface = FCI
            If Sim.Calculate() Then
                Sim.WriteDataPopulation(sOutDir & "\popdata.csv")
                Sim.WriteDataExtinction(sOutDir & "\extinctiontimes.csv")
                Sim.WriteDataMeanOccupancy(sOutDir & "\meanoccupancy.csv")
            End If
            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then
                MsgLog.AddMessage(Sim.SimulatedEventCount & " events simulated (" & Sim.BurninExtinctionCount & " iterations went extinct during the burn-in). Results written to: " & sOutDir, SEMessageType.mtMessage)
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
        End Try

    End Sub

    ''' <summary>
    ''' Runs the stochastic patch occupancy model (EPSPOM) over the patches of a point feature class
    ''' and writes occupancy.csv (the state after each event) and debug.csv (the rates before each
    ''' event) into the output folder. Model values left out keep the class's defaults.
    ''' </summary>
    Private Sub Cmd_spom()
        Dim i As Integer
        Dim sOutDir As String = ""
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim sUIDField As String = "", sSizeField As String = "", sOccField As String = ""
        Dim dZetaEm As Double = 1, dZetaIm As Double = 1, dZetaEx As Double = 1
        Dim dERate As Double = 1, dCRate As Double = 1, dExtRate As Double = 2
        Dim dAlpha As Double = 50000
        Dim dDuration As Double = 0
        Dim iIterations As Integer = 1
        Dim lEvents As Integer
        Dim Sim As New EPSPOM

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
                        sOutDir = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), False)
                    Case "uidfield"
                        sUIDField = Arguments(i)
                    Case "sizefield"
                        sSizeField = Arguments(i)
                    Case "occfield"
                        sOccField = Arguments(i)
                    Case "zetaem"
                        dZetaEm = CDbl(Arguments(i))
                    Case "zetaim"
                        dZetaIm = CDbl(Arguments(i))
                    Case "zetaex"
                        dZetaEx = CDbl(Arguments(i))
                    Case "erate"
                        dERate = CDbl(Arguments(i))
                    Case "crate"
                        dCRate = CDbl(Arguments(i))
                    Case "extrate"
                        dExtRate = CDbl(Arguments(i))
                    Case "alpha"
                        dAlpha = CDbl(Arguments(i))
                    Case "duration"
                        dDuration = CDbl(Arguments(i))
                    Case "iterations"
                        iIterations = CInt(Arguments(i))
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If dDuration = 0 Then
                MsgLog.AddMessage("The duration parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR Then Exit Sub

            ' The class reports a missing feature class or output folder itself.
            If sOutDir <> "" Then Directory.CreateDirectory(sOutDir)
            Sim.SetInputFeatureClassInterface(FCI, sUIDField, sSizeField, sOccField)
            Sim.SetSimulationParameters(dDuration, iIterations)
            Sim.SetModelParameters(dZetaEm, dZetaIm, dZetaEx, dERate, dCRate, dExtRate, dAlpha)
            Sim.OutputFolder = sOutDir
            lEvents = Sim.Calculate()
            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then
                MsgLog.AddMessage(lEvents & " events simulated. Results written to: " & sOutDir, SEMessageType.mtMessage)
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
        End Try

    End Sub

#End Region

End Class
End Namespace
