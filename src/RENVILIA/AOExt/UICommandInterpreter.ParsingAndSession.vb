' Turns a command string such as cmd(in="a.shp", n=5) into the parallel Parameters and Arguments
' arrays, sends queued MsgLog messages and R results to the command form, and runs the generic
' commands. Those commands set the working directories, set the spatial reference, run R code and
' load feature class fields into R. ParseParameters fills Parameters, Arguments and ParameterCnt,
' and Cmd_setwd and Cmd_RLoadData read them by index. Messages pile up in MsgLog until
' WriteMessages writes and clears them. G_ERROR is the shared failure flag: parsing and the
' commands set it, and Cmd_R refuses to run once it is set.
Imports GardaTia.RENVILIA.AOAnalysis
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOExt
Partial Friend Class UICommandInterpreter

#Region "Command processing functionality"

    ''' <summary>
    ''' Scans the text after the first "(" one character at a time, tracking double quotes so that
    ''' "=", "," and ")" inside a string do not split anything. Trace for cmd(in="a.shp", n=5):
    ''' Parameters becomes {"in","n"}, Arguments becomes {"a.shp","5"} and ParameterCnt is 2.
    ''' </summary>
    Private Sub ParseParameters(ByVal s As String)
        Dim i, k As Integer
        Dim InString As Boolean
        Dim Expr As String = ""
        Dim ParameterVal As String
        InString = False
        ParameterVal = ""
        Try
            ' 51 slots are reserved up front. A 52nd parameter raises an index exception, which
            ' the Catch below turns into G_ERROR before rethrowing.
            ReDim Parameters(50)
            ReDim Arguments(50)
            ParameterCnt = 0
            ' An empty call leaves zero-length arrays and a count of 0, so loops up to
            ' GetUpperBound(0), which is -1, do not run.
            If s.EndsWith("()") Then
                ReDim Parameters(-1)
                ReDim Arguments(-1)
                Exit Sub
            End If
            'dig out parameter calls and arguements
            If s.IndexOf("(") = -1 OrElse s.IndexOf(")") = -1 OrElse s.IndexOf("=") = -1 Then
                ' If any of "(", ")" or "=" is absent, only this message is logged and no name is
                ' read.
                MsgLog.AddMessage("The command does not appear to be correctly formatted. Please check the syntax.", SEMessageType.mtError)
                Exit Sub
            End If
            ' Expr runs from after the first "(" to the end, so it keeps the closing ")", which
            ' ends the last argument. For cmd(a=1) Expr is a=1).
            Expr = s.Substring(s.IndexOf("(") + 1, s.Length - 1 - s.IndexOf("("))
            i = 0
            ' Each pass reads one name=value pair. i marks where the name starts. k begins at 0,
            ' its default, and later sits on the separator that ended the previous argument.
            Do While i < Expr.Length
                'first get the parameter name
                Do While Not (Expr.Substring(k, 1) = "=" And Not (InString))
                    k = k + 1
                    If k > Expr.Length - 1 Then
                        MsgLog.AddMessage("Incorrectly formulated expression; command cannot be interpreted", SEMessageType.mtError)
                        G_ERROR = True

                        Exit Sub
                    End If
                    If Expr.Substring(k, 1) = Chr(34) Then
                        InString = Not (InString)
                    End If
                Loop
                ' Trim removes the space that follows a comma, so in=..., n=... gives the name
                ' "n".
                Parameters(ParameterCnt) = Expr.Substring(i, k - i).Trim

                'now get the parameter argument
                i = k + 1
                ' Quote state is reset so that an unbalanced quote in a name does not carry into
                ' the argument scan.
                InString = False
                Dim openBracketCount As Integer = 0
                ' The argument ends at a "," or ")" that is outside quotes and at bracket depth
                ' zero. For c(1,2), the "(" raises the depth to 1, so the inner "," and ")" are
                ' passed over. That ")" drops the depth back to 0, and the separator after it ends
                ' the argument.
                Do While Not ((Expr.Substring(k, 1) = ")" Or Expr.Substring(k, 1) = ",") And Not (InString) And openBracketCount = 0)
                    ' brackets are not allowed unless the user is calling to function
                    If Expr.Substring(k, 1) = Chr(40) AndAlso Not (InString) Then
                        openBracketCount = openBracketCount + 1
                    End If
                    If Expr.Substring(k, 1) = Chr(41) AndAlso Not (InString) Then
                        openBracketCount = openBracketCount - 1
                    End If
                    k = k + 1
                    If k > Expr.Length - 1 Then
                        MsgLog.AddMessage("Incorrectly formulated expression; command cannot be interpreted", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    End If
                    If Expr.Substring(k, 1) = Chr(34) Then
                        InString = Not (InString)
                    End If
                Loop
                ParameterVal = Expr.Substring(i, k - i).Trim
                ' A quoted literal loses only its outer quotes, so "a.shp" is stored as a.shp.
                If ParameterVal.StartsWith(Chr(34)) And ParameterVal.EndsWith(Chr(34)) Then
                    'strip out the quotes if it is a string. Note the UI translates any variables it comes across back to strings
                    'with quotes in place for the kernal so the kernal can expect strings to have quotes in place by default
                    ParameterVal = ParameterVal.Substring(1, ParameterVal.Length - 2)
                ElseIf ParameterVal.ToUpper = "T" Or ParameterVal.ToUpper = "TRUE" Or ParameterVal.ToUpper = "F" Or ParameterVal.ToUpper = "FALSE" Then
                    ' Boolean spellings are uppercased, so "true" is stored as TRUE and "f" as F.
                    ParameterVal = ParameterVal.ToUpper
                ElseIf IsNumeric(ParameterVal) = False And Not (ParameterVal.StartsWith("c(")) Then
                    'variable quoted names need to be expanded
                    Dim sResolvedVariable As String = ""
                    ' Any other non-numeric token that is not a c( array is treated as a variable
                    ' name and looked up in Vars. An empty or blank result means the name is
                    ' unknown. c( arrays stay raw for UICommandUtilities.ParseParameterArray to
                    ' split later.
                    sResolvedVariable = Vars.GetValue(ParameterVal).Trim
                    If sResolvedVariable = "" Then
                        'if resolved variable is an empty string, then it is unresolvable
                        MsgLog.AddMessage("Variable name could not be resolved (" & ParameterVal & ") or quotes were omitted when providing a text parameter; command cannot be interpreted", SEMessageType.mtError)
                        G_ERROR = True
                        Exit Sub
                    Else
                        ' A resolved string value loses its quotes the same way a literal does.
                        If sResolvedVariable.StartsWith(Chr(34)) And sResolvedVariable.EndsWith(Chr(34)) Then
                            'strip out the quotes if it is a string. Note the UI translates any variables it comes across back to strings
                            'with quotes in place for the kernal so the kernal can expect strings to have quotes in place by default
                            sResolvedVariable = sResolvedVariable.Substring(1, sResolvedVariable.Length - 2)
                        End If
                        ParameterVal = sResolvedVariable
                    End If
                End If
                ' Names and values share the same index, and every command depends on that
                ' pairing.
                Arguments(ParameterCnt) = ParameterVal

                ParameterCnt = ParameterCnt + 1
                ' i moves past the separator. When that separator is the final ")", i equals
                ' Expr.Length and the outer loop ends.
                i = k + 1
            Loop

            'trim the parameter and arguemnt arrays 
            ReDim Preserve Parameters(ParameterCnt - 1)
            ' After this, GetUpperBound(0) on either array equals ParameterCnt - 1.
            ReDim Preserve Arguments(ParameterCnt - 1)
        Catch ex As Exception
            ' Any exception, including parameter overflow, sets G_ERROR before it is rethrown to
            ' the caller.
            G_ERROR = True
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Writes each queued message with its type and time through the command form's OutputWriter,
    ''' then empties the log.
    ''' </summary>
    Friend Sub WriteMessages(ByRef MessageLog As UTMessageLog)
        ' Silent mode returns before Reset, so the messages stay queued.
        If G_SILENT = True Then Exit Sub
        If Not G_GUI_CMDFRM Is Nothing Then
            Dim i As Integer
            For i = 0 To MessageLog.MessageCount
                G_GUI_CMDFRM.OutputWriter.Write(MessageLog.MessageText(i), MessageLog.MessageType(i), MessageLog.MessageTime(i))
            Next i
        End If
        ' The log is cleared even when no command form exists, so the messages are then dropped.
        MessageLog.Reset()
    End Sub

    ''' <summary>
    ''' Appends the current time to an optional caption, separated by a &lt;br&gt; break, and
    ''' flushes it at once.
    ''' </summary>
    Friend Sub WriteCurrentTime(ByVal sMsg As String)
        If sMsg = "" Then
            MsgLog.AddMessage("Time: " & CStr(Now), SEMessageType.mtPlainText)
        Else
            MsgLog.AddMessage(sMsg & "<br>Time: " & CStr(Now), SEMessageType.mtPlainText)
        End If
        WriteMessages(MsgLog)
    End Sub

    ''' <summary>
    ''' Queues scalars and strings as result messages. Numeric arrays of Double or Int32 go to the
    ''' OutputWriter. Other arrays get only a notice.
    ''' </summary>
    Friend Sub RWriteResult(ByVal obj As Object)
        If G_SILENT Then Exit Sub
        ' IsNumeric also accepts numeric strings, so "3" takes this branch. The text logged is the
        ' same either way.
        If IsNumeric(obj) Then
            MsgLog.AddMessage(obj.ToString(), SEMessageType.mtResult)
        ElseIf TypeOf (obj) Is String Then
            MsgLog.AddMessage(CType(obj, String), SEMessageType.mtResult)
        ElseIf TypeOf (obj) Is Array Then
            ' This notice is queued for every array, whatever its shape.
            MsgLog.AddMessage("The result of this expression is an array and will not be displayed here.", SEMessageType.mtResult)
            Dim ar As Array = CType(obj, Array)
            If ar.Rank = 1 Then 'array
                ' The element type is judged from the first element alone, so the array must have
                ' at least one element.
                If IsNumeric(ar(0)) Then
                    ' Flushing first puts the notice ahead of the 1-D listing.
                    WriteMessages(MsgLog)
                    If TypeOf (ar(0)) Is Double Then
                        G_GUI_CMDFRM.OutputWriter.WriteArrayDbl_1xN(CType(ar, Double()))
                    ElseIf TypeOf (ar(0)) Is Int32 Then
                        G_GUI_CMDFRM.OutputWriter.WriteArrayInt32_1xN(CType(ar, Int32()))
                    End If
                Else
                    If TypeOf (ar(0)) Is String Then
                        MsgLog.AddMessage("The result of this expression is a string array and will not be displayed here.", SEMessageType.mtResult)
                    ElseIf TypeOf (ar(0)) Is Array Then
                        MsgLog.AddMessage("The result of this expression is an array of arrays and will not be displayed here.", SEMessageType.mtResult)
                    End If
                End If
            ElseIf ar.Rank = 2 Then 'two dimensional array
                ' Only 2-D numeric arrays whose second dimension has exactly two entries (upper
                ' bound 1) are written. For example, Double(9,1), which is 10 by 2.
                If IsNumeric(ar(0, 0)) And ar.GetUpperBound(1) = 1 Then
                    If TypeOf (ar(0, 0)) Is Double Then
                        G_GUI_CMDFRM.OutputWriter.WriteArrayDbl_2xN(CType(ar, Double(,)))
                    ElseIf TypeOf (ar(0, 0)) Is Int32 Then
                        G_GUI_CMDFRM.OutputWriter.WriteArrayInt32_2xN(CType(ar, Int32(,)))
                    End If
                    ' Here the flush comes after the array, so the notice follows the 2-D listing.
                    WriteMessages(MsgLog)
                Else
                    ' Non-numeric or wider 2-D arrays only queue text. That text appears at the
                    ' next WriteMessages call.
                    If TypeOf (ar(0, 0)) Is Array Then
                        MsgLog.AddMessage("The result of this expression is an array of arrays and will not be displayed here.", SEMessageType.mtResult)
                    ElseIf TypeOf (ar(0, 0)) Is String Then
                    End If
                End If
            End If
        End If
    End Sub
#End Region

#Region "Generic commands"

    ''' <summary>
    ''' Sets the current working directory on the application drive to the
    ''' specified value
    ''' </summary>
    ''' <remarks>Default working directories must be set to enable running
    ''' tools without specifying a path to files. The file extension must be
    ''' specified.</remarks>
    Friend Sub Cmd_setwd()
        ' Handles in, out and all in the order given. A later parameter overrides an earlier one
        ' that set the same directory.
        Dim i As Integer
        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "in"
                    If IO.Directory.Exists(Arguments(i)) Then
                        ' The path is stored without a trailing backslash, so C:\data\ becomes
                        ' C:\data.
                        If Arguments(i).EndsWith("\") Then
                            G_WDIn = Arguments(i).Substring(0, Arguments(i).Length - 1)
                        Else
                            G_WDIn = Arguments(i)
                        End If
                    Else
                        ' A missing directory is created, then checked again. The global changes
                        ' only if the directory now exists.
                        IO.Directory.CreateDirectory(Arguments(i))
                        If IO.Directory.Exists(Arguments(i)) = True Then
                            MsgLog.AddMessage("The specified input working directory did not exist so was created.", SEMessageType.mtInformation)
                            If Arguments(i).EndsWith("\") Then
                                G_WDIn = Arguments(i).Substring(0, Arguments(i).Length - 1)
                            Else
                                G_WDIn = Arguments(i)
                            End If
                        Else
                            MsgLog.AddMessage("The specified directory does not exist and could not be created. The default input working directory has not been changed.", SEMessageType.mtError)
                        End If
                    End If
                Case "out"
                    If IO.Directory.Exists(Arguments(i)) Then
                        If Arguments(i).EndsWith("\") Then
                            G_WDOut = Arguments(i).Substring(0, Arguments(i).Length - 1)
                        Else
                            G_WDOut = Arguments(i)
                        End If
                    Else
                        IO.Directory.CreateDirectory(Arguments(i))
                        If IO.Directory.Exists(Arguments(i)) = True Then
                            MsgLog.AddMessage("The specified output working directory did not exist so was created.", SEMessageType.mtInformation)
                            If Arguments(i).EndsWith("\") Then
                                G_WDOut = Arguments(i).Substring(0, Arguments(i).Length - 1)
                            Else
                                G_WDOut = Arguments(i)
                            End If
                        Else
                            MsgLog.AddMessage("The specified directory does not exist and could not be created. The default output working directory has not been changed.", SEMessageType.mtError)
                        End If
                    End If
                ' all points both the input and output directories at the same path.
                Case "all"
                    If IO.Directory.Exists(Arguments(i)) Then
                        If Arguments(i).EndsWith("\") Then
                            G_WDIn = Arguments(i).Substring(0, Arguments(i).Length - 1)
                            G_WDOut = G_WDIn
                        Else
                            G_WDIn = Arguments(i)
                            G_WDOut = G_WDIn
                        End If
                    Else
                        IO.Directory.CreateDirectory(Arguments(i))
                        If IO.Directory.Exists(Arguments(i)) = True Then
                            MsgLog.AddMessage("The specified working directory did not exist so was created.", SEMessageType.mtInformation)
                            If Arguments(i).EndsWith("\") Then
                                G_WDIn = Arguments(i).Substring(0, Arguments(i).Length - 1)
                                G_WDOut = G_WDIn
                            Else
                                G_WDIn = Arguments(i)
                                G_WDOut = G_WDIn
                            End If
                        Else
                            MsgLog.AddMessage("The specified directory does not exist and could not be created. The default input and output working directories have not been changed.", SEMessageType.mtError)
                        End If
                    End If
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
            ' Both directories are reported after every parameter, so a call with two parameters
            ' prints the pair twice.
            If G_WDIn = "" OrElse G_WDIn.Length = 0 Then
                MsgLog.AddMessage("Current input working directory:<br>NONE", SEMessageType.mtMessage)
            Else
                MsgLog.AddMessage("Current input working directory:<br>" & G_WDIn, SEMessageType.mtMessage)
            End If
            If G_WDOut = "" OrElse G_WDOut.Length = 0 Then
                MsgLog.AddMessage("Current output working directory:<br>NONE", SEMessageType.mtMessage)
            Else
                MsgLog.AddMessage("Current output working directory:<br>" & G_WDOut, SEMessageType.mtMessage)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Sets the spatial reference system for the analysis engine
    ''' that dictates the units to be used in analysis
    ''' </summary>
    ''' 
    Friend Sub Cmd_setsr()
        ' No parameters are read. Each call rebuilds G_SR from the fixed projection file path
        ' below, replacing the previous spatial reference.
        Dim SpatialRefFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory3 = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
        G_SR = SpatialRefFact.CreateESRISpatialReferenceFromPRJFile("C:\Program Files\ArcGIS\Coordinate Systems\Projected Coordinate Systems\Utm\Wgs 1984\WGS 1984 UTM Zone 30N.prj")
        ' Sets the XY domain to 0 to 1,000,000 on x and 0 to 10,000,000 on y, the full span of
        ' northern UTM coordinates, replacing the domain read from the file.
        G_SR.SetDomain(0, 1000000.0, 0, 10000000.0)
    End Sub

    ''' <summary>
    ''' Runs the R expression directly through the R.NET API
    ''' </summary>
    ''' 
    Friend Sub Cmd_R(ByVal cmd As String)
        ' Sends cmd to R unchanged through G_RI and logs any console output that R produced.
        Dim tempResult As Object = Nothing
        ' A parse or earlier command error blocks evaluation.
        If G_ERROR = True Then
            Exit Sub
        End If

        Cursor.Current = Cursors.WaitCursor
        Try
            ' A False return from EvaluateNoReturn sets G_ERROR without logging a message here.
            If G_RI.EvaluateNoReturn(cmd) = True Then
                MsgLog.AddMessage("R command sent", SEMessageType.mtPlainText)
                If G_RI.LastOutput <> "" Then MsgLog.AddMessage(G_RI.LastOutput, SEMessageType.mtROutput)
                Return
            End If

            G_ERROR = True

        Catch ex As Exception
            Throw
        Finally
            ' The wait cursor is restored on success, failure and rethrow alike.
            Cursor.Current = Cursors.Default
        End Try
    End Sub

    ''' <summary>
    ''' Finds the input data source name in the specified input working directory and
    ''' transfers it to the R workspace. It verifies that the requested fields exist. 
    ''' </summary>
    ''' <remarks>If no file extension is specified, the command will search
    ''' for input data sources of File Geodatabase Feature Class, Personal Geodatabase Feature Class, 
    ''' then Shapefile type with that input data source name. If a file extension (.shp,.mdb, or .gdb) 
    ''' is specified, then only data sources of that type with that input data name will be searched for.</remarks>
    Friend Sub Cmd_RLoadData()
        ' Starts as an empty instance, so the check after the loop tests its FeatureClass when no
        ' in parameter was given.
        Dim inputTableClass As New UTFeatureClassInterface
        Dim i As Integer
        Dim j As Integer
        Dim sFields() As String = {}
        Dim sWhereClause As String = ""
        Dim iFieldIndeces() As Integer
        Dim oDF As UTDataFrame
        Dim lTotalCount As Integer
        Dim oCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim oRow As ESRI.ArcGIS.Geodatabase.IRow = Nothing
        'process arguments 
        For i = 0 To Parameters.GetUpperBound(0)
            Select Case Parameters(i)
                Case "in" 'feature class, with query if desired
                    ' An unresolvable source sets G_ERROR and stops processing any parameters that
                    ' follow.
                    inputTableClass = UICommandUtilities.GetFeatureClassInterface(MsgLog, Arguments(i), esriGeometryType.esriGeometryAny, True, True)
                    If inputTableClass Is Nothing Then
                        G_ERROR = True
                        Exit For
                    End If
                Case "fields"
                    If Arguments(i).StartsWith("c(") Then
                        ' Splits c(...) into field names through the shared ParameterArray field,
                        ' overwriting its previous contents.
                        ParameterArray = UICommandUtilities.ParseParameterArray(MsgLog, Arguments(i), False)
                        ReDim sFields(ParameterArray.GetUpperBound(0))
                        For j = 0 To ParameterArray.GetUpperBound(0)
                            sFields(j) = ParameterArray(j)
                        Next j
                    Else
                        ReDim sFields(0)
                        sFields(0) = Arguments(i)
                    End If
                Case "where" 'where clause
                    sWhereClause = Arguments(i)
                Case Else
                    MsgLog.AddMessage("An unexpected command argument was encountered: " & Parameters(i) & ". The tool will attempt to run anyway, but may not produce the output you intended it to. Please check the results carefully.", SEMessageType.mtWarning)
            End Select
        Next i
        ' Both checks run before exiting, so a call missing both fields and source logs both
        ' messages.
        If sFields Is Nothing OrElse sFields.Length = 0 Then
            MsgLog.AddMessage("The fields have not been specified correctly.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If inputTableClass Is Nothing OrElse inputTableClass.FeatureClass Is Nothing Then
            MsgLog.AddMessage("The input data source has not been specified correctly.", SEMessageType.mtError)
            G_ERROR = True
        End If
        If G_ERROR = True Then
            Exit Sub
        End If
        ' The where clause is applied to the interface before the cursor is opened below.
        If sWhereClause <> "" Then
            inputTableClass.WhereClause = sWhereClause
        End If

        ' Resolves each name to its column index. The first name that is not found aborts the
        ' whole load.
        ReDim iFieldIndeces(sFields.GetUpperBound(0))
        For i = 0 To iFieldIndeces.GetUpperBound(0)
            iFieldIndeces(i) = inputTableClass.FeatureClass.FindField(sFields(i))
            If iFieldIndeces(i) = -1 Then
                MsgLog.AddMessage("The specified field cannot be found (" & sFields(i) & ")", SEMessageType.mtError)
                G_ERROR = True
                Exit Sub
            End If
        Next i

        'enter the data in the field into a data array
        Try
            oCursor = inputTableClass.GetFeatureCursor(Nothing)
            lTotalCount = inputTableClass.FeatureCount
            oRow = oCursor.NextRow
            i = 0
            ' Sized as field count by FeatureCount. The count of columns actually added,
            ' iColCount, can be smaller.
            oDF = New UTDataFrame(sFields.GetUpperBound(0) + 1, lTotalCount)
            Dim iColCount As Integer = 0
            For i = 0 To iFieldIndeces.GetUpperBound(0)
                ' Maps field types to frame column types: Single becomes double, SmallInteger
                ' becomes int32 and OID becomes int64. Any other type, such as geometry, is marked
                ' -1 and gets no column.
                Select Case inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Type
                    Case esriFieldType.esriFieldTypeDate
                        oDF.AddColumn("datetime", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case esriFieldType.esriFieldTypeDouble
                        oDF.AddColumn("double", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case esriFieldType.esriFieldTypeInteger
                        oDF.AddColumn("int32", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case esriFieldType.esriFieldTypeOID
                        oDF.AddColumn("int64", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case esriFieldType.esriFieldTypeSingle
                        oDF.AddColumn("double", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case esriFieldType.esriFieldTypeSmallInteger
                        oDF.AddColumn("int32", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case esriFieldType.esriFieldTypeString
                        oDF.AddColumn("string", inputTableClass.FeatureClass.Fields.Field(iFieldIndeces(i)).Name)
                    Case Else
                        'do not load, just increment to next column
                        iFieldIndeces(i) = -1
                        Continue For
                End Select
                iColCount = iColCount + 1
            Next i

            ' j counts only the loaded fields. For fields c("A","SHAPE","B"), the indices are
            ' {a,-1,b], so A fills column 0 and B fills column 1.
            j = 0
            oDF.ResetIndex()
            Do Until oRow Is Nothing
                j = 0
                For i = 0 To iFieldIndeces.GetUpperBound(0)
                    If iFieldIndeces(i) <> -1 Then
                        oDF.AddValue(j, oRow.Value(iFieldIndeces(i)))
                        j = j + 1
                    End If
                Next i
                ' Advances the frame to the next row slot once the current row's values are added.
                oDF.IncrementIndex()
                oRow = oCursor.NextRow
            Loop
            MsgLog.AddMessage(oDF.GetStatus(), SEMessageType.mtPlainText)

            'WRITE DATA OUT TO R
            For i = 0 To iColCount - 1
                ' Each loaded column becomes an R symbol named after its field.
                G_RI.SetSymbol(oDF.GetName(i), oDF.GetColumn(i), "")
            Next i

        Catch ex As Exception
            G_ERROR = True
            ' In debug mode the error is shown instead of rethrown.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ' The row and cursor are released on every path. oRow is Nothing when the cursor was
            ' fully read.
            ReleaseCOMObject(oRow)
            ReleaseCOMObject(oCursor)
        End Try
    End Sub

#End Region


End Class
End Namespace
