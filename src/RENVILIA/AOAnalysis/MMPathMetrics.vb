Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

    ''' <summary>
    ''' Computes turn angle, step length, bearing and time interval between consecutive tracking
    ''' points. It writes them to fields of the same feature class, either per group value or over
    ''' all features at once.
    ''' </summary>
    Friend Class MMPathMetrics

#Region " Private member variables "

        Inherits BTProgressMonitor

        ' Input feature class.
        Private FCIIn As UTFeatureClassInterface

        ' Denotes whether the input and output turn angles are measured in 
        ' radians.
        Private TAIsRadians As Boolean = False

        ' Input fields
        Private sInUIDFld As String, sInOrderFld As String, sInGroup As String
        ''' <summary>
        ''' Required only when the time-interval field is enabled.
        ''' </summary>
        Private sInDateTime As String

        ' Field names
        Private bTI, bTA, bSL, bBR As Boolean
        ''' <summary>
        ''' A metric is written only when its flag is True, and only its property given a non-empty
        ''' name sets that. An empty name switches the metric off.
        ''' </summary>
        Private sTI As String = "TIMEINTVL", sTA As String = "TURNANGLE"
        Private sSL As String = "STEPLENGTH", sBR As String = "BEARING"

#End Region

#Region " Public properties "

        ' Sets the feature class interface to the input data object.
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Value IsNot Nothing Then
                    FCIIn = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property TurnAngleIsRadians() As Boolean
            Set(ByVal Value As Boolean)
                TAIsRadians = Value
            End Set
        End Property

        ''' <summary>
        ''' Values are read with CLng, and without grouping they go unquoted into a WHERE clause, so
        ''' this field must be numeric.
        ''' </summary>
        Friend WriteOnly Property InputUIDField() As String
            Set(ByVal Value As String)
                sInUIDFld = Value
            End Set
        End Property

        ''' <summary>
        ''' Each feature's value of this field is passed to the collection as its ordering value.
        ''' </summary>
        Friend WriteOnly Property InputOrderField() As String
            Set(ByVal Value As String)
                sInOrderFld = Value
            End Set
        End Property

        ''' <summary>
        ''' An empty name disables grouping, and all features are then treated as one path.
        ''' </summary>
        Friend WriteOnly Property InputGroupingField() As String
            Set(ByVal Value As String)
                sInGroup = Value
            End Set
        End Property

        ''' <summary>
        ''' An empty name is allowed unless the time-interval field is enabled.
        ''' </summary>
        Friend WriteOnly Property InputDateTimeField() As String
            Set(ByVal Value As String)
                sInDateTime = Value
            End Set
        End Property

        Friend WriteOnly Property FieldTurnAngle() As String
            Set(ByVal Value As String)
                If Value = "" Then
                    bTA = False
                Else
                    sTA = Value
                    bTA = True
                End If
            End Set
        End Property

        ' The name of the output step length field.
        Friend WriteOnly Property FieldStepLength() As String
            Set(ByVal Value As String)
                If Value = "" Then
                    bSL = False
                Else
                    sSL = Value
                    bSL = True
                End If
            End Set
        End Property

        Friend WriteOnly Property FieldBearing() As String
            Set(ByVal Value As String)
                If Value = "" Then
                    bBR = False
                Else
                    sBR = Value
                    bBR = True
                End If
            End Set
        End Property

        Friend WriteOnly Property FieldTimeInterval() As String
            Set(ByVal Value As String)
                If Value = "" Then
                    bTI = False
                Else
                    sTI = Value
                    bTI = True
                End If
            End Set
        End Property

#End Region

#Region " Public methods "

        ''' <summary>
        ''' Returns the number of features read, summed over groups, or 0 when validation fails.
        ''' Exceptions are shown, and the count reached so far is returned.
        ''' </summary>
        Friend Function Calculate() As Long
            ' Flags denoting if date/time field has been specified and if there
            ' are grouping fields specified.
            Dim bHasDatField As Boolean = False
            Dim bUseGrouping As Boolean = False

            ' Identifies whether the unique identifier is included as a field
            ' in the input feature class.
            Dim iUIDFld As Integer = FCIIn.FeatureClass.FindField(sInUIDFld)
            If iUIDFld = -1 Then
                MsgLog.AddMessage("The specified unique ID field cannot be " & _
                    "found in the input data source.", SEMessageType.mtError)
                G_ERROR = True
                Return 0
            End If

            ' Identifies whether the order field is included as a field in the
            ' input feature class.
            Dim iOrderFld As Integer = FCIIn.FeatureClass.FindField(sInOrderFld)
            If iOrderFld = -1 Then
                MsgLog.AddMessage("The specified order field cannot be " & _
                    "found in the input data source.", SEMessageType.mtError)
                G_ERROR = True
                Return 0
            End If

            ' Identifies whether the grouping field is included as a field in
            ' the input feature class. It need not be included for any 
            ' processing to occur.
            Dim iGroupFld As Integer
            If sInGroup <> "" Then
                iGroupFld = FCIIn.FeatureClass.FindField(sInGroup)
                If iGroupFld = -1 Then
                    MsgLog.AddMessage("The specified group field cannot be " & _
                        "found in the input data source.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If
                bUseGrouping = True
            End If

            ' Identifies whether the date/time field is included as a field in
            ' the input feature class. It need not be included for any 
            ' processing to occur.
            Dim iDateTimeFld As Integer
            If sInDateTime <> "" Then
                iDateTimeFld = FCIIn.FeatureClass.FindField(sInDateTime)
                If iDateTimeFld = -1 Then
                    MsgLog.AddMessage("The specified date-time field cannot be " & _
                        "found in the input data source.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If
                bHasDatField = True
            End If

            ' Flag for when temporal fields enabled without a date/time field
            ' specified.
            If (Not bTA) And (Not bSL) And (Not bBR) And (Not bTI) Then
                MsgLog.AddMessage("There are no fields to be added. " & _
                    "Specify at least one field.", SEMessageType.mtError)
                G_ERROR = True
                Return 0
            End If

            ' Intervals are computed from consecutive date/time values, so they need that field.
            If bTI And (Not bHasDatField) Then
                MsgLog.AddMessage("A valid data/time field has not been " & _
                    "specified, so it is not possible to populate the time " & _
                    "interval field.", SEMessageType.mtError)
                G_ERROR = True
                Return 0
            End If

            ' Starts at 0 and accumulates the feature count of each group.
            Dim Ctr As Integer

            ' Relevant data structures
            Dim FMan As New UTFieldManager(MsgLog)
            Dim FCur As IFeatureCursor = Nothing
            Dim F As IFeature
            Dim Pt As IPoint
            Dim i, Y, k, j, iTI, iSL, iTA, iBR, M As Integer
            Dim T1() As Double, N1() As Double
            Dim UFID() As String
            Dim UT As UTCoordinateCollectionOrdered = Nothing
            Dim QFilt As IQueryFilter
            Dim E2(), D2() As Double
            Dim whCln As String = ""

            Try
                ' Add the field(s) and continue.
                FMan.FeatureClassInterface = FCIIn

                If bTA Then
                    iTA = FMan.GetFieldIndex(sTA, esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                If bSL Then
                    iSL = FMan.GetFieldIndex(sSL, esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                If bBR Then
                    iBR = FMan.GetFieldIndex(sBR, esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                If bTI Then
                    iTI = FMan.GetFieldIndex(sTI, esriFieldType.esriFieldTypeInteger, "", 30)
                End If
                ' Revalidate the fields
                iUIDFld = FCIIn.FeatureClass.FindField(sInUIDFld)
                ' Indices are looked up again after the output fields have been added, so they
                ' refer to the current field set.
                iOrderFld = FCIIn.FeatureClass.FindField(sInOrderFld)

                If sInGroup <> "" Then
                    iGroupFld = FCIIn.FeatureClass.FindField(sInGroup)
                End If

                ' Obtain the indices of the output fields. Create them if needed
                ' in the input table.
                If bTA Then
                    ' The second pass returns the index of the field created in the first pass.
                    iTA = FMan.GetFieldIndex(sTA, esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                If bSL Then
                    iSL = FMan.GetFieldIndex(sSL, esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                If bBR Then
                    iBR = FMan.GetFieldIndex(sBR, esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                If bTI Then
                    iTI = FMan.GetFieldIndex(sTI, esriFieldType.esriFieldTypeInteger, "", 30)
                End If

                ' Execute if a grouping field should be employed;
                ' otherwise, loop is bypassed and further statements are
                ' transferred to the else statement.
                whCln = FCIIn.WhereClause

                If bUseGrouping Then
                    ' Group values come back as strings and are placed in the WHERE clause below.
                    UFID = VectorUniqueValues(FCIIn, sInGroup, 0)

                    ' Create enumerations and loop for values of each 'unique'
                    ' value in the requested grouping field (UFID).
                    For j = 0 To UFID.GetUpperBound(0)
                        ' Set the query filter for the group of interest for both
                        ' getting and updating data.
                        StatusMessage = "Recording metrics (id: " & _
                            UFID(j) & ")..."

                        QFilt = New QueryFilter
                        If FCIIn.FeatureClass.Fields.Field(iGroupFld).Type _
                                = esriFieldType.esriFieldTypeString Then
                            ' Embedded apostrophes are doubled. For example, ab'c becomes 'ab''c'.
                            QFilt.WhereClause = sInGroup & " = '" & _
                                Replace(UFID(j), "'", "''") & "'"
                        Else
                            ' Numeric group values are inserted unquoted.
                            QFilt.WhereClause = sInGroup & " = " & _
                                UFID(j)
                        End If

                        If whCln <> "" Then
                            ' The layer's own filter is kept. The parentheses stop an OR inside it
                            ' from escaping the group condition.
                            QFilt.WhereClause &= " AND (" & whCln & ")"
                        End If

                        ' Get the cursor of all features that are in the 
                        ' current grouping value, and store these values for
                        ' eventual updating.
                        FCur = FCIIn.FeatureClass.Search(QFilt, False)
                        F = FCur.NextFeature
                        ' Counted with the same filter as the cursor, so Y matches the number of
                        ' features stored below.
                        Y = FCIIn.FeatureClass.FeatureCount(QFilt)
                        Ctr += Y

                        ' Dimension the object as needed and store all features
                        ' in to the object.
                        UT = New UTCoordinateCollectionOrdered(Y)

                        ' Two loops to save time due to branch.
                        If bHasDatField Then
                            ' Each shape must be a point. CDate on a null date/time value throws,
                            ' which ends Calculate through the Catch.
                            Do Until F Is Nothing
                                ' Get the point for the current feature.
                                Pt = CType(F.Shape, IPoint)

                                ' Add the point and some information to the UT
                                ' collection object.
                                UT.AddCoordinate _
                                    (Pt.X, Pt.Y, CLng(F.Value(iUIDFld)), _
                                    CLng(F.Value(iOrderFld)), _
                                    CDate(F.Value(iDateTimeFld)))
                                F = FCur.NextFeature
                            Loop
                        Else
                            Do Until F Is Nothing
                                ' Get the point for the current feature.
                                Pt = CType(F.Shape, IPoint)

                                ' Add the point and some information to the UT
                                ' collection object.
                                UT.AddCoordinate _
                                    (Pt.X, Pt.Y, CLng(F.Value(iUIDFld)), _
                                    CLng(F.Value(iOrderFld)), Nothing)
                                F = FCur.NextFeature
                            Loop
                        End If

                        ' Release the cursor and loop.
                        ReleaseCOMObject(FCur)

                        ' Intialize the variables for storing metrics, then
                        ' calculate metrics.
                        ReDim N1(Y - 1), T1(Y - 1), E2(Y - 1), D2(Y - 1)

                        ' First point's parameter values set to specified flag.
                        If bTA Then
                            ' -999 marks a missing value. A turn angle needs a previous and a next
                            ' point, so the first and last points have none.
                            T1(0) = -999
                            T1(Y - 1) = -999
                            For i = 1 To Y - 2
                                T1(i) = TurnAngle(UT.ItemX(i - 1), _
                                    UT.ItemY(i - 1), UT.ItemX(i), _
                                    UT.ItemY(i), UT.ItemX(i + 1), _
                                    UT.ItemY(i + 1), Not TAIsRadians, 0)
                            Next i
                        End If

                        If bSL Then
                            ' N1(i) is the distance from point i to i + 1. For example, (0,0) to
                            ' (3,4) gives 5. The last point has no next point.
                            N1(Y - 1) = -999
                            For i = 0 To Y - 2
                                N1(i) = DistanceBetweenCoords(UT.ItemX(i), _
                                    UT.ItemY(i), UT.ItemX(i + 1), UT.ItemY(i + 1))
                            Next i
                        End If

                        If bBR Then
                            ' The bearing runs from point i to i + 1. TAIsRadians picks the radian
                            ' or the other variant.
                            E2(Y - 1) = -999

                            If TAIsRadians Then
                                For i = 0 To Y - 2
                                    E2(i) = BearingFromCoordsRadians(UT.ItemX(i), _
                                        UT.ItemY(i), UT.ItemX(i + 1), UT.ItemY(i + 1))
                                Next i
                            Else
                                For i = 0 To Y - 2
                                    E2(i) = BearingFromCoords(UT.ItemX(i), _
                                        UT.ItemY(i), UT.ItemX(i + 1), UT.ItemY(i + 1))
                                Next i
                            End If
                        End If

                        If bTI And bHasDatField Then
                            D2(Y - 1) = -999
                            For i = 0 To Y - 2
                                ' Seconds from point i to i + 1. For example, 10:00:00 to 10:05:30
                                ' gives 330. The output field is an integer.
                                D2(i) = DateDiff(DateInterval.Second, _
                                    UT.ItemDateTime(i), UT.ItemDateTime(i + 1))
                            Next i
                        End If

                        ' Update field values of the output feature class.
                        FCur = FCIIn.FeatureClass.Update _
                            (QFilt, False)
                        F = FCur.NextFeature
                        k = 0
                        M = 0

                        ' Fast path: the row matches the k-th stored point when both follow the
                        ' same order. Otherwise all points are searched and k resumes after the
                        ' match. Rows whose UID matches no point are left unchanged. With
                        ' duplicate UIDs the first match wins.
                        Do Until F Is Nothing
                            ' Update progress bar.
                            InformProgress(Int((M * 100) / Y))

                            ' Update field value only if UID is equal.
                            If (k < Y) AndAlso (UT.ItemUID(k) = F.Value(iUIDFld)) Then
                                If bTA Then
                                    F.Value(iTA) = T1(k)
                                End If

                                If bSL Then
                                    F.Value(iSL) = N1(k)
                                End If

                                If bBR Then
                                    F.Value(iBR) = E2(k)
                                End If

                                If bTI Then
                                    F.Value(iTI) = D2(k)
                                End If

                                FCur.UpdateFeature(F)
                                k = k + 1
                            Else
                                For i = 0 To Y - 1
                                    If UT.ItemUID(i) = F.Value(iUIDFld) Then
                                        If bTA Then
                                            F.Value(iTA) = T1(i)
                                        End If

                                        If bSL Then
                                            F.Value(iSL) = N1(i)
                                        End If

                                        If bBR Then
                                            F.Value(iBR) = E2(i)
                                        End If

                                        If bTI Then
                                            F.Value(iTI) = D2(i)
                                        End If

                                        FCur.UpdateFeature(F)
                                        k = i + 1
                                        Exit For
                                    End If
                                Next
                            End If

                            ' Get the next feature and check for a Cancel
                            ' request.
                            F = FCur.NextFeature
                            M = M + 1
                            ' Exit For leaves the For j loop from inside this Do loop, so a cancel
                            ' skips every remaining group. The open cursor is then released in
                            ' Finally.
                            If G_CANCEL_ALL_PROCESSING Then Exit For

                            ' Lets pending UI events run, including one that sets the cancel flag.
                            System.Windows.Forms.Application.DoEvents()

                        Loop

                        ' Release the cursor and loop.
                        ReleaseCOMObject(FCur)

                    Next j

                Else
                    ' Get the cursor of all features that are in the input table,
                    ' and store these values for eventual updating.
                    FCur = FCIIn.GetFeatureCursor(Nothing)
                    F = FCur.NextFeature
                    ' Sizes the collection and arrays. It must equal the number of features the
                    ' cursor returns.
                    Y = FCIIn.FeatureCount
                    Ctr += Y

                    ' Dimension the object as needed and store all features
                    ' in to the object.
                    UT = New UTCoordinateCollectionOrdered(Y)

                    ' Two loops to save time due to branch.
                    If bHasDatField Then
                        Do Until F Is Nothing
                            ' Get the point for the current feature.
                            Pt = CType(F.Shape, IPoint)

                            ' Add the point and some information to the UT
                            ' collection object.
                            UT.AddCoordinate _
                                (Pt.X, Pt.Y, CLng(F.Value(iUIDFld)), _
                                CLng(F.Value(iOrderFld)), _
                                CDate(F.Value(iDateTimeFld)))
                            F = FCur.NextFeature
                        Loop
                    Else
                        Do Until F Is Nothing
                            ' Get the point for the current feature.
                            Pt = CType(F.Shape, IPoint)

                            ' Add the point and some information to the UT
                            ' collection object.
                            UT.AddCoordinate _
                                (Pt.X, Pt.Y, CLng(F.Value(iUIDFld)), _
                                CLng(F.Value(iOrderFld)), Nothing)
                            F = FCur.NextFeature
                        Loop
                    End If

                    ' Release the cursor and loop.
                    ReleaseCOMObject(FCur)

                    ' Intialize the variables for storing metrics, then
                    ' calculate metrics.
                    ReDim N1(Y - 1), T1(Y - 1), E2(Y - 1), D2(Y - 1)

                    ' First point's parameter values set to specified flag.
                    If bTA Then
                        ' Same rules as the grouped branch: -999 marks endpoints that lack a
                        ' neighbour.
                        T1(0) = -999
                        T1(Y - 1) = -999
                        For i = 1 To Y - 2
                            T1(i) = TurnAngle(UT.ItemX(i - 1), _
                                UT.ItemY(i - 1), UT.ItemX(i), _
                                UT.ItemY(i), UT.ItemX(i + 1), _
                                UT.ItemY(i + 1), Not TAIsRadians, 0)
                        Next i
                    End If

                    If bSL Then
                        N1(Y - 1) = -999
                        For i = 0 To Y - 2
                            N1(i) = DistanceBetweenCoords(UT.ItemX(i), _
                                UT.ItemY(i), UT.ItemX(i + 1), UT.ItemY(i + 1))
                        Next i
                    End If

                    If bBR Then
                        E2(Y - 1) = -999

                        If TAIsRadians Then
                            For i = 0 To Y - 2
                                E2(i) = BearingFromCoordsRadians(UT.ItemX(i), _
                                    UT.ItemY(i), UT.ItemX(i + 1), UT.ItemY(i + 1))
                            Next i
                        Else
                            For i = 0 To Y - 2
                                E2(i) = BearingFromCoords(UT.ItemX(i), _
                                    UT.ItemY(i), UT.ItemX(i + 1), UT.ItemY(i + 1))
                            Next i
                        End If
                    End If

                    If bTI And bHasDatField Then
                        D2(Y - 1) = -999
                        For i = 0 To Y - 2
                            D2(i) = DateDiff(DateInterval.Second, _
                                UT.ItemDateTime(i), UT.ItemDateTime(i + 1))
                        Next i
                    End If

                    ' Update field values of the output feature class.
                    StatusMessage = "Recording metrics..."

                    QFilt = New QueryFilter
                    ' Each point is written back through its own update cursor selected by UID.
                    ' This path does not add the layer's where clause.
                    For i = 0 To Y - 1
                        InformProgress(Int((i * 100) / Y))
                        QFilt.WhereClause = sInUIDFld & " = " & _
                            CStr(UT.ItemUID(i))

                        FCur = FCIIn.FeatureClass.Update(QFilt, False)
                        F = FCur.NextFeature

                        ' There should be only one row that fits the previous
                        ' query.
                        If F IsNot Nothing Then
                            ' Only the first row with this UID is updated.
                            If bTA Then
                                F.Value(iTA) = T1(i)
                            End If

                            If bSL Then
                                F.Value(iSL) = N1(i)
                            End If

                            If bBR Then
                                F.Value(iBR) = E2(i)
                            End If

                            If bTI Then
                                F.Value(iTI) = D2(i)
                            End If

                            FCur.UpdateFeature(F)
                        End If

                        ReleaseCOMObject(FCur)

                        ' Check for a Cancel request.
                        If G_CANCEL_ALL_PROCESSING Then Exit For

                        System.Windows.Forms.Application.DoEvents()
                    Next i

                End If

                ' Release the UTCoordinateCollectionOrdered instance.
                UT.Clear()
                ' Cleared only on normal completion. After an exception the collection is left as
                ' it was.
                UT = Nothing

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                ' Release cursor and free resources.
                ReleaseCOMObject(FCur)

                StatusMessage = ""
                InformProgress(0)

            End Try

            ' Counts features read, including those not written because of a cancel.
            Return Ctr

        End Function

#End Region

    End Class

End Namespace
