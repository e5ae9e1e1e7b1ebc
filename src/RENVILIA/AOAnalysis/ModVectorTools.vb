' Geometry and feature-class helpers built on ArcObjects: compass bearings and turn angles,
' segment intersection, random sampling inside polygons, Douglas-Peucker vertex marking, shapefile
' and field-schema copying, temporary file naming, and reading attribute values or shapes from a
' UTFeatureClassInterface into arrays. The cursor-based readers share one pattern: open a cursor,
' take NextFeature until it returns Nothing, release each feature with ReleaseCOMObject, and
' release the cursor in Finally. The temporary-name helpers chain: GetTemporaryOutputFile falls
' back to GetTemporaryOutputFolder, which builds on GetTemporaryPath. Error handling differs by
' function: some show a MsgBox and return a default, some rethrow, and some set G_ERROR and only
' show the error when G_DEBUG is set.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Carto
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.AOAnalysis
Module ModVectorTools
    ''' <summary>
    ''' Shape codes with explicit values starting at 1, so 0 is not a member of the enum.
    ''' </summary>
    Friend Enum SE_POLYGON_SHAPE
        CIRCLE = 1
        DIAMOND = 2
        HEXAGON = 3
        SQUARE = 4
        TRIANGLE = 5
        RECTANGLE = 6
        ELLIPSE = 7
    End Enum

    ''' <summary>
    ''' Wraps the angle into the open interval (-360, 360) before converting, keeping its sign: 450
    ''' becomes 90 and returns pi/2, -90 returns -pi/2, and both 360 and -360 wrap to 0.
    ''' </summary>
    Friend Function DegreesToRadians(ByVal dDegrees As Double) As Double
        'dDegrees should be between -360 and 360
        Do Until (dDegrees < 360)
            dDegrees -= 360
        Loop
        Do Until (dDegrees > -360)
            dDegrees += 360
        Loop
        Return dDegrees * System.Math.PI / 180
    End Function

    ''' <summary>
    ''' Builds a rectangle, not necessarily a square, by pushing each side of the polygon's envelope
    ''' outward by dBufferDistance. For an envelope of X 0..10 and Y 0..5 with distance 2, the
    ''' corners are (-2,7), (12,7), (12,-3) and (-2,-3), added clockwise from top-left. If an
    ''' exception occurs, the message is shown and whatever polygon was built so far is returned.
    ''' </summary>
    Friend Function SquareBufferOfPolyEnvelope(ByVal pPoly As ESRI.ArcGIS.Geometry.IPolygon, ByVal dBufferDistance As Double) As ESRI.ArcGIS.Geometry.IPolygon
        Dim pEnv As IEnvelope
        Dim pNewPoly As IPolygon
        Dim pPtColl As IPointCollection
        Dim pPt1 As IPoint = New Point
        Dim pPt2 As IPoint = New Point
        pNewPoly = New ESRI.ArcGIS.Geometry.Polygon
        pPtColl = pNewPoly
        Try
            pEnv = pPoly.Envelope
            pPt1.X = pEnv.XMin - dBufferDistance
            pPt1.Y = pEnv.YMax + dBufferDistance
            pPtColl.AddPoint(pPt1)
            pPt2.X = pEnv.XMax + dBufferDistance
            pPt2.Y = pEnv.YMax + dBufferDistance
            pPtColl.AddPoint(pPt2)
            pPt2.X = pEnv.XMax + dBufferDistance
            pPt2.Y = pEnv.YMin - dBufferDistance
            pPtColl.AddPoint(pPt2)
            pPt2.X = pEnv.XMin - dBufferDistance
            pPt2.Y = pEnv.YMin - dBufferDistance
            pPtColl.AddPoint(pPt2)
            ' Re-adding the first corner closes the ring explicitly before Close and simplify run.
            pPtColl.AddPoint(pPt1)
            pNewPoly.Close()
            pNewPoly.SimplifyPreserveFromTo()
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        Return pNewPoly
    End Function

    ''' <summary>
    ''' Returns a field set holding only an OID field and a geometry field. The geometry definition
    ''' takes its type, M/Z flags and spatial reference from the arguments, so it is not limited to
    ''' polylines. On error a MsgBox is shown and the fields added up to that point are returned.
    ''' </summary>
    Friend Function CreateBasicFields(ByVal shapeType As esriGeometryType, _
                                      ByVal hasM As Boolean, _
                                      ByVal hasZ As Boolean, _
                                      ByVal pSpaRef As ISpatialReference) As IFields
        Dim pFields As IFields = New Fields
        Dim pFieldsEdit As IFieldsEdit = pFields
        Try
            Dim pField As IField = New Field
            Dim pFieldEdit As IFieldEdit = pField
            'add a geometry definition for a polyline feature class 
            Dim pGeomDef As IGeometryDefEdit = New GeometryDef
            With pGeomDef
                .GeometryType = shapeType
                .HasM = hasM
                .HasZ = hasZ
                .SpatialReference = pSpaRef
            End With
            'create a shape field 
            pFieldEdit = New Field
            ' The OID field is added before the Shape field, so the OID takes index 0 and Shape
            ' takes index 1 in the returned set.
            With pFieldEdit
                .Name = "OID"
                .Type = esriFieldType.esriFieldTypeOID
            End With
            pFieldsEdit.AddField(pFieldEdit)
            pFieldEdit = New Field
            With pFieldEdit
                .Name = "Shape"
                .IsNullable = True
                .Type = esriFieldType.esriFieldTypeGeometry
                .GeometryDef = pGeomDef
            End With
            pFieldsEdit.AddField(pFieldEdit)
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        Return pFieldsEdit
    End Function

    ''' <summary>
    ''' Makes sure each copyable field of FromFCI has a match in ToFCI, creating it through
    ''' AddNewField when FindField returns -1. It returns an N x 2 map: column 0 holds the source
    ''' field index and column 1 the destination index. Returns Nothing when no field qualifies or
    ''' when an error is reported through ShowErrorMessage.
    ''' </summary>
    Friend Function CopyFCFieldsToNewFC(ByVal FromFCI As UTFeatureClassInterface, ByVal ToFCI As UTFeatureClassInterface) As Integer(,)
        Dim iFromFields As IFields
        Dim iCnt1, iFCnt As Integer
        Dim iToFID As Integer
        Dim pFieldArr(,) As Integer
        Try
            'Get the Fields collection object
            iFromFields = FromFCI.FeatureClass.Fields
            iFCnt = 0
            For iCnt1 = 0 To iFromFields.FieldCount - 1
                ' Only fields whose esriFieldType value is below 6 are used. This keeps small
                ' integer through date and skips OID, geometry and later types.
                If Not iFromFields.Field(iCnt1).Type >= 6 Then
                    iFCnt += 1
                End If
            Next
            If iFCnt = 0 Then
                Return Nothing
            End If
            ' Two passes are needed: the first counts qualifying fields so the map can be sized,
            ' and this second pass fills it in the same order.
            ReDim pFieldArr(iFCnt - 1, 1)
            iFCnt = 0
            For iCnt1 = 0 To iFromFields.FieldCount - 1
                If Not iFromFields.Field(iCnt1).Type >= 6 Then
                    pFieldArr(iFCnt, 0) = iCnt1
                    ' Non-OID fields named ID, FID or OID (in any case) are mapped to an integer
                    ' field with "Ref" prepended, so "fid" maps to "Reffid". This avoids clashing
                    ' with the destination's own identifier.
                    If UCase(iFromFields.Field(iCnt1).Name) = "ID" Or UCase(iFromFields.Field(iCnt1).Name) = "FID" Or UCase(iFromFields.Field(iCnt1).Name) = "OID" Then
                        iToFID = ToFCI.FeatureClass.FindField("Ref" & iFromFields.Field(iCnt1).Name)
                        If iToFID = -1 Then
                            iToFID = AddNewField("Ref" & iFromFields.Field(iCnt1).Name, ToFCI, esriFieldType.esriFieldTypeInteger, 0, 0)
                        End If
                        pFieldArr(iFCnt, 1) = iToFID
                    Else
                        'Original field
                        iToFID = ToFCI.FeatureClass.FindField(iFromFields.Field(iCnt1).Name)
                        If iToFID = -1 Then
                            ' Only string fields carry their length across; every other type is
                            ' created with length 0.
                            If iFromFields.Field(iCnt1).Type = esriFieldType.esriFieldTypeString Then
                                iToFID = AddNewField(iFromFields.Field(iCnt1).Name, ToFCI, iFromFields.Field(iCnt1).Type, iFromFields.Field(iCnt1).Length, 0)
                            Else
                                iToFID = AddNewField(iFromFields.Field(iCnt1).Name, ToFCI, iFromFields.Field(iCnt1).Type, 0, 0)
                            End If
                        End If
                        pFieldArr(iFCnt, 1) = iToFID
                    End If
                    iFCnt += 1
                End If
            Next
            Return pFieldArr
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Creates sDir\sName.shp with pFC's field set and copies every feature that an unfiltered
    ''' pFC.Search returns, shape and attributes. Returns the new feature class. It returns Nothing
    ''' if the file exists and blnDelete is False, if the workspace cannot be opened, or if an error
    ''' was shown.
    ''' </summary>
    Friend Function CreateNewShapefileFromSelection(ByVal pFC As IFeatureClass, _
                                                    ByVal sDir As String, _
                                                    ByVal sName As String, _
                                                    ByVal blnDelete As Boolean) As IFeatureClass
        Dim pFeatClass As IFeatureClass = Nothing
        Dim pFeatCursor As IFeatureCursor = Nothing
        Dim pFeatCursor2 As IFeatureCursor = Nothing
        Try
            If System.IO.File.Exists(sDir & "\" & sName & ".shp") Then
                If blnDelete Then
                    ' The pattern sName.* removes every file in sDir whose name starts with sName
                    ' followed by a dot, covering the .shp and its companion files.
                    For Each sFile As String In System.IO.Directory.GetFiles(sDir, sName & ".*")
                        System.IO.File.Delete(sFile)
                    Next
                Else
                    MsgBox("Error: file already exists. Cannot create output file.", MsgBoxStyle.Critical, "File Error")
                    Exit Function
                End If
            End If
            Dim pWkspcF As IWorkspaceFactory = New ShapefileWorkspaceFactory
            Dim pPropSet As IPropertySet = New PropertySet
            pPropSet.SetProperty("DATABASE", sDir)
            Dim pFeatWksp As IFeatureWorkspace = pWkspcF.Open(pPropSet, 0)
            If pFeatWksp Is Nothing = False Then
                pFeatClass = pFeatWksp.CreateFeatureClass(sName, pFC.Fields, Nothing, _
                                                          Nothing, esriFeatureType.esriFTSimple, _
                                                          "Shape", "")
                pFeatCursor = pFeatClass.Insert(True)
                Dim pFeatBuff As IFeatureBuffer = pFeatClass.CreateFeatureBuffer
                pFeatCursor2 = Nothing
                Dim pFields As IFields = pFC.Fields
                ' A recycling cursor is used, so each feature is consumed and released before the
                ' next is fetched.
                pFeatCursor2 = pFC.Search(Nothing, True)
                Dim pFeature As IFeature
                pFeature = pFeatCursor2.NextFeature
                Dim iCount As Long
                Dim I As Long
                Do Until pFeature Is Nothing
                    pFeatBuff.Shape = pFeature.Shape
                    For I = 0 To pFields.FieldCount - 1
                        ' Attributes are written by looking up the same field name in the new
                        ' class rather than reusing index I, because field positions in the
                        ' shapefile need not match the source. Fields with type value 6 or above
                        ' are skipped, and the shape is set separately above.
                        If Not pFields.Field(I).Type >= 6 Then
                            pFeatBuff.Value(pFeatClass.FindField(pFields.Field(I).Name)) = pFeature.Value(I)
                        End If
                    Next
                    pFeatCursor.InsertFeature(pFeatBuff)
                    iCount += 1
                    ' The buffered insert cursor is flushed every 500 inserts. The remainder is
                    ' flushed after the loop, for example 1,230 features flush at 500, 1,000, and
                    ' then 230.
                    If iCount = 500 Then
                        pFeatCursor.Flush()
                        iCount = 0
                    End If
                    Initialization.ReleaseCOMObject(pFeature)
                    pFeature = pFeatCursor2.NextFeature
                Loop
                If iCount > 0 Then
                    pFeatCursor.Flush()
                End If
                pFeatBuff = Nothing
                ' The cursors are set to Nothing after release, so on the success path the Finally
                ' block's release calls receive Nothing.
                ReleaseCOMObject(pFeatCursor)
                pFeatCursor = Nothing
                ReleaseCOMObject(pFeatCursor2)
                pFeatCursor2 = Nothing
                pFields = Nothing
                CreateNewShapefileFromSelection = pFeatClass
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        Finally
            ReleaseCOMObject(pFeatCursor)
            ReleaseCOMObject(pFeatCursor2)
        End Try
    End Function

    ''' <summary>
    ''' Returns the first existing directory among the TEMP variable, the TMP variable and c:\temp,
    ''' or "" when none exists. An unset variable yields Nothing, so .Length throws and the empty
    ''' Catch moves on to the next candidate.
    ''' </summary>
    Friend Function GetTemporaryPath() As String
        Dim sPath As String
        Try
            sPath = System.Environment.GetEnvironmentVariable("TEMP")
            If sPath.Length > 0 Then
                If System.IO.Directory.Exists(sPath) Then
                    GetTemporaryPath = sPath
                    Exit Function
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            sPath = System.Environment.GetEnvironmentVariable("TMP")
            If sPath.Length > 0 Then
                If System.IO.Directory.Exists(sPath) Then
                    GetTemporaryPath = sPath
                    Exit Function
                End If
            End If
        Catch ex As Exception
        End Try
        Try
            sPath = "c:\temp"
            If System.IO.Directory.Exists(sPath) Then
                GetTemporaryPath = sPath
                Exit Function
            End If
        Catch ex As Exception
        End Try
        Return ""
    End Function

    Friend Function GetTemporaryOutputFolder() As String
        Dim strDir As String = GetTemporaryPath()
        ' Only when GetTemporaryPath finds nothing does this try to create c:\temp. If that also
        ' fails, "" is returned.
        If strDir.Length = 0 Then
            Try
                System.IO.Directory.CreateDirectory("c:\temp")
            Catch ex As Exception
            End Try
            If System.IO.Directory.Exists("c:\temp") = True Then
                strDir = "c:\temp"
            End If
        End If
        Return strDir
    End Function

    ''' <summary>
    ''' Returns only a file name, not a full path: "se_temp_N.ext" for the lowest N from 1 that does
    ''' not exist in strDir. An empty extension becomes "txt" and a leading dot is removed, so
    ''' ".shp" becomes "shp". When strDir is empty, the folder is resolved internally but not
    ''' returned, so the caller must resolve the same folder to build the path.
    ''' </summary>
    Friend Function GetTemporaryOutputFile(ByVal strDir As String, ByVal strExtension As String) As String
        If strDir.Length = 0 Then
            strDir = GetTemporaryOutputFolder()
        End If
        If strExtension.Length = 0 Then
            strExtension = "txt"
        Else
            If Left(strExtension, 1) = "." Then
                strExtension = Right(strExtension, strExtension.Length - 1)
            End If
        End If
        Dim strFile As String = ""
        Dim blnNotUsed As Boolean = False
        Dim iCount As Integer = 1
        Try
            Do Until blnNotUsed
                strFile = "se_temp_" & CStr(iCount) & "." & strExtension
                If System.IO.File.Exists(strDir & "\" & strFile) = False Then
                    blnNotUsed = True
                End If
                iCount = iCount + 1
                ' The counter is increased before this test, so names 1 through 999 are tried. If
                ' all of them exist, the last name tried, se_temp_999, is returned.
                If iCount = 1000 Then
                    Exit Do
                End If
            Loop
        Catch
        End Try
        Return strFile
    End Function

    ''' <summary>
    ''' Compass bearing in degrees, measured clockwise from +Y (north), in [0, 360). For example,
    ''' (0,0) to (1,-2) gives 90 + atan(2) = 153.43, and (0,0) to (-1,2) gives 270 + atan(2) =
    ''' 333.43. Returns -1 if an exception was shown.
    ''' </summary>
    Friend Function BearingFromPoints(ByVal pFPnt As IPoint, ByVal pTPnt As IPoint) As Double
        Dim dResult As Double = -1
        Try
            Dim DX, DY As Double
            DX = pTPnt.X - pFPnt.X
            DY = pTPnt.Y - pFPnt.Y
            ' A vertical or zero-length move is settled here. Because DY=0 is included, identical
            ' points give 0 in this function.
            If DX = 0 Then
                If pTPnt.Y < pFPnt.Y Then
                    dResult = 180
                Else
                    dResult = 0
                End If
                Return dResult
            End If
            If DY = 0 Then
                If pTPnt.X > pFPnt.X Then
                    dResult = 90
                Else
                    dResult = 270
                End If
                Return dResult
            End If
            ' In each quadrant, atan of the ratio gives the angle measured from the nearest
            ' preceding cardinal axis, and the branch adds that axis's bearing (0, 90, 180 or
            ' 270).
            If DX > 0 Then
                If DY > 0 Then
                    dResult = System.Math.Atan(System.Math.Abs(DX / DY)) * 180 / System.Math.PI
                Else
                    dResult = 90 + System.Math.Atan(System.Math.Abs(DY / DX)) * 180 / System.Math.PI
                End If
            Else
                If DY > 0 Then
                    dResult = 270 + System.Math.Atan(System.Math.Abs(DY / DX)) * 180 / System.Math.PI
                Else
                    dResult = 180 + System.Math.Atan(System.Math.Abs(DX / DY)) * 180 / System.Math.PI
                End If
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        Return dResult
    End Function

    '--------------------------------------------------------------
    Public Function BearingFromCoords(ByVal dFX As Double, _
                                         ByVal dFY As Double, _
                                         ByVal dTX As Double, _
                                         ByVal dTY As Double) As Double
        ' Same result as BearingFromPoints but takes raw coordinates. Identical points give 180
        ' here, because DY > 0 fails, whereas BearingFromPoints returns 0 for them.
        Dim dResult As Double = -1
        Try
            Dim DX, DY As Double
            DX = dTX - dFX
            DY = dTY - dFY
            If DX = 0 Then
                If DY > 0 Then
                    dResult = 0
                Else
                    dResult = 180
                End If
                Return dResult
            End If
            If DY = 0 Then
                If DX > 0 Then
                    dResult = 90
                Else
                    dResult = 270
                End If
                Return dResult
            End If
            If DX > 0 Then
                If DY > 0 Then
                    dResult = System.Math.Atan(System.Math.Abs(DX / DY)) * 180 / System.Math.PI
                Else
                    dResult = 90 + System.Math.Atan(System.Math.Abs(DY / DX)) * 180 / System.Math.PI
                End If
            Else
                If DY > 0 Then
                    dResult = 270 + System.Math.Atan(System.Math.Abs(DY / DX)) * 180 / System.Math.PI
                Else
                    dResult = 180 + System.Math.Atan(System.Math.Abs(DX / DY)) * 180 / System.Math.PI
                End If
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        Return dResult
    End Function

    Public Function BearingFromCoordsRadians(ByVal dFX As Double, _
                                         ByVal dFY As Double, _
                                         ByVal dTX As Double, _
                                         ByVal dTY As Double) As Double
        ' Double.MinValue is returned only if an exception occurs; any normal result lies in [0,
        ' 2*pi), measured clockwise from +Y, and identical points give 0.
        Dim dResult As Double = Double.MinValue
        Try
            Dim DX, DY As Double
            DX = dTX - dFX
            DY = dTY - dFY
            If DX = 0 Then
                If DY >= 0 Then
                    dResult = 0
                Else
                    dResult = System.Math.PI
                End If
                Return dResult
            End If
            If DY = 0 Then
                If DX > 0 Then
                    dResult = System.Math.PI / 2
                Else
                    dResult = System.Math.PI * 1.5
                End If
                Return dResult
            End If
            ' Atan(DX/DY) keeps its sign here, and adding pi or 2*pi moves it into the right
            ' quadrant. For example, (1,-1) gives pi - pi/4 = 3pi/4, and (-1,-1) gives pi + pi/4 =
            ' 5pi/4.
            If DX > 0 Then
                If DY > 0 Then
                    dResult = System.Math.Atan(DX / DY)
                Else
                    dResult = System.Math.PI + System.Math.Atan(DX / DY)
                End If
            Else
                If DY > 0 Then
                    dResult = 2 * System.Math.PI + System.Math.Atan(DX / DY)
                Else
                    dResult = System.Math.PI + System.Math.Atan(DX / DY)
                End If
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        Return dResult
    End Function

    Public Function PntFromBearing(ByVal dFX As Double, _
                                      ByVal dFY As Double, _
                                      ByVal dBrg As Double, _
                                      ByVal dDist As Double) As IPoint
        ' Returns the point dDist away from (dFX,dFY) along compass bearing dBrg in degrees. For
        ' example, 90 degrees and distance 10 from (0,0) gives (10, 0), and 135 degrees and
        ' distance sqrt(2) gives (1,-1).
        Dim pPnt As IPoint = New PointClass
        Dim XOut, YOut As Double
        Try
            'Get Bearing to Radians, and in Range (0 Upper Bound)
            If dBrg < 0 Then
                ' A single 360 is added or removed, so only bearings from -360 to 720 reach one of
                ' the branches below. Outside that range no branch assigns XOut and YOut, and they
                ' stay 0.
                dBrg += 360
            ElseIf dBrg > 360 Then
                dBrg -= 360
            End If
            Dim dX As Double = dBrg * System.Math.PI / 180   'Bearing to Radians
            ' Every branch reduces to X = dFX + dDist*sin(b) and Y = dFY + dDist*cos(b), with the
            ' quadrant split expressed through reference angles.
            If dBrg >= 0 And dBrg <= 90 Then
                XOut = dFX + dDist * System.Math.Sin(dX)
                YOut = dFY + dDist * System.Math.Cos(dX)
            ElseIf dBrg > 90 And dBrg <= 180 Then
                XOut = dFX + dDist * System.Math.Sin(System.Math.PI - dX)
                YOut = dFY - dDist * System.Math.Cos(System.Math.PI - dX)
            ElseIf dBrg > 180 And dBrg <= 270 Then
                XOut = dFX - dDist * System.Math.Sin(dX - System.Math.PI)
                YOut = dFY - dDist * System.Math.Cos(dX - System.Math.PI)
            ElseIf dBrg > 270 And dBrg <= 360 Then
                XOut = dFX - dDist * System.Math.Sin(2 * System.Math.PI - dX)
                YOut = dFY + dDist * System.Math.Cos(2 * System.Math.PI - dX)
            End If
        Catch ex As Exception
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
        pPnt.X = XOut
        pPnt.Y = YOut
        Return pPnt
    End Function

    Friend Function SegmentIntersection(ByVal AX As Double, _
                                        ByVal AY As Double, _
                                        ByVal BX As Double, _
                                        ByVal BY As Double, _
                                        ByVal CX As Double, _
                                        ByVal CY As Double, _
                                        ByVal DX As Double, _
                                        ByVal DY As Double, _
                                        ByRef OutX As Double, _
                                        ByRef OutY As Double) As Boolean
        'Intersetion:
        '-- This line segment from {Ax,Ay} to {Bx,By} and the
        '-- {Cx,Cy} to {Dx,Dy} line segment. Return true (1) if they
        '-- intersect, zero (0) if they don't. If 1 is returned,
        '-- OutX,OutY will be set to the intersect point.
        Dim N1 As Double
        ' N1 is the cross product of the two direction vectors, negated. It is zero when the
        ' segments are parallel or collinear, and in that case OutX/OutY are left unchanged.
        N1 = AX * (DY - CY) + BX * (CY - DY) + DX * (BY - AY) + CX * (AY - BY)
        If N1 = 0 Then
            Return False
        End If
        Dim ua As Double
        ' ua is the fractional position of the crossing along AB and ub along CD. For A(0,0)
        ' B(2,2) C(0,2) D(2,0), N1=8, ua=4/8 and ub=4/8, giving the point (1,1).
        ua = AX * (DY - CY) + CX * (AY - DY) + DX * (CY - AY)
        ua = ua / N1
        Dim ub As Double
        ub = -(AX * (CY - BY) + BX * (AY - CY) + CX * (BY - AY))
        ub = ub / N1
        ' OutX/OutY hold the crossing of the infinite lines even when False is returned. True
        ' requires both parameters in [0,1], so touching at an endpoint counts.
        OutX = AX + ua * (BX - AX)
        OutY = AY + ua * (BY - AY)
        If ua >= 0 AndAlso ua <= 1 AndAlso ub >= 0 AndAlso ub <= 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Function DistanceBetweenCoords(ByVal X1 As Double, ByVal Y1 As Double, _
                                         ByVal X2 As Double, ByVal Y2 As Double) As Double
        Return ((X1 - X2) ^ 2 + (Y1 - Y2) ^ 2) ^ 0.5
    End Function

    ''' <summary>
    ''' Rejection sampling: random points inside the polygon's envelope are kept only when the
    ''' polygon contains them, until N have been kept, and the result is returned as an N x 2 array
    ''' of X,Y. pPoly itself is simplified in place. Returns Nothing for a Nothing polygon or N &lt;
    ''' 1.
    ''' </summary>
    Friend Function RandomPointsInPolygon(ByVal N As Integer, ByVal pPoly As IPolygon) As Double(,)
        'Return N random points in Polygon
        If (pPoly Is Nothing) Or N < 1 Then
            Return Nothing
        End If
        Dim iCount, iErrCount As Integer
        Dim pR As New RandomNumberGenerator
        Dim dOutP(N - 1, 1) As Double
        Dim dWidth, dHeight As Double
        Dim pPnt As IPoint
        pPoly.SimplifyPreserveFromTo()
        Dim pRelOp As IRelationalOperator = pPoly
        dWidth = pPoly.Envelope.XMax - pPoly.Envelope.XMin
        dHeight = pPoly.Envelope.YMax - pPoly.Envelope.YMin
        pPnt = New Point
        iCount = 0
        Do
            ' NextValue is scaled by the envelope size and offset by its minimum. For example, a
            ' value of 0.25 on an envelope spanning X 0..100 gives x = 25.
            pPnt.X = (pR.NextValue * (dWidth) + pPoly.Envelope.XMin)
            pPnt.Y = (pR.NextValue * (dHeight) + pPoly.Envelope.YMin)
            If pRelOp.Contains(pPnt) = True Then
                dOutP(iCount, 0) = pPnt.X
                dOutP(iCount, 1) = pPnt.Y
                iCount += 1
                ' The miss counter resets on every hit, so Nothing is returned only after
                ' 1,000,000,000 consecutive misses, not total misses.
                iErrCount = 0
            Else
                iErrCount += 1
                If iErrCount = 1000000000 Then
                    Return Nothing
                End If
            End If
        Loop Until iCount = N
        Return dOutP
    End Function

    Friend Function GetDataArray1DFromFCI(ByVal FCI As UTFeatureClassInterface, _
                                          ByVal FI As Integer, _
                                          Optional ByVal UseSelected As Boolean = False) As Double()
        Dim iNumFeatures As Integer
        Dim dOutA() As Double = Nothing
        Dim iCount As Integer = 0
        Dim pFeat As IFeature = Nothing
        Dim pFCurs As IFeatureCursor = Nothing
        Try
            ' UseSelectedFeaturesOnly stays set on FCI after this call, so it affects later
            ' cursors from the same FCI, such as the one in GetPolygonArrayFromFCI.
            FCI.UseSelectedFeaturesOnly = UseSelected
            pFCurs = FCI.GetFeatureCursor(Nothing)
            iNumFeatures = FCI.FeatureCount
            ' The array is sized from FeatureCount, which must match the number of features the
            ' cursor returns. Zero features gives an empty array.
            ReDim dOutA(iNumFeatures - 1)
            pFeat = pFCurs.NextFeature
            Do Until pFeat Is Nothing
                ' CDbl on a null (DBNull) attribute throws, and the Catch rethrows it after
                ' Finally has released the feature and cursor.
                dOutA(iCount) = CDbl(pFeat.Value(FI))
                iCount += 1
                ReleaseCOMObject(pFeat)
                pFeat = pFCurs.NextFeature
            Loop
        Catch ex As Exception
            Throw
        Finally
            ReleaseCOMObject(pFeat)
            ReleaseCOMObject(pFCurs)
        End Try
        Return dOutA
    End Function

    ''' <summary>
    ''' Fills DataX and DataY in parallel from fields FIX and FIY, row by row in cursor order, with
    ''' the same sizing and selection rules as GetDataArray1DFromFCI. Any failure propagates as an
    ''' exception, so the only return value is True.
    ''' </summary>
    Friend Function GetDataArrays2DFromFCI(ByVal FCI As UTFeatureClassInterface, _
                                           ByVal FIX As Integer, _
                                           ByVal FIY As Integer, _
                                           ByRef DataX() As Double, _
                                           ByRef DataY() As Double, _
                                           Optional ByVal UseSelected As Boolean = False) As Boolean
        Dim iNumFeatures As Integer
        Dim iCount As Integer = 0
        Dim pFeat As IFeature = Nothing
        Dim pFCurs As IFeatureCursor = Nothing
        Try
            FCI.UseSelectedFeaturesOnly = UseSelected
            pFCurs = FCI.GetFeatureCursor(Nothing)
            iNumFeatures = FCI.FeatureCount
            ReDim DataX(iNumFeatures - 1)
            ReDim DataY(iNumFeatures - 1)
            pFeat = pFCurs.NextFeature
            Do Until pFeat Is Nothing
                DataX(iCount) = CDbl(pFeat.Value(FIX))
                DataY(iCount) = CDbl(pFeat.Value(FIY))
                iCount += 1
                ReleaseCOMObject(pFeat)
                pFeat = pFCurs.NextFeature
            Loop
        Catch ex As Exception
            Throw
        Finally
            ReleaseCOMObject(pFeat)
            ReleaseCOMObject(pFCurs)
        End Try
        Return True
    End Function

    Friend Function LengthOfSharedPolygonBorder(ByVal pPoly1 As ESRI.ArcGIS.Geometry.IPolygon, _
                                                ByVal pPoly2 As ESRI.ArcGIS.Geometry.IPolygon) As Double
        If (pPoly1 Is Nothing) OrElse (pPoly2 Is Nothing) Then
            Return 0
        End If
        Dim pTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pPolyline As ESRI.ArcGIS.Geometry.IPolyline
        Dim pPolylineTool As ESRI.ArcGIS.Geometry.IPolyline
        Try
            ' Intersects pPoly1 with the outline of pPoly2 as a 1-dimensional result, measuring
            ' the part of pPoly2's boundary that lies in or on pPoly1. For squares X 0..10 and
            ' 10..20 sharing the X=10 edge over Y 0..10, the result is 10. A pPoly2 boundary that
            ' crosses pPoly1's interior also counts.
            pTopoOp = pPoly2
            pPolylineTool = pTopoOp.Boundary
            pTopoOp = pPoly1
            pGeom = pTopoOp.Intersect(pPolylineTool, ESRI.ArcGIS.Geometry.esriGeometryDimension.esriGeometry1Dimension)
            pPolyline = pGeom
            If pPolyline Is Nothing = False Then
                LengthOfSharedPolygonBorder = pPolyline.Length
            Else
                LengthOfSharedPolygonBorder = 0
            End If
            pTopoOp = Nothing
            pGeom = Nothing
            pPolylineTool = Nothing
            pPolyline = Nothing
            Return LengthOfSharedPolygonBorder
        Catch ex As Exception
            ' On error G_ERROR is set. In debug mode the message is shown and 0 is returned;
            ' otherwise the exception is rethrown.
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
        End Try
        Return 0
    End Function

    Friend Function AddNewUIDFieldToFCI(ByVal FCI As UTFeatureClassInterface, Optional ByVal sFldName As String = "TMPUID") As Integer
        Dim iUID As Integer = 1
        Dim pFCurs As IFeatureCursor = Nothing
        Dim pFeat As IFeature
        Dim [iF] As Integer = -1
        Dim blnEditing As Boolean = False
        Try
            ' An existing field with this name but a non-integer type is deleted and recreated as
            ' an integer, which discards its old values.
            [iF] = FCI.FeatureClass.FindField(sFldName)
            If [iF] = -1 Then
                [iF] = AddNewField(sFldName, FCI, esriFieldType.esriFieldTypeInteger, 0, 0)
            Else
                If Not FCI.FeatureClass.Fields.Field([iF]).Type = esriFieldType.esriFieldTypeInteger Then
                    FCI.FeatureClass.DeleteField(FCI.FeatureClass.Fields.Field([iF]))
                    [iF] = AddNewField(sFldName, FCI, esriFieldType.esriFieldTypeInteger, 0, 0)
                End If
            End If
            'Calc values
            pFCurs = FCI.GetUpdateCursor(Nothing)
            FCI.StartEditing()
            blnEditing = True
            pFeat = pFCurs.NextFeature
            Do Until pFeat Is Nothing
                pFeat.Value([iF]) = iUID
                iUID += 1
                pFCurs.UpdateFeature(pFeat)
                ReleaseCOMObject(pFeat)
                pFeat = pFCurs.NextFeature
            Loop
            FCI.StopEditing()
            blnEditing = False
        Catch
            Throw
        Finally
            ReleaseCOMObject(pFCurs)
            ' blnEditing is cleared only after a normal StopEditing, so this call runs only when
            ' the loop failed partway.
            If blnEditing Then
                FCI.StopEditing()
            End If
        End Try
        Return [iF]
    End Function

    ''' <summary>
    ''' Returns every vertex of every part in one N x 2 array, with no separation between rings.
    ''' Returns Nothing for a Nothing or empty polygon.
    ''' </summary>
    Friend Function GetPolygonCoordinateArray(ByRef pPoly As IPolygon) As Double(,)
        If pPoly Is Nothing Then
            Return Nothing
        End If
        Dim I As Integer
        Dim dPa(,) As Double
        Dim pPC As IPointCollection = pPoly
        If pPC.PointCount = 0 Then
            Return Nothing
        End If
        ReDim dPa(pPC.PointCount - 1, 1)
        For I = 0 To pPC.PointCount - 1
            dPa(I, 0) = pPC.Point(I).X
            dPa(I, 1) = pPC.Point(I).Y
        Next I
        Return dPa
    End Function

    ''' <summary>
    ''' Same as GetPolygonCoordinateArray but for a single ring.
    ''' </summary>
    Friend Function GetCoordinateArray(ByRef pRing As ESRI.ArcGIS.Geometry.IRing) As Double(,)
        If pRing Is Nothing Then
            Return Nothing
        End If
        Dim I As Integer
        Dim dPa(,) As Double
        Dim pPC As IPointCollection = pRing
        If pPC.PointCount = 0 Then
            Return Nothing
        End If
        ReDim dPa(pPC.PointCount - 1, 1)
        For I = 0 To pPC.PointCount - 1
            dPa(I, 0) = pPC.Point(I).X
            dPa(I, 1) = pPC.Point(I).Y
        Next I
        Return dPa
    End Function

    Friend Function IsPolygonClockwise(ByRef Coords(,) As Double) As Boolean
        'Based on Determining Direction of a Polygon (Oriented Area)
        'See: http://mathworld.wolfram.com/PolygonArea.html
        Dim I As Integer
        Dim dArea As Double
        ' Sums (x2 - x1)(y2 + y1) over consecutive rows without wrapping from the last row back to
        ' the first, so the last row must repeat the first. For the square (0,0), (0,1), (1,1),
        ' (1,0), (0,0) the sum is 2, which is positive, meaning clockwise. A zero sum also returns
        ' True.
        For I = 0 To Coords.GetUpperBound(0) - 1
            dArea += (Coords(I + 1, 0) - Coords(I, 0)) * (Coords(I + 1, 1) + Coords(I, 1))
        Next I
        If dArea < 0 Then
            Return False
        End If
        Return True
    End Function

    Public Function Bearing(ByVal FromX As Double, ByVal FromY As Double, _
                            ByVal ToX As Double, ByVal ToY As Double, _
                            Optional ByVal InDegrees As Boolean = False) As Double
        ' Identical points return Double.MinValue in both modes, since the sentinel is not
        ' converted to degrees.
        If FromX = ToX AndAlso FromY = ToY Then
            Return Double.MinValue
        End If
        ' Atan2 takes the X difference first, giving a clockwise angle from +Y. Negative results
        ' are wrapped by 2*pi, so (0,0) to (-1,0) gives -pi/2, then 3pi/2 (270 degrees).
        Dim dOut As Double = System.Math.Atan2(ToX - FromX, ToY - FromY)
        If dOut < 0 Then
            dOut = System.Math.PI * 2 + dOut
        End If
        If InDegrees = True Then
            dOut = dOut * 180 / System.Math.PI
        End If
        Return dOut
    End Function

    Friend Function TurnAngle(ByVal X1 As Double, _
                       ByVal Y1 As Double, _
                       ByVal X2 As Double, _
                       ByVal Y2 As Double, _
                       ByVal X3 As Double, _
                       ByVal Y3 As Double, _
                       Optional ByVal InDegrees As Boolean = False, _
                       Optional ByVal NullTurnValue As Double = 0) As Double
        ' A zero-length leg has no direction, so NullTurnValue is returned unchanged and is not
        ' converted even when InDegrees is set.
        If (X1 = X2 AndAlso Y1 = Y2) OrElse (X2 = X3 AndAlso Y2 = Y3) Then
            Return NullTurnValue
        End If
        If X1 = X3 AndAlso Y1 = Y3 Then
            'A&C = same point, so the line doubles back on itself
            If InDegrees = True Then
                Return 180
            End If
            Return System.Math.PI
        End If
        ' Acos of the normalised dot product of the two leg directions gives 0 for a straight line
        ' and pi for a reversal. For A(0,0), B(1,0), C(1,1) the dot product is 0, so the angle is
        ' pi/2.
        Dim dAngle As Double = System.Math.Acos(((X1 - X2) * (X2 - X3) + (Y1 - Y2) * (Y2 - Y3)) / _
                                         ((((X1 - X2) ^ 2 + (Y1 - Y2) ^ 2) ^ 0.5) * _
                                           (((X2 - X3) ^ 2 + (Y2 - Y3) ^ 2) ^ 0.5)))
        If InDegrees = True Then
            dAngle = dAngle * 180 / System.Math.PI
        End If
        ' The sign comes from a cross product: left (counterclockwise) turns are negative and
        ' right turns positive. So A(0,0), B(1,0), C(1,1) returns -pi/2, and C(1,-1) returns
        ' +pi/2.
        If ((X3 - X1) * (Y2 - Y1)) - ((X2 - X1) * (Y3 - Y1)) < 0 Then
            Return -dAngle
        End If
        Return dAngle
    End Function

    Friend Function GetQuadrant(ByVal OriginX As Double, ByVal OriginY As Double, _
                                ByVal X As Double, ByVal Y As Double) As Integer
        Dim dX, dY As Double
        dX = X - OriginX
        dY = Y - OriginY
        ' Quadrants are numbered clockwise from NE. Points on an axis go to the first matching
        ' test: the origin and due north give 1, due east-south gives 2, and due west gives 4.
        If dX >= 0 AndAlso dY >= 0 Then Return 1        'NE
        If dX >= 0 AndAlso dY < 0 Then Return 2         'SE
        If dX < 0 AndAlso dY < 0 Then Return 3          'SW
        Return 4                                        'NW
    End Function

    Friend Sub SimplifyLineDouglasPeucker(ByRef Coords(,) As Double, _
                                          ByRef Mark() As Boolean, _
                                          ByVal Tol As Double, _
                                          ByVal StartIndex As Integer, _
                                          ByVal EndIndex As Integer)
        'EndIndex: Next index to last vertex (In most cases this will be LastIndex+1, so that LastIndex is not skipped)
        If EndIndex <= StartIndex + 1 Then Exit Sub     '1 or fewer vertexes to check (Simple line in & out = Keep it)

        ' Marks in Mark the vertex farthest from the StartIndex-EndIndex segment when its distance
        ' exceeds Tol, then recurses on both halves. Endpoints are never marked here, so the
        ' caller sets them. Coords(EndIndex) is read as the segment end, so EndIndex must be a
        ' valid row, and Mark must cover the same indexes. For (0,0), (1,2), (2,0) with Tol 1, if
        ' vertex 1 is reported at distance 2, it is marked and both halves stop at once.
        Dim dtPSD As New GardaTia.RENVILIA.Geometry.CGPointSegmentDistance
        Dim I As Integer
        Dim D As Double
        Dim dMax As Double
        Dim iMaxIndex As Integer
        Try
            For I = StartIndex + 1 To EndIndex - 1      'First and last vertex are not tested since we are checking they
                'don't exceed the tolerance from the line we are trying to simplify out
                'of existance
                D = dtPSD.DistanceFromPointToSegment(Coords(I, 0), Coords(I, 1), _
                                                     Coords(StartIndex, 0), Coords(StartIndex, 1), _
                                                     Coords(EndIndex, 0), Coords(EndIndex, 1))
                ' dMax starts at 0, so ties keep the earlier index, and a run whose distances are
                ' all zero marks nothing.
                If D > dMax Then
                    dMax = D
                    iMaxIndex = I
                End If
            Next I
            If dMax > Tol Then
                Mark(iMaxIndex) = True
                SimplifyLineDouglasPeucker(Coords, Mark, Tol, StartIndex, iMaxIndex)
                SimplifyLineDouglasPeucker(Coords, Mark, Tol, iMaxIndex, EndIndex)
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    Friend Function GetPolygonArrayFromFCI(ByVal FCI As UTFeatureClassInterface) As IPolygon4()
        Dim iNumFeatures As Integer
        Dim pPolyA() As ESRI.ArcGIS.Geometry.IPolygon4 = Nothing
        Dim pFCurs As IFeatureCursor = Nothing
        Dim pFeat As IFeature = Nothing
        Dim iCount As Integer = 0
        Try
            ' Uses FCI's current UseSelectedFeaturesOnly setting, which this function does not
            ' change. Every shape must be a polygon, or the assignment to IPolygon4 throws and is
            ' rethrown.
            pFCurs = FCI.GetFeatureCursor(Nothing)
            iNumFeatures = FCI.FeatureCount
            ReDim pPolyA(iNumFeatures - 1)
            pFeat = pFCurs.NextFeature
            Do Until pFeat Is Nothing
                ' ShapeCopy gives each array entry its own geometry, so it is not tied to the
                ' feature released on the next line.
                pPolyA(iCount) = pFeat.ShapeCopy
                iCount += 1
                ReleaseCOMObject(pFeat)
                pFeat = pFCurs.NextFeature
            Loop
        Catch ex As Exception
            Throw
        Finally
            ReleaseCOMObject(pFeat)
            ReleaseCOMObject(pFCurs)
        End Try
        Return pPolyA
    End Function

    Friend Function IsPointInPolygonArray(ByVal X As Double, _
                                          ByVal Y As Double, _
                                          ByRef Polys() As ESRI.ArcGIS.Geometry.IPolygon4) As Boolean
        If Polys Is Nothing = True OrElse Polys.Length = 0 Then
            Return False
        End If
        Dim I As Integer
        Dim pPnt As IPoint = New Point
        Dim pRelOp As IRelationalOperator
        pPnt.PutCoords(X, Y)
        ' The test point takes the first polygon's spatial reference, so all polygons are assumed
        ' to share it. The loop returns True at the first polygon that contains the point.
        pPnt.SpatialReference = Polys(0).SpatialReference
        For I = 0 To Polys.GetUpperBound(0)
            pRelOp = Polys(I)
            If pRelOp.Contains(pPnt) = True Then
                Return True
            End If
        Next I
        Return False
    End Function

End Module
End Namespace
