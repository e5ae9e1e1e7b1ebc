Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.AOAnalysis
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Vector data, tables and fields"

    ''' <summary>
    ''' Adds an area field and/or a perimeter field to the "in" polygon data and fills them.
    ''' "areaunits" and "lengthunits" convert the area and the perimeter, each as c(from, to);
    ''' "update" lets existing fields be overwritten.
    ''' </summary>
    Private Sub Cmd_addarea()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim AAP As TTAddAreaPerim = New TTAddAreaPerim
        Dim UC As UTUnitConverter = Nothing
        Dim sArea As String = "", sPerim As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "areafield"
                        sArea = Arguments(i)
                    Case "perimeterfield"
                        sPerim = Arguments(i)
                    Case "areaunits", "lengthunits"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("Both the from and to units must be specified.", SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            If UC Is Nothing Then UC = New UTUnitConverter
                            If Parameters(i) = "areaunits" Then
                                UC.SetAreaUnits(ParameterArray(0).ToUpper, ParameterArray(1).ToUpper)
                            Else
                                UC.SetLengthUnits(ParameterArray(0), ParameterArray(1))
                            End If
                        End If
                    Case "update"
                        AAP.UpdateField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sArea = "" And sPerim = "" Then
                MsgLog.AddMessage("Neither the area field nor the perimeter field has been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If UC IsNot Nothing Then
                For i = 0 To UC.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(UC.MsgLog.MessageText(i), UC.MsgLog.MessageType(i))
                Next
            End If

            AAP.InputFeatureClassInterface = FCI
            If sArea <> "" Then AAP.AreaField = sArea
            If sPerim <> "" Then AAP.PerimeterField = sPerim
            AAP.UnitConverter = UC
            N = AAP.Calculate()

            For i = 0 To AAP.MsgLog.MessageCount - 1
                MsgLog.AddMessage(AAP.MsgLog.MessageText(i), AAP.MsgLog.MessageType(i))
                If AAP.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds a length field to the "in" polyline data and fills it. "lengthunits" converts the
    ''' length as c(from, to); "update" lets an existing field be overwritten.
    ''' </summary>
    Private Sub Cmd_addlength()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim AL As TTAddLength = New TTAddLength
        Dim UC As UTUnitConverter = Nothing
        Dim sLength As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "lengthfield"
                        sLength = Arguments(i)
                    Case "lengthunits"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                            MsgLog.AddMessage("Both the from and to units must be specified.", SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            UC = New UTUnitConverter
                            UC.SetLengthUnits(ParameterArray(0), ParameterArray(1))
                        End If
                    Case "update"
                        AL.UpdateField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sLength = "" Then
                MsgLog.AddMessage("The length field has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            If UC IsNot Nothing Then
                For i = 0 To UC.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(UC.MsgLog.MessageText(i), UC.MsgLog.MessageType(i))
                Next
            End If

            AL.InputFeatureClassInterface = FCI
            AL.LengthField = sLength
            AL.UnitConverter = UC
            N = AL.Calculate()

            For i = 0 To AL.MsgLog.MessageCount - 1
                MsgLog.AddMessage(AL.MsgLog.MessageText(i), AL.MsgLog.MessageType(i))
                If AL.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds coordinate fields to the "in" data and fills them: X and Y for points; the envelope
    ''' ("env") and the end points ("ends") for lines; the envelope, the centroid ("centroid") and
    ''' the label point ("label") for polygons. "prefix" starts every new field name.
    ''' </summary>
    Private Sub Cmd_addxy()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim AXY As TTAddXY = New TTAddXY
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "env"
                        AXY.ParamEnv = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "centroid"
                        AXY.ParamCentroid = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "label"
                        AXY.ParamLabel = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "ends"
                        AXY.ParamEnds = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "prefix"
                        AXY.ParamPrefix = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            AXY.InputFeatureClassInterface = FCI
            N = AXY.Calc()

            For i = 0 To AXY.MsgLog.MessageCount - 1
                MsgLog.AddMessage(AXY.MsgLog.MessageText(i), AXY.MsgLog.MessageType(i))
                If AXY.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Adds a field of the given "type" to the "in" table and fills it with a constant, a
    ''' sequence c(start, increment), a repeated list c(a, b, ...), or random values from a
    ''' normal c(mean, sd) or uniform c(min, max) distribution. The last of these given is used.
    ''' </summary>
    Private Sub Cmd_addcodedfield()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim NCF As TTNewCodedField = New TTNewCodedField
        Dim sField As String = ""
        Dim bCoded As Boolean = False
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified table data source could not be found", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        sField = Arguments(i)
                    Case "type"
                        NCF.FieldType = GetFieldTypeFromName(MsgLog, Arguments(i))
                    Case "constant"
                        ' Numbers are passed as numbers, anything else as text.
                        If IsNumeric(Arguments(i)) Then
                            NCF.FieldTypeConstant(CDbl(Arguments(i)))
                        Else
                            NCF.FieldTypeConstant(Arguments(i))
                        End If
                        bCoded = True
                    Case "repeat"
                        If Arguments(i).StartsWith("c(") Then
                            NCF.FieldTypeRepeat(Join(UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False), ","))
                        Else
                            NCF.FieldTypeRepeat(Arguments(i))
                        End If
                        bCoded = True
                    Case "sequence", "normal", "uniform"
                        If Arguments(i).StartsWith("c(") Then ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), True)
                        If G_ERROR = False Then
                            If Not Arguments(i).StartsWith("c(") OrElse ParameterArray.GetUpperBound(0) <> 1 Then
                                MsgLog.AddMessage("Two values are required for the " & Parameters(i) & " option.", SEMessageType.mtError)
                                G_ERROR = True
                            ElseIf Parameters(i) = "sequence" Then
                                NCF.FieldTypeSequence(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            ElseIf Parameters(i) = "normal" Then
                                NCF.FieldTypeNormal(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            Else
                                NCF.FieldTypeUniform(CDbl(ParameterArray(0)), CDbl(ParameterArray(1)))
                            End If
                        End If
                        bCoded = True
                    Case "update"
                        NCF.UpdateField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If TI Is Nothing OrElse TI.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sField = "" Then
                MsgLog.AddMessage("The field name has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bCoded Then
                MsgLog.AddMessage("The field values have not been specified (constant, sequence, repeat, normal or uniform).", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            NCF.InputTableInterface = TI
            NCF.FieldName = sField
            N = NCF.Calculate()

            For i = 0 To NCF.MsgLog.MessageCount - 1
                MsgLog.AddMessage(NCF.MsgLog.MessageText(i), NCF.MsgLog.MessageType(i))
                If NCF.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " records updated.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            TI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Renames "field" of the "in" table to "newfield": the values are copied into a new field of
    ''' the same type and the old field is deleted.
    ''' </summary>
    Private Sub Cmd_fieldrename()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim FO As TTFieldOps = New TTFieldOps
        Dim sField As String = "", sNewField As String = ""
        Dim bDone As Boolean

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified table data source could not be found", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        sField = Arguments(i)
                    Case "newfield"
                        sNewField = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If TI Is Nothing OrElse TI.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FO.InputTableInterface = TI
            bDone = FO.RenameField(sField, sNewField)

            For i = 0 To FO.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FO.MsgLog.MessageText(i), FO.MsgLog.MessageType(i))
                If FO.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If bDone Then
                MsgLog.AddMessage("Field " & sField & " renamed to " & sNewField & ".", SEMessageType.mtMessage)
            Else
                G_ERROR = True
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            TI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' For each row of the "in" table, writes the name of the field that holds the largest value
    ''' into "maxfield" and/or of the one that holds the smallest into "minfield". The fields
    ''' searched are those whose names start with "prefix", or the c(...) list "fields"; with
    ''' "removeprefix" the prefix is left off the names written. "type" is the type of the new
    ''' fields (default STRING).
    ''' </summary>
    Private Sub Cmd_fieldfind()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim FO As TTFieldOps = New TTFieldOps
        Dim sPrefix As String = ""
        Dim bRemovePrefix As Boolean = False
        Dim sMax As String = "", sMin As String = ""
        Dim bDone As Boolean

        Try
            FO.OutputFieldType = esriFieldType.esriFieldTypeString
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified table data source could not be found", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "prefix"
                        sPrefix = Arguments(i)
                        FO.FindFieldPrefix = sPrefix
                    Case "fields"
                        If Arguments(i).StartsWith("c(") Then
                            FO.FindFieldFieldNameArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        Else
                            FO.FindFieldFieldNameArray = New String() {Arguments(i)}
                        End If
                    Case "maxfield"
                        sMax = Arguments(i)
                    Case "minfield"
                        sMin = Arguments(i)
                    Case "type"
                        FO.OutputFieldType = GetFieldTypeFromName(MsgLog, Arguments(i))
                    Case "removeprefix"
                        bRemovePrefix = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If TI Is Nothing OrElse TI.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            FO.InputTableInterface = TI
            If bRemovePrefix Then
                i = sPrefix.Length
            Else
                i = 0
            End If
            bDone = FO.FindField(sMax <> "", sMin <> "", sMax, sMin, i)

            For i = 0 To FO.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FO.MsgLog.MessageText(i), FO.MsgLog.MessageType(i))
                If FO.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If bDone Then
                MsgLog.AddMessage(TI.RowCount & " records updated.", SEMessageType.mtMessage)
            Else
                G_ERROR = True
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            TI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sets "field" (of the given "type", added unless "update" is TRUE) of the "in" table from
    ''' the rules in "file", one per line: where clause -&gt; value.
    ''' </summary>
    Private Sub Cmd_reclassifyrecords()
        Dim i As Integer
        Dim TI As UTTableInterface = Nothing
        Dim RR As TTReclassifyRecords = New TTReclassifyRecords
        Dim sField As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        TI = UICommandUtilities.GetTableInterface(MsgLog, Arguments(i), True, True)
                        If TI Is Nothing OrElse TI.Table Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Specified table data source could not be found", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        sField = Arguments(i)
                    Case "type"
                        RR.FieldType = GetFieldTypeFromName(MsgLog, Arguments(i))
                    Case "update"
                        RR.UpdateField = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case "file"
                        RR.ReclassifyFileName = UICommandUtilities.CheckFullPath(MsgLog, Arguments(i), True)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If TI Is Nothing OrElse TI.Table Is Nothing Then
                MsgLog.AddMessage("The input table has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sField = "" Then
                MsgLog.AddMessage("The field name has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            RR.InputTableInterface = TI
            RR.FieldName = sField
            N = RR.Calculate()

            For i = 0 To RR.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RR.MsgLog.MessageText(i), RR.MsgLog.MessageType(i))
                If RR.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " record values set by the rules.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If TI IsNot Nothing Then TI.ReleaseCOMObjects()
            TI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Copies the features of "in" that match "where" (all of them without it) into "out", which
    ''' is created with the input's geometry type; with "copyfields" FALSE only the shapes are
    ''' copied.
    ''' </summary>
    Private Sub Cmd_copyfeaturedataset()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim FCIOut As UTFeatureClassInterface = Nothing
        Dim CFD As VTCopyFeatureDataset = New VTCopyFeatureDataset
        Dim sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "out"
                        sOut = Arguments(i)
                    Case "where"
                        CFD.WhereClause = Arguments(i)
                    Case "copyfields"
                        CFD.CopyFields = Arguments(i).StartsWith("T") Or Arguments(i).StartsWith("t")
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            ' The output is made with the input's geometry type, so it is opened once the input is
            ' known.
            FCIOut = UICommandUtilities.GetFeatureClassInterface(MsgLog, sOut, FCI.FeatureClass.ShapeType, False, False)
            If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not open output feature data source.", SEMessageType.mtError)
                Exit Sub
            End If

            CFD.InputFeatureClassInterface = FCI
            CFD.OutputFeatureClassInterface = FCIOut
            N = CFD.Calculate()

            For i = 0 To CFD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(CFD.MsgLog.MessageText(i), CFD.MsgLog.MessageType(i))
                If CFD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features copied.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
            If FCIOut IsNot Nothing Then FCIOut.ReleaseCOMObjects()
            FCIOut = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the features of "in" that match "where", which is required.
    ''' </summary>
    Private Sub Cmd_deletefeatures()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim DF As VTDeleteFeatures = New VTDeleteFeatures
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "where"
                        DF.WhereClause = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            DF.InputFeatureClassInterface = FCI
            N = DF.Calculate()

            For i = 0 To DF.MsgLog.MessageCount - 1
                MsgLog.AddMessage(DF.MsgLog.MessageText(i), DF.MsgLog.MessageType(i))
                If DF.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " features deleted.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes one feature data source per unique value of "field" of "in" into the "out" folder
    ''' (or geodatabase), named "prefix" followed by the value.
    ''' </summary>
    Private Sub Cmd_splitdataset()
        Dim i As Integer
        Dim FCI As UTFeatureClassInterface = Nothing
        Dim SD As VTSplitDataset = New VTSplitDataset
        Dim sField As String = "", sOut As String = ""
        Dim N As Integer

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FCI = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If
                    Case "field"
                        sField = Arguments(i)
                    Case "out"
                        ' Left as typed: each output is opened by a name under this location, and
                        ' a name without a drive is resolved against the output working folder.
                        sOut = Arguments(i)
                    Case "prefix"
                        SD.Prefix = Arguments(i)
                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sField = "" Then
                MsgLog.AddMessage("The field name has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sOut = "" Then
                MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            SD.InputFeatureClassInterface = FCI
            SD.OutputWorkspaceLocation = sOut
            N = SD.SplitByUniqueValueField(sField)

            For i = 0 To SD.MsgLog.MessageCount - 1
                MsgLog.AddMessage(SD.MsgLog.MessageText(i), SD.MsgLog.MessageType(i))
                If SD.MsgLog.MessageType(i) = SEMessageType.mtError Then G_ERROR = True
            Next
            If Not G_ERROR Then MsgLog.AddMessage(N & " feature data sources written.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FCI IsNot Nothing Then FCI.ReleaseCOMObjects()
            FCI = Nothing
        End Try
    End Sub

#End Region

End Class
End Namespace
