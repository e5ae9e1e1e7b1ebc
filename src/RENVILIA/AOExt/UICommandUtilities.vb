Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports GardaTia.RENVILIA.AOAnalysis
Namespace RENVILIA.AOExt
    'The following module provides general utilities to parse and process the command input for GME
    Friend Module UICommandUtilities
#Region "UI Utilities"
        'Data retrieval utilities
        Friend Function GetFeatureClassInterface(ByRef MsgLog As UTMessageLog, ByVal name As String, ByVal GeometryType As GME_GEOMETRYTYPE, Optional ByVal OpenOnly As Boolean = False, Optional ByVal bInput As Boolean = True) As UTFeatureClassInterface
            'The purpose of this function is to provide easy access to a FeatureClassInterface class.  
            'Input variables:
            '   MsgLog = Provides a method for recording errors and messages.
            '   name = The file or layer name to open/create.
            '   GeometryType = One of the GME_GEOMETRYTYPE objects indicating the type of geometry to validate/open/create a data layer.  Ignored if the class is for a table.
            '   OpenOnly [Optional] = When True, the specified data layer must exist, otherwise an error will result.
            '   bInput [Optional] =  When true, the file is assumed be an input file, otherwise an output file is assumed.
            Dim j As Integer
            Dim i As Integer
            Dim FClassInterface As New UTFeatureClassInterface
            Dim GeoType As esriGeometryType
            ' Values outside these four leave GeoType at its default value.
            Select Case GeometryType
                Case GME_GEOMETRYTYPE.GEOMETRY_ANY
                    GeoType = esriGeometryType.esriGeometryAny
                Case GME_GEOMETRYTYPE.GEOMETRY_POINT
                    GeoType = esriGeometryType.esriGeometryPoint
                Case GME_GEOMETRYTYPE.GEOMETRY_POLYLINE
                    GeoType = esriGeometryType.esriGeometryPolyline
                Case GME_GEOMETRYTYPE.GEOMETRY_POLYGON
                    GeoType = esriGeometryType.esriGeometryPolygon
            End Select

            ' A drive separator after the first character, or a leading "/", marks a full path; in
            ' "C:\data\roads.shp" it is at index 1. Any other name is resolved against the working
            ' folders.
            If name.IndexOf(":\") > 0 OrElse name.StartsWith("/") Then
                i = FClassInterface.OpenFeatureClass(name, GeoType, G_SR, OpenOnly)
            Else
                If name.StartsWith("[") Then
                    G_ERROR = True
                    MsgLog.AddMessage("This standalone version of GME does not support the [ ] shortcut for specifying layers. Please specify the full path", SEMessageType.mtError)
                    Return Nothing
                End If
                ' In VB, And binds tighter than Or, so only the folder that matches bInput has to
                ' be set.
                If bInput And G_WDIn = "" Or (Not bInput And G_WDOut = "") Then
                    MsgLog.AddMessage("The default input/output working folders have not been specified, therefore not enough information has been supplied to open the specified data source", SEMessageType.mtError)
                    i = 200
                    Return Nothing
                End If
                If bInput Then
                    i = FClassInterface.OpenFeatureClass(G_WDIn & "\" & name, GeoType, G_SR, OpenOnly)
                Else
                    i = FClassInterface.OpenFeatureClass(G_WDOut & "\" & name, GeoType, G_SR, OpenOnly)
                End If
            End If

            ' A return value of 0 means success. Any other value copies the interface's messages
            ' into the caller's log and sets G_ERROR.
            If i = 0 Then
                ' Every successful open replaces G_SR with a clone of this layer's reference,
                ' skipping Nothing and unknown systems, as the esriGeometryType overload does.
                If G_SRDefault Then
                    SetGlobalSpatialReference(FClassInterface.SpatialReference)
                End If
                Return FClassInterface
            End If
            For j = 0 To FClassInterface.MsgLog.MessageCount - 1
                MsgLog.AddMessage(FClassInterface.MsgLog.MessageText(j), FClassInterface.MsgLog.MessageType(j))
            Next
            G_ERROR = True
            Return Nothing
        End Function

        Friend Function GetFeatureClassInterface(ByRef MsgLog As UTMessageLog, ByVal name As String, ByVal GeometryType As esriGeometryType, Optional ByVal OpenOnly As Boolean = False, Optional ByVal bInput As Boolean = True) As UTFeatureClassInterface
            'The purpose of this function is to provide easy access to a FeatureClassInterface class.  
            'Input variables:
            '   MsgLog = Provides a method for recording errors and messages.
            '   name = The file or layer name to open/create.
            '   GeometryType = The type of geometry to validate/open/create a data layer.  Ignored if the class is for a table.
            '   OpenOnly [Optional] = When True, the specified data layer must exist, otherwise an error will result.
            '   bInput [Optional] =  When true, the file is assumed be an input file, otherwise an output file is assumed.
            Dim i As Integer
            Dim j As Integer
            Dim FClassInterface As New UTFeatureClassInterface

            Try
                If name.IndexOf(":\") > 0 OrElse name.StartsWith("/") Then
                    i = FClassInterface.OpenFeatureClass(name, GeometryType, G_SR, OpenOnly)
                Else
                    If name.StartsWith("[") Then
                        G_ERROR = True
                        MsgLog.AddMessage("This standalone version of GME does not support the [ ] shortcut for specifying layers. Please specify the full path", SEMessageType.mtError)
                        Return Nothing
                    End If
                    If bInput And G_WDIn = "" Or (Not bInput And G_WDOut = "") Then
                        MsgLog.AddMessage("The default input/output working folders have not been specified, therefore not enough information has been supplied to open the specified data source", SEMessageType.mtError)
                        i = 200
                        Return Nothing
                    End If
                    If bInput Then
                        i = FClassInterface.OpenFeatureClass(G_WDIn & "\" & name, GeometryType, G_SR, OpenOnly)
                    Else
                        i = FClassInterface.OpenFeatureClass(G_WDOut & "\" & name, GeometryType, G_SR, OpenOnly)
                    End If
                End If
                If i = 0 Then
                    If G_SRDefault Then
                        ' Clones the reference and ignores Nothing and unknown coordinate systems.
                        SetGlobalSpatialReference(FClassInterface.SpatialReference)
                    End If
                    Return FClassInterface
                End If
                For j = 0 To FClassInterface.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(FClassInterface.MsgLog.MessageText(j), FClassInterface.MsgLog.MessageType(j))
                Next
                G_ERROR = True
                Return Nothing
            Catch ex As Exception
                G_ERROR = True
                ' With G_DEBUG set, the error is shown and Nothing is returned; otherwise the
                ' exception is rethrown with G_ERROR already set.
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Follows the same path rules as GetFeatureClassInterface, but takes no geometry, and G_SR
        ''' is neither passed nor updated.
        ''' </summary>
        Friend Function GetTableInterface(ByRef MsgLog As UTMessageLog, ByVal name As String, Optional ByVal OpenOnly As Boolean = False, Optional ByVal bInput As Boolean = True) As UTTableInterface
            'The purpose of this function is to provide easy access to a TableInterface class.  
            'Input variables:
            '   MsgLog = Provides a method for recording errors and messages.
            '   name = The file or layer name to open/create.
            '   OpenOnly [Optional] = When True, the specified data layer must exist, otherwise an error will result.
            '   bInput [Optional] =  When true, the file is assumed be an input file, otherwise an output file is assumed.
            Dim j As Integer
            Dim i As Integer
            Dim TableInterface As New UTTableInterface
            If name.IndexOf(":\") > 0 OrElse name.StartsWith("/") Then
                i = TableInterface.OpenTable(name, OpenOnly)
            Else
                If name.StartsWith("[") Then
                    G_ERROR = True
                    MsgLog.AddMessage("This standalone version of GME does not support the [ ] shortcut for specifying layers. Please specify the full path", SEMessageType.mtError)
                    Return Nothing
                End If
                If bInput And G_WDIn = "" Or (Not bInput And G_WDOut = "") Then
                    MsgLog.AddMessage("The default input/output working folders have not been specified, therefore not enough information has been supplied to open the specified data source", SEMessageType.mtError)
                    i = 200
                    Return Nothing
                End If
                If bInput Then
                    i = TableInterface.OpenTable(G_WDIn & "\" & name, OpenOnly)
                Else
                    i = TableInterface.OpenTable(G_WDOut & "\" & name, OpenOnly)
                End If
            End If
            If i = 0 Then
                Return TableInterface
            End If
            For j = 0 To TableInterface.MsgLog.MessageCount - 1
                MsgLog.AddMessage(TableInterface.MsgLog.MessageText(j), TableInterface.MsgLog.MessageType(j))
            Next
            G_ERROR = True
            Return Nothing
        End Function

        Friend Function ParseParameterArray(ByRef MsgLog As UTMessageLog, ByVal cmd As String, Optional ByVal CheckNumeric As Boolean = True) As String()
            'This function takes a string in the following format and returns an array of strings:
            '   ([PARAM1], [PARAM2], [PARAM3], ..., [PARAMn])

            'Input Variables:
            'cmd = The parameter array string
            'CheckNumeric {Optional] = Specifies whether or not the array should be checked to ensure all values are numeric
            '   True = Treat the array as a string of numerics (Default argument)
            '   False = Treat the array as literals

            Dim k As Integer
            ' Stays a single empty string when the exception happens before the ReDim and G_DEBUG
            ' shows the error instead of rethrowing it.
            Dim Params() As String = {""}
            Dim s As String
            Dim t As String
            Dim u() As String

            Try
                'Check string length
                s = cmd.Substring(2, cmd.Length - 3)
                'Split the string items and verify
                u = Split(s, ",")

                ' Split does not honour quotes, so a quoted literal that contains a comma becomes
                ' two items.
                ReDim Params(u.GetUpperBound(0))
                If CheckNumeric = True Then
                    For k = 0 To u.GetUpperBound(0)
                        If IsNumeric(u(k).Trim) Then
                            ' IsNumeric tests the trimmed text. CDbl then normalises the value, so
                            ' "2.50" becomes "2.5".
                            Params(k) = CStr(CDbl(u(k)))
                        Else
                            MsgLog.AddMessage("A parameter array is not correctly formatted. Please check the parameter values.", SEMessageType.mtError)
                            G_ERROR = True
                            ' Returns at the first non-numeric item, leaving the later entries as
                            ' Nothing. Callers must test G_ERROR rather than the array.
                            Return Params
                        End If
                    Next
                Else
                    For k = 0 To u.GetUpperBound(0)
                        t = u(k).Trim
                        ' Only one surrounding pair of double quotes is removed: "a" becomes a.
                        If t.StartsWith("""") And t.EndsWith("""") Then
                            t = t.Substring(1, t.Length - 2)
                        End If
                        Params(k) = t
                    Next
                End If
            Catch ex As Exception
                MsgLog.AddMessage("A parameter array could not be interpreted. Please check the parameter values.", SEMessageType.mtError)
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Params
        End Function

        ''' <summary>
        ''' Reads a numeric argument given either as one value or as a c(...) list, e.g. "0.5" or
        ''' "c(10, 5, 2)", into an array. A badly formatted list sets G_ERROR (see
        ''' ParseParameterArray) and its unread entries are 0.
        ''' </summary>
        Friend Function ParseNumericVector(ByRef MsgLog As UTMessageLog, ByVal cmd As String) As Double()
            If Not cmd.StartsWith("c(") Then Return New Double() {CDbl(cmd)}
            Dim Params() As String = ParseParameterArray(MsgLog, cmd, True)
            Dim Values(Params.GetUpperBound(0)) As Double
            For k As Integer = 0 To Params.GetUpperBound(0)
                If Params(k) IsNot Nothing Then Values(k) = CDbl(Params(k))
            Next
            Return Values
        End Function

        Friend Function GetRasterDataSet(ByRef MsgLog As UTMessageLog, ByVal name As String, Optional ByVal bInput As Boolean = True) As IRasterDataset
            'The purpose of this function is to provide easy access to an IRasterDataset interface.  
            'Input variables:
            '   MsgLog = Provides a method for recording errors and messages.
            '   name = The file or layer name to open/create.
            '   bInput [Optional] =  When true, the file is assumed be an input file, otherwise an output file is assumed.
            Dim RDS As IRasterDataset

            If name.StartsWith("[") Then
                G_ERROR = True
                MsgLog.AddMessage("This standalone version of GME does not support the [ ] shortcut for specifying layers. Please specify the full path", SEMessageType.mtError)
                Return Nothing
            End If
            ' Here a leading "/" or a colon in the second character marks a full path. Any other
            ' name shorter than two characters throws at this test.
            If name.StartsWith("/") OrElse name.Substring(1, 1) = ":" Then
                RDS = OpenRDS(name)
            Else
                If bInput And G_WDIn = "" Or (Not bInput And G_WDOut = "") Then
                    MsgLog.AddMessage("The default input/output working folders have not been specified, therefore not enough information has been supplied to open the specified data source", SEMessageType.mtError)

                    Return Nothing
                End If
                If bInput Then
                    RDS = OpenRDS(G_WDIn & "\" & name)
                Else
                    RDS = OpenRDS(G_WDOut & "\" & name)
                End If
            End If

            Return RDS
        End Function

        Friend Function CheckFullPath(ByRef MsgLog As UTMessageLog, ByVal name As String, Optional ByVal bInput As Boolean = True) As String
            'This function just ensures that a full path name is used by either returning the name as provided or
            'adding the default input/output working directory.
            If name.StartsWith("[") Then
                ' Bracket names pass through unchanged here, although the opening helpers reject
                ' them.
                Return name
            End If
            If name.StartsWith("/") OrElse (name.Length > 1 AndAlso name.Substring(1, 1) = ":") Then
                Return name
            Else
                If bInput And G_WDIn = "" Or (Not bInput And G_WDOut = "") Then
                    MsgLog.AddMessage("The default input/output working folders have not been specified, therefore not enough information has been supplied to open the specified file source", SEMessageType.mtError)
                    ' An empty result means the needed folder is not set. Callers must test for an
                    ' empty string, because G_ERROR is left as it is.
                    Return ""
                End If
                If bInput Then
                    Return G_WDIn & "\" & name
                Else
                    Return G_WDOut & "\" & name
                End If
            End If
        End Function


        Friend Function GetRasterReader(ByRef MsgLog As UTMessageLog, ByVal name As String, Optional ByVal bInput As Boolean = True) As RTRasterReader
            'The purpose of this function is to provide easy access to a RasterReader class.  
            'Input variables:
            '   MsgLog = Provides a method for recording errors and messages.
            '   name = The file or layer name to open.
            '   bInput [Optional] =  When true, the file is assumed be an input file, otherwise an output file is assumed.
            Dim j As Integer
            Dim i As Integer
            Dim RasterReader As New RTRasterReader
            ' Bracket names are rejected before the path test, so they are refused even with a
            ' drive prefix.
            If name.StartsWith("[") Then
                G_ERROR = True
                MsgLog.AddMessage("This standalone version of GME does not support the [ ] shortcut for specifying layers. Please specify the full path", SEMessageType.mtError)
                Return Nothing
            End If
            If name.IndexOf(":\") > 0 OrElse name.StartsWith("/") Then
                i = RasterReader.OpenRasterDataset(name)
            Else
                If bInput And G_WDIn = "" Or (Not bInput And G_WDOut = "") Then
                    MsgLog.AddMessage("The default input/output working folders have not been specified, therefore not enough information has been supplied to open the specified data source", SEMessageType.mtError)
                    Return Nothing
                End If
                If bInput Then
                    i = RasterReader.OpenRasterDataset(G_WDIn & "\" & name)
                Else
                    i = RasterReader.OpenRasterDataset(G_WDOut & "\" & name)
                End If
            End If
            If i = 0 Then
                Return RasterReader
            End If
            For j = 0 To RasterReader.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RasterReader.MsgLog.MessageText(j), RasterReader.MsgLog.MessageType(j))
            Next
            G_ERROR = True
            Return Nothing
        End Function
#End Region
#Region "General command parsing utilities"
        'Command string processing utilities
        Public Function ReplaceVariableWithValue(ByVal Cmd As String, ByVal Var As String, ByVal Value As Integer) As String
            'This function replaces instances of a variable with a numeric value
            Dim i As Integer
            Dim s1 As String = ""
            Dim s2 As String = ""
            Dim st As String = ""
            Dim Delta As Integer = 0

            Try
                'Initialize the variables
                If Cmd.Length = 0 Then Return ""
                'Starting from the first character
                s1 = Cmd.Substring(0, 1)
                st = Cmd.Substring(1)
                'Find the first instance of the variable
                i = st.IndexOf(Var)
                If i > 0 Then
                    'Add all the characters before the variable
                    s1 &= st.Substring(0, i)
                    'Re-initialize the string temp (st)
                    st = Cmd.Substring(i + 1)
                ElseIf i = -1 Then
                    'If the variable is not present, return the original command
                    Return Cmd
                End If

                While 1 = 1
                    'Look for another instance of the variable
                    i = st.IndexOf(Var)
                    If i > 0 Then
                        s1 &= st.Substring(0, i)

                        'Update the temp string
                        st = st.Substring(i)
                        ' After the cut the variable sits at position 0, so i is 0 from here on.
                        i = st.IndexOf(Var)
                    ElseIf i = -1 Then
                        s1 &= st
                        Exit While
                    End If
                    If i <> st.Length Then
                        'If the variable is surrounded with valid separators, replace it with the value, otherwise just add the
                        'variable and move on
                        If IsValidSeparator(s1.Substring(s1.Length - 1, 1)) And (i + Var.Length = st.Length OrElse IsValidSeparator(st.Substring(i + Var.Length, 1))) Then
                            s1 &= Value.ToString
                        Else
                            s1 &= Var
                        End If
                        ' Skips the variable text whether or not it was replaced, so the next
                        ' search starts after it.
                        st = st.Substring(Var.Length)
                    End If

                End While
                Return s1
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' A variable is replaced only when it is bounded by one of these characters. Arithmetic
        ''' operators, tabs and line breaks are not separators, so the i in x+i is left as it is.
        ''' </summary>
        Public Function IsValidSeparator(ByVal c As Char) As Boolean
            'This function decides which characters are valid separators.  
            If CStr(c) = " " Then Return True   'Space
            If CStr(c) = "(" Then Return True   'Parentheses
            If CStr(c) = ")" Then Return True
            If CStr(c) = "," Then Return True
            If CStr(c) = ":" Then Return True
            If CStr(c) = "=" Then Return True   'Equals for assignments
            If CStr(c) = "[" Then Return True    'Bracket
            If CStr(c) = "]" Then Return True    'Bracket
            Return False
        End Function

        Friend Function SemicolonBraces(ByVal Cmd As String) As String
            'This function adds semicolons before and after braces outside of quotes.
            Dim st As String = ""
            Dim s1 As String
            Dim inquotes As Boolean = False
            Dim i As Integer
            For i = 0 To Cmd.Length - 1
                s1 = Cmd.Substring(i, 1)
                If s1 = """" Then inquotes = Not inquotes
                If inquotes Then
                    st &= s1
                ElseIf s1 = "{" Or s1 = "}" Then
                    ' "if {a}" becomes "if ;{;a;};", so braces split off as separate statements.
                    ' The quote character itself is copied in both states.
                    st &= ";" & s1 & ";"
                Else
                    st &= s1
                End If
            Next
            Return st
        End Function

        Friend Function SplitCommands(ByVal Cmd As String) As String()
            'This function parses a command block into a string array of the invidual commands
            'As implemented, it doesn't have to be only a command block.  It will just parse at the assignment level.  This
            'means that commands can be implemented that have internal commands.  For example, in this function, in some cases
            'commands will include both E+ and E- so that the command structure is only parsed at that level.
            Dim c As Integer


            Dim s As String
            Dim i As Integer
            Dim c1 As String = ""
            Dim c2 As String = ""

            Dim inquotes As Boolean = False
            Dim incmd As Boolean = False
            Dim Comment As Boolean = False
            Dim sx As Integer
            Dim comment_starti() As Integer
            Dim comment_stopi() As Integer
            Dim comment_count As Integer
            Dim h As Integer
            c = 0
            Dim Temp(100) As String
            Temp(c) = ""
            ReDim comment_stopi(9)
            ReDim comment_starti(9)
            c2 = Cmd
            ' First pass: records where each r.eval( clause begins and ends. The second pass
            ' copies these spans exactly as they are: it does not split them at ;, { or }, does
            ' not toggle quotes inside them, and does not start a # comment there.
            While 1 = 1
                'Look for r.eval commands
                sx = c2.IndexOf("r.eval(")
                If sx > -1 Then
                    comment_count = 1
                    If i > comment_starti.GetUpperBound(0) Then
                        ReDim Preserve comment_starti(comment_starti.GetUpperBound(0) + 10)
                        ReDim Preserve comment_stopi(comment_stopi.GetUpperBound(0) + 10)
                    End If
                    If i = 0 Then
                        comment_starti(i) = sx
                    Else
                        ' c2 is cut at the previous closing parenthesis, so positions found in it
                        ' are relative to that cut. Adding the previous stop position turns them
                        ' back into positions in Cmd.
                        comment_starti(i) = sx + comment_stopi(i - 1)
                    End If
                    sx = sx + 7
                    For h = sx To c2.Length - 1
                        s = c2.Substring(h, 1)
                        If s = "(" Then
                            comment_count += 1
                        ElseIf s = ")" Then
                            comment_count -= 1
                            If comment_count = 0 Then
                                Exit For
                            End If
                        End If
                    Next
                    If i = 0 Then
                        comment_stopi(i) = h
                    Else
                        comment_stopi(i) = h + comment_stopi(i - 1)
                    End If
                    i += 1
                    If h > c2.Length - 1 Then Exit While
                    c2 = c2.Substring(h)
                Else
                    Exit While
                End If
            End While

            'First prepare the command for commenting
            For sx = 0 To Cmd.Length - 1
                Comment = False
                For h = 0 To i - 1
                    ' The 'r' of r.eval falls outside the span because the start test is strict
                    ' (>). The closing parenthesis falls inside it because the stop test uses <=.
                    If sx > comment_starti(h) And sx <= comment_stopi(h) Then
                        Comment = True
                    End If
                Next
                s = Cmd.Substring(sx, 1)
                ' A # outside quotes and outside an r.eval span starts a comment. The comment runs
                ' to the next line break.
                If Not inquotes And Not Comment And s = "#" Then incmd = True
                If Not Comment And (s = vbCrLf Or s = vbLf Or s = vbCr) Then incmd = False
                ' Line breaks are dropped rather than copied, so only ;, { and } end a command.
                ' Text on either side of a line break is joined directly: "a", a line feed, then
                ' "b;" gives "ab".
                If Not incmd And Not (s = vbCrLf Or s = vbLf Or s = vbCr) Then
                    'Only allow characters that are out of quotes to be converted
                    If Not Comment And s = """" Then inquotes = Not inquotes
                    If inquotes Or Comment Then
                        Temp(c) &= s
                    ElseIf s = "{" Or s = "}" Or s = ";" Then
                        ' Empty entries are skipped, so ";;" adds nothing. Entries are not
                        ' trimmed: "a; b;" gives "a" and " b".
                        If Temp(c) <> "" Then c += 1
                        If c > Temp.GetUpperBound(0) Then ReDim Preserve Temp(Temp.GetUpperBound(0) + 100)
                        ' Braces become entries of their own: "x{y}" gives "x", "{", "y", "}".
                        If s = "{" Or s = "}" Then
                            Temp(c) = s
                            c += 1
                            If c > Temp.GetUpperBound(0) Then ReDim Preserve Temp(Temp.GetUpperBound(0) + 100)
                        End If
                        Temp(c) = ""
                    Else
                        Temp(c) &= s
                    End If
                End If
            Next
            'Now break down into commands by getting everything between the cmd length = x and ;index
            ReDim Preserve Temp(c - 1)

            Return Temp
        End Function

        Friend Function ResolvePasteClauses(ByVal Cmd As String, ByRef Vars As UIVariables) As String
            'This routine resolves the paste clause in the GME language.  It is called on the entire command
            'string and places the paste values into the string in the appropriate weight.
            Dim inquotes As Boolean
            Dim s1 As String = ""
            Dim i As Integer
            Dim c As Integer
            Dim indents As Integer
            Dim Params() As String
            Dim cp As Integer
            Dim s As String = ""
            Dim Sep As String = ""
            Dim c2 As String = ""
            Dim factor As String = ""
            cp = 0
            inquotes = False
            indents = 1
            c2 = ""
            Try
                While 1 = 1
                    s1 = ""
                    c2 = ""
                    inquotes = False
                    indents = 1
                    factor = ""
                    cp = 0
                    Params = New String(10) {}
                    s = ""
                    Sep = ""
                    ' Each pass replaces the first remaining paste( clause and then rescans from
                    ' the start. The loop ends when none is left.
                    i = Cmd.IndexOf("paste(")
                    If i > -1 Then
                        s1 = Cmd.Substring(0, i)
                        i += 6
                        For c = i To Cmd.Length - 1
                            s = Cmd.Substring(c, 1)
                            ' The quote is toggled before it is stored, so quoted parameters keep
                            ' both quotes. The StartsWith("""") test below relies on this.
                            If s = """" Then inquotes = Not inquotes
                            If Not inquotes Then
                                If s = "(" Then
                                    indents += 1
                                ElseIf s = ")" Then
                                    indents -= 1
                                    If indents = 0 Then Exit For
                                End If
                            End If
                            If inquotes Then
                                Params(cp) &= s
                            ElseIf s = "," Then
                                ' A comma that follows an empty parameter does not advance cp, so
                                ' empty parameters are dropped.
                                If Params(cp) <> "" Then cp += 1
                                If cp > Params.GetUpperBound(0) Then
                                    ReDim Preserve Params(Params.GetUpperBound(0) + 10)
                                End If
                                Params(cp) = ""
                            Else
                                Params(cp) &= s
                            End If
                        Next
                        ' c2 is the text after the closing parenthesis. Without one, c reaches
                        ' Cmd.Length and c2 stays empty.
                        If c + 1 < Cmd.Length Then c2 = Cmd.Substring(c + 1)
                        ReDim Preserve Params(cp)
                        For i = 0 To cp
                            Params(i) = Params(i).Trim
                            ' sep is resolved in a pass of its own, so it applies wherever it
                            ' appears in the list.
                            If Params(i).StartsWith("sep=") Or Params(i).StartsWith("sep =") Then
                                'Resolve out a sep parameter
                                Sep = Params(i).Substring(Params(i).IndexOf("""") + 1)
                                factor = Sep.Substring(0, Sep.Length - 1)
                            End If
                        Next
                        s = ""
                        For i = 0 To cp
                            'Resolve out the strings first
                            If Params(i).StartsWith("sep=") Or Params(i).StartsWith("sep =") Then
                                'Nothing, just ignore it
                            ElseIf Params(i).StartsWith("""") Then
                                If s.Length = 0 Then
                                    s = Params(i).Substring(1, Params(i).Length - 2)
                                Else
                                    s &= factor & Params(i).Substring(1, Params(i).Length - 2)
                                End If
                            ElseIf IsNumeric(Params(i)) Then
                                If s.Length = 0 Then
                                    s = Params(i)
                                Else
                                    s = s & factor & Params(i)
                                End If
                            Else
                                If s.Length = 0 Then
                                    ' Unquoted non-numeric parameters are taken as variable names
                                    ' and looked up through Vars.
                                    s = Vars.GetValue(Params(i))
                                Else
                                    s = s & factor & Vars.GetValue(Params(i))
                                End If
                            End If
                        Next
                        ' paste("lyr", 2, sep="_") becomes "lyr_2" in quotes, while paste(1, 2)
                        ' becomes the bare number 12.
                        If IsNumeric(s) Then
                            Cmd = s1 & s & c2
                        Else
                            Cmd = s1 & """" & s & """" & c2
                        End If
                    Else
                        Return Cmd
                    End If
                End While
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Cmd
        End Function

        Friend Function ResolveRClauses(ByVal Cmd As String, ByRef MsgLog As UTMessageLog) As String
            'This routine resolves the r.eval clause in the GME language.  It is called on the entire command
            'string and places the values returned by R into the string.
            Dim indents As Integer
            Dim Expression As String = ""
            Dim s1 As String = ""
            Dim i As Integer
            Dim j As Integer
            Dim s As String = ""
            Dim c2 As String = ""
            Dim ReturnValue As String = ""
            indents = 1
            Dim strCmds() As String
            Dim gme As Object = "gme"
            Try
                While 1 = 1
                    s = ""
                    Expression = ""
                    ReturnValue = ""
                    indents = 1
                    gme = "gme"
                    s1 = ""
                    c2 = ""
                    i = Cmd.IndexOf("r.eval(")
                    If i > -1 Then
                        s1 = Cmd.Substring(0, i)
                        i += 7
                        For j = i To Cmd.Length - 1
                            s = Cmd.Substring(j, 1)
                            If s = "(" Then
                                indents += 1
                            ElseIf s = ")" Then
                                indents -= 1
                                If indents = 0 Then Exit For
                            End If
                            Expression &= s
                        Next
                        If j + 1 < Cmd.Length Then c2 = Cmd.Substring(j + 1)
                        ReturnValue = Expression.Replace(" ", "")
                        ' Spaces are removed only for this test. Without a gme assignment, the
                        ' prefix attaches to the first statement: "mean(v)" becomes "gme <-
                        ' mean(v)", while "a<-1; a+1" becomes "gme <- a<-1; a+1".
                        If ReturnValue.IndexOf("gme<-") = -1 Then
                            Expression = "gme <- " & Expression
                        End If

                        ' Cleared so that GetSymbol fills it afresh for this clause.
                        gme = Nothing
                        ' Statements are evaluated one at a time. The first failure ends the whole
                        ' command with "" and G_ERROR set, without adding a message here.
                        strCmds = Expression.Split(";"c)
                        For i = 0 To strCmds.GetUpperBound(0)
                            If Not (G_RI.EvaluateNoReturn(strCmds(i))) Then
                                G_ERROR = True
                                Return ""
                            End If
                        Next
                        If Not G_RI.GetSymbol("gme", gme, False) Then
                            G_ERROR = True
                            Return ""
                        End If
                        ' Numbers go in bare. One-dimensional arrays become an R vector literal:
                        ' {1, "a"} gives c(1, "a"). Anything else goes in as a quoted string.
                        If IsNumeric(gme) Then
                            ReturnValue = CStr(gme)
                        ElseIf IsArray(gme) Then

                            'Need to process only one-dimensional arrays.
                            Dim gme_array As System.Array = gme
                            ReturnValue = ""
                            If gme_array.Rank = 1 Then
                                For i = 0 To gme_array.GetUpperBound(0)
                                    If IsNumeric(gme_array(i)) Then
                                        ReturnValue &= gme_array(i).ToString & ", "
                                    Else
                                        ReturnValue &= """" & gme_array(i).ToString & """" & ", "
                                    End If
                                Next
                                ReturnValue = "c(" & ReturnValue.Substring(0, ReturnValue.Length - 2) & ")"
                            Else
                                MsgLog.AddMessage("Multidimensional arrays are not currently supported as returned objects in the r.eval command.", SEMessageType.mtError)
                                G_ERROR = True
                                Return ""
                            End If

                        Else
                            ReturnValue = """" & CStr(gme) & """"
                        End If
                        MsgLog.AddMessage("R expression evaluated to: " & ReturnValue, SEMessageType.mtROutput)
                        ' Replaces the clause with its value; the next pass rescans from the
                        ' start.
                        Cmd = s1 & ReturnValue & c2
                    Else
                        Return Cmd
                    End If
                End While
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Cmd
        End Function

        ''' <summary>
        ''' Stores a clone, so G_SR never shares an object with the layer it came from. Nothing
        ''' leaves G_SR unchanged, and an unknown coordinate system is ignored unless AllowUnknown
        ''' is True.
        ''' </summary>
        Friend Sub SetGlobalSpatialReference(ByRef pSR As ISpatialReference, Optional ByVal AllowUnknown As Boolean = False)
            If AllowUnknown Then
                If Not pSR Is Nothing Then
                    Dim iClone As ESRI.ArcGIS.esriSystem.IClone = pSR
                    G_SR = iClone.Clone()
                End If
            Else
                If Not (pSR Is Nothing) Then
                    If Not (TypeOf pSR Is UnknownCoordinateSystemClass) Then
                        Dim iClone As ESRI.ArcGIS.esriSystem.IClone = pSR
                        G_SR = iClone.Clone()
                    End If
                End If
            End If
        End Sub
#End Region

        ''' <summary>
        ''' The field type named by a "type" argument: SHORT, LONG, FLOAT, DOUBLE, STRING or DATE. Any
        ''' other name is an error.
        ''' </summary>
        Friend Function GetFieldTypeFromName(ByRef MsgLog As UTMessageLog, ByVal sType As String) As esriFieldType
            Select Case sType.ToUpper
                Case "SHORT" : Return esriFieldType.esriFieldTypeSmallInteger
                Case "LONG" : Return esriFieldType.esriFieldTypeInteger
                Case "FLOAT" : Return esriFieldType.esriFieldTypeSingle
                Case "DOUBLE" : Return esriFieldType.esriFieldTypeDouble
                Case "STRING" : Return esriFieldType.esriFieldTypeString
                Case "DATE" : Return esriFieldType.esriFieldTypeDate
            End Select
            MsgLog.AddMessage("Field type not recognized: " & sType & ". Options: SHORT, LONG, FLOAT, DOUBLE, STRING, DATE.", SEMessageType.mtError)
            G_ERROR = True
            Return esriFieldType.esriFieldTypeSmallInteger
        End Function

        ''' <summary>
        ''' Writes the contour lines of the raster read by RR at each of Levels to the polyline data
        ''' FCI, with Values(k) in the double field sField of the lines of Levels(k), and returns the
        ''' number of lines written. Cell centres are the grid nodes: a cell is inside a level when its
        ''' value is at or above it, and each square of four neighbouring centres gives the segments
        ''' where the level crosses its sides (marching squares); a square crossed on all four sides is
        ''' split by the mean of its four values. Squares touching NoData give none. CGIsoplethBuilder
        ''' joins the segments of each level into lines.
        ''' </summary>
        Friend Function WriteContourLines(ByVal RR As RTRasterReader, ByVal FCI As UTFeatureClassInterface, ByVal Levels() As Double, ByVal Values() As Double, ByVal sField As String) As Integer
            Dim r, c, k, m, j, N As Integer
            Dim dV(RR.Rows - 1, RR.Columns - 1) As Double
            Dim bND(RR.Rows - 1, RR.Columns - 1) As Boolean
            Dim dRow() As Double = Nothing, bRow() As Boolean = Nothing
            ' The crossings on the top, right, bottom and left sides of the current square.
            Dim X(3), Y(3) As Double
            Dim bX(3) As Boolean
            Dim X0, X1, Y0, Y1 As Double
            Dim IB As Geometry.CGIsoplethBuilder
            Dim pPC As IPointCollection
            Dim pPnt As IPoint
            Dim pFC As IFeatureCursor
            Dim pFB As IFeatureBuffer

            For r = 0 To RR.Rows - 1
                RR.ReadOneRow(dRow, bRow, r)
                For c = 0 To RR.Columns - 1
                    dV(r, c) = dRow(c)
                    bND(r, c) = bRow(c)
                Next
            Next

            Dim iFld As Integer = FCI.FeatureClass.FindField(sField)
            If iFld = -1 Then iFld = AddNewField(sField, FCI, esriFieldType.esriFieldTypeDouble, 0, 0)
            FCI.StartEditing()
            pFC = FCI.FeatureClass.Insert(True)
            pFB = FCI.FeatureClass.CreateFeatureBuffer()
            For k = 0 To Levels.GetUpperBound(0)
                IB = New Geometry.CGIsoplethBuilder
                For r = 0 To RR.Rows - 2
                    Y0 = RR.YMax - (r + 0.5) * RR.CellSizeY
                    Y1 = Y0 - RR.CellSizeY
                    For c = 0 To RR.Columns - 2
                        If bND(r, c) Or bND(r, c + 1) Or bND(r + 1, c) Or bND(r + 1, c + 1) Then Continue For
                        X0 = RR.XMin + (c + 0.5) * RR.CellSizeX
                        X1 = X0 + RR.CellSizeX
                        ' Each side is measured from its top or left end, so the two squares that
                        ' share a side give the same point and the builder can join them.
                        bX(0) = ContourCrossing(X0, Y0, dV(r, c), X1, Y0, dV(r, c + 1), Levels(k), X(0), Y(0))
                        bX(1) = ContourCrossing(X1, Y0, dV(r, c + 1), X1, Y1, dV(r + 1, c + 1), Levels(k), X(1), Y(1))
                        bX(2) = ContourCrossing(X0, Y1, dV(r + 1, c), X1, Y1, dV(r + 1, c + 1), Levels(k), X(2), Y(2))
                        bX(3) = ContourCrossing(X0, Y0, dV(r, c), X0, Y1, dV(r + 1, c), Levels(k), X(3), Y(3))
                        If bX(0) And bX(1) And bX(2) And bX(3) Then
                            ' A saddle: when the centre sides with the top-left corner, the lines
                            ' cut off the top-right and bottom-left corners, else the other two.
                            If ((dV(r, c) + dV(r, c + 1) + dV(r + 1, c) + dV(r + 1, c + 1)) / 4 >= Levels(k)) = (dV(r, c) >= Levels(k)) Then
                                IB.Add(X(0), Y(0), X(1), Y(1))
                                IB.Add(X(2), Y(2), X(3), Y(3))
                            Else
                                IB.Add(X(3), Y(3), X(0), Y(0))
                                IB.Add(X(1), Y(1), X(2), Y(2))
                            End If
                        Else
                            m = -1
                            For j = 0 To 3
                                If bX(j) Then
                                    ' A level met exactly at a corner can give a segment of no
                                    ' length, which is left out.
                                    If m > -1 AndAlso Not (X(m) = X(j) And Y(m) = Y(j)) Then IB.Add(X(m), Y(m), X(j), Y(j))
                                    m = j
                                End If
                            Next
                        End If
                    Next
                Next
                For m = 0 To IB.Count - 1
                    pPC = New Polyline
                    For j = 0 To IB.ItemCount(m) - 1
                        pPnt = New ESRI.ArcGIS.Geometry.Point
                        pPnt.PutCoords(IB.ItemX(m)(j), IB.ItemY(m)(j))
                        pPC.AddPoint(pPnt)
                    Next
                    pFB.Shape = pPC
                    pFB.Value(iFld) = Values(k)
                    pFC.InsertFeature(pFB)
                    N += 1
                Next
            Next
            pFC.Flush()
            FCI.StopEditing()
            ReleaseCOMObject(pFB)
            ReleaseCOMObject(pFC)
            Return N
        End Function

        ''' <summary>
        ''' True when Level separates the values V1 and V2 at the ends (X1, Y1) and (X2, Y2) of a
        ''' side; X and Y then hold the point where it crosses, interpolated from the first end.
        ''' </summary>
        Private Function ContourCrossing(ByVal X1 As Double, ByVal Y1 As Double, ByVal V1 As Double, ByVal X2 As Double, ByVal Y2 As Double, ByVal V2 As Double, _
            ByVal Level As Double, ByRef X As Double, ByRef Y As Double) As Boolean
            If (V1 >= Level) = (V2 >= Level) Then Return False
            X = X1 + (Level - V1) / (V2 - V1) * (X2 - X1)
            Y = Y1 + (Level - V1) / (V2 - V1) * (Y2 - Y1)
            Return True
        End Function

    End Module
End Namespace
