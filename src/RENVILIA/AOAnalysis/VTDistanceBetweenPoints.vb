' Computes straight-line distances between point features and writes them to delimited text files.
' The output is a distance table in one of three layouts, a nearest-neighbour list, or both. A
' caller sets one or two point sources with their ID fields, enables the table and/or neighbour
' output with file paths, optionally sets the multiplier and median flag, then calls Calculate.
' Calculate validates that setup and loads every non-empty point into coordinate and ID arrays. It
' then writes headers and loops over each first-source point, measuring its distance to every
' other point of the same source or to every point of the second source. Progress, cancellation
' and errors go through the inherited progress monitor and shared global flags.
Imports System.IO
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.SEDataTypes
Imports ESRI.ArcGIS.esriSystem
Imports GardaTia.RENVILIA.AOAnalysis.ModVectorTools
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.AOAnalysis
Friend Class VTDistanceBetweenPoints
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Layout of the distance table file. tableformat1D writes one row per pair of points (UID1,
    ''' UID2, DISTANCE). tableformat2D writes one row per source point with a column for each target
    ''' point. tableformatSummary writes one row per source point with the mean, optional median,
    ''' minimum, maximum, variance, standard deviation and count of its distances.
    ''' </summary>
    Friend Enum TableFormat
        tableformat1D = 1
        tableformat2D = 2
        tableformatSummary = 3
    End Enum


    ''' <summary>
    ''' Point source whose features form the rows of every output; Calculate uses its FeatureClass,
    ''' its feature count and a cursor over all of its features.
    ''' </summary>
    Private FCI As UTFeatureClassInterface
    ''' <summary>
    ''' Optional second point source; when set, distances run from each point of FCI to each point
    ''' of this source instead of between points of FCI.
    ''' </summary>
    Private FCI2 As UTFeatureClassInterface

    ''' <summary>
    ''' Becomes True only when a non-Nothing second source is supplied, and switches Calculate to
    ''' between-sources mode; nothing in the class sets it back to False.
    ''' </summary>
    Private bBetween As Boolean = False
    ''' <summary>
    ''' bNN enables the nearest-neighbour file and bDM the distance table file; Calculate refuses to
    ''' run unless at least one of them is True.
    ''' </summary>
    Private bNN As Boolean = False
    Private bDM As Boolean = False

    ''' <summary>
    ''' Number of nearest neighbours listed per point; it also fixes the neighbour header, which
    ''' gets two columns (ID and distance) per neighbour.
    ''' </summary>
    Private NNN As Integer = 0

    Private sOutputFile As String
    Private sOutputFileNN As String

    ''' <summary>
    ''' Names of the ID fields whose values are written to the outputs; both stay "FID" if the
    ''' caller never supplies another name.
    ''' </summary>
    Private sUID As String = "FID"
    Private sUID2 As String = "FID"

    ''' <summary>
    ''' Factor applied to every computed distance before it is written, summarised or ranked; for
    ''' example a distance of 2500 with a multiplier of 0.001 is written as 2.5, and the default of
    ''' 1 leaves distances unchanged.
    ''' </summary>
    Private dMultiplier As Double = 1.0#

    ''' <summary>
    ''' Layout chosen for the distance table; it is only read when bDM is True.
    ''' </summary>
    Private TFormat As TableFormat

    ''' <summary>
    ''' When True, summary headers and rows include a MEDIAN column, and the flag is also passed to
    ''' MAStatistics.
    ''' </summary>
    Private bCalcMed As Boolean = False



#Region "Public Methods"

    Friend Sub New()
        'do nothing
    End Sub

    ''' <summary>
    ''' Sets the primary point source; a Nothing argument is ignored, so any earlier source and ID
    ''' field stay in place.
    ''' </summary>
    Friend Sub InputFeatureClassInterface(ByRef InputFCI As UTFeatureClassInterface, ByVal UIDField As String)
        If Not InputFCI Is Nothing Then
            FCI = InputFCI
            sUID = UIDField
        End If
    End Sub

    ''' <summary>
    ''' Sets the second point source and turns on between-sources mode; a Nothing argument changes
    ''' nothing, including the mode.
    ''' </summary>
    Friend Sub InputFeatureClassInterface2(ByRef InputFCI As UTFeatureClassInterface, ByVal UIDField As String)
        If Not InputFCI Is Nothing Then
            FCI2 = InputFCI
            sUID2 = UIDField
            bBetween = True
        End If
    End Sub

    ''' <summary>
    ''' Enables the nearest-neighbour output only for N of 1 or more; with N of 0 or less the call
    ''' is ignored and any earlier setting stays.
    ''' </summary>
    Friend Sub SetNearestNeighbours(ByVal N As Integer, ByVal OutputFile As String)
        If N > 0 Then
            bNN = True
            NNN = N
            sOutputFileNN = OutputFile
        End If
    End Sub

    ''' <summary>
    ''' Always enables the distance table; the path must not exist yet, because Calculate rejects an
    ''' existing file rather than overwriting it.
    ''' </summary>
    Friend Sub SetDistanceMatrix(ByVal OutputTableFormat As TableFormat, ByVal OutputFile As String)
        bDM = True
        TFormat = OutputTableFormat
        sOutputFile = OutputFile
    End Sub

    ''' <summary>
    ''' Only read during Calculate, so it must be set before that call to affect the summary header
    ''' and rows.
    ''' </summary>
    Friend Property CalculateMedian() As Boolean
        Get
            Return bCalcMed
        End Get
        Set(ByVal Value As Boolean)
            bCalcMed = Value
        End Set
    End Property

    Friend Property Multiplier() As Double
        Get
            Return dMultiplier
        End Get
        Set(ByVal Value As Double)
            dMultiplier = Value
        End Set
    End Property


    ''' <summary>
    ''' Runs the configured calculation once. It returns the number of points read from both
    ''' sources, or 0 when a setup check fails. The checks run in a fixed order, and each logs an
    ''' error and returns before any output file is created. Output files are opened only after the
    ''' first source has been read successfully.
    ''' </summary>
    Friend Function Calculate() As Integer
        'Declares
        Dim iCountA As Integer, jCountA As Integer
        Dim idxUID1, idxUID2 As Integer

        'Setup checks
        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            MsgLog.AddMessage("Input feature source has not been correctly defined.", SEMessageType.mtError)
            Return 0
        End If

        ' Neither output has been requested, so there is nothing to compute.
        If Not bDM And Not bNN Then
            MsgLog.AddMessage("Insufficient information to run the distance between points tool." & sOutputFile, SEMessageType.mtError)
            Return 0
        End If

        If bBetween Then
            ' bBetween is only True after a non-Nothing FCI2 was assigned, so only its
            ' FeatureClass needs checking here.
            If FCI2.FeatureClass Is Nothing Then
                MsgLog.AddMessage("Second input feature source has not been correctly defined.", SEMessageType.mtError)
                Return 0
            End If
        End If

        ' Both output paths must be new; existing files are never overwritten.
        If bDM AndAlso File.Exists(sOutputFile) Then
            MsgLog.AddMessage("Output file already exists: " & sOutputFile, SEMessageType.mtError)
            Return 0
        End If

        If bNN Then
            If File.Exists(sOutputFileNN) Then
                MsgLog.AddMessage("Nearest neighbour output file already exists: " & sOutputFileNN, SEMessageType.mtError)
                Return 0
            End If
        End If

        If bNN Then
            If NNN <= 0 Then
                MsgLog.AddMessage("Number of nearest neighbours has not been correctly specified", SEMessageType.mtError)
                Return 0
            End If
        End If

        ' Only point feature classes are accepted, because each shape is later assigned to an
        ' IPoint to read its X and Y.
        If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
            MsgLog.AddMessage("Input feature source is not of shape type Point.", SEMessageType.mtError)
            Return 0
        End If

        If bBetween Then
            If FCI2.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                MsgLog.AddMessage("Second input feature source is not of shape type Point.", SEMessageType.mtError)
                Return 0
            End If
        End If

        Dim pFeature As IFeature = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim ifStreamO As FileStream = Nothing
        Dim jfStreamO As FileStream = Nothing
        Dim ipOFile As StreamWriter = Nothing
        Dim jpOFile As StreamWriter = Nothing

        ' FindField returns -1 when the field is missing; the index is resolved once here and
        ' reused for every feature.
        idxUID1 = FCI.FeatureClass.FindField(sUID)
        If idxUID1 = -1 Then
            MsgLog.AddMessage("Could not find specified unique ID field in the feature source: " & sUID, SEMessageType.mtError)
            Return 0
        End If

        If bBetween Then
            idxUID2 = FCI2.FeatureClass.FindField(sUID2)
            If idxUID2 = -1 Then
                MsgLog.AddMessage("Could not find specified unique ID field in the second feature source: " & sUID2, SEMessageType.mtError)
                G_ERROR = True
                Return 0
            End If
        End If

        ' Any exception sets G_ERROR; in debug mode it is shown and swallowed, otherwise it is
        ' rethrown. In both cases the Finally block releases the feature and cursor and closes
        ' whichever writers are still open.
        Try

            'Declares
            Dim pPoint As IPoint

            Dim iValues() As Double
            Dim bEmpty As Boolean
            Dim dDist As Double

            Dim TotalCount As Integer, jTotalCount As Integer
            Dim iIDX As Integer, jIDX As Integer
            Dim iCount As Integer, jCount As Integer
            Dim sLine As String
            Dim sUID_ As String

            Dim UIDList() As String
            Dim VALList() As Double
            Dim Pts(,) As Double
            Dim Pts2(,) As Double
            Dim sUIDs() As String
            Dim sUIDs2() As String

            Dim tuid As String

            Dim dMath As MAStatistics

            Dim oStack As UTUIDOrderedStackTracker

            StatusMessage = "Calculating distances..."
            InformProgress(0)

            ifStreamO = Nothing
            ipOFile = Nothing
            jfStreamO = Nothing
            jpOFile = Nothing

            oStack = Nothing

            sUID_ = "'"

            ReDim UIDList(0)
            ReDim VALList(0)

            bEmpty = False

            ' Prefix for the column headers of the single-source 2D matrix; it is cleared below
            ' when IDs are not numeric, so those headers are the raw IDs.
            tuid = "UID_"

            ' Arrays are sized from the reported feature count, but only non-empty shapes are
            ' stored, so iCountA can end below TotalCount and later loops use iCount rather than
            ' the array bounds. For example, 10 features with 2 null shapes fill slots 0 to 7 and
            ' leave 8 and 9 unused.
            pFeatureCursor = FCI.GetFeatureCursor(Nothing)
            TotalCount = FCI.FeatureCount
            ReDim Pts(TotalCount - 1, 1)
            ReDim sUIDs(TotalCount - 1)

            ' An empty first source logs an error and returns 0 before any output file is opened.
            If TotalCount = 0 Then
                MsgLog.AddMessage("No points were returned from the input feature source.", SEMessageType.mtError)
                ReleaseCOMObject(pFeatureCursor)
                Return 0
            End If


            iCountA = 0
            pFeature = pFeatureCursor.NextFeature
            While Not pFeature Is Nothing
                ' Features with no shape or an empty shape are skipped entirely, so their IDs
                ' never appear in any output; bEmpty only records that at least one was seen.
                If Not pFeature.Shape Is Nothing AndAlso Not pFeature.Shape.IsEmpty Then
                    pPoint = pFeature.Shape
                    Pts(iCountA, 0) = pPoint.X
                    Pts(iCountA, 1) = pPoint.Y
                    sUIDs(iCountA) = pFeature.Value(idxUID1)
                    iCountA += 1
                Else
                    bEmpty = True
                End If
                ' Each feature is released as soon as its coordinates and ID are copied, and the
                ' cursor right after the loop, so all later work uses only the in-memory arrays.
                ReleaseCOMObject(pFeature)
                pFeature = pFeatureCursor.NextFeature
            End While
            ReleaseCOMObject(pFeatureCursor)

            ' Only the first stored ID is tested: with "17" the 2D header column becomes "UID_17",
            ' with "A1" it stays "A1".
            If Not IsNumeric(sUIDs(0)) Then tuid = ""

            iCount = iCountA

            If bEmpty = True Then
                MsgLog.AddMessage("Null geometries were detected ('in' dataset). This could be an indication of a problem with your dataset that you are not aware of. Please check that the null geometries are appropriate, and remove or repair them if not.", SEMessageType.mtWarning)
            End If

            ' Reset so the second source's null-geometry check starts clean.
            bEmpty = False

            If bDM Then
                ' FileMode.Create is used after the existence check above, so it opens a new file.
                ifStreamO = New FileStream(sOutputFile, FileMode.Create)
                ipOFile = New StreamWriter(ifStreamO)
            End If

            ' The neighbour header has an ID column plus an ID and distance pair per neighbour.
            ' With NNN = 2 in single-source mode it reads UID, UIDNN1, DISTNN1, UIDNN2, DISTNN2,
            ' joined by G_DELIMITER. In between mode it starts with UID1, and the neighbour
            ' columns become UID2NN1, DISTNN1, and so on.
            If bNN Then
                jfStreamO = New FileStream(sOutputFileNN, FileMode.Create)
                jpOFile = New StreamWriter(jfStreamO)


                oStack = New UTUIDOrderedStackTracker(NNN)
                sUID_ = "UID"
                If bBetween Then sUID_ = "UID1"
                For iIDX = 1 To NNN
                    If bBetween Then
                        sUID_ += G_DELIMITER & "UID2NN" & iIDX & G_DELIMITER & "DISTNN" & iIDX
                    Else
                        sUID_ += G_DELIMITER & "UIDNN" & iIDX & G_DELIMITER & "DISTNN" & iIDX
                    End If
                Next iIDX

                jpOFile.WriteLine(sUID_)
            End If

            ' Between-sources mode: the second source is read into Pts2 and sUIDs2 the same way.
            ' Every first-source point is then compared with every second-source point, with no
            ' pair skipped, since no self-pair is assumed between the two sets.
            If bBetween Then
                pFeatureCursor = FCI2.GetFeatureCursor(Nothing)
                jTotalCount = FCI2.FeatureCount
                ReDim Pts2(jTotalCount - 1, 1)
                ReDim sUIDs2(jTotalCount - 1)

                ' Both output files already exist at this point, so an empty second source closes
                ' and deletes them before returning 0, leaving no partial files.
                If jTotalCount = 0 Then
                    MsgLog.AddMessage("No points were returned from the second input feature source.", SEMessageType.mtError)
                    ReleaseCOMObject(pFeatureCursor)
                    If bDM Then
                        ipOFile.Close()
                        ipOFile = Nothing
                        ifStreamO = Nothing
                        File.Delete(sOutputFile)
                    End If
                    If bNN Then
                        jpOFile.Close()
                        jpOFile = Nothing
                        jfStreamO = Nothing
                        File.Delete(sOutputFileNN)
                    End If
                    Return 0
                End If


                ' jCountA counts the stored second-source points and, like iCountA, may be less
                ' than jTotalCount when some shapes are empty.
                jCountA = 0
                pFeature = pFeatureCursor.NextFeature
                While Not pFeature Is Nothing
                    If Not pFeature.Shape Is Nothing AndAlso Not pFeature.Shape.IsEmpty Then
                        pPoint = pFeature.Shape
                        Pts2(jCountA, 0) = pPoint.X
                        Pts2(jCountA, 1) = pPoint.Y
                        sUIDs2(jCountA) = pFeature.Value(idxUID2)
                        jCountA += 1
                    Else
                        bEmpty = True
                    End If
                    ReleaseCOMObject(pFeature)
                    pFeature = pFeatureCursor.NextFeature
                End While
                ReleaseCOMObject(pFeatureCursor)
                jCount = jCountA

                If bEmpty = True Then
                    MsgLog.AddMessage("Null geometries were detected ('in2' dataset). This could be an indication of a problem with your dataset that you are not aware of. Please check that the null geometries are appropriate, and remove or repair them if not.", SEMessageType.mtWarning)
                End If

                bEmpty = False

                ' Headers are written before any rows. In between mode the 2D header lists the
                ' second source's IDs unprefixed, in cursor order, which matches the order of the
                ' values in each row.
                If bDM Then
                    Select Case TFormat
                        Case TableFormat.tableformat1D
                            ipOFile.WriteLine("UID1" & G_DELIMITER & "UID2" & G_DELIMITER & "DISTANCE")

                        Case TableFormat.tableformat2D
                            sUID_ = "UID"
                            For iIDX = 0 To jCount - 1
                                sUID_ += G_DELIMITER & sUIDs2(iIDX)
                            Next iIDX
                            ipOFile.WriteLine(sUID_)

                        Case TableFormat.tableformatSummary
                            If bCalcMed Then
                                ipOFile.WriteLine("UID1" & G_DELIMITER & "MEAN" & G_DELIMITER & "MEDIAN" & G_DELIMITER & "MINIMUM" & G_DELIMITER & "MAXIMUM" & G_DELIMITER & "VARIANCE" & G_DELIMITER & "STANDARDDEV" & G_DELIMITER & "COUNT")
                            Else
                                ipOFile.WriteLine("UID1" & G_DELIMITER & "MEAN" & G_DELIMITER & "MINIMUM" & G_DELIMITER & "MAXIMUM" & G_DELIMITER & "VARIANCE" & G_DELIMITER & "STANDARDDEV" & G_DELIMITER & "COUNT")
                            End If
                    End Select

                    ' When both outputs are requested, each distance is computed once and used
                    ' both for the table and for a neighbour tracker of size NNN. The tracker is
                    ' recreated for every source point, so candidates never carry over between
                    ' rows.
                    If bNN Then
                        Select Case TFormat
                            Case TableFormat.tableformat1D
                                For iIDX = 0 To iCount - 1
                                    ' Progress is the whole percent of rows started; for example,
                                    ' row index 3 of 8 gives Int(37.5) = 37, and the value never
                                    ' reaches 100 inside the loop.
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    oStack = New UTUIDOrderedStackTracker(NNN)

                                    For jIDX = 0 To jCount - 1
                                        ' In 1D format the table gets iCount × jCount rows; for
                                        ' example, 3 first-source and 4 second-source points give
                                        ' 12 rows.
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & sUIDs2(jIDX) & G_DELIMITER & dDist)
                                        oStack.AddIfSmaller(sUIDs2(jIDX), dDist)
                                    Next jIDX

                                    ' The tracker's kept IDs and distances come back in UIDList
                                    ' and VALList and are appended as ID/distance pairs after the
                                    ' source point's ID.
                                    oStack.SortedValues(UIDList, VALList, True)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To UIDList.GetUpperBound(0)
                                        sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                                    Next jIDX
                                    jpOFile.WriteLine(sLine)

                                    ' Cancellation is checked only after a complete row, so both
                                    ' files end on whole lines; they are still closed below and
                                    ' keep the rows written so far.
                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformat2D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    oStack = New UTUIDOrderedStackTracker(NNN)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To jCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                        sLine += G_DELIMITER & dDist
                                        oStack.AddIfSmaller(sUIDs2(jIDX), dDist)
                                    Next jIDX
                                    ipOFile.WriteLine(sLine)

                                    oStack.SortedValues(UIDList, VALList, True)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To UIDList.GetUpperBound(0)
                                        sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                                    Next jIDX
                                    jpOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformatSummary
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    oStack = New UTUIDOrderedStackTracker(NNN)
                                    ' ReDim for each row gives the statistics a fresh array
                                    ' holding only this row's jCount distances.
                                    ReDim iValues(jCount - 1)
                                    For jIDX = 0 To jCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                        iValues(jIDX) = dDist
                                        oStack.AddIfSmaller(sUIDs2(jIDX), dDist)
                                    Next jIDX
                                    ' The full array is passed to the constructor with no no-data
                                    ' value, since distances across two sources include no
                                    ' self-pair to exclude.
                                    dMath = New MAStatistics(iValues, bCalcMed, 0.025)
                                    If bCalcMed Then
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Median & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    Else
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    End If


                                    oStack.SortedValues(UIDList, VALList, True)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To UIDList.GetUpperBound(0)
                                        sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                                    Next jIDX
                                    jpOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case Else

                        End Select
                    Else
                        Select Case TFormat
                            Case TableFormat.tableformat1D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    For jIDX = 0 To jCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & sUIDs2(jIDX) & G_DELIMITER & dDist)
                                    Next jIDX

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformat2D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To jCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                        sLine += G_DELIMITER & dDist
                                    Next jIDX
                                    ipOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformatSummary
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    ReDim iValues(jCount - 1)
                                    For jIDX = 0 To jCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                        iValues(jIDX) = dDist
                                    Next jIDX
                                    dMath = New MAStatistics(iValues, bCalcMed, 0.025)
                                    If bCalcMed Then
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Median & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    Else
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    End If

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case Else

                        End Select
                    End If

                Else
                    ' Between mode with only the neighbour file: the same tracker search, with no
                    ' table written.
                    If bNN Then

                        For iIDX = 0 To iCount - 1
                            InformProgress(Int((iIDX * 100) / iCount))
                            oStack = New UTUIDOrderedStackTracker(NNN)

                            For jIDX = 0 To jCount - 1
                                dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts2(jIDX, 0), Pts2(jIDX, 1)) * Multiplier
                                oStack.AddIfSmaller(sUIDs2(jIDX), dDist)
                            Next jIDX

                            oStack.SortedValues(UIDList, VALList, True)
                            sLine = sUIDs(iIDX)
                            For jIDX = 0 To UIDList.GetUpperBound(0)
                                sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                            Next jIDX
                            jpOFile.WriteLine(sLine)

                            If G_CANCEL_ALL_PROCESSING = True Then Exit For
                        Next iIDX

                    End If
                End If

            Else
                ' Single-source mode: every point is compared with every other point of the first
                ' source, and each layout handles the self-pair in its own way.
                If bDM Then
                    Select Case TFormat
                        Case TableFormat.tableformat1D
                            ipOFile.WriteLine("UID1" & G_DELIMITER & "UID2" & G_DELIMITER & "DISTANCE")

                        Case TableFormat.tableformat2D
                            ' Column headers follow the same ID order as the rows, so the matrix
                            ' is square, and each header carries the tuid prefix.
                            sUID_ = "UID"
                            For iIDX = 0 To iCount - 1
                                sUID_ += G_DELIMITER & tuid & sUIDs(iIDX)
                            Next iIDX
                            ipOFile.WriteLine(sUID_)

                        Case TableFormat.tableformatSummary
                            If bCalcMed Then
                                ipOFile.WriteLine("UID" & G_DELIMITER & "MEAN" & G_DELIMITER & "MEDIAN" & G_DELIMITER & "MINIMUM" & G_DELIMITER & "MAXIMUM" & G_DELIMITER & "VARIANCE" & G_DELIMITER & "STANDARDDEV" & G_DELIMITER & "COUNT")
                            Else
                                ipOFile.WriteLine("UID" & G_DELIMITER & "MEAN" & G_DELIMITER & "MINIMUM" & G_DELIMITER & "MAXIMUM" & G_DELIMITER & "VARIANCE" & G_DELIMITER & "STANDARDDEV" & G_DELIMITER & "COUNT")
                            End If
                    End Select

                    If bNN Then
                        Select Case TFormat
                            Case TableFormat.tableformat1D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    oStack = New UTUIDOrderedStackTracker(NNN)

                                    ' The self-pair is skipped so a point is never its own
                                    ' neighbour. Every other pair feeds the tracker, but the 1D
                                    ' table gets a row only when jIDX > iIDX, so each unordered
                                    ' pair appears once; for example, 4 points give 4×3/2 = 6
                                    ' rows.
                                    For jIDX = 0 To iCount - 1
                                        If iIDX <> jIDX Then
                                            dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                            oStack.AddIfSmaller(sUIDs(jIDX), dDist)
                                            If jIDX > iIDX Then
                                                ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & sUIDs(jIDX) & G_DELIMITER & dDist)
                                            End If
                                        End If
                                    Next jIDX

                                    oStack.SortedValues(UIDList, VALList, True)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To UIDList.GetUpperBound(0)
                                        sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                                    Next jIDX
                                    jpOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformat2D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    oStack = New UTUIDOrderedStackTracker(NNN)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To iCount - 1
                                        ' The diagonal is written as the literal "0" and is kept
                                        ' out of the neighbour tracker.
                                        If iIDX = jIDX Then
                                            sLine += G_DELIMITER & "0"
                                        Else
                                            dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                            sLine += G_DELIMITER & dDist
                                            oStack.AddIfSmaller(sUIDs(jIDX), dDist)
                                        End If
                                    Next jIDX
                                    ipOFile.WriteLine(sLine)

                                    oStack.SortedValues(UIDList, VALList, True)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To UIDList.GetUpperBound(0)
                                        sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                                    Next jIDX
                                    jpOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformatSummary
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    oStack = New UTUIDOrderedStackTracker(NNN)
                                    ReDim iValues(iCount - 1)
                                    For jIDX = 0 To iCount - 1
                                        If iIDX = jIDX Then
                                            ' The self-pair gets -999999 instead of a distance.
                                            ' The same value is set as NoDataValue before
                                            ' InputData is called, which is why this branch uses
                                            ' the parameterless constructor rather than the
                                            ' one-step constructor used in between mode.
                                            iValues(jIDX) = -999999.0#
                                        Else
                                            dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                            iValues(jIDX) = dDist
                                            oStack.AddIfSmaller(sUIDs(jIDX), dDist)
                                        End If
                                    Next jIDX
                                    dMath = New MAStatistics
                                    dMath.NoDataValue = -999999.0#
                                    dMath.InputData(iValues, bCalcMed, 0.025)

                                    If bCalcMed Then
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Median & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    Else
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    End If

                                    oStack.SortedValues(UIDList, VALList, True)
                                    sLine = sUIDs(iIDX)
                                    For jIDX = 0 To UIDList.GetUpperBound(0)
                                        sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                                    Next jIDX
                                    jpOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case Else

                        End Select

                    Else
                        Select Case TFormat
                            Case TableFormat.tableformat1D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    ' Without neighbours, the inner loop starts at iIDX + 1,
                                    ' producing the same n(n-1)/2 unique pairs without testing for
                                    ' the self-pair.
                                    For jIDX = iIDX + 1 To iCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & sUIDs(jIDX) & G_DELIMITER & dDist)
                                    Next jIDX

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformat2D
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    sLine = sUIDs(iIDX)
                                    ' Here the diagonal cell is computed by DistanceBetweenCoords
                                    ' on a point's own coordinates, rather than written as the
                                    ' literal "0" used when neighbours are also requested.
                                    For jIDX = 0 To iCount - 1
                                        dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                        sLine += G_DELIMITER & dDist
                                    Next jIDX
                                    ipOFile.WriteLine(sLine)

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX

                            Case TableFormat.tableformatSummary
                                For iIDX = 0 To iCount - 1
                                    InformProgress(Int((iIDX * 100) / iCount))
                                    ReDim iValues(iCount - 1)
                                    For jIDX = 0 To iCount - 1
                                        If iIDX = jIDX Then
                                            ' Same no-data marking of the self-pair as in the
                                            ' neighbour branch, so both summary paths feed
                                            ' MAStatistics the same kind of input.
                                            iValues(jIDX) = -999999.0#
                                        Else
                                            dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                            iValues(jIDX) = dDist
                                        End If
                                    Next jIDX
                                    dMath = New MAStatistics
                                    dMath.NoDataValue = -999999.0#
                                    dMath.InputData(iValues, bCalcMed, 0.025)

                                    If bCalcMed Then
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Median & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    Else
                                        ipOFile.WriteLine(sUIDs(iIDX) & G_DELIMITER & dMath.Mean & G_DELIMITER & dMath.Minimum & G_DELIMITER & dMath.Maximum & G_DELIMITER & dMath.Variance & G_DELIMITER & dMath.StdDev & G_DELIMITER & dMath.Count)
                                    End If

                                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                                Next iIDX
                            Case Else

                        End Select
                    End If
                Else
                    ' Neighbour file only: the same self-excluding search as above, with no table
                    ' output.
                    If bNN Then
                        For iIDX = 0 To iCount - 1
                            InformProgress(Int((iIDX * 100) / iCount))
                            oStack = New UTUIDOrderedStackTracker(NNN)

                            For jIDX = 0 To iCount - 1
                                If iIDX <> jIDX Then
                                    dDist = DistanceBetweenCoords(Pts(iIDX, 0), Pts(iIDX, 1), Pts(jIDX, 0), Pts(jIDX, 1)) * Multiplier
                                    oStack.AddIfSmaller(sUIDs(jIDX), dDist)
                                End If
                            Next jIDX

                            oStack.SortedValues(UIDList, VALList, True)
                            sLine = sUIDs(iIDX)
                            For jIDX = 0 To UIDList.GetUpperBound(0)
                                sLine += G_DELIMITER & UIDList(jIDX) & G_DELIMITER & VALList(jIDX)
                            Next jIDX
                            jpOFile.WriteLine(sLine)

                            If G_CANCEL_ALL_PROCESSING = True Then Exit For
                        Next iIDX
                    End If
                End If

            End If

            ' Writers are closed and set to Nothing on success, so the Finally block does not
            ' close them a second time.
            If bDM Then
                ipOFile.Close()
                ifStreamO.Close()
                ipOFile = Nothing
                ifStreamO = Nothing
            End If

            If bNN Then
                jpOFile.Close()
                jfStreamO.Close()
                jpOFile = Nothing
                jfStreamO = Nothing
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ReleaseCOMObject(pFeature)
            ReleaseCOMObject(pFeatureCursor)
            If Not ipOFile Is Nothing Then ipOFile.Close()
            If Not ifStreamO Is Nothing Then ifStreamO.Close()
            If Not jpOFile Is Nothing Then jpOFile.Close()
            If Not jfStreamO Is Nothing Then jfStreamO.Close()

            ' The status text and progress are reset in every outcome, including the early returns
            ' inside the Try and any exception.
            StatusMessage = ""
            InformProgress(0)
        End Try

        ' In single-source mode jCountA is still 0, so the result is the number of non-empty
        ' first-source points read. After a cancellation, or an exception swallowed in debug mode,
        ' it is still the count of points read, not the number of rows written.
        Return iCountA + jCountA
    End Function

#End Region

End Class
End Namespace
