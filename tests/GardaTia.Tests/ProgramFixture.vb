Imports System.Threading
Imports System.Diagnostics
Imports GardaTia.RENVILIA

''' <summary>
''' Starts the program once, as My.Application does: the main window's default instance is shown on
''' its own thread with a message loop, so Load creates the interpreter, the output writer and R.
''' Tests type command text into the interpreter on that thread and read what the commands wrote.
''' </summary>
Public Class ProgramFixture
    Implements IDisposable

    Private uiForm As FrmGMEGUI
    Private ReadOnly uiThread As Thread
    Friend ReadOnly WorkFolder As String

    Public Sub New()
        WorkFolder = Path.Combine(Path.GetTempPath(), "gardatia-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(WorkFolder)
        Dim ready As New ManualResetEvent(False)
        uiThread = New Thread(Sub()
                                  uiForm = Global.GardaTia.My.MyProject.Forms.FrmGMEGUI
                                  AddHandler uiForm.Shown, Sub() ready.Set()
                                  System.Windows.Forms.Application.Run(uiForm)
                              End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
        If Not ready.WaitOne(TimeSpan.FromMinutes(2)) Then Throw New TimeoutException("the main window did not open")
    End Sub

    Friend ReadOnly Property Form As FrmGMEGUI
        Get
            Return uiForm
        End Get
    End Property

    ''' <summary>Runs code on the program's own thread.</summary>
    Friend Sub OnUi(action As Action)
        uiForm.Invoke(action)
    End Sub

    ''' <summary>
    ''' Types one command into the interpreter as a user does and returns the messages it wrote to
    ''' the session log.
    ''' </summary>
    Friend Function Submit(commandText As String) As String
        Dim before As Integer = LogText().Length
        OnUi(Sub()
                 Initialization.G_ERROR = False
                 uiForm.CommandInterpreter.SubmitExec(commandText)
             End Sub)
        Return LogText().Substring(before)
    End Function

    ''' <summary>
    ''' Submits a licence-gated command from behind the licence check: the test's own arrange holds
    ''' the licence flag for this one command (nothing in the program sets it) and clears it after.
    ''' </summary>
    Friend Function SubmitLicensed(commandText As String) As String
        OnUi(Sub() Initialization.G_HAS_ESRI_LICENSE = True)
        Try
            Return Submit(commandText)
        Finally
            OnUi(Sub() Initialization.G_HAS_ESRI_LICENSE = False)
        End Try
    End Function

    ''' <summary>The text of the session log written so far.</summary>
    Friend Function LogText() As String
        Dim folder As String = Nothing
        OnUi(Sub() folder = uiForm.OutputWriter.OutputFolder)
        Dim logFile As String = Directory.GetFiles(folder.Replace("\", "/"), "Log_*.htm")(0)
        ' Mono opens the program's log for writing with FileShare.None, so it is read by another process.
        Using cat As Process = Process.Start(New ProcessStartInfo("cat", """" & logFile & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Return cat.StandardOutput.ReadToEnd()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            OnUi(Sub() uiForm.Close())
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class
