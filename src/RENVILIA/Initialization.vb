' Holds the program-wide settings, flags and enumerations shared across the application, plus
' helper routines for random sampling, rounding, date strings, quote cleanup, COM release and
' recent-item history. Init must run once before the recent-list routines. It sizes the four
' history arrays, fills them from text files in the user's application-data folder, records the
' folder of the executing assembly and then checks the registry for an installed version matching
' G_ESRI_MAJOR_VERSION_TARGET. The four _Add routines keep each array in most-recent-first order,
' WriteRecentLists saves them back to the same files, and ClearRecentHistory empties them in
' memory only. Failures in Init and CheckESRIInstallation set G_ERROR; they are shown when G_DEBUG
' is on and rethrown otherwise.
Imports System.IO
Imports Microsoft.Win32

Namespace RENVILIA
Public Module Initialization
#Region "Master Initialization"
    'Initialization of Public values - NEVER CROSS THE STREAMS!
    'SOME PUBLIC VARIABLES
    Private bCalledInit As Boolean = False

    'SOME PUBLIC CONSTANTS
    Friend Const G_TINY As Double = 0.000001 'Small tolerance value

    'SYSTEM VARIABLES
    Friend G_PROC_MIN_RECS As Integer = 1 'Minimum number of records to process
    ''' <summary>
    ''' Sets the length of all four recent-history arrays whenever Init or ClearRecentHistory
    ''' resizes them; with 50 the indices run from 0 to 49. Changing it after Init has no effect on
    ''' the arrays until ClearRecentHistory runs.
    ''' </summary>
    Friend G_GUI_RECENTLIMIT As Integer = 50 'Recent vectors to keep in history
    Friend G_R_GRAPHICPIXELSX As Integer = 500
    Friend G_R_GRAPHICPIXELSY As Integer = 500
    Friend G_R_POINTSIZE As Integer = 12
    Friend G_R_DEFAULTFILLCOLOUR As String = "lightgreen"
    Friend G_R_DEFAULTLINECOLOUR As String = "green4"
    Friend G_R_NEXTXLAB As String = ""
    Friend G_R_NEXTYLAB As String = ""
    Friend G_R_NEXTMAIN As String = ""
    Friend G_R_FILETYPE As String = "png"
    Friend G_R_GRAPHIC_NUMBER As Integer = 1

    'GUI ADVANCED OPTIONS (editable via menu)
    Friend G_GUI_CMDFRM As FrmGMEGUI
    Friend G_PERCENTDONE As Integer = 0

    'User editable variables
    Friend G_WDIn As String = "" 'Working directory for inputs
    Friend G_WDOut As String = "" 'Working directory for outputs
    Friend G_FOLDERBROWSER_FOLDER As String = ""
    Friend G_SRDefault As Boolean = True
    Friend G_Ignore_SR As Boolean = True
    Friend G_MAX_ATTEMPTS As Integer = 1000000
    Friend G_SILENT As Boolean = False
    Friend G_CANCEL_ALL_PROCESSING As Boolean = False
    Friend G_HAS_VIEW_EXTENT_SET As Boolean = False
    Friend G_VIEW_EXTENT_MINX As Double
    Friend G_VIEW_EXTENT_MAXX As Double
    Friend G_VIEW_EXTENT_MINY As Double
    Friend G_VIEW_EXTENT_MAXY As Double
    Friend G_GUI_RECENTFILELIST() As String
    Friend G_GUI_RECENTFOLDERLIST() As String
    Friend G_GUI_RECENTFEATUREDATESETLIST() As String
    Friend G_GUI_RECENTRASTERDATESETLIST() As String
    Friend G_GUI_CURRENTFIELDS1() As String
    Friend G_GUI_CURRENTFIELDS2() As String
    Friend G_GUI_CURRENTFOLDER As String = "C:\"

    'System Common
    Friend G_ERROR As Boolean = False 'INTERNAL ONLY
    Friend G_DEBUG As Boolean = False
    Friend G_DEBUG_R As Boolean = False
    Friend G_TIMER_ON As Boolean = False
    'Const Values
    Friend G_DELIMITER As String = ","
    ''' <summary>
    ''' Evaluated once when the module is first used, from the running assembly's version. Module
    ''' fields initialize in the order written, so this line must stay above G_Citation, which
    ''' concatenates it.
    ''' </summary>
    Friend G_Version As String = "Version " & My.Application.Info.Version.ToString
    Friend G_ESRI_MAJOR_VERSION_TARGET As String = "10"
    Friend G_Citation As String = "Doe, J. (2012). Geospatial Modelling Environment (" & _
                                        G_Version & "). (software). URL: http://www.gme-software.example/gme."

    'R specific variables
    Friend G_RI As R.R_Interface

    'GME hard coded values
    Friend G_GME_INSTALL_FOLDER As String = ""
    Friend G_INTERPRETONLY As Boolean = False

    ''' <summary>
    ''' A single shared generator used by RandomSeriesArray and therefore RandomSort. The
    ''' parameterless constructor seeds it from the clock, so sequences differ between runs and
    ''' cannot be replayed.
    ''' </summary>
    Friend G_MASTER_RANDOM As New Random

    ''' <summary>
    ''' These members carry explicit numbers, so reordering them keeps each value. The enums below
    ''' number from zero in declared order, so inserting or reordering members there shifts the
    ''' value of every later member.
    ''' </summary>
    Friend Enum SE_LAYER_TYPE
        UNDEFINED = 0
        VECTOR_POINT = 1
        VECTOR_LINE = 2
        VECTOR_POLYGON = 3
        RASTER = 4
        VECTOR_ANY = 5
        VECTOR_AND_RASTER = 6
    End Enum

    Friend Enum SE_BANDWIDTH_ESTIMATOR
        MANUALLY_DEFINED
        REFERENCE_BANDWIDTH
        LSCV
        LSCV_NO_COVARIANCE
        PLUGIN
        PLUGIN_NO_COVARIANCE
        BCV
        BCV_NO_COVARIANCE
        BCV2
        SCV
        CVH
    End Enum

    Friend Enum GME_GEOMETRYTYPE
        GEOMETRY_ANY
        GEOMETRY_POINT
        GEOMETRY_POLYLINE
        GEOMETRY_POLYGON
    End Enum

    Friend Enum GME_PARAMETER_TYPE
        TYPE_POINT
        TYPE_LINE
        TYPE_POLYGON
        TYPE_FEATURE
        TYPE_RASTER
        TYPE_GEODATASET
        TYPE_FILE
        TYPE_FOLDER
        TYPE_CONSTANT
        TYPE_INTEGER
        TYPE_REAL
        TYPE_NUMERIC
        TYPE_TEXT
        TYPE_BOOLEAN
        TYPE_FIELDNAME
        TYPE_UIDFIELDNAME
        TYPE_TABLE
        TYPE_LIST
        TYPE_EXTENT
        TYPE_NUMERICVECTOR
    End Enum

    Friend Enum SE_DISTRIBUTION
        UNIFORM
        NORMAL
        GAMMA
        WEIBULL
        BETA
        EXPONENTIAL
        LOGNORMAL
        POISSON
        BINOMIAL
        NEGBINOMIAL
        GEOMETRIC
        CAUCHY
        WRAPPEDCAUCHY
        EMPIRICAL
    End Enum

    Friend Enum SE_DISTRIBUTION2D
        UNIFORM
        NORMAL
    End Enum

    Friend Enum SE_FEATUREDATASOURCETYPE
        UNKNOWN
        SHAPEFILE
        PERSONALGEODATABASE
        FILEGEODATABASE
        DBASE
    End Enum

    Friend Enum SE_KERNEL_TYPE
        GAUSSIAN
        QUARTIC
        UNIFORM
    End Enum

#End Region

#Region "ESRI Initialization"
    Friend G_HAS_ESRI_LICENSE As Boolean = False
    Friend G_HAS_INITIALIZED_ESRI As Boolean = False
    Friend G_HAS_ESRI_INSTALLED As Boolean = False
    Friend G_ESRI_VERSION As String = ""
#End Region

#Region "Array Stuff"
    Friend ISImage() As String
    Friend ISText() As String
    Friend ISIndex() As Integer
#End Region

    ''' <summary>
    ''' Does its work only on the first call, because bCalledInit makes later calls do nothing. The
    ''' history arrays must be sized and blanked before ReadRecentLists runs, since it writes into
    ''' them by index and stops at their upper bound.
    ''' </summary>
    Friend Sub Init()
        Try
            If bCalledInit = False Then
                'Set recent filelist
                ReDim G_GUI_RECENTFILELIST(G_GUI_RECENTLIMIT - 1)
                ReDim G_GUI_RECENTFOLDERLIST(G_GUI_RECENTLIMIT - 1)
                ReDim G_GUI_RECENTFEATUREDATESETLIST(G_GUI_RECENTLIMIT - 1)
                ReDim G_GUI_RECENTRASTERDATESETLIST(G_GUI_RECENTLIMIT - 1)
                ' Every slot starts as an empty string rather than Nothing. The _Add routines
                ' treat an empty slot as free space, and WriteRecentLists stops at the first empty
                ' slot.
                Dim I As Integer
                For I = 0 To G_GUI_RECENTLIMIT - 1
                    G_GUI_RECENTFILELIST(I) = ""
                    G_GUI_RECENTFOLDERLIST(I) = ""
                    G_GUI_RECENTFEATUREDATESETLIST(I) = ""
                    G_GUI_RECENTRASTERDATESETLIST(I) = ""
                Next

                'Populate recent listings
                ReadRecentLists()

                'GME install folder (GME dll)
                Dim sAssemblyPath As String = Reflection.Assembly.GetExecutingAssembly.GetModules()(0).FullyQualifiedName
                ' The folder comes from the full path of the first module of the executing
                ' assembly, so it is the folder this assembly's file was loaded from.
                G_GME_INSTALL_FOLDER = Path.GetDirectoryName(sAssemblyPath)

                ' The flag is set before the registry check. If that check throws, the lists stay
                ' loaded, and a later Init call neither repeats this work nor retries the check.
                bCalledInit = True
                CheckESRIInstallation()
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets G_HAS_ESRI_INSTALLED and G_ESRI_VERSION from the RealVersion value in the machine
    ''' registry. The native path is tried first. The Wow6432Node path, which is the 32-bit registry
    ''' view on 64-bit Windows, is read only when the first key is missing or reading it threw.
    ''' </summary>
    Friend Sub CheckESRIInstallation()
        Dim bReDirectToSysWow As Boolean = True

        Try
            'Set default
            G_HAS_ESRI_INSTALLED = False

            'Get registry entry
            Dim regKey As RegistryKey
            ' The key is opened read-only (False). A missing key returns Nothing instead of
            ' throwing, and that leaves bReDirectToSysWow True so the fallback path is tried.
            regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\ESRI\ArcGIS", False)
            If Not regKey Is Nothing Then
                Try
                    G_ESRI_VERSION = CStr(regKey.GetValue("RealVersion"))
                    ' This is a prefix test on the version text. With the target "10", a
                    ' RealVersion of "10.1" sets the flag True and "9.3" sets it False.
                    If G_ESRI_VERSION.StartsWith(G_ESRI_MAJOR_VERSION_TARGET) Then
                        G_HAS_ESRI_INSTALLED = True
                    Else
                        G_HAS_ESRI_INSTALLED = False
                    End If
                    ' Reached only after a successful read and comparison. An exception above
                    ' skips this line, which leaves the fallback path enabled.
                    bReDirectToSysWow = False
                Catch ex As Exception
                    ' The flag is assigned only after the comparison succeeds, so a failure here
                    ' leaves G_HAS_ESRI_INSTALLED at the False set at the start of the method.
                    G_ESRI_VERSION = ""
                Finally
                    regKey.Close()
                End Try
            End If

            If bReDirectToSysWow Then
                regKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\ESRI\ArcGIS", False)
                If Not regKey Is Nothing Then
                    Try
                        G_ESRI_VERSION = CStr(regKey.GetValue("RealVersion"))
                        If G_ESRI_VERSION.StartsWith(G_ESRI_MAJOR_VERSION_TARGET) Then
                            G_HAS_ESRI_INSTALLED = True
                        Else
                            G_HAS_ESRI_INSTALLED = False
                        End If
                    Catch ex As Exception
                        G_ESRI_VERSION = ""
                    Finally
                        regKey.Close()
                    End Try
                End If
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns the largest element by comparing each entry with the running maximum, starting from
    ''' index 0 and scanning up to the first dimension's upper bound. For {2, 7, 5} the start is 2;
    ''' 7 then replaces it and 5 does not, giving 7.
    ''' </summary>
    Friend Function MaxArrayValue(value As System.Array) As Double
        If Not TypeOf value Is System.Array Then
            MaxArrayValue = 0#
            Exit Function
        End If

        Dim i As Integer
        ' i has not been assigned yet, so it is 0 and the first element seeds the maximum.
        MaxArrayValue = CDbl(value(i))
        For i = 1 To UBound(value, 1)
            If value(i) > MaxArrayValue Then
                MaxArrayValue = value(i)
            End If
        Next
    End Function

    ''' <summary>
    ''' Draws Count distinct integers from the inclusive range Minimum..Maximum, without replacement
    ''' and in the order drawn. A pool holds every candidate. Each draw picks a random pool index,
    ''' takes that value and closes the gap by shifting the tail left, so the pool shrinks by one.
    ''' Example: Minimum 3, Maximum 6, Count 2 gives the pool {3,4,5,6}. Drawing index 1 takes 4 and
    ''' leaves {3,5,6}; drawing index 2 then takes 6, returning {4,6}. The work grows with Count
    ''' times the width of the range.
    ''' </summary>
    Friend Function RandomSeriesArray(ByVal Minimum As Integer, ByVal Maximum As Integer, _
        ByVal Count As Integer) As Integer()

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim U As Integer
        Dim Pool() As Integer
        Dim M() As Integer

        'Return the minimum if the series is 1 long
        If Maximum = Minimum Then
            ' When Maximum equals Minimum the result is a one-element array holding Minimum,
            ' whatever Count is. This check runs before the parameter checks below.
            ReDim M(0)
            M(0) = Minimum
            Return M
        End If

        If Minimum > Maximum Then
            Throw New Exception("Invalid parameters (minimum > maximum)")
        End If

        ' Count may equal the range width plus one, which returns a full random permutation of the
        ' range. Any larger Count would need repeated values.
        If Count > Maximum - Minimum + 1 Then
            Throw New Exception("Invalid parameters (count > maximum - minimum)")
        End If

        ' U is the highest valid index in the pool, and it drops by one after each draw.
        U = Maximum - Minimum

        ReDim Pool(U)
        ReDim M(Count - 1)

        For i = Minimum To Maximum
            Pool(i - Minimum) = i
        Next

        For i = 0 To Count - 1
            ' Random.Next excludes its upper limit, so adding 1 lets j reach U, the last remaining
            ' pool entry.
            j = G_MASTER_RANDOM.Next(0, U + 1)
            M(i) = Pool(j)

            ' Removing the drawn value this way keeps the remaining entries packed at indices
            ' 0..U-1, so the next draw cannot repeat it. The stale copy left at index U falls
            ' outside the next draw's range.
            For k = j To U - 1
                Pool(k) = Pool(k + 1)
            Next

            U = U - 1
        Next
        Return M
    End Function

    ''' <summary>
    ''' Returns a shuffled copy of Data; Data itself is only read. RandomSeriesArray(0, n-1, n)
    ''' yields a random permutation of the indices, and output slot i takes Data at the i-th
    ''' permuted index. For {10, 20, 30}, the permutation {2, 0, 1} gives {30, 10, 20}. A
    ''' one-element array comes back as it is through the equal-bounds path. An empty array makes
    ''' Minimum exceed Maximum, so RandomSeriesArray throws.
    ''' </summary>
    Friend Function RandomSort(ByVal Data() As Integer) As Integer()
        Dim i As Integer
        Dim SortedIndex() As Integer
        Dim SortedWeight() As Integer

        ReDim SortedWeight(Data.GetUpperBound(0))
        SortedIndex = RandomSeriesArray(0, Data.GetUpperBound(0), Data.GetUpperBound(0) + 1)

        For i = 0 To Data.GetUpperBound(0)
            SortedWeight(i) = Data(SortedIndex(i))
        Next

        Return SortedWeight
    End Function
#Region "Error handling and reporting"
    ''' <summary>
    ''' Builds a non-modal message window with the exception's message and source. Show returns at
    ''' once, so the caller carries on while the window is open.
    ''' </summary>
    Friend Sub ShowErrorMessage(ByVal ex As Exception)
        Dim frmmsg As New FrmMsg
        frmmsg.Text = "Error"
        frmmsg.AddMessageText(("An error has occured. Please copy this error description if you wish to submit a query about this error." & vbCrLf & "Message: " & ex.Message & vbCrLf & "Source: " & ex.Source), 1)
        frmmsg.Show()
    End Sub

#End Region

#Region "Stupid Date Routines"
    ''' <summary>
    ''' Returns the day number within the year, counting 1 January as 1, by adding one to the days
    ''' elapsed since 1 January of the same year. For 1 March in a leap year that is 31 + 29 = 60
    ''' days, plus one, giving 61. The -1 default is returned only if IsDate rejects the value.
    ''' </summary>
    Public Function GetJulianDate(ByVal dtDate As Date) As Integer
        Dim i As Integer = -1

        If Not IsDate(dtDate) Then
            'do nothing
        Else
            ' The string "01/01/" followed by the year parses to 1 January whether the current
            ' culture reads the month or the day first, because both parts are 01.
            i = CInt(DateDiff("d", "01/01/" & Year(dtDate), dtDate, _
                FirstDayOfWeek.Sunday, FirstWeekOfYear.Jan1) + 1)
        End If

        GetJulianDate = i
    End Function

#End Region

#Region "Basic COM Release object"
    ''' <summary>
    ''' ReleaseComObject returns the count still held on the runtime callable wrapper, so the loop
    ''' repeats until that count reaches zero and the wrapper no longer holds the COM object.
    ''' Nothing and non-COM objects are ignored.
    ''' </summary>
    Friend Sub ReleaseCOMObject(ByVal COMObject As Object)
        Dim Result As Integer = 0

        If Not COMObject Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(COMObject) Then
            Do
                Result = System.Runtime.InteropServices.Marshal.ReleaseComObject(COMObject)
            Loop While Result > 0
            COMObject = Nothing
        End If
    End Sub
#End Region

#Region "Basic Rounding Number"
    ''' <summary>
    ''' Rounds dValue to the nearest multiple of dRoundTo by dividing by the step, rounding to a
    ''' whole number and multiplying back. SERound(17.3, 5) gives Round(3.46) * 5 = 15. Math.Round
    ''' with no mode rounds halves to even, so SERound(12.5, 5) gives Round(2.5) * 5 = 10, not 15. A
    ''' step of zero or below returns the value unchanged.
    ''' </summary>
    Friend Function SERound(ByVal dValue As Double, ByVal dRoundTo As Double) As Double
        If dRoundTo <= 0 Then
            SERound = dValue
        Else
            SERound = Math.Round(dValue / dRoundTo, 0) * dRoundTo
        End If
    End Function
#End Region

#Region "ShortDateString"
    ''' <summary>
    ''' Produces a stamp that sorts in time order. It is the year, then a two-digit month and day,
    ''' an underscore, then a two-digit hour (24-hour, from Date.Hour), minute and second. Month 3
    ''' becomes "03" and hour 9 becomes "09".
    ''' </summary>
    Friend Function GetDateTimeString(ByVal dt As Date) As String
        GetDateTimeString = CStr(dt.Year) & Make2CharDtStr(CStr(dt.Month)) & _
                Make2CharDtStr(CStr(dt.Day)) & "_" & Make2CharDtStr(CStr(dt.Hour)) & _
                Make2CharDtStr(CStr(dt.Minute)) & Make2CharDtStr(CStr(dt.Second))
    End Function

    ''' <summary>
    ''' Left-pads a one-character string with "0", returns "00" for an empty string and keeps only
    ''' the first two characters of anything longer. Passing Nothing fails on .Length.
    ''' </summary>
    Friend Function Make2CharDtStr(ByVal s As String) As String
        If s.Length = 0 Then
            Make2CharDtStr = "00"
        ElseIf s.Length = 1 Then
            Make2CharDtStr = "0" & s
        ElseIf s.Length = 2 Then
            Make2CharDtStr = s
        Else
            Make2CharDtStr = Left(s, 2)
        End If
    End Function

    ''' <summary>
    ''' Pads the decimal text of i with leading zeros to four characters, so 7 becomes "0007" and
    ''' 123 becomes "0123". Values of four or more digits come back unchanged, so 12345 stays
    ''' "12345".
    ''' </summary>
    Friend Function Make4CharCounterStr(ByVal i As Integer) As String
        If i.ToString.Length = 1 Then
            Make4CharCounterStr = "000" & i.ToString
        ElseIf i.ToString.Length = 2 Then
            Make4CharCounterStr = "00" & i.ToString
        ElseIf i.ToString.Length = 3 Then
            Make4CharCounterStr = "0" & i.ToString
        Else
            Make4CharCounterStr = i.ToString
        End If
    End Function
#End Region

#Region "Replace Punctuation"
    ''' <summary>
    ''' Replaces the listed single-quote variants with an ASCII apostrophe and the listed
    ''' double-quote variants with an ASCII double quote. Every other character is left as it is.
    ''' Nothing and empty input both return an empty string.
    ''' </summary>
    Friend Function ReplacePunctuation(ByVal s As String) As String
        If s Is Nothing Then
            ReplacePunctuation = ""
            Exit Function
        End If

        If s = "" Then
            ReplacePunctuation = ""
            Exit Function
        End If

        Dim cNew As String = ""
        ' Chr converts its argument through the current system ANSI code page, while ChrW uses the
        ' Unicode code point directly. The characters matched by the Chr lines therefore depend on
        ' the machine's code page.
        cNew = s.Replace(Chr(145), "'"c)
        cNew = cNew.Replace(Chr(146), "'"c)
        cNew = cNew.Replace(ChrW(8216), "'"c)
        cNew = cNew.Replace(ChrW(8217), "'"c)
        cNew = cNew.Replace("`"c, "'"c)
        cNew = cNew.Replace(Chr(180), "'"c)
        cNew = cNew.Replace(ChrW(8220), """"c)
        cNew = cNew.Replace(ChrW(8221), """"c)
        cNew = cNew.Replace(Chr(147), """"c)
        cNew = cNew.Replace(Chr(148), """"c)

        ReplacePunctuation = cNew
    End Function
#End Region

#Region "Recent File lists"

    ''' <summary>
    ''' Moves sFilePath to index 0 of the most-recent-first list. The search finds the first slot
    ''' holding the same path or an empty slot. Entries before that slot move down one, which
    ''' overwrites the old copy or fills the gap. Example with {A, B, C, ""}: adding C finds index 2
    ''' and gives {C, A, B, ""}, and adding D then finds index 3 and gives {D, C, A, B}. Init must
    ''' have sized the array first.
    ''' </summary>
    Friend Sub RecentFilesList_Add(ByVal sFilePath As String)
        ' The path is already the newest entry, so the order stays as it is.
        If G_GUI_RECENTFILELIST(0) = sFilePath Then
            Exit Sub
        End If

        Dim i As Integer
        Dim intKey As Integer = -1
        For i = 0 To G_GUI_RECENTFILELIST.GetUpperBound(0)
            If G_GUI_RECENTFILELIST(i) = sFilePath Or _
                    G_GUI_RECENTFILELIST(i) = "" Then
                intKey = i
                Exit For
            End If
        Next

        ' With no match and no free slot, every entry moves down one from the end, so the former
        ' last entry is overwritten and lost.
        If intKey = -1 Then 'Shift all values down one
            For i = 0 To G_GUI_RECENTFILELIST.GetUpperBound(0) - 1
                G_GUI_RECENTFILELIST(G_GUI_RECENTFILELIST.GetUpperBound(0) - i) = _
                        G_GUI_RECENTFILELIST(G_GUI_RECENTFILELIST.GetUpperBound(0) - i - 1)
            Next
            G_GUI_RECENTFILELIST(0) = sFilePath
        Else 'Shift all values starting with array key and bump down one
            ' Working from intKey down toward index 1, each slot is read as a source before it is
            ' overwritten as a destination, so every entry before intKey shifts intact.
            For i = 0 To intKey - 1
                G_GUI_RECENTFILELIST(intKey - i) = G_GUI_RECENTFILELIST(intKey - i - 1)
            Next
            G_GUI_RECENTFILELIST(0) = sFilePath
        End If
    End Sub

    ''' <summary>
    ''' The same most-recent-first update as RecentFilesList_Add, applied to the folder list.
    ''' </summary>
    Friend Sub RecentFolderList_Add(ByVal sPath As String)
        If G_GUI_RECENTFOLDERLIST(0) = sPath Then
            Exit Sub
        End If

        Dim i As Integer
        Dim intKey As Integer = -1
        For i = 0 To G_GUI_RECENTFOLDERLIST.GetUpperBound(0)
            If G_GUI_RECENTFOLDERLIST(i) = sPath Or _
                    G_GUI_RECENTFOLDERLIST(i) = "" Then
                intKey = i
                Exit For
            End If
        Next

        If intKey = -1 Then 'Shift all values down one
            For i = 0 To G_GUI_RECENTFOLDERLIST.GetUpperBound(0) - 1
                G_GUI_RECENTFOLDERLIST(G_GUI_RECENTFOLDERLIST.GetUpperBound(0) - i) = _
                        G_GUI_RECENTFOLDERLIST(G_GUI_RECENTFOLDERLIST.GetUpperBound(0) - i - 1)
            Next
            G_GUI_RECENTFOLDERLIST(0) = sPath
        Else 'Shift all values starting with array key and bump down one
            For i = 0 To intKey - 1
                G_GUI_RECENTFOLDERLIST(intKey - i) = G_GUI_RECENTFOLDERLIST(intKey - i - 1)
            Next
            G_GUI_RECENTFOLDERLIST(0) = sPath
        End If
    End Sub

    ''' <summary>
    ''' The same most-recent-first update, applied to the feature dataset list.
    ''' </summary>
    Friend Sub RecentFeatureDatasetList_Add(ByVal sPath As String)
        If G_GUI_RECENTFEATUREDATESETLIST(0) = sPath Then
            Exit Sub
        End If

        Dim i As Integer
        Dim intKey As Integer = -1
        For i = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
            If G_GUI_RECENTFEATUREDATESETLIST(i) = sPath Or _
                    G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then
                intKey = i
                Exit For
            End If
        Next

        If intKey = -1 Then 'Shift all values down one
            For i = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0) - 1
                G_GUI_RECENTFEATUREDATESETLIST(G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0) - i) = _
                        G_GUI_RECENTFEATUREDATESETLIST(G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0) - i - 1)
            Next
            G_GUI_RECENTFEATUREDATESETLIST(0) = sPath
        Else 'Shift all values starting with array key and bump down one
            For i = 0 To intKey - 1
                G_GUI_RECENTFEATUREDATESETLIST(intKey - i) = G_GUI_RECENTFEATUREDATESETLIST(intKey - i - 1)
            Next
            G_GUI_RECENTFEATUREDATESETLIST(0) = sPath
        End If
    End Sub

    ''' <summary>
    ''' The same most-recent-first update, applied to the raster dataset list.
    ''' </summary>
    Friend Sub RecentRasterDatasetList_Add(ByVal sPath As String)
        If G_GUI_RECENTRASTERDATESETLIST(0) = sPath Then
            Exit Sub
        End If

        Dim i As Integer
        Dim intKey As Integer = -1
        For i = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
            If G_GUI_RECENTRASTERDATESETLIST(i) = sPath Or _
                    G_GUI_RECENTRASTERDATESETLIST(i) = "" Then
                intKey = i
                Exit For
            End If
        Next

        If intKey = -1 Then 'Shift all values down one
            For i = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0) - 1
                G_GUI_RECENTRASTERDATESETLIST(G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0) - i) = _
                        G_GUI_RECENTRASTERDATESETLIST(G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0) - i - 1)
            Next
            G_GUI_RECENTRASTERDATESETLIST(0) = sPath
        Else 'Shift all values starting with array key and bump down one
            For i = 0 To intKey - 1
                G_GUI_RECENTRASTERDATESETLIST(intKey - i) = G_GUI_RECENTRASTERDATESETLIST(intKey - i - 1)
            Next
            G_GUI_RECENTRASTERDATESETLIST(0) = sPath
        End If
    End Sub

    ''' <summary>
    ''' Fills the four history arrays from one text file each in the user's application-data folder,
    ''' in file order. It skips lines that the filter below rejects and stops once an array is full.
    ''' Slots not reached keep the empty strings Init put there. When the folder does not exist it
    ''' is created and nothing is read; if it cannot be created, the routine returns quietly. Read
    ''' errors are rethrown after the reader and stream are closed.
    ''' </summary>
    Friend Sub ReadRecentLists()
        'Load folders and files recently used for faster interface responses
        Dim fstream As FileStream = Nothing
        Dim i As Integer
        Dim sLine As String
        Dim sStreamReader As StreamReader = Nothing 'Read from list

        Dim sPath2 As String
        sPath2 = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & _
                    "\GardaTia\GME"

        'make a folder there
        If Not Directory.Exists(sPath2) Then
            Try
                Directory.CreateDirectory(sPath2)
            Catch ex As Exception
            End Try

            If Not Directory.Exists(sPath2) Then
                Exit Sub 'Cant create directory in users profile 
            End If
        Else
            'Files
            i = 0
            If File.Exists(sPath2 & "\GMERECENTFILES.txt") Then
                Try
                    'Open stream
                    fstream = New FileStream(sPath2 & _
                            "\GMERECENTFILES.txt", FileMode.Open)
                    sStreamReader = New StreamReader(fstream)
                    While Not sStreamReader.EndOfStream 'Read all history into memory first
                        sLine = sStreamReader.ReadLine
                        If sLine <> "" Then
                            ' Only lines with a backslash after the first character, or starting
                            ' with "/", are kept. Bare file names are dropped, and so is any line
                            ' that starts with a backslash.
                            If sLine.IndexOf("\") > 0 OrElse sLine.StartsWith("/") Then 'Not just a file name
                                ' The bound is checked before storing, so lines beyond the array's
                                ' capacity are dropped instead of indexed.
                                If i > G_GUI_RECENTFILELIST.GetUpperBound(0) Then Exit While 'Out of bounds (shouldnt happen really in normal conditions)
                                G_GUI_RECENTFILELIST(i) = sLine
                                i += 1
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    'Close stream
                    If Not sStreamReader Is Nothing Then
                        ' Closing the reader also closes the underlying FileStream. The separate
                        ' check below then closes an already-closed stream, which has no effect,
                        ' or closes the stream alone when the reader was never created.
                        sStreamReader.Close()
                        sStreamReader = Nothing 'Collect garbage here
                    End If

                    If Not fstream Is Nothing Then
                        fstream.Close()
                        fstream = Nothing
                    End If
                End Try
            End If

            'Folders
            i = 0
            ' Folders, feature datasets and raster datasets repeat the file-list pattern, each
            ' with its own file and with the index counter reset to 0.
            If File.Exists(sPath2 & "\GMERECENTFOLDERS.txt") Then
                Try
                    'Open stream
                    fstream = New FileStream(sPath2 & _
                            "\GMERECENTFOLDERS.txt", FileMode.Open)
                    sStreamReader = New StreamReader(fstream)
                    While Not sStreamReader.EndOfStream 'Read all history into memory first
                        sLine = sStreamReader.ReadLine
                        If sLine <> "" Then
                            If sLine.IndexOf("\") > 0 OrElse sLine.StartsWith("/") Then 'Not just a file name
                                If i > G_GUI_RECENTFOLDERLIST.GetUpperBound(0) Then Exit While 'Out of bounds (shouldnt happen really in normal conditions)
                                G_GUI_RECENTFOLDERLIST(i) = sLine
                                i += 1
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    'Close stream
                    If Not sStreamReader Is Nothing Then
                        sStreamReader.Close()
                        sStreamReader = Nothing 'Collect garbage here
                    End If

                    If Not fstream Is Nothing Then
                        fstream.Close()
                        fstream = Nothing
                    End If
                End Try
            End If

            'Featuredatasets
            i = 0
            If File.Exists(sPath2 & "\GMERECENTFDATASETS.txt") Then
                Try
                    'Open stream
                    fstream = New FileStream(sPath2 & _
                            "\GMERECENTFDATASETS.txt", FileMode.Open)
                    sStreamReader = New StreamReader(fstream)
                    While Not sStreamReader.EndOfStream 'Read all history into memory first
                        sLine = sStreamReader.ReadLine
                        If sLine <> "" Then
                            If sLine.IndexOf("\") > 0 OrElse sLine.StartsWith("/") Then 'Not just a file name
                                If i > G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0) Then Exit While 'Out of bounds (shouldnt happen really in normal conditions)
                                G_GUI_RECENTFEATUREDATESETLIST(i) = sLine
                                i += 1
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    'Close stream
                    If Not sStreamReader Is Nothing Then
                        sStreamReader.Close()
                        sStreamReader = Nothing 'Collect garbage here
                    End If

                    If Not fstream Is Nothing Then
                        fstream.Close()
                        fstream = Nothing
                    End If
                End Try
            End If

            'Rasterdatasets
            i = 0
            If File.Exists(sPath2 & "\GMERECENTRDATASETS.txt") Then
                Try
                    'Open stream
                    fstream = New FileStream(sPath2 & _
                            "\GMERECENTRDATASETS.txt", FileMode.Open)
                    sStreamReader = New StreamReader(fstream)
                    While Not sStreamReader.EndOfStream 'Read all history into memory first
                        sLine = sStreamReader.ReadLine
                        If sLine <> "" Then
                            If sLine.IndexOf("\") > 0 OrElse sLine.StartsWith("/") Then 'Not just a file name
                                If i > G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0) Then Exit While 'Out of bounds (shouldnt happen really in normal conditions)
                                G_GUI_RECENTRASTERDATESETLIST(i) = sLine
                                i += 1
                            End If
                        End If
                    End While
                Catch ex As Exception
                    Throw
                Finally
                    'Close stream
                    If Not sStreamReader Is Nothing Then
                        sStreamReader.Close()
                        sStreamReader = Nothing 'Collect garbage here
                    End If

                    If Not fstream Is Nothing Then
                        fstream.Close()
                        fstream = Nothing
                    End If
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Saves each history array to its text file, one entry per line, from index 0 up to the first
    ''' empty slot. The order is files, folders, feature datasets, then raster datasets. If an
    ''' existing file cannot be deleted the routine exits at that point, so that list and the ones
    ''' after it are not written.
    ''' </summary>
    Friend Sub WriteRecentLists()
        'Save folders and files recently used for faster interface responses
        Dim fstream As FileStream = Nothing
        Dim i As Integer
        Dim sStreamWriter As StreamWriter = Nothing 'Write list to file

        Dim sPath2 As String
        sPath2 = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & _
                    "\GardaTia\GME"

        'make a folder there
        If Not Directory.Exists(sPath2) Then
            Try
                Directory.CreateDirectory(sPath2)
            Catch ex As Exception
            End Try

            If Not Directory.Exists(sPath2) Then
                Exit Sub 'Cant create directory in users profile 
            End If
        End If

        'Files
        If File.Exists(sPath2 & "\GMERECENTFILES.txt") Then
            Try
                ' The stream below opens with OpenOrCreate, which does not truncate. Deleting
                ' first means a shorter list is not left followed by the tail of an older, longer
                ' file.
                File.Delete(sPath2 & "\GMERECENTFILES.txt") 'Delete each
            Catch ex As Exception
            End Try

            If File.Exists(sPath2 & "\GMERECENTFILES.txt") Then Exit Sub
        End If

        Try 'Write File
            'Open stream
            fstream = New FileStream(sPath2 & _
                    "\GMERECENTFILES.txt", FileMode.OpenOrCreate, FileAccess.Write)
            sStreamWriter = New StreamWriter(fstream)
            For i = 0 To G_GUI_RECENTFILELIST.GetUpperBound(0)
                ' The first empty slot ends the output, so a list with eight filled entries
                ' becomes an eight-line file.
                If G_GUI_RECENTFILELIST(i) = "" Then Exit For

                sStreamWriter.WriteLine(G_GUI_RECENTFILELIST(i))
            Next
        Catch ex As Exception
            Throw
        Finally
            'Close stream
            If Not sStreamWriter Is Nothing Then
                sStreamWriter.Close()
                sStreamWriter = Nothing 'Collect garbage here
            End If

            If Not fstream Is Nothing Then
                fstream.Close()
                fstream = Nothing
            End If
        End Try

        'Folders
        If File.Exists(sPath2 & "\GMERECENTFOLDERS.txt") Then
            Try
                File.Delete(sPath2 & "\GMERECENTFOLDERS.txt") 'Delete each
            Catch ex As Exception
            End Try

            If File.Exists(sPath2 & "\GMERECENTFOLDERS.txt") Then Exit Sub
        End If

        Try 'Write File
            'Open stream
            fstream = New FileStream(sPath2 & _
                    "\GMERECENTFOLDERS.txt", FileMode.OpenOrCreate, FileAccess.Write)
            sStreamWriter = New StreamWriter(fstream)
            For i = 0 To G_GUI_RECENTFOLDERLIST.GetUpperBound(0)
                If G_GUI_RECENTFOLDERLIST(i) = "" Then Exit For

                sStreamWriter.WriteLine(G_GUI_RECENTFOLDERLIST(i))
            Next
        Catch ex As Exception
            Throw
        Finally
            'Close stream
            If Not sStreamWriter Is Nothing Then
                sStreamWriter.Close()
                sStreamWriter = Nothing 'Collect garbage here
            End If

            If Not fstream Is Nothing Then
                fstream.Close()
                fstream = Nothing
            End If
        End Try

        'Featuredatasets
        If File.Exists(sPath2 & "\GMERECENTFDATASETS.txt") Then
            Try
                File.Delete(sPath2 & "\GMERECENTFDATASETS.txt") 'Delete each
            Catch ex As Exception
            End Try

            If File.Exists(sPath2 & "\GMERECENTFDATASETS.txt") Then Exit Sub
        End If

        Try 'Write File
            'Open stream
            fstream = New FileStream(sPath2 & _
                    "\GMERECENTFDATASETS.txt", FileMode.OpenOrCreate, FileAccess.Write)
            sStreamWriter = New StreamWriter(fstream)
            For i = 0 To G_GUI_RECENTFEATUREDATESETLIST.GetUpperBound(0)
                If G_GUI_RECENTFEATUREDATESETLIST(i) = "" Then Exit For

                sStreamWriter.WriteLine(G_GUI_RECENTFEATUREDATESETLIST(i))
            Next
        Catch ex As Exception
            Throw
        Finally
            'Close stream
            If Not sStreamWriter Is Nothing Then
                sStreamWriter.Close()
                sStreamWriter = Nothing 'Collect garbage here
            End If

            If Not fstream Is Nothing Then
                fstream.Close()
                fstream = Nothing
            End If
        End Try

        'Rasterdatasets
        If File.Exists(sPath2 & "\GMERECENTRDATASETS.txt") Then
            Try
                File.Delete(sPath2 & "\GMERECENTRDATASETS.txt") 'Delete each
            Catch ex As Exception
            End Try

            If File.Exists(sPath2 & "\GMERECENTRDATASETS.txt") Then Exit Sub
        End If

        Try 'Write File
            'Open stream
            fstream = New FileStream(sPath2 & _
                    "\GMERECENTRDATASETS.txt", FileMode.OpenOrCreate, FileAccess.Write)
            sStreamWriter = New StreamWriter(fstream)
            For i = 0 To G_GUI_RECENTRASTERDATESETLIST.GetUpperBound(0)
                If G_GUI_RECENTRASTERDATESETLIST(i) = "" Then Exit For

                sStreamWriter.WriteLine(G_GUI_RECENTRASTERDATESETLIST(i))
            Next
        Catch ex As Exception
            Throw
        Finally
            'Close stream
            If Not sStreamWriter Is Nothing Then
                sStreamWriter.Close()
                sStreamWriter = Nothing 'Collect garbage here
            End If

            If Not fstream Is Nothing Then
                fstream.Close()
                fstream = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Resets all four arrays to G_GUI_RECENTLIMIT empty strings in memory only. The saved files
    ''' change only when WriteRecentLists next runs, which would then write them empty.
    ''' </summary>
    Friend Sub ClearRecentHistory()
        ReDim G_GUI_RECENTFILELIST(G_GUI_RECENTLIMIT - 1)
        ReDim G_GUI_RECENTFOLDERLIST(G_GUI_RECENTLIMIT - 1)
        ReDim G_GUI_RECENTFEATUREDATESETLIST(G_GUI_RECENTLIMIT - 1)
        ReDim G_GUI_RECENTRASTERDATESETLIST(G_GUI_RECENTLIMIT - 1)

        Dim I As Integer
        For I = 0 To G_GUI_RECENTLIMIT - 1
            G_GUI_RECENTFILELIST(I) = ""
            G_GUI_RECENTFOLDERLIST(I) = ""
            G_GUI_RECENTFEATUREDATESETLIST(I) = ""
            G_GUI_RECENTRASTERDATESETLIST(I) = ""
        Next
    End Sub

#End Region

End Module
End Namespace
