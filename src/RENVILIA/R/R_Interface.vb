Imports System
Imports System.IO
Imports SE = GardaTia.GME.Extension
Imports SED = GardaTia.GME.Geoprocessing
Imports SEG = GardaTia.GME.Geoprocessing
Imports GardaTia.GME.ArcGIS
Imports ESRIGEO = ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Carto
Imports GardaTia.RENVILIA.FileOperations
Imports GardaTia.RENVILIA.R
Imports System.Threading
Imports Microsoft.Win32


Namespace RENVILIA.R

   '===================================================================================================================
   ' R_Interface class
   '
   '   NOTE:
   '
   '   Most calls will go through Evaluate, and then if successful, then will do a:
   '
   '   cat(x, sep=",")
   '
   '   The result will be either a single value or a vector which can be parsed relatively easily.
   ' 
   '===================================================================================================================
   Public Class R_Interface

#Region "Private variables"
      ''' <summary>
      ''' Each R call is a separate Rscript.exe process run on a script file in sWD. State between
      ''' calls lives only in userdata.RData, which EvaluateNoReturn saves and each new script
      ''' reloads.
      ''' </summary>
      Private RDir As String = ""
      Private CurrentFileIndex As Integer = 1
      Private sWD As String = ""
      Private bValidRDirectory As Boolean = False
      Private sRVersion As String = ""
      Private sRCitation As String = ""
      Private ProcessProperties As New System.Diagnostics.ProcessStartInfo
      Private bHasResults As Boolean = False
      Private bLoadPreviousSession As Boolean = False
      Private sError As String = ""
      Private MsgLog As UTMessageLog
      ''' <summary>The output of the last single-command EvaluateNoReturn ("" after an error).</summary>
      Friend ReadOnly Property LastOutput As String = ""
#End Region  'Private variables

      '------------------------------------------------------------------------------------------------------------------
      ' Constructor
      '------------------------------------------------------------------------------------------------------------------
      Friend Sub New(ByRef MessageLog As UTMessageLog, ByVal WorkingDirectory As String)
         MsgLog = MessageLog
         sWD = WorkingDirectory
         Try
            SearchForRDirectory()
            ' Not finding R is only a warning. The object is still created, but Initialize is
            ' skipped, so no script can run until a folder is set and Initialize is called.
            If RDir = "" Then
               MsgLog.AddMessage("GME was unable to locate R and will not be able to run any commands requiring R until the R folder has been identified with the r.setpath() command.", SEMessageType.mtWarning)
            Else
               Initialize()
            End If
         Catch ex As Exception
            Throw
         End Try
      End Sub
      '------------------------------------------------------------------------------------------------------------------
      ' Initialize()   Performs any necessary initialization
      '------------------------------------------------------------------------------------------------------------------
      Friend Sub Initialize()
         ' Cleared so GetCurrentVersion and GetCitation query the newly selected R again.
         sRVersion = ""
         sRCitation = ""
         If Directory.Exists(RDir) Then
            If File.Exists(RDir & "\Rscript.exe") Then
               bValidRDirectory = True
               ' ProcessProperties gets a program to start only here, after Rscript.exe is
               ' confirmed to exist.
               ProcessProperties.FileName = RDir & "\Rscript.exe"
               ProcessProperties.WindowStyle = ProcessWindowStyle.Hidden

               ' Check that the working directory for R processing exists, and if not, try adding it
               If Directory.Exists(sWD) Then
                  ' The working folder is emptied on every Initialize, including userdata.RData
                  ' and any script. sWD must therefore be a folder used only by this class, and
                  ' each Initialize starts R with no saved objects.
                  Directory.Delete(sWD, True)
                  Directory.CreateDirectory(sWD)
               Else
                  Directory.CreateDirectory(sWD)
               End If
               ' If the above failed, the files could be locked, or this user may not have write permissions for that directory.
               If Not Directory.Exists(sWD) Then
                  MsgLog.AddMessage("Could not establish a working directory for R here: " & sWD & "<br>" & _
                                 "The folder may be locked, or you may not have write permissions.", SEMessageType.mtError)
                  G_ERROR = True
                  Exit Sub
               End If


            Else   ' Rscript.exe is not in the selected folder
               MsgLog.AddMessage("The specified folder does not contain Rscript.exe: " & RDir & "<br>" & _
                     "Please use the r.setpath() command to identify this folder.", SEMessageType.mtError)
               G_ERROR = True
               Exit Sub
            End If

         Else  ' rbin folder does not exist
            MsgLog.AddMessage("The specified folder does not exist: " & RDir & "<br>" & _
                              "Please use the r.setpath() command to identify a valid R bin folder.", SEMessageType.mtError)
            G_ERROR = True
            Exit Sub
         End If

      End Sub

#Region "Properties"

      '------------------------------------------------------------------------------------------------------------------
      ' RExecutableDirectory()(Property)   
      ' 
      ' ""                                  => [returns] the current R installation directory (R_HOME)
      ' "C:\Program Files\R\R-2.7.1\bin"    => [assigns] the current R installation directory (R_HOME)
      ' 
      '------------------------------------------------------------------------------------------------------------------
      Friend Property RExecutableDirectory() As String
         Get
            RExecutableDirectory = RDir
         End Get
         Set(ByVal value As String)
            ' Paths are built by appending "\name", so one trailing backslash is removed:
            ' "C:\R\bin\" becomes "C:\R\bin". Setting the value does not check the folder;
            ' IsRExecutableDirectoryValid and Initialize do.
            If value.EndsWith("\") Then
               RDir = value.Substring(0, value.Length - 1)
            Else
               RDir = value
            End If
         End Set
      End Property

      '------------------------------------------------------------------------------------------------------------------
      ' RWorkingDirectory()(Property)   
      ' 
      ' ""                                  => [returns] the current R working directory
      ' "C:\Program Files\R\R-2.7.1\bin"    => [assigns] the current R working directory
      ' 
      '------------------------------------------------------------------------------------------------------------------
      Friend Property RWorkingDirectory() As String
         Get
            RWorkingDirectory = sWD
         End Get
         Set(ByVal value As String)
            ' One trailing backslash is stripped for the same reason. A new folder is created and
            ' emptied only by the next Initialize.
            If value.EndsWith("\") Then
               sWD = value.Substring(0, value.Length - 1)
            Else
               sWD = value
            End If
         End Set
      End Property

#End Region  ' Properties

#Region "Private methods"

      '------------------------------------------------------------------------------------------------------------------
      ' WriteLineToRScript()   Writes the command or set of commends to the file rscrpt.txt and saves it in sWD
      '------------------------------------------------------------------------------------------------------------------
      Private Function WriteLineToRScript(ByVal sCmd As String) As Boolean
         Dim fs As FileStream = Nothing
         Dim fDebug As FileStream = Nothing
         Dim strw As StreamWriter = Nothing
         Dim swDebug As StreamWriter = Nothing

         Try
            If G_DEBUG_R Then
               ' With G_DEBUG_R every command is also appended to debug.txt, which the per-call
               ' cleanup does not remove.
               fDebug = New FileStream(sWD & "\debug.txt", FileMode.Append)
               swDebug = New StreamWriter(fDebug)
            End If

            ' Write the command to the script file
            If File.Exists(sWD & "\rscript" & CurrentFileIndex & ".txt") Then
               fs = New FileStream(sWD & "\rscript" & CurrentFileIndex & ".txt", FileMode.Append)
               strw = New StreamWriter(fs)
            Else
               fs = New FileStream(sWD & "\rscript" & CurrentFileIndex & ".txt", FileMode.Create)
               strw = New StreamWriter(fs)

               ' Write the load previous session (and working directory)
               If bLoadPreviousSession AndAlso File.Exists(sWD & "\userdata.RData") Then
                  ' A new Rscript process starts with no objects, so a new script first reloads
                  ' the workspace saved by EvaluateNoReturn. This line is written only when the
                  ' file is created, which keeps it ahead of every command appended later.
                  ' Backslashes are doubled because R reads a single backslash in a string literal
                  ' as an escape.
                  strw.WriteLine("load(""" & sWD.Replace("\", "\\") & "\\userdata.RData"")")
                  If G_DEBUG_R Then
                     swDebug.WriteLine("load(""" & sWD.Replace("\", "\\") & "\\userdata.RData"")")
                  End If
               End If
            End If

            ' Now write whatever command(s) are of interest
            strw.WriteLine(sCmd)

            ' If Everything worked so far, and we are working in debug mode, the command now executes
            If G_DEBUG_R Then
               swDebug.WriteLine(sCmd)
            End If
         Catch ex As Exception
         Finally
            If strw IsNot Nothing Then
               strw.Close()
               strw = Nothing
            End If
            If fs IsNot Nothing Then
               fs.Close()
               fs = Nothing
            End If
            If swDebug IsNot Nothing Then
               swDebug.Close()
               swDebug = Nothing
            End If
            If fDebug IsNot Nothing Then
               fDebug.Close()
               fDebug = Nothing
            End If
         End Try

         ' Exceptions above are swallowed, so True comes back even when nothing was written.
         Return True
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' WriteLineToRScript()(Overload)   Writes the command or set of commends to the file rscrpt.txt and saves it in sWD
      '------------------------------------------------------------------------------------------------------------------
      Private Function WriteLineToRScript(ByVal sCmd() As String) As Boolean
         Dim fs As FileStream = Nothing
         Dim fDebug As FileStream = Nothing
         Dim strw As StreamWriter = Nothing
         Dim swDebug As StreamWriter = Nothing
         Dim I As Integer

         Try
            If G_DEBUG_R Then
               fDebug = New FileStream(sWD & "\debug.txt", FileMode.Append)
               swDebug = New StreamWriter(fDebug)
            End If

            ' Write the command to the script file
            If File.Exists(sWD & "\rscript" & CurrentFileIndex & ".txt") Then
               fs = New FileStream(sWD & "\rscript" & CurrentFileIndex & ".txt", FileMode.Append)
               strw = New StreamWriter(fs)
            Else
               fs = New FileStream(sWD & "\rscript" & CurrentFileIndex & ".txt", FileMode.Create)
               strw = New StreamWriter(fs)

               ' Write the load previous session (and working directory)
               If bLoadPreviousSession AndAlso File.Exists(sWD & "\userdata.RData") Then
                  strw.WriteLine("load(""" & sWD.Replace("\", "\\") & "\\userdata.RData"")")
                  If G_DEBUG_R Then
                     swDebug.WriteLine("load(""" & sWD.Replace("\", "\\") & "\\userdata.RData"")")
                  End If
               End If
            End If

            ' Now write whatever command(s) are of interest
            For I = 0 To sCmd.GetUpperBound(0)
               If sCmd(I) IsNot Nothing OrElse sCmd(I) = "" Then
                  strw.WriteLine(sCmd(I))
                  ' If Everything worked so far, and we are working in debug mode, the command now executes
                  If G_DEBUG_R Then
                     swDebug.WriteLine(sCmd(I))
                  End If
               End If
            Next

         Catch ex As Exception
         Finally
            If strw IsNot Nothing Then
               strw.Close()
               strw = Nothing
            End If
            If fs IsNot Nothing Then
               fs.Close()
               fs = Nothing
            End If
            If swDebug IsNot Nothing Then
               swDebug.Close()
               swDebug = Nothing
            End If
            If fDebug IsNot Nothing Then
               fDebug.Close()
               fDebug = Nothing
            End If
         End Try

         Return True
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' DeleteResultsFile()   Deletes the results file in sWD
      '------------------------------------------------------------------------------------------------------------------
      Private Sub DeleteResultsFile()
         Try
            If File.Exists(sWD & "\results.txt") Then
               File.Delete(sWD & "\results.txt")
            End If
         Catch ex As Exception
            Throw
         End Try
      End Sub
      '------------------------------------------------------------------------------------------------------------------
      ' DeleteScriptFile()   Deletes the script file (rscript.txt) in sWD
      '------------------------------------------------------------------------------------------------------------------
      Private Sub DeleteScriptFile()
         Try
            If File.Exists(sWD & "\rscript" & CurrentFileIndex & ".txt") Then
               File.Delete(sWD & "\rscript" & CurrentFileIndex & ".txt")
            End If
         Catch ex As Exception
            Throw
         End Try
      End Sub

      '------------------------------------------------------------------------------------------------------------------
      ' RunRScript()   Parses, compiles, and runs the R script found in rscript.txt in sWD.
      '------------------------------------------------------------------------------------------------------------------
      Friend Function RunRScript(Optional ByVal ContinueOnError As Boolean = False) As Boolean
         Try
            ' A Rscript.exe command-line process always returns r.GetResultsString() in a file, even if it's empty, so
            ' we are using the this file as our basic test for whether the command was successful.
            bHasResults = False
            ' Also, a previous files probably exists in the same location, so we need to delete it
            DeleteResultsFile()

            ' Run the command/s. The paths are quoted: Mono splits the line shell-style, where an
            ' unquoted "\" escapes the next character and a space splits a path.
            ProcessProperties.Arguments = """" & sWD & "\rscript" & CurrentFileIndex & ".txt"" > """ & sWD & "\results.txt"" 2>&1"
            Using RunProcess As Process = Process.Start(ProcessProperties)
               ' Blocks the calling thread until R finishes, with no timeout.
               RunProcess.WaitForExit()
            End Using
            System.Threading.Thread.Sleep(50)

            ' Check to see whether the command/s produced some output
            If File.Exists(sWD & "\results.txt") Then

               ' Now we need to determine if errors occurred
               If HasError() Then
                  ' With ContinueOnError the error is neither logged nor flagged in G_ERROR, and
                  ' the caller only sees False. IsRLibraryInstalled uses this to probe quietly.
                  If ContinueOnError Then
                     Return False
                  Else
                     MsgLog.AddMessage("An error occurred when running a command in R. The message below may indicate " & _
                           "the source of the error (especially if it is a syntax error). Please also ensure that all required " & _
                           "libraries have been installed for the currently specified version of R.<br>" & _
                           sError, SEMessageType.mtError)
                     G_ERROR = True
                     ' Exit Function returns the default False, with bHasResults still False.
                     Exit Function
                  End If

               Else  ' No error occurred
                  bHasResults = True
               End If

            Else
               MsgLog.AddMessage("An error occurred when running a command in R (no output was generated). Please ensure that " & _
                              "all required libraries have been installed for the currently specified version of R.", _
                              SEMessageType.mtError)
               G_ERROR = True
               Exit Function
            End If

         Catch ex As Exception
            Throw
         Finally

         End Try

         Return bHasResults
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' HasError()   Determines if there is an error message in the results file
      '------------------------------------------------------------------------------------------------------------------
      Private Function HasError() As Boolean
         Dim fs As FileStream = Nothing
         Dim sr As StreamReader = Nothing
         Dim s As String

         HasError = False
         Try
            fs = New FileStream(sWD & "\results.txt", FileMode.Open)
            sr = New StreamReader(fs)
            s = ""

            ' The first line has to be checked before entering the while loop below
            s = sr.ReadLine()
            ' Any line whose lower-cased text contains "error" counts, so output that merely holds
            ' that word, such as a printed value or an object name, is also treated as a failure.
            ' If results.txt is empty, ReadLine returns Nothing and the call on it throws; the
            ' empty Catch swallows that and HasError stays False.
            If s.ToLower.Contains("error") Then
               HasError = True
               sError = s
               Exit Try
            End If

            ' We loop until the end of the file to see if there is an error message. The message usually goes in the
            ' first or second line, but occasionally may not be the first thing output to the command line.
            Do While Not sr.EndOfStream
               s = sr.ReadLine()
               If s.ToLower.Contains("error") Then
                  HasError = True
                  sError = s
                  Exit Do
               End If
            Loop

         Catch ex As Exception
         Finally
            If sr IsNot Nothing Then
               sr.Close()
               sr = Nothing
            End If
            If fs IsNot Nothing Then
               fs.Close()
               fs = Nothing
            End If
         End Try

      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' GetResultsString()   Reads results.txt and outputs the result. A results file should have 
      '                      already been written by the Evaluate() function, which is always 
      '                      called before this function.
      '------------------------------------------------------------------------------------------------------------------
      Private Function GetResultsString() As String
         Dim fs As FileStream = Nothing
         Dim sr As StreamReader = Nothing
         GetResultsString = ""

         Try
            fs = New FileStream(sWD & "\results.txt", FileMode.Open)
            sr = New StreamReader(fs)
            ' Lines are joined with no separator. A value that dump prints on the line after "name
            ' <-" is therefore read as one string, but a break inside printed output is lost: "1,
            ' 2" then "3" becomes "1, 23". An empty file returns "". Read in one piece: joining
            ' line by line takes minutes under Mono for a dump of 100000 values.
            GetResultsString = sr.ReadToEnd().Replace(vbCr, "").Replace(vbLf, "")

         Catch ex As Exception
         Finally
            If sr IsNot Nothing Then
               sr.Close()
               sr = Nothing
            End If
            If fs IsNot Nothing Then
               fs.Close()
               fs = Nothing
            End If
         End Try

      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' ExpandIntegerRun()   Writes out a run of integers as dump prints it, "a:b" (counting down when b < a), as c(a, ..., b)
      '------------------------------------------------------------------------------------------------------------------
      Private Function ExpandIntegerRun(ByVal m As System.Text.RegularExpressions.Match) As String
         Dim istart As Integer = CInt(m.Groups(1).Value), iend As Integer = CInt(m.Groups(2).Value)
         Dim vt(System.Math.Abs(iend - istart)) As String
         For I As Integer = 0 To vt.GetUpperBound(0)
            vt(I) = CStr(istart + I * System.Math.Sign(iend - istart))
         Next
         Return "c(" & String.Join(", ", vt) & ")"
      End Function

#End Region    'Private methods

#Region "Friend methods"

      '------------------------------------------------------------------------------------------------------------------
      ' IsRExecutableDirectoryValid()      Verifies that the R executable folder exists and contains Rscript.exe
      '                                    Returns True or False
      '------------------------------------------------------------------------------------------------------------------
      Friend Function IsRExecutableDirectoryValid() As Boolean
         If Directory.Exists(RDir) AndAlso File.Exists(RDir & "\Rscript.exe") Then
            Return True
         Else
            Return False
         End If
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' GetCitation()      Returns a string with citation information from the current version of R (with linefeed vbCrLf)
      '------------------------------------------------------------------------------------------------------------------
      Friend Function GetCitation() As String
         ' Version and citation are cached after the first successful query, and Initialize clears
         ' them.
         If sRCitation = "" Then
            WriteLineToRScript("citation()")
            If RunRScript() Then
               sRCitation = GetResultsString()
               ' IndexOf > 0 ignores a match at position 0. The text is cut three characters
               ' before "BibTeX", then made to start at "R Development Core Team".
               If sRCitation.IndexOf("BibTeX") > 0 Then
                  sRCitation = sRCitation.Substring(0, sRCitation.IndexOf("BibTeX") - 3).Trim()
               End If
               If sRCitation.IndexOf("R Development Core Team") > 0 Then
                  sRCitation = sRCitation.Substring(sRCitation.IndexOf("R Development Core Team")).Trim()
               End If
            End If
            DeleteScriptFile()
            DeleteResultsFile()
         End If
         Return sRCitation
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' GetCurrentVersion()      Returns a string containing the current version of R installed on the machine
      '------------------------------------------------------------------------------------------------------------------
      Friend Function GetCurrentVersion() As String
         If sRVersion = "" Then
            WriteLineToRScript("cat(R.Version()$version.string, "" ("", R.Version()$platform, "")"", sep="""")")
            If RunRScript() Then
               sRVersion = GetResultsString()
            End If
            DeleteScriptFile()
            DeleteResultsFile()
         End If
         Return sRVersion
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' ListObjects()      List all current R objects in scope.
      '------------------------------------------------------------------------------------------------------------------
      Friend Function ListObjects() As String
         ListObjects = ""
         WriteLineToRScript("ls()")
         If RunRScript() Then
            ListObjects = GetResultsString()
            ' An empty workspace prints character(0), and an empty file reads as Nothing, which
            ' equals "" here. Both are reported as "(No R objects)".
            If ListObjects = "" OrElse ListObjects = "character(0)" Then
               ListObjects = "(No R objects)"
            End If
         End If
         DeleteScriptFile()
         DeleteResultsFile()
      End Function
      '------------------------------------------------------------------------------------------------------------------
      '------------------------------------------------------------------------------------------------------------------
      ' Evaluate_VectorDouble()      Run a command against an interactive session of R and return a double[]
      '------------------------------------------------------------------------------------------------------------------
      Friend Function Evaluate_VectorDouble(ByVal sCmd As String) As Double()
         Try
            Evaluate_VectorDouble = Nothing
            WriteLineToRScript("res <- " & sCmd)
            ' digits=22 lets cat print up to 22 significant digits, so the parsed value loses as
            ' little precision as possible. sep ", " puts the whole vector on one comma-separated
            ' line.
            WriteLineToRScript("options(digits=22);cat(res, sep="", "")")
            If RunRScript() Then
               ' Splitting on the comma leaves a leading space, from the ", " separator, on every
               ' value after the first.
               Dim sResults() As String = GetResultsString().Split(","c)
               Dim adResults() As Double = New Double(sResults.GetUpperBound(0)) {}
               For I As Integer = 0 To sResults.GetUpperBound(0)
                  adResults(I) = CDbl(sResults(I))
               Next
               Evaluate_VectorDouble = adResults
            End If
            DeleteScriptFile()
            DeleteResultsFile()
         Catch ex As Exception
            Throw
         End Try
      End Function

      '------------------------------------------------------------------------------------------------------------------
      ' Evaluate_VectorInt32()      Run a command against an interactive session of R and return a int32[]
      '------------------------------------------------------------------------------------------------------------------
      Friend Function Evaluate_VectorInt32(ByVal sCmd As String) As Int32()
         Dim I As Integer

         Try
            Evaluate_VectorInt32 = Nothing
            ' The same steps as Evaluate_VectorDouble, written as one line joined with semicolons.
            WriteLineToRScript(("res <- " & sCmd & ";options(digits=22);cat(res, sep="", "")"))
            If RunRScript() Then
               Dim sResults As String = GetResultsString()
               Dim sValues() As String = sResults.Split(","c)
               Dim aiResults() As Integer = New Integer(sValues.GetUpperBound(0)) {}
               For I = 0 To sValues.GetUpperBound(0)
                  aiResults(I) = CInt(sValues(I))
               Next
               Evaluate_VectorInt32 = aiResults
            End If
            DeleteScriptFile()
            DeleteResultsFile()
         Catch ex As Exception
            Throw
         End Try
      End Function

      '------------------------------------------------------------------------------------------------------------------
      ' Evaluate_String()      Run a command against an interactive session of R and return a string. 
      '                        Optional argument Digits gives the number of significant digits to return
      '                        (default for R is 7; set Digits to -1 to return default; maximum allowed is 22)
      '------------------------------------------------------------------------------------------------------------------
      Friend Function Evaluate_String(ByVal sCmd As String, Optional ByVal Digits As Integer = 0) As String
         Try
            Evaluate_String = ""
            ' Digits of 0 or less leave R's digits option unchanged. Above 22 it is capped at 22,
            ' the value the vector evaluators use.
            If Digits > 0 Then
               If Digits > 22 Then Digits = 22
               WriteLineToRScript("options(digits=" & Digits & ");cat(" & sCmd & ", sep="", "")")
            Else
               WriteLineToRScript("cat(" & sCmd & ", sep="", "")")
            End If

            If RunRScript() Then
               Evaluate_String = GetResultsString()
            End If
            DeleteScriptFile()
            DeleteResultsFile()

         Catch ex As Exception
            Throw
         End Try
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' EvaluateNoReturn()      Run a command against an interactive session of R that does not return a value
      '------------------------------------------------------------------------------------------------------------------
      Friend Function EvaluateNoReturn(ByVal sCmd As String) As Boolean
         Try
            ' Run the command and all those before it in the session
            WriteLineToRScript(sCmd)
            ' Saving the workspace after the command is what lets later scripts see the objects it
            ' created. Evaluate_String, the vector evaluators and GetSymbol never save, so anything
            ' they assign lasts only for their own run. .Random.seed is left out: loaded back into
            ' every later script, it would make their random draws repeat.
            WriteLineToRScript("save(list=setdiff(ls(all.names=TRUE), "".Random.seed""), file=""" & sWD.Replace("\", "\\") & "\\userdata.RData"",compress=F)")
            _LastOutput = ""
            If RunRScript() Then
               ' Set only after a successful run, so a failed first command leaves later scripts
               ' without the load line. Once True it is never cleared in this class; the
               ' File.Exists check on userdata.RData still guards against a removed image.
               bLoadPreviousSession = True
               ' What R printed (e.g. "[1] 5" for mean(x)), line by line, for Cmd_R to show.
               _LastOutput = String.Join("<br>", File.ReadAllLines(sWD & "\results.txt"))
            End If
            ' Deleting the script here makes the next WriteLineToRScript create a new file, and
            ' only a new file gets the load line.
            DeleteScriptFile()
            DeleteResultsFile()
            ' Returns True whether or not R reported an error. A failure shows only through
            ' G_ERROR and the message log, and SetSymbol passes this True on to its own caller.
            Return True
         Catch ex As Exception
            Throw
         End Try
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' EvaluateNoReturn()(Overload)      Run a command against an interactive session of R that does not return a value
      '------------------------------------------------------------------------------------------------------------------
      Friend Function EvaluateNoReturn(ByVal ParamArray sCmd() As String) As Boolean
         Try
            ' Run the command and all those before it in the session
            WriteLineToRScript(sCmd)
            WriteLineToRScript("save(list=setdiff(ls(all.names=TRUE), "".Random.seed""), file=""" & sWD.Replace("\", "\\") & "\\userdata.RData"",compress=F)")
            If RunRScript() Then
               bLoadPreviousSession = True
            End If
            DeleteScriptFile()
            DeleteResultsFile()
            Return True
         Catch ex As Exception
            Throw
         End Try
      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' IsRLibraryInstalled()      Determines if the specified library is installed
      '------------------------------------------------------------------------------------------------------------------
      Friend Function IsRLibraryInstalled(ByVal sRLib As String) As Boolean
         Try
            WriteLineToRScript("library(" & sRLib & ")")
            ' library() stops with an error when the package is missing, and HasError sees that.
            ' ContinueOnError keeps this expected failure out of the message log and G_ERROR.
            If RunRScript(ContinueOnError:=True) Then
               DeleteScriptFile()
               DeleteResultsFile()
               Return True
            End If
            DeleteScriptFile()
            DeleteResultsFile()
            Return False
         Catch ex As Exception
            Throw
         End Try
      End Function

      '------------------------------------------------------------------------------------------------------------------
      ' SetSymbol()     Args: name as string, data as object
      '                 
      '                 Returns False if there is an error.
      '------------------------------------------------------------------------------------------------------------------
      Friend Function SetSymbol(ByVal name As String, ByVal data As Object, _
                                Optional ByVal NoDataValue As String = "") As Boolean
         ' Builds an R assignment from the .NET value and runs it through EvaluateNoReturn, so the
         ' object is saved into the session workspace.
         Dim bReturn As Boolean = False
         Dim sValues As String = ""
         Dim sRAsInt As String = ""
         Dim sRAsIntEnd As String = ""
         Try
            'http://cran.r-project.org/doc/manuals/R-exts.html#Handling-R-objects-in-C

            If TypeOf (data) Is System.Array Then
               ' Handle array object
               sValues = ""
               Dim da As Array
               da = CType(data, Array)
               ' An empty array runs nothing and returns False.
               If da.Length > 0 Then
                  If da.Rank = 1 Then
                     ' The first element alone decides the type used for the whole array.
                     If IsNumeric(da(0)) Then
                        sValues = CStr(da(0))
                        For I As Integer = 1 To da.GetUpperBound(0)
                           sValues = sValues & ", " & da(I)
                        Next
                        ' Numeric types other than Double and Single are wrapped in as.integer, so
                        ' R stores an integer vector rather than its default double.
                        If TypeOf (da(0)) IsNot Double AndAlso TypeOf (da(0)) IsNot Single Then
                           sRAsInt = "as.integer("
                           sRAsIntEnd = ")"
                        End If
                        If NoDataValue = "" Then
                           bReturn = EvaluateNoReturn(name & " <- " & sRAsInt & "c(" & sValues & ")" & sRAsIntEnd)
                        Else
                           ' The extra statement replaces every element equal to NoDataValue with
                           ' NA. For vector x and NoDataValue "-9999" it reads x[x==-9999] <- NA.
                           ' NoDataValue is inserted as R source text.
                           bReturn = EvaluateNoReturn(name & " <- " & sRAsInt & "c(" & sValues & ")" & sRAsIntEnd & _
                                                      ";" & name & "[" & name & "==" & NoDataValue & "] <- NA")
                        End If
                     ElseIf IsDate(da(0)) Then
                        sValues = ("'" & ConvertDateToPOSIXString(CDate(da(0))) & "'")
                        For I As Integer = 1 To da.GetUpperBound(0)
                           sValues = sValues & ", " & "'" & ConvertDateToPOSIXString(CDate(da(I))) & "'"
                        Next
                        bReturn = EvaluateNoReturn((name & " <- as.POSIXct(c(" & sValues & "))"))
                     Else
                        sValues = ("""" & da(0) & """")
                        For I As Integer = 1 To da.GetUpperBound(0)
                           sValues = sValues & ", " & """" & da(I) & """"
                        Next
                        bReturn = EvaluateNoReturn((name & " <- c(" & sValues & ")"))
                     End If

                  ElseIf da.Rank = 2 Then
                     ' Rows and columns are here in Fortran order (columns first - like VB; but we are iterating through the elements as stored
                     ' in R, which is also Fortran order.) However, R does allow for the possibility that a matrix be instantiated as c-order.
                     ' However, according to the R documentation, matrices are in fact always Fortran order. This may change with the
                     ' implementation of the C-order matrix.
                     If IsNumeric(da(0, 0)) Then
                        sValues = ""
                        ' Columns outer, rows inner, which matches matrix()'s default column-wise
                        ' fill. A 2 x 3 array is sent as (0,0), (1,0), (0,1), (1,1), (0,2), (1,2)
                        ' with nrow=2, ncol=3.
                        For C As Integer = 0 To da.GetUpperBound(1)
                           For R As Integer = 0 To da.GetUpperBound(0)
                              sValues = sValues & ", " & da(R, C)
                           Next
                        Next
                        ' Drops the ", " that the loop puts before the first value.
                        sValues = sValues.Substring(2)
                        If TypeOf (da(0, 0)) IsNot Double AndAlso TypeOf (da(0, 0)) IsNot Single Then
                           sRAsInt = "as.integer("
                           sRAsIntEnd = ")"
                        End If
                        If NoDataValue = "" Then
                           bReturn = EvaluateNoReturn(name & " <- " & sRAsInt & "matrix(c(" & sValues & "), nrow=" & _
                                                      da.GetUpperBound(0) + 1 & ", ncol=" & da.GetUpperBound(1) + 1 & ")" & sRAsIntEnd)
                        Else
                           bReturn = EvaluateNoReturn(name & " <- " & sRAsInt & "matrix(c(" & sValues & "), nrow=" & _
                                                      da.GetUpperBound(0) + 1 & ", ncol=" & da.GetUpperBound(1) + 1 & ")" & sRAsIntEnd & _
                                                      ";" & name & "[" & name & "==" & NoDataValue & "] <- NA")
                        End If
                     Else
                        MsgLog.AddMessage("Only numeric matrices are currently supported in GME.", SEMessageType.mtError)
                        bReturn = False
                     End If
                  Else
                     MsgLog.AddMessage("Arrays with three or more dimensions are not currently supported in GME.", SEMessageType.mtError)
                     bReturn = False
                  End If
               End If


            ElseIf TypeOf (data) Is String Then
               bReturn = EvaluateNoReturn(name & " <- " & """" & CStr(data) & """")
            ElseIf TypeOf (data) Is Date Then
               ' The date text carries no time zone, so as.POSIXct reads it in R's local zone.
               bReturn = EvaluateNoReturn(name & " <- as.POSIXct('" & ConvertDateToPOSIXString(CDate(data)) & "')")
            ElseIf TypeOf (data) Is Integer OrElse _
                  TypeOf (data) Is Long OrElse TypeOf (data) Is Int16 Then

               ' A bare number in R source is stored as double, so these integer types go through
               ' as.integer.
               bReturn = EvaluateNoReturn(name & " <- as.integer(" & CStr(data) & ")")
            Else
               ' Any other type is written with CStr directly as R source text.
               bReturn = EvaluateNoReturn((name & " <- " & CStr(data)))
            End If

         Catch ex As Exception
            Throw
         End Try
         Return bReturn

      End Function
      '------------------------------------------------------------------------------------------------------------------
      ' ConvertDateToPOSIXString()     Converts a date to a string in POSIX-compatible format
      '                                Arg: dt as Date
      '------------------------------------------------------------------------------------------------------------------
      Friend Function ConvertDateToPOSIXString(ByVal dt As Date) As String
         ' 24-hour clock and no time-zone part.
         ConvertDateToPOSIXString = dt.ToString("yyyy-MM-dd HH:mm:ss")
      End Function

      '------------------------------------------------------------------------------------------------------------------
      ' GetSymbol()    Args:          name as string
      '                Returns:       boolean
      '------------------------------------------------------------------------------------------------------------------
      Friend Function GetSymbol(ByVal name As String, ByRef Result As Object, _
                                Optional ByVal bForceDouble As Boolean = False) As Boolean
         ' Reads an R object back through dump and picks the .NET type from the printed text.
         ' Possible results are a string array, a Double or Integer vector, a 2-D matrix, an
         ' integer run, or a single value.
         Dim bReturn As Boolean = False

         Try
            ' Dump all at once. We will use dump. 
            '     set .Dim attributes for matrix force, & control=c("keepNA","showAttributes")
            ' this may be easier to interprest
            ' 
            ' if type="S" () c(vector) => ()<-c(vector)
            '  if matrix "structure (c(x,x,x,.Dim - comman separated integers to end paren))" matrix is c-style rather than VB-style

            WriteLineToRScript("dump(""" & name & """, file="""",control=c(""keepNA"",""showAttributes""))")
            If RunRScript() Then
               Dim sResults As String
               Dim sValues() As String
               Dim iDimX As Integer
               Dim iDimY As Integer
               sResults = GetResultsString().Trim()

               ' Everything after the first "<-" is the value. Without one, the output is treated
               ' as a message and logged.
               If sResults.IndexOf("<-") > 0 Then
                  sResults = sResults.Substring(sResults.IndexOf("<-") + 2).Trim()

                  ' all numeric data and character vectors start with c(
                  If sResults.StartsWith("c(") Then
                     ' Strips "c(" and the final ")": "c(1, 2.5)" leaves "1, 2.5".
                     sResults = sResults.Substring(2)
                     sResults = sResults.Substring(0, sResults.Length - 1)
                     sValues = Split(sResults, ",")

                     ' Character vector (without the quotes R prints around each value)
                     If Not IsNumeric(sValues(0)) Then
                        Result = sValues.Select(Function(v) v.Trim().Trim(""""c)).ToArray()
                        bReturn = True

                     ElseIf sResults.Contains(".") Or bForceDouble Then
                        ' Numeric vector (Double)
                        Dim adVect() As Double
                        adVect = New Double(sValues.GetUpperBound(0)) {}
                        For I As Integer = 0 To sValues.GetUpperBound(0)
                           adVect(I) = CDbl(sValues(I))
                        Next
                        Result = adVect
                        bReturn = True
                     Else
                        ' Numeric vector (Integer)
                        Dim aiVect() As Integer
                        aiVect = New Integer(sValues.GetUpperBound(0)) {}
                        For I As Integer = 0 To sValues.GetUpperBound(0)
                           aiVect(I) = CInt(sValues(I))
                        Next
                        Result = aiVect
                        bReturn = True
                     End If

                     ' All matrices must be represented as structures in dump (Only handling 2-D matrices here)
                  ElseIf sResults.StartsWith("structure") Then
                     Dim sDim As String = ""

                     ' List objects start with structure(list
                     If sResults.StartsWith("structure(list") Then
                        MsgLog.AddMessage("List objects are not currently supported in GME. Please use the basic data types (numbers, " & _
                                          "strings, vectors and matrices)", SEMessageType.mtError)
                        bReturn = False

                     Else
                        ' R 4.x dumps runs of integers as "a:b", in the values and in the dim
                        ' ("structure(1:12, dim = 3:4)"): each is written out as c(...) first.
                        sResults = System.Text.RegularExpressions.Regex.Replace(sResults, "(-?\d+):(-?\d+)", AddressOf ExpandIntegerRun)
                        ' Skips the 12 characters of "structure(c(": "structure(c(1, 2, 3, 4),
                        ' .Dim = c(2L, 2L))" becomes "1, 2, 3, 4), .Dim = c(2L, 2L))".
                        sResults = sResults.Substring(12)
                        ' R 4.x writes the attribute as "dim =" where older R wrote ".Dim =".
                        sResults = sResults.Replace(", dim = ", ", .Dim = ")
                        ' The strategy here is to parse the dimension into two values then parse the values of the matrix
                        ' into a vector before creating a 2-D array and populating it.
                        ' Parse just the dimension part of the value; we don't need to be careful with the L because it will be stripped.
                        ' Note that if this is numeric with any decimal values of .Dim will end with ""L") instead of "L)" - this will 
                        ' need to be excluded to properly define the matrix substring.
                        sDim = sResults.Substring(sResults.IndexOf(".Dim") + 9)
                        ' The start skips the 9 characters of ".Dim = c(" and this cut ends at the
                        ' next ")". ".Dim = c(2L, 2L))" gives "2L, 2L", then "2, 2" once the L
                        ' suffixes are removed. The value text is cut one character before ",
                        ' .Dim", which drops the ")" closing c(, so the example becomes "1, 2, 3,
                        ' 4".
                        sDim = sDim.Substring(0, sDim.IndexOf(")"))
                        sDim = sDim.Replace("L", "")
                        ' Parse the values into a vector of either integers or doubles
                        sResults = sResults.Substring(0, sResults.IndexOf(", .Dim") - 1)
                        sValues = Split(sDim, ",")

                        If sValues.GetUpperBound(0) > 1 Then
                           MsgLog.AddMessage("Three dimensional arrays (and higher) are not currently supported in GME.", SEMessageType.mtError)
                           bReturn = False
                        End If
                        ' The first .Dim entry is the row count and the second the column count.
                        iDimX = CInt(sValues(0))
                        iDimY = CInt(sValues(1))

                        ' Parse values and populate
                        Dim x As Integer = 0
                        sValues = Split(sResults, ",")
                        If IsNumeric(sValues(0)) Then
                           If sResults.Contains(".") Or bForceDouble Then
                              ' Numeric matrix (double)
                              Dim adMaty(,) As Double
                              adMaty = New Double(iDimX - 1, iDimY - 1) {}
                              ' Values arrive in R's column order, so the column loop is outer.
                              ' With 2 rows, "1, 2, 3, 4" fills (0,0)=1, (1,0)=2, (0,1)=3,
                              ' (1,1)=4.
                              For I As Integer = 0 To iDimY - 1
                                 For J As Integer = 0 To iDimX - 1
                                    adMaty(J, I) = CDbl(sValues(x))
                                    x = x + 1
                                 Next
                              Next
                              Result = adMaty
                              bReturn = True
                           Else
                              ' Numeric matrix (integer)
                              Dim aiMaty(,) As Integer
                              aiMaty = New Integer(iDimX - 1, iDimY - 1) {}
                              For I As Integer = 0 To iDimY - 1
                                 For J As Integer = 0 To iDimX - 1
                                    aiMaty(J, I) = CInt(CDbl(sValues(x)))
                                    x = x + 1
                                 Next
                              Next
                              Result = aiMaty
                              bReturn = True
                           End If
                        Else
                           MsgLog.AddMessage("Non-numeric matrices are not currently supported in GME.", SEMessageType.mtError)
                           bReturn = False
                        End If
                     End If

                     ' Short vector
                  ElseIf sResults.Contains(":") AndAlso IsNumeric(sResults.Substring(0, sResults.IndexOf(":"))) AndAlso _
                        IsNumeric(sResults.Substring(sResults.IndexOf(":") + 1)) Then
                     ' dump writes a run of integers as "from:to", with both ends included. "3:7"
                     ' gives 3, 4, 5, 6, 7, which is 7 - 3 + 1 = 5 items; "6:1" counts down.
                     Dim istart As Integer = CInt(sResults.Substring(0, sResults.IndexOf(":")))
                     Dim iend As Integer = CInt(sResults.Substring(sResults.IndexOf(":") + 1))
                     Dim vt() As Integer
                     vt = New Integer(System.Math.Abs(iend - istart)) {}
                     For I As Integer = 0 To vt.GetUpperBound(0)
                        vt(I) = istart + I * System.Math.Sign(iend - istart)
                     Next
                     Result = vt
                     bReturn = True

                     ' Single value (numeric)
                  ElseIf IsNumeric(sResults) Then
                     If sResults.Contains(".") Or bForceDouble Then
                        Result = CDbl(sResults)
                        bReturn = True
                     Else
                        Result = CInt(sResults)
                        bReturn = True
                     End If


                     ' Everything else (such as single strings, etc.)
                  Else
                     ' A single string loses the quotes R printed around it.
                     Result = sResults.Trim().Trim(""""c)
                     bReturn = True
                  End If

               Else
                  MsgLog.AddMessage("A problem appears to have occurred and GME was unable to retirieve data from R. The message below may provide a clue as to the nature of the problem.<br>" & _
                                    GetResultsString(), SEMessageType.mtError)
                  bReturn = False
               End If

            End If

         Catch ex As Exception
            Throw
         Finally
            ' Also after a failed read, so the next script does not run this dump again.
            DeleteScriptFile()
            DeleteResultsFile()
         End Try

         Return bReturn
      End Function
      Friend Function GetSymbolType(ByVal name As String) As String
         Dim s As String = ""
         Try
            ' typeof() gives R's storage type name, such as "double" or "integer". Under G_DEBUG
            ' the error is shown and "" returned instead of rethrowing.
            s = Evaluate_String("typeof(" & name & ")")
            Return s
         Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
               ShowErrorMessage(ex)
            Else
               Throw
            End If
         End Try
         Return ""
      End Function

      '------------------------------------------------------------------------------------------------------------------
      ' SearchForRDirectory()      Attempts to find an R installation based on the Windows registry.
      '------------------------------------------------------------------------------------------------------------------
      Friend Sub SearchForRDirectory()

         ' I. Deal with the most simple case - user can't install without admin access if UAC is on (unless then sets everyone
         '    access, so first check if R is installed for all users (W6432Node on 64-bit machines, or HKEY_LOCAL_MACHINE\SOFTWARE
         '    on 32-bit machines).
         ' II. Check the registry - this is difficult to do because of the funky behavior of 32-bit and 64-bit app emulation.

         Try
            ' The folders below are searched only when the registry gives no existing bin folder.
            ' Only these two fixed folders on C: are tried, and Program Files is tried before
            ' Program Files (x86).
            If CheckRInstallation() = False Then
               ' OK, if we have gotten this far we are not going to succeed, so just search the disk.
               ' Normally, R is in Program Files\R\R-x.y.z; so the directories should be in C:\Program Files (x86)\R or C:\Program Files\R
               ' on 32 and 64-bit operating systems.
               If Directory.Exists("C:\Program Files\R") Then
                  Dim sTempDirectories() As String = Directory.GetDirectories("C:\Program Files\R")
                  Dim iTempVersion(sTempDirectories.GetUpperBound(0)) As Double
                  For I As Integer = 0 To sTempDirectories.GetUpperBound(0)
                     If sTempDirectories(I).Contains("R-") Then
                        ' OK, at this point we have strings like  R-2.7.1; we want 2 so we can build the substring with major version
                        ' as the digit 2,  minor version as the first two digits after the first decimal point, .7, and last part of the
                        ' version, three digits after the second decimal point, 1. 
                        Dim s As String = sTempDirectories(I).Substring(sTempDirectories(I).IndexOf("R-") + 2)
                        Dim smaj As String = s.Substring(0, s.IndexOf("."))
                        Dim smin As String = s.Substring(s.IndexOf(".") + 1, s.LastIndexOf("."))
                        Dim srev As String = s.Substring(s.LastIndexOf(".") + 1)
                        If IsNumeric(smaj) AndAlso IsNumeric(smin) AndAlso IsNumeric(srev) Then
                           ' The parts are packed into one sortable number: 2, 7, 1 becomes
                           ' 2*10000 + 7*100 + 1 = 20701. This is only unambiguous while the minor
                           ' and revision parts stay below 100.
                           iTempVersion(I) = CInt(smaj) * 10000 + CInt(smin) * 100 + CInt(srev)
                        Else
                           ' Unparsable names sort below everything; folders without "R-" keep 0.
                           iTempVersion(I) = Double.MinValue
                        End If
                     End If
                  Next
                  ' the most recent version (should have the highest number will now be last in the list)
                  Array.Sort(iTempVersion)
                  For I As Integer = 0 To iTempVersion.GetUpperBound(0)
                     ' Unpacks the number back into a folder name: 20701 gives 2, 7, 1 and
                     ' "R-2.7.1". The first candidate with bin\Rscript.exe wins. Entries left at 0
                     ' give "R-0.0.0" and are tried after every real version.
                     Dim iRMaj As Integer = CInt(Int(iTempVersion(iTempVersion.GetUpperBound(0) - I) / 10000))
                     Dim iRMin As Integer = CInt(Int(iTempVersion(iTempVersion.GetUpperBound(0) - I) - (iRMaj * 10000)) / 100)
                     Dim iRRev As Integer = CInt(Int(iTempVersion(iTempVersion.GetUpperBound(0) - I) - (iRMaj * 10000) - (iRMin * 100)))
                     Dim sTest = "R-" & iRMaj & "." & iRMin & "." & iRRev
                     If File.Exists("C:\Program Files\R\" & sTest & "\bin\Rscript.exe") Then
                        RDir = "C:\Program Files\R\" & sTest & "\bin"
                        MsgLog.AddMessage("Found R here: " & RDir & "<br>To switch to a different" & _
                              " version of R use the 'Set R executable folder' item in the File menu, or use the r.setpath() command.", _
                              SEMessageType.mtInformation)
                        Return
                     End If
                  Next
               End If

               ' Now do the same in the Program Files (x86) folder
               If Directory.Exists("C:\Program Files (x86)\R") Then
                  Dim sTempDirectories() As String = Directory.GetDirectories("C:\Program Files (x86)\R")
                  Dim iTempVersion(sTempDirectories.GetUpperBound(0)) As Double
                  For I As Integer = 0 To sTempDirectories.GetUpperBound(0)
                     If sTempDirectories(I).Contains("R-") Then
                        ' OK, at this point we have strings like  R-2.7.1; we want 2 so we can build the substring with major version
                        ' as the digit 2,  minor version as the first two digits after the first decimal point, .7, and last part of the
                        ' version, three digits after the second decimal point, 1. 
                        Dim s As String = sTempDirectories(I).Substring(sTempDirectories(I).IndexOf("R-") + 2)
                        Dim smaj As String = s.Substring(0, s.IndexOf("."))
                        Dim smin As String = s.Substring(s.IndexOf(".") + 1, s.LastIndexOf("."))
                        Dim srev As String = s.Substring(s.LastIndexOf(".") + 1)
                        If IsNumeric(smaj) AndAlso IsNumeric(smin) AndAlso IsNumeric(srev) Then
                           iTempVersion(I) = CInt(smaj) * 10000 + CInt(smin) * 100 + CInt(srev)
                        Else
                           iTempVersion(I) = Double.MinValue
                        End If
                     End If
                  Next
                  ' the most recent version (should have the highest number will now be last in the list)
                  Array.Sort(iTempVersion)
                  For I As Integer = 0 To iTempVersion.GetUpperBound(0)
                     Dim iRMaj As Integer = CInt(Int(iTempVersion(iTempVersion.GetUpperBound(0) - I) / 10000))
                     Dim iRMin As Integer = CInt(Int(iTempVersion(iTempVersion.GetUpperBound(0) - I) - (iRMaj * 10000)) / 100)
                     Dim iRRev As Integer = CInt(Int(iTempVersion(iTempVersion.GetUpperBound(0) - I) - (iRMaj * 10000) - (iRMin * 100)))
                     Dim sTest = "R-" & iRMaj & "." & iRMin & "." & iRRev
                     If File.Exists("C:\Program Files (x86)\R\" & sTest & "\bin\Rscript.exe") Then
                        RDir = "C:\Program Files (x86)\R\" & sTest & "\bin"
                        MsgLog.AddMessage("Found R here: " & RDir & "<br>To switch to a different" & _
                              " version of R use the 'Set R executable folder' item in the File menu, or use the r.setpath() command.", _
                              SEMessageType.mtInformation)
                        Return
                     End If
                  Next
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

      '------------------------------------------------------------------------------------------------------------------
      ' Check_R_Installation()   Checks the Registry to see if R can be found there.
      '------------------------------------------------------------------------------------------------------------------
      Private Function CheckRInstallation() As Boolean

         Const sRKey As String = "InstallPath"
         Const sSub As String = "SOFTWARE\R-core\R"
         Const sSubWow64Node As String = "SOFTWARE\Wow6432Node\R-core\R"
         Dim sRTempDirectory As String = ""
         Dim sRUser As String = ""
         Dim regRKey As RegistryKey

         Dim bDoUserInstalls As Boolean = True

         Try
            ' First try the sSub key
            regRKey = Registry.LocalMachine.OpenSubKey(sSub, False)
            If regRKey IsNot Nothing Then
               ' sRTempDirectory will return "" if the key fails
               Try
                  sRTempDirectory = CStr(regRKey.GetValue(sRKey))
               Catch ex As Exception
                  sRTempDirectory = ""
               End Try
               If sRTempDirectory <> "" Then
                  RDir = sRTempDirectory & "\bin"
                  If Directory.Exists(RDir) Then
                     MsgLog.AddMessage("Found R here: " & RDir & "<br>To switch to a different" & _
                                       " version of R use the 'Set R executable folder' item in the File menu, or use the r.setpath() command.", _
                                       SEMessageType.mtInformation)
                     Return True
                  Else
                     ' Cleared so a registry path whose bin folder is missing is not left in RDir.
                     RDir = ""
                  End If
               End If
            End If

            ' Next, try the sSubWow64Node key
            If bDoUserInstalls Then
               regRKey = Registry.LocalMachine.OpenSubKey(sSubWow64Node, False)
               If regRKey IsNot Nothing Then
                  ' sRTempDirectory will return "" if the key fails
                  Try
                     sRTempDirectory = CStr(regRKey.GetValue(sRKey))
                  Catch ex As Exception
                     sRTempDirectory = ""
                  End Try
                  If sRTempDirectory <> "" Then
                     RDir = sRTempDirectory & "\bin"
                     If Directory.Exists(RDir) Then
                        MsgLog.AddMessage("Found R here: " & RDir & "<br>To switch to a different" & _
                                          " version of R use the 'Set R executable folder' item in the File menu, or use the r.setpath() command.", _
                                          SEMessageType.mtInformation)
                        Return True
                     Else
                        RDir = ""
                     End If
                  End If
                  If sRUser <> "" Then
                     Return True
                  End If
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

         Return False
      End Function

      '------------------------------------------------------------------------------------------------------------------
      ' Close()      Stop the statistics engine
      '------------------------------------------------------------------------------------------------------------------
      Friend Sub Close()
         Try
            If Directory.Exists(sWD) Then
               ' Removes scripts, results and the saved workspace. Failures such as locked files
               ' are ignored, so Close never throws.
               Directory.Delete(sWD, True)
            End If
         Catch ex As Exception
            ' Do not care in this circumstance
         End Try
      End Sub

#End Region  'Friend methods

   End Class

End Namespace
