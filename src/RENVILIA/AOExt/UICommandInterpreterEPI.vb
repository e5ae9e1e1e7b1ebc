Option Strict Off
Option Explicit On

Imports System.IO
Imports GardaTia.RENVILIA.Epi

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Epidemic simulations (EpiSimController)"

    Private Sub Cmd_epistochsimvalvatec1()
        EpiSimControllerCommand("valvatec1")
    End Sub

    Private Sub Cmd_epistochsimvalvatec2()
        EpiSimControllerCommand("valvatec2")
    End Sub

    Private Sub Cmd_epistochsimvalvatec3()
        EpiSimControllerCommand("valvatec3")
    End Sub

    Private Sub Cmd_epistochsimvalvatec4()
        EpiSimControllerCommand("valvatec4")
    End Sub

    Private Sub Cmd_epistochsimvalvatec1_2()
        EpiSimControllerCommand("valvatec1_2")
    End Sub

    Private Sub Cmd_epistochsimvalvatec2_2()
        EpiSimControllerCommand("valvatec2_2")
    End Sub

    Private Sub Cmd_epistochsimvalvatec3_2()
        EpiSimControllerCommand("valvatec3_2")
    End Sub

    Private Sub Cmd_epistochsimvalvatec4_2()
        EpiSimControllerCommand("valvatec4_2")
    End Sub

    Private Sub Cmd_epistochsimseir()
        EpiSimControllerCommand("seir")
    End Sub

    Private Sub Cmd_epistochsimseir2()
        EpiSimControllerCommand("seir2")
    End Sub

    Private Sub Cmd_epistochsimsir()
        EpiSimControllerCommand("sir")
    End Sub

    Private Sub Cmd_epistochsimseiivhi()
        EpiSimControllerCommand("seiivhi")
    End Sub

    Private Sub Cmd_epistochsimseiivhi_r0grid()
        EpiSimControllerCommand("seiivhi_r0grid")
    End Sub

    Private Sub Cmd_epistochsimseiivhismc()
        EpiSimControllerCommand("seiivhismc")
    End Sub

    Private Sub Cmd_epistochsimseiivhismc_2()
        EpiSimControllerCommand("seiivhismc_2")
    End Sub

    Private Sub Cmd_epistochsimseiivhismc_3()
        EpiSimControllerCommand("seiivhismc_3")
    End Sub

    Private Sub Cmd_epistochsimseiivhismc_4()
        EpiSimControllerCommand("seiivhismc_4")
    End Sub

    Private Sub Cmd_epistochsimspseirv()
        EpiSimControllerCommand("spseirv")
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1()
        EpiSimControllerCommand("spseirthesis1")
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_r0grid()
        EpiSimControllerCommand("spseirthesis1_r0grid")
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_smc1()
        EpiSimControllerCommand("spseirthesis1_smc1")
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_smc2()
        EpiSimControllerCommand("spseirthesis1_smc2")
    End Sub

    Private Sub Cmd_epistochsimspseirthesis1_init1()
        EpiSimControllerCommand("spseirthesis1_init1")
    End Sub

    ''' <summary>
    ''' Reads the arguments shared by the epi.stochsim commands that run an EpiSimController model
    ''' (sModel is the command name without "epi.stochsim"), makes the output folder, and its
    ''' "_raw" sibling for the models that write one row per run there, runs the model and copies
    ''' the controller's messages. The valvatec1 to 4 models stream their runs to the "_raw" files
    ''' unless inmemory is TRUE, which keeps every run in memory and writes the raw tables inside
    ''' the output folder.
    ''' </summary>
    Private Sub EpiSimControllerCommand(ByVal sModel As String)
        Dim i As Integer
        Dim sOutFolder As String = "", sSuffix As String = "", sPrefix As String = ""
        Dim sDebug As String = "", sPopFile As String = "", sInitialSample As String = ""
        Dim iIters As Integer = 1, iEStages As Integer = 1, iIStages As Integer = 1, iVStages As Integer = 1
        Dim dDur, dStep, dBirth, dDeath, dExpos, dInfec, dBeta, dExternal As Double
        Dim nS As Integer = 1000, nE, nI, nV, nR As Integer
        Dim bInMemory, bInitCarrier, bR0 As Boolean
        Dim dExposSlow, dPropSlow, dPropCarrier, dRQ, dPropImmune As Double
        Dim dInfecHI, dPhi, dRho As Double
        Dim iHIModel, iTransModel, iModel As Integer
        Dim dMinBeta, dMaxBeta, dBetaIntvl, dMinKappa, dMaxKappa, dKappaIntvl, dR0Limit As Double
        Dim iParticles As Integer
        Dim dEpsilon() As Double = Nothing, dObserved() As Double = Nothing, dCoeff() As Double = Nothing
        Dim dMinRho, dMaxRho, dKRho, dMinEps, dMaxEps, dKEps, dMinNt, dMaxNt, dKNt, dKBeta, dDetection As Double
        Dim dEps, dNt, dKappa, dXMin, dXMax, dYMin, dYMax, dInterval As Double
        Dim iPopCnt As Integer
        Dim iGroupSizes() As Integer = Nothing
        Dim dMu, dMinMu, dMaxMu, dKMu As Double

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "out"
                    sOutFolder = Arguments(i)
                Case "suffix"
                    sSuffix = Arguments(i)
                Case "prefix"
                    sPrefix = Arguments(i)
                Case "debug"
                    sDebug = Arguments(i)
                Case "iterations"
                    iIters = CInt(Arguments(i))
                Case "estages"
                    iEStages = CInt(Arguments(i))
                Case "istages"
                    iIStages = CInt(Arguments(i))
                Case "vstages"
                    iVStages = CInt(Arguments(i))
                Case "duration"
                    dDur = CDbl(Arguments(i))
                Case "timestep"
                    dStep = CDbl(Arguments(i))
                Case "birth"
                    dBirth = CDbl(Arguments(i))
                Case "death"
                    dDeath = CDbl(Arguments(i))
                Case "exposure"
                    dExpos = CDbl(Arguments(i))
                Case "infectious"
                    dInfec = CDbl(Arguments(i))
                Case "beta"
                    dBeta = CDbl(Arguments(i))
                Case "external"
                    dExternal = CDbl(Arguments(i))
                Case "ns"
                    nS = CInt(Arguments(i))
                Case "ne"
                    nE = CInt(Arguments(i))
                Case "ni"
                    nI = CInt(Arguments(i))
                Case "nv"
                    nV = CInt(Arguments(i))
                Case "nr"
                    nR = CInt(Arguments(i))
                Case "inmemory"
                    bInMemory = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case "exposslow"
                    dExposSlow = CDbl(Arguments(i))
                Case "propslow"
                    dPropSlow = CDbl(Arguments(i))
                Case "propcarrier"
                    dPropCarrier = CDbl(Arguments(i))
                Case "initcarrier"
                    bInitCarrier = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case "rq"
                    dRQ = CDbl(Arguments(i))
                Case "propimmune"
                    dPropImmune = CDbl(Arguments(i))
                Case "infectioushi"
                    dInfecHI = CDbl(Arguments(i))
                Case "phi"
                    dPhi = CDbl(Arguments(i))
                Case "rho"
                    dRho = CDbl(Arguments(i))
                Case "himodel"
                    iHIModel = CInt(Arguments(i))
                Case "r0"
                    bR0 = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case "minbeta"
                    dMinBeta = CDbl(Arguments(i))
                Case "maxbeta"
                    dMaxBeta = CDbl(Arguments(i))
                Case "betainterval"
                    dBetaIntvl = CDbl(Arguments(i))
                Case "minkappa"
                    dMinKappa = CDbl(Arguments(i))
                Case "maxkappa"
                    dMaxKappa = CDbl(Arguments(i))
                Case "kappainterval"
                    dKappaIntvl = CDbl(Arguments(i))
                Case "r0limit"
                    dR0Limit = CDbl(Arguments(i))
                Case "particles"
                    iParticles = CInt(Arguments(i))
                Case "epsilon"
                    dEpsilon = UICommandUtilities.ParseNumericVector(MsgLog, Arguments(i))
                Case "observed"
                    dObserved = UICommandUtilities.ParseNumericVector(MsgLog, Arguments(i))
                Case "coeff"
                    dCoeff = UICommandUtilities.ParseNumericVector(MsgLog, Arguments(i))
                Case "minrho"
                    dMinRho = CDbl(Arguments(i))
                Case "maxrho"
                    dMaxRho = CDbl(Arguments(i))
                Case "krho"
                    dKRho = CDbl(Arguments(i))
                Case "mineps"
                    dMinEps = CDbl(Arguments(i))
                Case "maxeps"
                    dMaxEps = CDbl(Arguments(i))
                Case "keps"
                    dKEps = CDbl(Arguments(i))
                Case "minnt"
                    dMinNt = CDbl(Arguments(i))
                Case "maxnt"
                    dMaxNt = CDbl(Arguments(i))
                Case "knt"
                    dKNt = CDbl(Arguments(i))
                Case "transmodel"
                    iTransModel = CInt(Arguments(i))
                Case "kbeta"
                    dKBeta = CDbl(Arguments(i))
                Case "detection"
                    dDetection = CDbl(Arguments(i))
                Case "eps"
                    dEps = CDbl(Arguments(i))
                Case "nt"
                    dNt = CDbl(Arguments(i))
                Case "kappa"
                    dKappa = CDbl(Arguments(i))
                Case "xmin"
                    dXMin = CDbl(Arguments(i))
                Case "xmax"
                    dXMax = CDbl(Arguments(i))
                Case "ymin"
                    dYMin = CDbl(Arguments(i))
                Case "ymax"
                    dYMax = CDbl(Arguments(i))
                Case "inpop"
                    sPopFile = Arguments(i)
                Case "npop"
                    iPopCnt = CInt(Arguments(i))
                Case "interval"
                    dInterval = CDbl(Arguments(i))
                Case "groupsizes"
                    ' Each group size is a whole number of hosts, e.g. c(48, 48, 48, 48, 48, 48).
                    iGroupSizes = Array.ConvertAll(UICommandUtilities.ParseNumericVector(MsgLog, Arguments(i)), Function(d) CInt(d))
                Case "mu"
                    dMu = CDbl(Arguments(i))
                Case "minmu"
                    dMinMu = CDbl(Arguments(i))
                Case "maxmu"
                    dMaxMu = CDbl(Arguments(i))
                Case "kmu"
                    dKMu = CDbl(Arguments(i))
                Case "model"
                    iModel = CInt(Arguments(i))
                Case "initsample"
                    sInitialSample = Arguments(i)
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If sOutFolder = "" Then
            MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If
        Select Case sModel
            Case "valvatec1", "valvatec2", "valvatec3", "valvatec4", "seir", "sir"
                If dDur <= 0 OrElse dStep <= 0 Then
                    MsgLog.AddMessage("The duration and the time step must both be greater than 0.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            Case "spseirv"
                If Not File.Exists(sPopFile) Then
                    MsgLog.AddMessage("The input population file does not exist.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            Case "spseirthesis1", "spseirthesis1_r0grid"
                If iGroupSizes Is Nothing Then
                    MsgLog.AddMessage("The group sizes have not been specified.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            Case "seiivhismc", "seiivhismc_2", "seiivhismc_3", "seiivhismc_4", "spseirthesis1_smc1", "spseirthesis1_smc2", "spseirthesis1_init1"
                ' The SMC models: one tolerance per stage and the observed outbreak size densities.
                If dEpsilon Is Nothing OrElse dObserved Is Nothing Then
                    MsgLog.AddMessage("The tolerances (epsilon) and the observed outbreaks have not been specified.", SEMessageType.mtError)
                    G_ERROR = True
                End If
        End Select

        If G_ERROR = True Then Exit Sub

        Try

            Dim Sim As New EpiSimController
            Sim.Iterations = iIters
            Sim.OutputFolder = sOutFolder
            Sim.OutFileSuffix = sSuffix
            Sim.NStagesExposure = iEStages
            Sim.NStagesInfectious = iIStages
            Directory.CreateDirectory(sOutFolder)
            If sModel = "seir" OrElse sModel = "sir" OrElse (sModel.Length = 9 AndAlso sModel.StartsWith("valvatec") AndAlso Not bInMemory) Then
                Directory.CreateDirectory(sOutFolder & "_raw")
            End If

            Select Case sModel
                Case "valvatec1"
                    If bInMemory Then
                        Sim.RunValvatec1(dDur, dStep, dBirth, dDeath, dExpos, dInfec, dBeta, nS, nE, nI, dExternal, sDebug)
                    Else
                        Sim.RunValvatec1B(dDur, dStep, dBirth, dDeath, dExpos, dInfec, dBeta, nS, nE, nI, dExternal, sDebug)
                    End If
                Case "valvatec2"
                    If bInMemory Then
                        Sim.RunValvatec2(dDur, dStep, dBirth, dDeath, dExpos, dExposSlow, dPropSlow, dInfec, dBeta, nS, nE, nI, dExternal, sDebug)
                    Else
                        Sim.RunValvatec2B(dDur, dStep, dBirth, dDeath, dExpos, dExposSlow, dPropSlow, dInfec, dBeta, nS, nE, nI, dExternal, sDebug)
                    End If
                Case "valvatec3"
                    If bInMemory Then
                        Sim.RunValvatec3(dDur, dStep, dBirth, dDeath, dExpos, dPropCarrier, dInfec, dBeta, nS, nE, nI, dExternal, bInitCarrier, sDebug)
                    Else
                        Sim.RunValvatec3B(dDur, dStep, dBirth, dDeath, dExpos, dPropCarrier, dInfec, dBeta, nS, nE, nI, dExternal, bInitCarrier, sDebug)
                    End If
                Case "valvatec4"
                    If bInMemory Then
                        Sim.RunValvatec4(dDur, dStep, dBirth, dDeath, dExpos, dPropImmune, dInfec, dBeta, nS, nE, nI, dExternal, sDebug)
                    Else
                        Sim.RunValvatec4B(dDur, dStep, dBirth, dDeath, dExpos, dPropImmune, dInfec, dBeta, nS, nE, nI, dExternal, sDebug)
                    End If
                Case "valvatec1_2"
                    Sim.RunValvatec1_2(dBirth, dDeath, dExpos, dInfec, dBeta, nS, nE, nI, nV, dExternal)
                Case "valvatec2_2"
                    Sim.RunValvatec2_2(dBirth, dDeath, dExpos, dExposSlow, dPropSlow, dInfec, dBeta, nS, nE, nI, dExternal)
                Case "valvatec3_2"
                    Sim.RunValvatec3_2(dBirth, dDeath, dExpos, dPropCarrier, dInfec, dBeta, nS, nE, nI, dExternal, bInitCarrier, dRQ)
                Case "valvatec4_2"
                    Sim.RunValvatec4_2(dBirth, dDeath, dExpos, dPropImmune, dInfec, dBeta, nS, nE, nI, dExternal)
                Case "seir"
                    Sim.RunSEIR(dDur, dStep, dBirth, dDeath, dExpos, dInfec, dBeta, nS, nE, nI, nR, sDebug)
                Case "seir2"
                    Sim.RunSEIR2(dBirth, dDeath, dExpos, dInfec, dBeta, nS, nE, nI, nR, sDebug)
                Case "sir"
                    Sim.RunSIR(dDur, dStep, dBirth, dDeath, dInfec, dBeta, nS, nI, nR, sDebug)
                Case "seiivhi"
                    Sim.RunSEIIVHI(dBirth, dDeath, dExpos, dInfec, dInfecHI, dBeta, nS, nE, nI, dExternal, dPhi, dRho, iHIModel, bR0)
                Case "seiivhi_r0grid"
                    Sim.RunSEIIVHI_R0Grid(dBirth, dDeath, dExpos, dInfec, dInfecHI, dBeta, nS, nE, nI, dExternal, dPhi, dRho, iHIModel, dKappaIntvl, dBetaIntvl, dMinBeta, dMaxBeta, dMinKappa, dMaxKappa, dR0Limit)
                Case "seiivhismc"
                    Sim.RunSEIIVHISMC(iParticles, dEpsilon, dObserved, dBirth, dDeath, dExpos, dInfec, dInfecHI, dMinRho, dMaxRho, dKRho, nS, nE, nI, dExternal, dPhi, dBeta, sPrefix, dMinEps, dMaxEps, dKEps, dMinNt, dMaxNt, dKNt)
                Case "seiivhismc_2"
                    Sim.RunSEIIVHISMC_2(iParticles, dEpsilon, dObserved, dBirth, dDeath, dExpos, dInfec, dInfecHI, dMinRho, dMaxRho, dKRho, iTransModel, nS, nE, nI, dExternal, dPhi, dMinBeta, dMaxBeta, dKBeta, sPrefix)
                Case "seiivhismc_3"
                    Sim.RunSEIIVHISMC_3(iParticles, dEpsilon, dObserved, dBirth, dDeath, dExpos, dInfec, dInfecHI, dMinRho, dMaxRho, dKRho, iHIModel, nS, nE, nI, dExternal, dPhi, dMinBeta, dMaxBeta, dKBeta, sPrefix, dDetection)
                Case "seiivhismc_4"
                    Sim.RunSEIIVHISMC_4(iParticles, dEpsilon, dObserved, dBirth, dDeath, dExpos, dInfec, dInfecHI, dMinRho, dMaxRho, dKRho, iHIModel, nS, nE, nI, dExternal, dPhi, sPrefix, dDetection, dCoeff)
                Case "spseirv"
                    Sim.RunSpSEIRV(dBirth, dDeath, dExpos, dInfec, dBeta, dEps, dNt, dKappa, dXMin, dXMax, dYMin, dYMax, dExternal, dRho, sPopFile, iPopCnt, iVStages, dInterval)
                Case "spseirthesis1"
                    Sim.RunSpSEIRThesis1(dBirth, dDeath, dExpos, dInfec, dBeta, dEps, dNt, dKappa, dExternal, iGroupSizes, dMu, dRho, iGroupSizes.Length, iVStages, dInterval, bR0)
                Case "spseirthesis1_r0grid"
                    Sim.RunSpSEIRThesis1_R0Grid(dBirth, dDeath, dExpos, dInfec, dExternal, iGroupSizes, iGroupSizes.Length, iVStages, dKappaIntvl, dBetaIntvl, dMinBeta, dMaxBeta, dMinKappa, dMaxKappa, dR0Limit)
                Case "spseirthesis1_smc1"
                    Sim.RunSpSEIRThesis1SMC_1(iParticles, dEpsilon, dObserved, dBirth, dDeath, dExpos, dInfec, dMinMu, dMaxMu, dKMu, iModel, dExternal, iEStages, iIStages, iVStages, dMinBeta, dMaxBeta, dKBeta, sPrefix, dInterval, dDetection, sInitialSample)
                Case "spseirthesis1_smc2"
                    Sim.RunSpSEIRThesis1SMC_2(iParticles, dEpsilon, dObserved, dBirth, dDeath, dExpos, dInfec, dMinMu, dMaxMu, dKMu, iModel, dExternal, iEStages, iIStages, iVStages, sPrefix, dInterval, dDetection, dCoeff)
                Case "spseirthesis1_init1"
                    ' The initial sample takes a single tolerance, the first one given.
                    Sim.InitialSampleSpSEIRThesis1SMC_1(iParticles, dEpsilon(0), dObserved, dBirth, dDeath, dExpos, dInfec, dMinMu, dMaxMu, iModel, dExternal, iEStages, iIStages, iVStages, dMinBeta, dMaxBeta, sPrefix, dInterval, dDetection)
            End Select

            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

#End Region

#Region "Patch occupancy simulations (EpiPatchOccSimController)"

    Private Sub Cmd_epistochsimpatchocc1()
        EpiPatchOccCommand("patchocc1")
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc()
        EpiPatchOccCommand("smc")
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc2()
        EpiPatchOccCommand("smc2")
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc3()
        EpiPatchOccCommand("smc3")
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc4()
        EpiPatchOccCommand("smc4")
    End Sub

    Private Sub Cmd_epistochsimpatchocc1smc5()
        EpiPatchOccCommand("smc5")
    End Sub

    ''' <summary>
    ''' Reads the arguments shared by the epi.stochsimpatchocc1 commands: the patch and occupancy
    ''' files, the prior ranges of the sampled parameters, the fixed parameters and the tau
    ''' coefficients coeff=c(p1, p2, p3, p4) (tau = p1 + p2 mu + p3 mu^2 + p4 mu^3; missing terms
    ''' are 0), then runs patchocc1 or the SMC sampler named by sModel into the output folder.
    ''' </summary>
    Private Sub EpiPatchOccCommand(ByVal sModel As String)
        Dim i As Integer
        Dim sOutFolder As String = "", sPrefix As String = "", sPopFile As String = "", sOccFile As String = ""
        Dim iIters As Integer = 1, iMetric As Integer = 1, iTimeSteps As Integer, iBurnIn As Integer = 1
        Dim bWriteData, bDebug As Boolean
        Dim dMinBeta, dMaxBeta, dMinDelta, dMaxDelta, dMinKappa, dMaxKappa, dMinPsi, dMaxPsi, dMinMu, dMaxMu, dMinPhi, dMaxPhi As Double
        Dim dGamma1, dGamma2, dGamma3, dRho As Double
        Dim dCoeff() As Double = New Double() {0, 0, 0, 0}
        Dim dFitThreshold As Double = -1
        Dim iFitTarget As Integer = -1, iWriteLimit As Integer = -1
        Dim iParticles As Integer
        Dim dEpsilon() As Double = Nothing
        Dim dKBeta, dKDelta, dKKappa, dKPsi, dKMu, dKPhi As Double

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "inpop"
                    sPopFile = Arguments(i)
                Case "inocc"
                    sOccFile = Arguments(i)
                Case "out"
                    sOutFolder = Arguments(i)
                Case "prefix"
                    sPrefix = Arguments(i)
                Case "iterations"
                    iIters = CInt(Arguments(i))
                Case "metric"
                    iMetric = CInt(Arguments(i))
                Case "timesteps"
                    iTimeSteps = CInt(Arguments(i))
                Case "burnin"
                    iBurnIn = CInt(Arguments(i))
                Case "writedata"
                    bWriteData = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case "debug"
                    bDebug = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case "minbeta"
                    dMinBeta = CDbl(Arguments(i))
                Case "maxbeta"
                    dMaxBeta = CDbl(Arguments(i))
                Case "mindelta"
                    dMinDelta = CDbl(Arguments(i))
                Case "maxdelta"
                    dMaxDelta = CDbl(Arguments(i))
                Case "minkappa"
                    dMinKappa = CDbl(Arguments(i))
                Case "maxkappa"
                    dMaxKappa = CDbl(Arguments(i))
                Case "minpsi"
                    dMinPsi = CDbl(Arguments(i))
                Case "maxpsi"
                    dMaxPsi = CDbl(Arguments(i))
                Case "minmu"
                    dMinMu = CDbl(Arguments(i))
                Case "maxmu"
                    dMaxMu = CDbl(Arguments(i))
                Case "minphi"
                    dMinPhi = CDbl(Arguments(i))
                Case "maxphi"
                    dMaxPhi = CDbl(Arguments(i))
                Case "gamma1"
                    dGamma1 = CDbl(Arguments(i))
                Case "gamma2"
                    dGamma2 = CDbl(Arguments(i))
                Case "gamma3"
                    dGamma3 = CDbl(Arguments(i))
                Case "rho"
                    dRho = CDbl(Arguments(i))
                Case "coeff"
                    dCoeff = UICommandUtilities.ParseNumericVector(MsgLog, Arguments(i))
                    ReDim Preserve dCoeff(3)
                Case "fitthreshold"
                    dFitThreshold = CDbl(Arguments(i))
                Case "fittarget"
                    iFitTarget = CInt(Arguments(i))
                Case "writelimit"
                    iWriteLimit = CInt(Arguments(i))
                Case "particles"
                    iParticles = CInt(Arguments(i))
                Case "epsilon"
                    dEpsilon = UICommandUtilities.ParseNumericVector(MsgLog, Arguments(i))
                Case "kbeta"
                    dKBeta = CDbl(Arguments(i))
                Case "kdelta"
                    dKDelta = CDbl(Arguments(i))
                Case "kkappa"
                    dKKappa = CDbl(Arguments(i))
                Case "kpsi"
                    dKPsi = CDbl(Arguments(i))
                Case "kmu"
                    dKMu = CDbl(Arguments(i))
                Case "kphi"
                    dKPhi = CDbl(Arguments(i))
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If sOutFolder = "" Then
            MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If Not File.Exists(sPopFile) OrElse Not File.Exists(sOccFile) Then
            MsgLog.AddMessage("The input population file or the occupancy file does not exist.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If iTimeSteps <= 0 Then
            MsgLog.AddMessage("The number of time steps has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If sModel <> "patchocc1" AndAlso dEpsilon Is Nothing Then
            MsgLog.AddMessage("The tolerances (epsilon) have not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If G_ERROR = True Then Exit Sub

        Try

            Directory.CreateDirectory(sOutFolder)
            Dim Sim As New EpiPatchOccSimController
            Sim.Iterations = iIters
            Sim.DistanceMeasureID = iMetric
            Sim.WriteData = bWriteData
            Sim.WriteDebug = bDebug
            Sim.SetOutput(sOutFolder, sPrefix)
            Sim.SetInputFiles(sPopFile, sOccFile)
            Sim.SetParametersSampled(dMinBeta, dMaxBeta, dMinDelta, dMaxDelta, dMinKappa, dMaxKappa, dMinPsi, dMaxPsi, dMinMu, dMaxMu, dMinPhi, dMaxPhi)
            Sim.SetParametersFixed(dGamma1, dGamma2, dGamma3, dRho, dCoeff(0), dCoeff(1), dCoeff(2), dCoeff(3), iTimeSteps, iBurnIn)

            Select Case sModel
                Case "patchocc1"
                    Sim.RunPatchOccSim1(dFitThreshold, iFitTarget, iWriteLimit)
                Case "smc"
                    Sim.RunPatchOccSim1SMC(iParticles, dEpsilon, dKBeta, dKDelta, dKKappa, dKPsi, dKMu, dKPhi)
                Case "smc2"
                    Sim.RunPatchOccSim1SMC2(iParticles, dEpsilon, dKBeta, dKDelta, dKKappa, dKPsi, dKMu, dKPhi)
                Case "smc3"
                    Sim.RunPatchOccSim1SMC3(iParticles, dEpsilon)
                Case "smc4"
                    Sim.RunPatchOccSim1SMC4(iParticles, dEpsilon, dKBeta, dKDelta, dKKappa, dKPsi, dKMu, dKPhi)
                Case "smc5"
                    Sim.RunPatchOccSim1SMC5(iParticles, dEpsilon, dKBeta, dKDelta, dKKappa, dKPsi, dKMu, dKPhi)
            End Select

            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

#End Region

#Region "Start of outbreak and rabies simulations"

    ''' <summary>
    ''' Runs the SEIR start-of-outbreak simulator: each run stops at the target number of deaths
    ''' (or at the bail-out time, or when the infection dies out), and the death times and the
    ''' probabilities of a major outbreak are written to deathtimes.csv and awpmo.csv.
    ''' </summary>
    Private Sub Cmd_episimstartofoutbreak()
        Dim i As Integer
        Dim sOutFolder As String = "", sSuffix As String = ""
        Dim iIters As Integer = 1, iEStages As Integer = 1, iIStages As Integer = 1, iDeaths As Integer
        Dim dBirth, dDeath, dExpos, dInfec, dBeta, dExternal As Double
        Dim nS As Integer = 1000, nE, nI As Integer
        Dim bDiseaseDeathOnly As Boolean = True
        Dim dBailout As Double = 1000000

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "out"
                    sOutFolder = Arguments(i)
                Case "suffix"
                    sSuffix = Arguments(i)
                Case "iterations"
                    iIters = CInt(Arguments(i))
                Case "estages"
                    iEStages = CInt(Arguments(i))
                Case "istages"
                    iIStages = CInt(Arguments(i))
                Case "deaths"
                    iDeaths = CInt(Arguments(i))
                Case "diseasedeathonly"
                    bDiseaseDeathOnly = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case "bailout"
                    dBailout = CDbl(Arguments(i))
                Case "birth"
                    dBirth = CDbl(Arguments(i))
                Case "death"
                    dDeath = CDbl(Arguments(i))
                Case "exposure"
                    dExpos = CDbl(Arguments(i))
                Case "infectious"
                    dInfec = CDbl(Arguments(i))
                Case "beta"
                    dBeta = CDbl(Arguments(i))
                Case "external"
                    dExternal = CDbl(Arguments(i))
                Case "ns"
                    nS = CInt(Arguments(i))
                Case "ne"
                    nE = CInt(Arguments(i))
                Case "ni"
                    nI = CInt(Arguments(i))
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If sOutFolder = "" Then
            MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If iDeaths <= 0 Then
            MsgLog.AddMessage("The target number of deaths has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If G_ERROR = True Then Exit Sub

        Try

            Directory.CreateDirectory(sOutFolder)
            Dim Sim As New EpiSOOController
            Sim.Iterations = iIters
            Sim.OutputFolder = sOutFolder
            Sim.OutFileSuffix = sSuffix
            Sim.NStagesExposure = iEStages
            Sim.NStagesInfectious = iIStages
            Sim.TargetDeathCount = iDeaths
            Sim.RunStartofOutbreakSimulator1(dBirth, dDeath, dExpos, dInfec, dBeta, nS, nE, nI, dExternal, bDiseaseDeathOnly, dBailout)

            For i = 0 To Sim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(Sim.MsgLog.MessageText(i), Sim.MsgLog.MessageType(i))
                If Sim.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

    ''' <summary>
    ''' Runs the stochastic SEI rabies model (EpiStochSimRabies2) iters times and writes, with the
    ''' output prefix, the persistence times of each run, the summary statistics per time interval
    ''' and the time series of the first ten runs.
    ''' </summary>
    Private Sub Cmd_SimRabies3()
        Dim i As Integer
        Dim bDebug As Boolean = False
        Dim dHostDuration, dRB, dRD, dRDD, dREI, dRSE, dInterval As Double
        Dim iSimulations As Integer = 10
        Dim [iS], iE, iI, iV As Integer
        Dim sOutputFolder As String = ""
        Dim sOutputPrefix As String = ""

        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "outfolder"
                    sOutputFolder = Arguments(i)
                Case "outprefix"
                    sOutputPrefix = Arguments(i)
                Case "iters"
                    iSimulations = CInt(Arguments(i))
                Case "dur"
                    dHostDuration = CDbl(Arguments(i))
                Case "rb"
                    dRB = CDbl(Arguments(i))
                Case "rd"
                    dRD = CDbl(Arguments(i))
                Case "rdd"
                    dRDD = CDbl(Arguments(i))
                Case "rei"
                    dREI = CDbl(Arguments(i))
                Case "rse"
                    dRSE = CDbl(Arguments(i))
                Case "nS"
                    [iS] = CInt(Arguments(i))
                Case "nE"
                    iE = CInt(Arguments(i))
                Case "nI"
                    iI = CInt(Arguments(i))
                Case "nV"
                    iV = CInt(Arguments(i))
                Case "interval"
                    dInterval = CDbl(Arguments(i))
                Case "debug"
                    bDebug = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        If sOutputFolder = "" Then
            MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If dHostDuration <= 0 OrElse dInterval <= 0 Then
            MsgLog.AddMessage("The duration and the summary time interval must both be greater than 0.", SEMessageType.mtError)
            G_ERROR = True
        End If

        If G_ERROR = True Then Exit Sub

        Try

            Directory.CreateDirectory(sOutputFolder)
            Dim tRabies2 As New EpiStochSimRabies2(dHostDuration, iSimulations)
            tRabies2.SetOutput(sOutputFolder, sOutputPrefix)
            tRabies2.BirthRate = dRB
            tRabies2.NaturalDeathRate = dRD
            tRabies2.DiseaseDeathRate = dRDD
            tRabies2.ExposedToInfectiousRate = dREI
            tRabies2.TransmissionRate = dRSE
            tRabies2.SummaryTimeIntervalDuration = dInterval
            tRabies2.SetPopulationData([iS], iE, iI, iV)
            tRabies2.WriteDebugFile = bDebug
            tRabies2.Calculate()
            For i = 0 To tRabies2.MsgLog.MessageCount - 1
                MsgLog.AddMessage(tRabies2.MsgLog.MessageText(i), tRabies2.MsgLog.MessageType(i))
                If tRabies2.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            tRabies2.Close()
            MsgLog.AddMessage("Simulations complete.", SEMessageType.mtMessage)

        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then Call ShowErrorMessage(ex) Else Throw

        End Try

    End Sub

#End Region

End Class
End Namespace
