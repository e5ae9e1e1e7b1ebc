' Runs four interpreter commands: deleting attribute fields from a feature class, converting a
' number between length or area units, reporting a Julian day for a date, and listing the distinct
' values of a field. Each command reads the paired Parameters and Arguments arrays key by key,
' warns on keys it does not know, and then checks its inputs before doing any work. Failures are
' recorded in the shared G_ERROR flag and reported through MsgLog. List-style arguments of the
' form c(...) are parsed into the shared ParameterArray. The two feature-class commands release
' their COM objects in a Finally block so the data source is let go even when an exception
' escapes.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.AOAnalysis

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "File and Data Management"
    ''' <summary>
    ''' Deletes fields in one of four modes: a c(...) list of exact names, "*" for every ordinary
    ''' field, a name with a leading and/or trailing "*" used as a pattern, or a single exact name.
    ''' The "*" and pattern modes skip geometry, GlobalID, GUID and OID fields, so the shape and key
    ''' columns always survive them.
    ''' </summary>
    Private Sub Cmd_deletefield()
        Dim i, j, k As Integer
        Dim DeletedCount As Integer = 0
        Dim FieldName As String = ""
        Dim SingleField As Boolean = False
        ' Starts as an empty interface rather than Nothing so the check after the parsing loop can
        ' read FeatureClass even when no "in" key was given.
        Dim FullCrossTable As UTFeatureClassInterface = New UTFeatureClassInterface
        Dim IsMultifield As Boolean = False
        Dim Loose As Boolean = False
        Dim Tight As Boolean = False

        Try
            For i = 0 To Parameters.GetUpperBound(0)
                Select Case Parameters(i)
                    Case "in"
                        FullCrossTable = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                        ' A source that cannot be opened ends the command at once, before any
                        ' other argument is read.
                        If FullCrossTable Is Nothing OrElse FullCrossTable.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("The specified feature data source could not be found.", SEMessageType.mtError)
                            Exit Sub
                        End If

                    Case "field", "fields", "fld", "flds"
                        ' A c(...) value switches to list mode for good; a later plain "field"
                        ' value still sets FieldName, but IsMultifield stays True, so the list is
                        ' what gets used.
                        If Arguments(i).StartsWith("c(") Then
                            ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                            IsMultifield = True
                        Else
                            FieldName = Arguments(i)
                        End If

                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If FullCrossTable.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' Any error recorded so far stops the command before a single field is touched.
            If G_ERROR = True Then Exit Sub

            Try
                If IsMultifield = True Then
                    ' List mode: each name is looked up on its own. A missing name is logged and
                    ' flagged, but the loop goes on to the remaining names.
                    For i = 0 To ParameterArray.GetUpperBound(0)
                        FieldName = ParameterArray(i)

                        j = FullCrossTable.FeatureClass.FindField(FieldName)
                        If j = -1 Then
                            MsgLog.AddMessage("The specified field could not be found: " & FieldName, SEMessageType.mtError)
                            G_ERROR = True
                        Else
                            ' FindField gives the index, but DeleteField needs the IField object,
                            ' so the field is fetched from the Fields collection by that index.
                            FullCrossTable.FeatureClass.DeleteField(FullCrossTable.FeatureClass.Fields.Field(j))

                            ' The name is looked up again after deletion, and a field counts as
                            ' deleted only if it can no longer be found.
                            j = FullCrossTable.FeatureClass.FindField(FieldName)
                            If j <> -1 Then
                                MsgLog.AddMessage("The specified field was found, but could not be deleted: " & FieldName, SEMessageType.mtError)
                                G_ERROR = True
                            Else
                                DeletedCount = DeletedCount + 1
                            End If
                        End If
                    Next

                Else

                    ' "*" removes every field whose type is not in the protected set.
                    If FieldName = "*" Then
                        k = FullCrossTable.FeatureClass.Fields.FieldCount - 1
                        For i = 0 To k
                            ' Walks the indices from last to first because deleting field j shifts
                            ' the positions of the fields after it; going backwards leaves every
                            ' lower index still valid. With 5 fields, k = 4 and j visits 4, 3, 2,
                            ' 1, 0.
                            j = k - i
                            If (FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGeometry _
                                    Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGlobalID _
                                    Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGUID _
                                    Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeOID) = False Then

                                ' In debug mode a failed deletion is shown and the loop goes on to
                                ' the next field. Otherwise the exception is rethrown to the outer
                                ' handlers and the remaining fields are left alone.
                                Try
                                    FullCrossTable.FeatureClass.DeleteField(FullCrossTable.FeatureClass.Fields.Field(j))
                                    DeletedCount = DeletedCount + 1
                                Catch ex As Exception
                                    G_ERROR = True
                                    If G_DEBUG = True Then
                                        ShowErrorMessage(ex)
                                    Else
                                        Throw
                                    End If
                                End Try
                            End If
                        Next

                    Else

                        ' A leading "*" sets Loose and a trailing "*" sets Tight, and both are
                        ' stripped off. "*pop" keeps names ending in "pop", "pop*" keeps names
                        ' starting with "pop", and "*pop*" sets both flags and keeps names
                        ' containing "pop". The .NET string tests used here are case-sensitive.
                        If FieldName.StartsWith("*") = True Then
                            FieldName = FieldName.Substring(1)
                            SingleField = True
                            Loose = True
                        End If

                        If FieldName.EndsWith("*") = True Then
                            FieldName = FieldName.Substring(0, FieldName.Length - 1)
                            SingleField = True
                            Tight = True
                        End If

                        ' A value of "**" reduces to an empty pattern with both flags set.
                        ' IndexOf("") returns 0, so that pattern matches every non-protected
                        ' field.
                        If SingleField = True Then
                            ' Only the leading "*" was given, so this is a suffix match, again
                            ' scanned from the last field down so deletions do not shift unvisited
                            ' indices.
                            If Loose = True And Tight = False Then
                                k = FullCrossTable.FeatureClass.Fields.FieldCount - 1
                                For i = 0 To k
                                    j = k - i
                                    If (FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGeometry _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGlobalID _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGUID _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeOID) = False Then

                                        If FullCrossTable.FeatureClass.Fields.Field(j).Name.EndsWith(FieldName) = True Then
                                            FullCrossTable.FeatureClass.DeleteField(FullCrossTable.FeatureClass.Fields.Field(j))
                                            DeletedCount = DeletedCount + 1
                                        End If
                                    End If
                                Next

                            ElseIf Tight = True And Loose = False Then
                                k = FullCrossTable.FeatureClass.Fields.FieldCount - 1
                                ' VB evaluates the For bound once at loop start, so this bound
                                ' equals k even as fields are deleted inside the loop.
                                For i = 0 To FullCrossTable.FeatureClass.Fields.FieldCount - 1
                                    j = k - i
                                    If (FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGeometry _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGlobalID _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGUID _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeOID) = False Then

                                        If FullCrossTable.FeatureClass.Fields.Field(j).Name.StartsWith(FieldName) = True Then
                                            FullCrossTable.FeatureClass.DeleteField(FullCrossTable.FeatureClass.Fields.Field(j))
                                            DeletedCount = DeletedCount + 1
                                        End If
                                    End If
                                Next

                            Else
                                k = FullCrossTable.FeatureClass.Fields.FieldCount - 1
                                ' Both wildcards were given, so this is a substring match; it uses
                                ' the same backward walk and bound behaviour as the two cases
                                ' above.
                                For i = 0 To FullCrossTable.FeatureClass.Fields.FieldCount - 1
                                    j = k - i
                                    If (FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGeometry _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGlobalID _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeGUID _
                                            Or FullCrossTable.FeatureClass.Fields.Field(j).Type = esriFieldType.esriFieldTypeOID) = False Then

                                        If FullCrossTable.FeatureClass.Fields.Field(j).Name.IndexOf(FieldName) > -1 Then
                                            FullCrossTable.FeatureClass.DeleteField(FullCrossTable.FeatureClass.Fields.Field(j))
                                            DeletedCount = DeletedCount + 1
                                        End If
                                    End If
                                Next

                            End If
                        Else
                            ' Exact-name mode works like one pass of the list mode above: look up,
                            ' delete, then confirm with a second lookup.
                            j = FullCrossTable.FeatureClass.FindField(FieldName)
                            If j = -1 Then
                                MsgLog.AddMessage("The specified field could not be found: " & FieldName, SEMessageType.mtError)
                                G_ERROR = True
                            Else
                                FullCrossTable.FeatureClass.DeleteField(FullCrossTable.FeatureClass.Fields.Field(j))

                                j = FullCrossTable.FeatureClass.FindField(FieldName)
                                If j <> -1 Then
                                    MsgLog.AddMessage("The specified field was found, but could not be deleted: " & FieldName, SEMessageType.mtError)
                                    G_ERROR = True
                                Else
                                    DeletedCount = DeletedCount + 1
                                End If
                            End If

                        End If
                    End If

                End If

                ' Close is reached only when every deletion succeeded; ReleaseCOMObjects in the
                ' Finally runs either way.
                FullCrossTable.Close()

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            End Try

            ' The count is reported only when nothing failed, so a single missing name in list
            ' mode hides the count of the fields that were removed.
            If G_ERROR = False Then MsgLog.AddMessage(DeletedCount & " fields deleted.", SEMessageType.mtMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If FullCrossTable Is Nothing = False Then FullCrossTable.ReleaseCOMObjects()
            FullCrossTable = Nothing
        End Try
    End Sub

#End Region

#Region "General Utilities"
    ''' <summary>
    ''' Converts one value from a source unit into one or more target units. The "units" argument
    ''' must be c(source, target1, target2, ...); each target adds one "value SOURCE = result
    ''' TARGET" line to a single message.
    ''' </summary>
    Private Sub Cmd_convertunits()
        Dim AreaConversion As Boolean = False
        Dim UnitsGiven As Boolean = False
        Dim BaseValue As Double
        ' ToUnits holds the normalized name of the source unit, and ToListUnits holds the current
        ' target.
        Dim FromUnits, ToUnits, ToListUnits, BaseString, MessageString As String
        Dim i As Integer

        Dim Converter As UTUnitConverter = New UTUnitConverter

        'Interpret the input parameters
        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "value"
                    ' IsNumeric and CDbl both parse using the current culture's number format.
                    If IsNumeric(Arguments(i)) = True Then
                        BaseValue = CDbl(Arguments(i))
                    Else
                        MsgLog.AddMessage("The specified value is not numeric: " & Arguments(i), SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "units"
                    ' A bare unit name is rejected, because at least a source and a target are
                    ' needed.
                    If Arguments(i).StartsWith("c(") Then
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        UnitsGiven = True
                    Else
                        MsgLog.AddMessage("Both the from and to units must be specified.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next

        ' No check exists for the "value" key, so if it is missing BaseValue stays 0 and the
        ' conversion runs on zero.
        If UnitsGiven = False Then
            MsgLog.AddMessage("Both the from and to units must be specified.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If G_ERROR = True Then Exit Sub

        'Check the "from" units
        ToUnits = ""
        ToListUnits = ""
        BaseString = ""
        MessageString = ""

        FromUnits = ParameterArray(0)
        FromUnits = FromUnits.ToUpper

        ' Maps abbreviations such as "KM", "FT^2" or "A" to one full upper-case name, and records
        ' whether the source is an area unit. An unknown source sets G_ERROR without exiting; the
        ' check at the end then suppresses the output.
        Select Case FromUnits
            Case "METERS", "M"
                ToUnits = "METERS"
            Case "FEET", "FT"
                ToUnits = "FEET"
            Case "KILOMETERS", "KM"
                ToUnits = "KILOMETERS"
            Case "MILES", "MI"
                ToUnits = "MILES"

            Case "METERS SQUARED", "M^2", "M2"
                ToUnits = "METERS SQUARED"
                AreaConversion = True
            Case "FEET SQUARED", "FT^2", "FT2"
                ToUnits = "FEET SQUARED"
                AreaConversion = True
            Case "KILOMETERS SQUARED", "KM^2", "KM2"
                ToUnits = "KILOMETERS SQUARED"
                AreaConversion = True
            Case "MILES SQUARED", "MI^2", "MI2"
                ToUnits = "MILES SQUARED"
                AreaConversion = True

            Case "HECTARES", "H"
                ToUnits = "HECTARES"
                AreaConversion = True
            Case "ACRES", "A"
                ToUnits = "ACRES"
                AreaConversion = True

            Case Else
                MsgLog.AddMessage("Units not recognized: " & FromUnits, SEMessageType.mtError)
                G_ERROR = True
        End Select

        ' For value 2.5 and units c(km, mi) this prefix is "2.5 KILOMETERS = ", and the loop
        ' appends the converted number and " MILES<br>".
        BaseString = BaseValue.ToString & " " & ToUnits & " = "

        'Convert the value to the specified unit(s)
        For i = 1 To ParameterArray.GetUpperBound(0)
            FromUnits = ParameterArray(i)
            FromUnits = FromUnits.ToUpper

            Select Case FromUnits
                Case "METERS", "M"
                    ToListUnits = "METERS"
                    ' Every target must have the same dimension as the source; one mismatch aborts
                    ' the whole command and discards any lines already built.
                    If AreaConversion = True Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "FEET", "FT"
                    ToListUnits = "FEET"
                    If AreaConversion = True Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "KILOMETERS", "KM"
                    ToListUnits = "KILOMETERS"
                    If AreaConversion = True Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "MILES", "MI"
                    ToListUnits = "MILES"
                    If AreaConversion = True Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "METERS SQUARED", "M^2", "M2"
                    ToListUnits = "METERS SQUARED"
                    If AreaConversion = False Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "FEET SQUARED", "FT^2", "FT2"
                    ToListUnits = "FEET SQUARED"
                    If AreaConversion = False Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "KILOMETERS SQUARED", "KM^2", "KM2"
                    ToListUnits = "KILOMETERS SQUARED"
                    If AreaConversion = False Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "MILES SQUARED", "MI^2", "MI2"
                    ToListUnits = "MILES SQUARED"
                    If AreaConversion = False Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "HECTARES", "H"
                    ToListUnits = "HECTARES"
                    If AreaConversion = False Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case "ACRES", "A"
                    ToListUnits = "ACRES"
                    If AreaConversion = False Then
                        MsgLog.AddMessage("Cannot convert between area and length units.", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case Else
                    MsgLog.AddMessage("Units not recognized: " & FromUnits, SEMessageType.mtError)
                    G_ERROR = True
                    Exit Sub
            End Select

            ' The converter is set up again for each target, always with the same source unit.
            If AreaConversion = True Then
                Converter.SetAreaUnits(ToUnits, ToListUnits)
            Else
                Converter.SetLengthUnits(ToUnits, ToListUnits)
            End If

            If AreaConversion = True Then
                ' Results pile up in MessageString, separated by "<br>", and are logged once after
                ' the loop.
                MessageString = MessageString & BaseString & Converter.ConvertArea(BaseValue) & " " & ToListUnits & "<br>"
            Else
                MessageString = MessageString & BaseString & Converter.ConvertLength(BaseValue) & " " & ToListUnits & "<br>"
            End If

        Next

        If G_ERROR = False Then
            MsgLog.AddMessage(MessageString, SEMessageType.mtMessage)
        End If
    End Sub
#End Region

#Region "Date and Time"

    ''' <summary>
    ''' Reads a "date" argument and reports the Julian day that GetJulianDate computes for it.
    ''' </summary>
    Private Sub Cmd_julian()
        Dim i As Integer = 0
        Dim JulianDay As Integer
        ' If no "date" key is given, InputDate keeps the default Date value and that is what gets
        ' converted.
        Dim InputDate As Date

        'Interpret the input parameters
        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "date"
                    ' IsDate and CDate parse the text using the current culture's date formats.
                    If IsDate(Arguments(i)) = True Then
                        InputDate = CDate(Arguments(i))
                    Else
                        MsgLog.AddMessage("The specified value could not be interpreted as a date: " & Arguments(i), SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If

                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next
        If G_ERROR = True Then Exit Sub

        JulianDay = GetJulianDate(InputDate)
        ' GetJulianDate signals failure by returning -1.
        If JulianDay = -1 Then
            MsgLog.AddMessage("The Julian day could not be calculated.", SEMessageType.mtError)
            G_ERROR = True
        Else
            MsgLog.AddMessage(InputDate.ToLongDateString & " is Julian day " & JulianDay, SEMessageType.mtMessage)
        End If
    End Sub


#End Region

#Region "Statistics"
    ''' <summary>
    ''' Lists the distinct values of one field in a feature class. It logs them either as an R
    ''' vector assignment or as one value per line, and always stores a c(...) list in Vars under
    ''' VariableName so later commands can use it.
    ''' </summary>
    Private Sub Cmd_uniquevalues()
        Dim JoinTableIndex As Integer
        Dim FieldName As String = ""
        Dim IsNumericList As Boolean
        Dim VariableName As String
        Dim InputVectorInt As UTFeatureClassInterface = Nothing
        Dim FullGroupList, UniqueMessage As String
        Dim MinimumRecords As Integer
        Dim UseMinRecs As Boolean
        Dim IsRform As Boolean
        Dim MyArray() As String
        Dim WhereClause As String = ""

        'Interpret the input parameters
        IsRform = False
        VariableName = "uniquevalues"
        MinimumRecords = 1
        UseMinRecs = False

        Try
            ' JoinTableIndex is only a loop counter here and is reused for every later loop in
            ' this method.
            For JoinTableIndex = 0 To Parameters.GetUpperBound(0)

                Select Case Parameters(JoinTableIndex)
                    Case "in"

                        InputVectorInt = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(JoinTableIndex), esriGeometryType.esriGeometryAny, True, True)
                        If InputVectorInt Is Nothing OrElse InputVectorInt.FeatureClass Is Nothing Then
                            G_ERROR = True
                            MsgLog.AddMessage("Could not open input feature data source", SEMessageType.mtError)
                            Exit Sub
                        End If

                    Case "field"
                        FieldName = Arguments(JoinTableIndex)
                    Case "rformat"
                        ' Any argument starting with "T" or "t", such as "true" or "T", turns on R
                        ' format; anything else leaves it off.
                        If Arguments(JoinTableIndex).StartsWith("T") Or Arguments(JoinTableIndex).StartsWith("t") Then
                            IsRform = True
                        End If
                    Case "variablename"
                        VariableName = Arguments(JoinTableIndex)
                    Case "field"
                        FieldName = Arguments(JoinTableIndex)
                    Case "minimumrecords"
                        ' CInt throws on text that is not numeric, and the outer handler catches
                        ' the exception.
                        MinimumRecords = CInt(Arguments(JoinTableIndex))
                        UseMinRecs = True

                    Case Else
                        MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(JoinTableIndex) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
                End Select
            Next

            If InputVectorInt Is Nothing OrElse InputVectorInt.FeatureClass Is Nothing Then
                MsgLog.AddMessage("The input feature source has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If FieldName = "" Then
                MsgLog.AddMessage("The field name has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If G_ERROR = True Then Exit Sub

            MyArray = Nothing
            FullGroupList = ""
            UniqueMessage = ""

            Try
                If WhereClause <> "" Then
                    InputVectorInt.WhereClause = WhereClause
                    MsgLog.AddMessage("WHERE clause: " & WhereClause, SEMessageType.mtInformation)
                End If

                ' Without a "minimumrecords" key, 0 is passed as the threshold.
                If UseMinRecs = True Then
                    MyArray = Utilities.VectorUniqueValues(InputVectorInt, FieldName, MinimumRecords)
                Else
                    MyArray = Utilities.VectorUniqueValues(InputVectorInt, FieldName, 0)
                End If

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            End Try

            ' A null or empty result counts as failure, so every branch below can read MyArray(0)
            ' safely.
            If MyArray Is Nothing OrElse MyArray.GetUpperBound(0) < 0 Then
                MsgLog.AddMessage("Could not acquire unique values for the specified field.", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If

            If IsRform = True Then
                'Check if any of the values contain non-numeric text
                IsNumericList = True
                ' The values are quoted only when at least one is not numeric, and then all of
                ' them are quoted: {"1","2"} gives values <- c(1, 2), while {"a","1"} gives values
                ' <- c("a", "1").
                For JoinTableIndex = 0 To MyArray.GetUpperBound(0)
                    If IsNumeric(MyArray(JoinTableIndex)) = False Then
                        IsNumericList = False
                        Exit For
                    End If
                Next

                If IsNumericList = True Then
                    FullGroupList = MyArray(0)
                    For JoinTableIndex = 1 To MyArray.GetUpperBound(0)
                        FullGroupList = FullGroupList & ", " & MyArray(JoinTableIndex)
                    Next
                Else
                    FullGroupList = """" & MyArray(0) & """"
                    For JoinTableIndex = 1 To MyArray.GetUpperBound(0)
                        FullGroupList = FullGroupList & ", " & """" & MyArray(JoinTableIndex) & """"
                    Next
                End If

                MsgLog.AddMessage("values <- c(" & FullGroupList & ")", SEMessageType.mtPlainText)

            Else
                'Enumerate all the individual values in symbolic format
                For JoinTableIndex = 0 To MyArray.GetUpperBound(0)
                    ' An empty string and a single space would print as nothing, so they are shown
                    ' as visible markers instead.
                    If MyArray(JoinTableIndex) = "" Then
                        FullGroupList = FullGroupList & "--NOTHING--<br>"
                    ElseIf MyArray(JoinTableIndex) = " " Then
                        FullGroupList = FullGroupList & "--SPACE--<br>"
                    Else
                        FullGroupList = FullGroupList & MyArray(JoinTableIndex) & "<br>"
                    End If
                Next
                ' GetUpperBound(0) + 1 is the number of values, so three values report "(3 unique
                ' values)".
                MsgLog.AddMessage(FullGroupList & "(" & CStr(MyArray.GetUpperBound(0) + 1) & " unique values)", SEMessageType.mtPlainText)
            End If

            ' The stored list is never quoted, whatever the output format, so {"a","b"} is stored
            ' as "c(a, b)". Substring drops the trailing ", " that the loop leaves behind.
            UniqueMessage = "c("
            For JoinTableIndex = 0 To MyArray.GetUpperBound(0)
                UniqueMessage = UniqueMessage & MyArray(JoinTableIndex) & ", "
            Next
            UniqueMessage = UniqueMessage.Substring(0, UniqueMessage.Length - 2) & ")"

            Vars.Add(VariableName, UniqueMessage)

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' Runs on every exit path after the source was opened, including the early exits and
            ' rethrown exceptions.
            If InputVectorInt Is Nothing = False Then InputVectorInt.ReleaseCOMObjects()
            InputVectorInt = Nothing
        End Try
    End Sub


#End Region

End Class
End Namespace
