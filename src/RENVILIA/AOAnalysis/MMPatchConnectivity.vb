Imports GardaTia.RENVILIA.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

    ''' <summary>
    ''' Simulates random walks that start inside each polygon patch. It counts in xRn how many walks
    ''' from one patch first end in another, and sums in nxRn the steps those walks took. A walk
    ''' that leaves the enlarged extent is retried and not counted.
    ''' </summary>
    Friend Class MMPatchConnectivity
#Region " Private member variables "

        Inherits BTProgressMonitor
        ' Input feature class.
        Private FCIIn As UTFeatureClassInterface

        ' Maximum number of iterations at each unique ID.
        Private Iters As Integer = 1

        ' ESRI-Layer-Definition-Spec for first and subsequent raster datasets.
        Private sESLDS1 As String

        ' ESRI-Datasets-Definition-Spec filename for first and subsequent
        ' raster datasets.
        Private sETADS1 As String

        ' Denotes whether the input and output turn angles are measured in 
        ' radians.
        Private TAIsRadians As Boolean = False

        ''' <summary>
        ''' Set through InputUIDField, which may have added a "Ref" prefix. Values of this field are
        ''' used as 1-based matrix indices.
        ''' </summary>
        Private sInUIDFld As String
        ''' <summary>
        ''' Margin added to each side of the feature class extent. A walk that steps outside the
        ''' enlarged box is abandoned.
        ''' </summary>
        Private BndDist As Double

        ' Simulated coordinates.
        Private Coords(,) As Double
        Private CoordDate() As Date

        ' Results of Calculate: walks from patch column + 1 that ended in patch row + 1, and their
        ' summed steps.
        Friend xRn(,), nxRn(,) As Integer

        ' Random number generators for turn angles and move distances.
        Private RNT As RandomNumberGenerator, RNS As RandomNumberGenerator

#End Region
#Region " Public properties "

        ' Gets and sets the number of simulated paths at each patch.
        Friend Property Iterations() As Integer
            Get
                Return Iters
            End Get

            Set(ByVal Value As Integer)
                ' Check for an invalid setting.
                If Value > 0 Then Iters = Value
            End Set
        End Property

        ' Sets the feature class interface to the input data object.
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' A Nothing value is ignored, so any earlier interface stays in use.
                If Value IsNot Nothing Then
                    FCIIn = Value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each NextValue is added to the current heading through AddRadians at every step.
        ''' </summary>
        Friend WriteOnly Property SetTurnAnglePDF() As RandomNumberGenerator
            Set(ByVal value As RandomNumberGenerator)
                RNT = value
            End Set
        End Property

        ''' <summary>
        ''' Each NextValue is the distance passed to GetPointFromRadians for one step.
        ''' </summary>
        Friend WriteOnly Property SetStepLengthPDF() As RandomNumberGenerator
            Set(ByVal value As RandomNumberGenerator)
                RNS = value
            End Set
        End Property

        Friend WriteOnly Property TurnAngleIsRadians() As Boolean
            Set(ByVal Value As Boolean)
                TAIsRadians = Value
            End Set
        End Property

        Friend WriteOnly Property InputUIDField() As String
            Set(ByVal Value As String)
                sInUIDFld = Value

                ' Tests reveal that naming the unique ID field the same as one
                ' of the currently allowed values in the table (e.g. 'OID')
                ' generates a serious incongruency in the program. For this
                ' reason, any field having one of these names is automatically
                ' renamed with the prefix 'Ref' (e.g. 'RefOID').
                If sInUIDFld = "OID" Or sInUIDFld = "ID" Or sInUIDFld = "FID" Then
                    ' For example, "FID" becomes "RefFID". Calculate looks up the prefixed name,
                    ' so the table must contain a field with that name.
                    sInUIDFld = "Ref" & sInUIDFld
                End If
            End Set
        End Property

#End Region
#Region " Public methods "

        ''' <summary>
        ''' Returns False only when the UID field is missing, ErrorCode is set or the class holds
        ''' fewer than two patches. Exceptions are reported and the result is still True.
        ''' </summary>
        Friend Function Calculate() As Boolean
            Dim Ctr As Integer = -1

            ' Identifies whether the unique identifier is included as a field
            ' in the input feature class.
            Dim iUIDFld As Integer = FCIIn.FeatureClass.FindField(sInUIDFld)
            If iUIDFld = -1 Then
                MsgLog.AddMessage("The specified unique ID field cannot be " & _
                    "found in the input data source.", SEMessageType.mtMessage)
                G_ERROR = True
                Return False
            End If

            ' Check for a badly specified input.
            If ErrorCode > 0 Then
                Return False
            End If

            ' A walk counts only when it ends in another patch, so from a lone patch the walks
            ' would be retried without end.
            If FCIIn.FeatureClass.FeatureCount(Nothing) < 2 Then
                MsgLog.AddMessage("At least two patches are needed: a walk is counted only " & _
                    "when it ends in another patch.", SEMessageType.mtError)
                G_ERROR = True
                Return False
            End If

            ' Other variables
            Dim j As Integer
            Dim FCur1 As IFeatureCursor = Nothing
            Dim FCur2 As IFeatureCursor = Nothing
            Dim F1 As IFeature
            Dim Pt As IPoint
            Dim Pgn As IPolygon
            Dim relOp2 As IRelationalOperator
            Dim sFilter As ISpatialFilter
            Dim F2 As IFeature
            Dim TrPt As New VTRandomPoints
            Dim Rnd As New Random
            Dim dTA, X() As Double, k, Dx, n As Integer
            Dim dXMin, dXMax, dYMin, dYMax As Double
            Dim IB As Boolean = False
            Dim TB As Boolean = False

            Try
                ' For the current FC in the SS, obtain all of the UID and
                ' obstruction image values; append this data to the end of the
                ' arrays.
                ReDim X(1)
                FCur1 = FCIIn.GetFeatureCursor(Nothing)
                k = FCIIn.FeatureCount
                F1 = FCur1.NextFeature
                ' Row and column are UID - 1, so UIDs must lie in 1..k. A larger UID raises an
                ' index error, which ends up in the Catch.
                ReDim xRn(k - 1, k - 1), nxRn(k - 1, k - 1)

                ' Establish the bounding extent.
                Dim eds As IGeoDataset = CType(FCIIn.FeatureClass, IGeoDataset)
                ' For example, an extent XMin of 100 with BndDist 50 gives dXMin = 50. XMax, YMin
                ' and YMax widen the same way.
                dXMin = eds.Extent.XMin - BndDist
                dXMax = eds.Extent.XMax + BndDist
                dYMin = eds.Extent.YMin - BndDist
                dYMax = eds.Extent.YMax + BndDist

                ' Cycle through the feature class to generate random walks and
                ' record the number of times they lie within the bounds of each
                ' patch
                StatusMessage = "Simulating paths..."
                ' Iters walks per patch times k patches, used as the progress denominator.
                Dim UB As Integer = Iters * k
                sFilter = New SpatialFilter
                sFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                Do Until F1 Is Nothing

                    ' Get the patch geometry
                    If (F1.Shape IsNot Nothing) AndAlso (Not F1.Shape.IsEmpty) Then
                        ' The cast assumes a polygon feature class. A point or line layer fails
                        ' here.
                        Pgn = CType(F1.Shape, IPolygon)
                        ' ArcInfo geometries should be topologically simplified. We
                        ' simplify here in case we are working with ArcView-level
                        ' license and input shapefiles.
                        Pgn.SimplifyPreserveFromTo()

                        relOp2 = CType(Pgn, IRelationalOperator)
                        ' Source patch UID, used as the matrix column j - 1.
                        j = CType(F1.Value(iUIDFld), Integer)
                        ' k is reused here as the per-patch walk counter. The matrices were
                        ' already sized from the feature count.
                        Ctr += 1
                        k = 0
                        IB = False

                        ' Iterate the simulated walk
                        Do
                            ' Update the progress bar
                            k += 1
                            InformProgress((Int(((Ctr * Iters + k) * 100) / UB)))

                            ' Each walk starts within the bounds.
                            IB = False
                            TB = False
                            n = 0

                            ' Start at a random point within the current patch.
                            Pt = TrPt.GetRandomPointInPolygon(Pgn)
                            X(0) = Pt.X
                            X(1) = Pt.Y
                            ' The initial heading is uniform in [0, 2π). Later headings are
                            ' relative to this one.
                            dTA = Rnd.NextDouble * System.Math.PI * 2

                            ' Iterate the simulated path
                            Dx = 0
                            ' No step limit applies. This loop ends only by leaving the extent or
                            ' by landing in a patch other than the source.
                            Do
                                If TAIsRadians Then dTA = AddRadians(dTA, RNT.NextValue) Else dTA = AddRadians(dTA, RNT.NextValue * System.Math.PI / 180)
                                Pt = GetPointFromRadians(X(0), X(1), dTA, RNS.NextValue)
                                Dx += 1
                                ' The next step starts from this point.
                                X(0) = Pt.X
                                X(1) = Pt.Y

                                ' Check for bounds
                                If (Pt.X < dXMin) OrElse (Pt.X > dXMax) OrElse _
                                    (Pt.Y < dYMin) OrElse (Pt.Y > dYMax) Then
                                    IB = True
                                    Exit Do
                                End If

                                ' TB alternates on each step that lands inside the source patch.
                                ' One landing stores the step number in n, the next resets n to 0.
                                ' TB and n are reset at the start of each walk.
                                If relOp2.Contains(CType(Pt, IGeometry)) Then
                                    ' The current point lies within the source
                                    ' polygon.
                                    If TB Then
                                        TB = False
                                        n = 0
                                    Else
                                        n = Dx
                                        TB = True
                                    End If
                                Else
                                    ' Identify the ID of the patch in which the 
                                    ' terminal point resides. Increment the
                                    ' number of times in this patch from the
                                    ' current patch.
                                    sFilter.Geometry = Pt
                                    ' Only the first feature that intersects the point is used.
                                    FCur2 = FCIIn.FeatureClass.Search(sFilter, False)
                                    F2 = FCur2.NextFeature
                                    If F2 Is Nothing Then
                                        ' The point lies in no patch, so the walk keeps stepping.
                                        ReleaseCOMObject(FCur2)
                                        FCur2 = Nothing
                                    Else
                                        ' Iterate the number of times for the
                                        ' matrix entry.
                                        xRn(CType(F2.Value(iUIDFld) - 1, Integer), j - 1) += 1
                                        ' Adds steps counted from n. For example, arriving at step
                                        ' 12 with n = 4 adds 8.
                                        nxRn(CType(F2.Value(iUIDFld) - 1, Integer), j - 1) += (Dx - n)
                                        ReleaseCOMObject(FCur2)
                                        FCur2 = Nothing
                                        Exit Do
                                    End If
                                End If

                            Loop

                            ' Decrement the loop counter if the path was finished
                            ' out of bounds.
                            If IB Then k -= 1

                            ' Check the loop counter.
                            If k >= Iters Then
                                ' Only walks that stayed in bounds count towards Iters, because
                                ' out-of-bounds walks decremented k.
                                Exit Do
                            End If
                        Loop

                    End If

                    ' Get the next feature.
                    ReleaseCOMObject(F1)
                    F1 = FCur1.NextFeature
                Loop

            Catch ex As Exception
                ' The error is shown and not rethrown, so Calculate continues to its return.
                ShowErrorMessage(ex)
            Finally
                ' Insure that memory/COM objects are released after the loop is
                ' otherwise exited.
                ReleaseCOMObject(FCur1)
                If FCur2 IsNot Nothing Then ReleaseCOMObject(FCur2)

                StatusMessage = ""
                InformProgress(0)
            End Try

            Return True

        End Function

#End Region

    End Class

End Namespace
