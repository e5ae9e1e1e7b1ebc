Option Explicit On
Imports GardaTia.RENVILIA.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Namespace RENVILIA.AOAnalysis
''' <summary>
''' Generates random samples of points distributed about a reference movement path. The generated random points can then be used in resource selection models 
''' i.e. step selection or move step selection functions. Points are generated for each observed step. The angular deflection is randomly drawn from the specified 
''' turn angle PDF, the step length is random drawn from the specified step length PDF, and the random point location is calculated given the reference heading, 
''' step length and angular deflection. Finally a line is generated from the observed location to the generated random location. The following attributes are populated
''' in the output feature class: SAMPLEID(integer), the unique ID field for the individual/animal, BEARING(double), TURNANGLE(the angular deflection, double), 
''' STEPLENGTH(double), OBSERVED(integer, only if the observed step is included)
''' </summary>
Friend Class MMSSFSamples
    Inherits BTProgressMonitor
    Dim FCIIn As UTFeatureClassInterface
    Dim FCIOut As UTFeatureClassInterface
    Dim NSamples As Integer
    ''' <summary>
    ''' This picks which branch runs. The turn angle generator's values, the stored bearings and the
    ''' TURNANGLE values are all in radians when True and in degrees when False.
    ''' </summary>
    Dim TAIsRadians As Boolean = False
    Dim sInUIDFld As String
    Dim sInOrderFld As String
    ''' <summary>
    ''' RNT and RNS are used without a Nothing check, so both must be set before Calculate.
    ''' </summary>
    Dim RNT As GardaTia.RENVILIA.Math.RandomNumberGenerator
    Dim RNS As GardaTia.RENVILIA.Math.RandomNumberGenerator
    ''' <summary>
    ''' When True, each location also gets one observed-step row with OBSERVED = 1, and the OBSERVED
    ''' field is requested on the output.
    ''' </summary>
    Dim bInclude As Boolean = False

    'input properties
    ''' <summary>
    ''' set the number of random samples/points to generate per location
    ''' </summary>
    Friend WriteOnly Property Samples() As Integer
        Set(ByVal value As Integer)
            ' Zero or negative values are ignored, so NSamples stays 0 and Calculate stops with an
            ' error instead of writing nothing.
            If value > 0 Then NSamples = value
        End Set
    End Property

    ''' <summary>
    ''' set the output feature class object
    ''' </summary>
    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal value As UTFeatureClassInterface)
            If value IsNot Nothing Then FCIOut = value
        End Set
    End Property

    ''' <summary>
    ''' set the input feature class object
    ''' </summary>
    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal value As UTFeatureClassInterface)
            If value IsNot Nothing Then FCIIn = value
        End Set
    End Property

    ''' <summary>
    ''' set the random turn angle PDF
    ''' </summary>
    Friend WriteOnly Property SetTurnAnglePDF() As GardaTia.RENVILIA.Math.RandomNumberGenerator
        Set(ByVal value As GardaTia.RENVILIA.Math.RandomNumberGenerator)
            RNT = value
        End Set
    End Property

    ''' <summary>
    ''' set the random step length PDF
    ''' </summary>
    Friend WriteOnly Property SetStepLengthPDF() As GardaTia.RENVILIA.Math.RandomNumberGenerator
        Set(ByVal value As GardaTia.RENVILIA.Math.RandomNumberGenerator)
            RNS = value
        End Set
    End Property

    ''' <summary>
    ''' sets a value specifying whether input angles/bearings are in radians
    ''' </summary>
    Friend WriteOnly Property TurnAngleIsRadians() As Boolean
        Set(ByVal value As Boolean)
            TAIsRadians = value
        End Set
    End Property

    ''' <summary>
    ''' set a value specifying whether to just output the random sample points (the default) or to also include the observed step
    ''' </summary>
    Friend WriteOnly Property IncludeObservedStepInOutput() As Boolean
        Set(ByVal value As Boolean)
            bInclude = value
        End Set
    End Property

    ''' <summary>
    ''' sets the name of the input field that contains the unique ID for the dataset (this value is copied to the output)
    ''' </summary>
    Friend WriteOnly Property InputUIDField() As String
        Set(ByVal value As String)
            sInUIDFld = value
        End Set
    End Property

    ''' <summary>
    ''' sets the name of the input field that contains the order index within the dataset
    ''' </summary>
    Friend WriteOnly Property InputOrderField() As String
        Set(ByVal value As String)
            sInOrderFld = value
        End Set
    End Property

    ''' <summary>
    ''' performs the calculations - typically, calculates random points and outputs lines to the output feature class
    ''' </summary>
    ''' <returns>the number of records output</returns>
    Friend Function Calculate() As Long
        Dim bPoint As Double
        Dim sLength As Double
        Dim tAngle As Double
        Dim CurrBr As Double()
        Dim i As Integer
        Dim nInUID, nInOrder As Integer
        Dim cnt As Integer
        Dim sID As Integer
        Dim k As Integer
        Dim iFLength As Integer
        Dim iFBear As Integer
        Dim iFTangle As Integer
        Dim iSampleID As Integer
        Dim iUID As Integer
        Dim iObs As Integer
        Dim FM As UTFieldManager
        Dim j1 As Integer
        Dim FBuff As IFeatureBuffer
        Dim FCursOut As IFeatureCursor = Nothing
        Dim FCursIn As IFeatureCursor = Nothing
        Dim ft As IFeature
        Dim ply As IPolyline
        Dim pnt As IPoint
        Dim pntF, pntT As IPoint
        Dim CCO As UTCoordinateCollectionOrdered

        ' Each early exit below returns 0 and sets G_ERROR.
        Calculate = 0
        nInUID = FCIIn.FeatureClass.FindField(sInUIDFld)
        If nInUID = -1 Then
            MsgLog.AddMessage("The specified unique ID field cannot be found in the input data source.", SEMessageType.mtError)
            G_ERROR = True
            Exit Function
        End If
        nInOrder = FCIIn.FeatureClass.FindField(sInOrderFld)
        If nInOrder = -1 Then
            MsgLog.AddMessage("The specified order field cannot be found in the input data source.", SEMessageType.mtError)
            G_ERROR = True
            Exit Function
        End If
        If NSamples = 0 Then
            MsgLog.AddMessage("The number of samples per location to generate has not been correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Exit Function
        End If

        FM = New UTFieldManager(MsgLog)
        Try
            FM.FeatureClassInterface = FCIOut
            iUID = FM.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
            iSampleID = FM.GetFieldIndex("SAMPLEID", esriFieldType.esriFieldTypeInteger, "", 30)
            iFTangle = FM.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
            iFLength = FM.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
            iFBear = FM.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
            If bInclude = True Then iObs = FM.GetFieldIndex("OBSERVED", esriFieldType.esriFieldTypeSmallInteger, "", 30)
            iUID = FM.GetFieldIndex(sInUIDFld, esriFieldType.esriFieldTypeInteger, "", 30)
            iSampleID = FM.GetFieldIndex("SAMPLEID", esriFieldType.esriFieldTypeInteger, "", 30)
            iFTangle = FM.GetFieldIndex("TURNANGLE", esriFieldType.esriFieldTypeDouble, "", 30)
            iFLength = FM.GetFieldIndex("STEPLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
            iFBear = FM.GetFieldIndex("BEARING", esriFieldType.esriFieldTypeDouble, "", 30)
            If bInclude = True Then iObs = FM.GetFieldIndex("OBSERVED", esriFieldType.esriFieldTypeSmallInteger, "", 30)
            FCursOut = FCIOut.FeatureClass.Insert(True)
            FBuff = FCIOut.FeatureClass.CreateFeatureBuffer()

            FCursIn = FCIIn.GetFeatureCursor(Nothing)
            ft = FCursIn.NextFeature()
            ' The array sizes and the bearing loops use cnt, so the cursor is expected to return
            ' exactly FeatureCount features.
            cnt = FCIIn.FeatureCount
            CCO = New UTCoordinateCollectionOrdered(cnt)
            While Not ft Is Nothing
                pnt = ft.Shape
                ' Unique ID and order values go through CLng, so a null value throws and is
                ' handled by the Catch below.
                CCO.AddCoordinate(pnt.X, pnt.Y, CLng(ft.Value(nInUID)), CLng(ft.Value(nInOrder)), DateTime.MinValue)
                ft = FCursIn.NextFeature()
            End While
            ReleaseCOMObject(FCursIn)
            ' CurrBr(j1) is the heading of the step arriving at point j1 from point j1 - 1.
            ' CurrBr(0) is left at 0 because the first point has no incoming step.
            ReDim CurrBr(0 To cnt - 1)
            'existing bearings/azimuths
            If TAIsRadians = True Then
                For j1 = 1 To cnt - 1
                    CurrBr(j1) = BearingFromCoordsRadians(CCO.ItemX(j1 - 1), CCO.ItemY(j1 - 1), CCO.ItemX(j1), CCO.ItemY(j1))
                Next
            Else
                For j1 = 1 To cnt - 1
                    CurrBr(j1) = BearingFromCoords(CCO.ItemX(j1 - 1), CCO.ItemY(j1 - 1), CCO.ItemX(j1), CCO.ItemY(j1))
                Next
            End If
            StatusMessage = "Generating samples..."
            sID = 0
            If TAIsRadians = True Then
                ' Locations run from the second point to the second-to-last. The first point has
                ' no incoming heading and the last has no next step. Example: cnt = 10 and
                ' NSamples = 5 gives 8 locations and 40 random lines, or 48 rows with the observed
                ' steps.
                For j1 = 1 To cnt - 2
                    InformProgress(Int(j1 * 100 / cnt))
                    ' One start point is shared by the observed line and every sample line of this
                    ' location.
                    pntF = New PointClass
                    pntF.X = CCO.ItemX(j1)
                    pntF.Y = CCO.ItemY(j1)
                    'get the actual displacement if required...
                    If bInclude = True Then
                        ply = New PolylineClass
                        pntT = New PointClass
                        pntT.X = CCO.ItemX(j1 + 1)
                        pntT.Y = CCO.ItemY(j1 + 1)
                        ply.FromPoint = pntF
                        ply.ToPoint = pntT
                        ' FBuff is reused for every insert, so any field not set again keeps the
                        ' value from the previous row.
                        FBuff.Shape = ply
                        FBuff.Value(iUID) = CCO.ItemUID(j1)
                        ' sID keeps counting across observed and random rows, so SAMPLEID is
                        ' unique in the whole output. An observed row takes the ID just before its
                        ' own samples.
                        FBuff.Value(iSampleID) = sID
                        'calculate the delta_theta - the deflection
                        FBuff.Value(iFTangle) = TurnAngle(CCO.ItemX(j1 - 1), CCO.ItemY(j1 - 1), CCO.ItemX(j1), CCO.ItemY(j1), CCO.ItemX(j1 + 1), CCO.ItemY(j1 + 1), False, -999)
                        FBuff.Value(iFLength) = DistanceBetweenCoords(CCO.ItemX(j1), CCO.ItemY(j1), CCO.ItemX(j1 + 1), CCO.ItemY(j1 + 1))
                        FBuff.Value(iFBear) = Bearing(CCO.ItemX(j1), CCO.ItemY(j1), CCO.ItemX(j1 + 1), CCO.ItemY(j1 + 1), False)
                        ' iObs is only assigned when bInclude is True, and this line only runs in
                        ' that case.
                        FBuff.Value(iObs) = 1
                        FCursOut.InsertFeature(FBuff)
                        sID += 1
                    End If
                    For i = 0 To NSamples - 1
                        'get random step length and turn angle...
                        sLength = RNS.NextValue()
                        tAngle = RNT.NextValue()
                        ' The absolute bearing is the incoming heading plus the drawn deflection.
                        ' TURNANGLE stores the deflection and BEARING stores this sum.
                        bPoint = MMFunctions.AddRadians(tAngle, CurrBr(j1))
                        'current radians, and add heading, as we are moving away from the point...
                        pnt = MMFunctions.GetPointFromRadians(CCO.ItemX(j1), CCO.ItemY(j1), bPoint, sLength)
                        'write output
                        ply = New PolylineClass
                        pntT = New PointClass
                        pntT.X = pnt.X
                        pntT.Y = pnt.Y
                        ply.FromPoint = pntF
                        ply.ToPoint = pntT
                        FBuff.Shape = ply
                        FBuff.Value(iUID) = CCO.ItemUID(j1)
                        FBuff.Value(iSampleID) = sID
                        FBuff.Value(iFTangle) = tAngle
                        FBuff.Value(iFLength) = sLength
                        FBuff.Value(iFBear) = bPoint
                        ' Random rows must reset OBSERVED to 0. Otherwise the reused buffer would
                        ' still hold the 1 written for the observed row.
                        If bInclude = True Then FBuff.Value(iObs) = 0
                        FCursOut.InsertFeature(FBuff)
                        sID += 1
                        ' k counts only random rows.
                        k += 1
                    Next
                    ' The flush is checked once per location, after all its samples. Example: with
                    ' NSamples = 200, the first flush happens after the third location, at 600
                    ' rows.
                    If k >= 500 Then
                        FCursOut.Flush()
                        k = 0
                    End If
                    ' Cancel is checked once per location, after its rows are written. Rows
                    ' already inserted stay in the output.
                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                    ' Pumping messages lets the UI update progress and set the cancel flag during
                    ' the loop.
                    System.Windows.Forms.Application.DoEvents()
                Next
            Else
                For j1 = 1 To cnt - 2
                    InformProgress(Int(j1 * 100 / cnt))
                    pntF = New PointClass
                    pntF.X = CCO.ItemX(j1)
                    pntF.Y = CCO.ItemY(j1)
                    If bInclude = True Then
                        ply = New PolylineClass
                        pntT = New PointClass
                        pntT.X = CCO.ItemX(j1 + 1)
                        pntT.Y = CCO.ItemY(j1 + 1)
                        ply.FromPoint = pntF
                        ply.ToPoint = pntT
                        FBuff.Shape = ply
                        FBuff.Value(iUID) = CCO.ItemUID(j1)
                        FBuff.Value(iSampleID) = sID
                        FBuff.Value(iFTangle) = TurnAngle(CCO.ItemX(j1 - 1), CCO.ItemY(j1 - 1), CCO.ItemX(j1), CCO.ItemY(j1), CCO.ItemX(j1 + 1), CCO.ItemY(j1 + 1), True, -999)
                        FBuff.Value(iFLength) = DistanceBetweenCoords(CCO.ItemX(j1), CCO.ItemY(j1), CCO.ItemX(j1 + 1), CCO.ItemY(j1 + 1))
                        FBuff.Value(iFBear) = Bearing(CCO.ItemX(j1), CCO.ItemY(j1), CCO.ItemX(j1 + 1), CCO.ItemY(j1 + 1), True)
                        FBuff.Value(iObs) = 1
                        FCursOut.InsertFeature(FBuff)
                        sID += 1
                    End If
                    ' The degree branch mirrors the radian branch above, using the degree helpers.
                    For i = 0 To NSamples - 1
                        sLength = RNS.NextValue()
                        tAngle = RNT.NextValue()
                        bPoint = MMFunctions.AddDegrees(tAngle, CurrBr(j1))
                        pnt = MMFunctions.GetPointFromBearing(CCO.ItemX(j1), CCO.ItemY(j1), bPoint, sLength)
                        'write output
                        ply = New PolylineClass
                        pntT = New PointClass
                        pntT.X = pnt.X
                        pntT.Y = pnt.Y
                        ply.FromPoint = pntF
                        ply.ToPoint = pntT
                        FBuff.Shape = ply
                        FBuff.Value(iUID) = CCO.ItemUID(j1)
                        FBuff.Value(iSampleID) = sID
                        FBuff.Value(iFTangle) = tAngle
                        FBuff.Value(iFLength) = sLength
                        FBuff.Value(iFBear) = bPoint
                        If bInclude = True Then FBuff.Value(iObs) = 0
                        FCursOut.InsertFeature(FBuff)
                        sID += 1
                        k += 1
                    Next
                    ' The flush follows the same per-location rule as the radian branch.
                    If k >= 500 Then
                        FCursOut.Flush()
                        k = 0
                    End If
                    If G_CANCEL_ALL_PROCESSING = True Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                Next
            End If
            ' Writes the rows left since the last flush.
            FCursOut.Flush()
            CCO.Clear()
            CCO = Nothing

        Catch et As Exception
            ' The exception is reported and not rethrown. Calculate still returns the number of
            ' rows counted before the failure.
            ShowErrorMessage(et)
        Finally
            ReleaseCOMObject(FCursIn)
            ReleaseCOMObject(FCursOut)
            StatusMessage = ""
            InformProgress(0)
        End Try
        ' The count includes observed rows as well as random ones.
        Calculate = sID
    End Function

End Class
End Namespace
