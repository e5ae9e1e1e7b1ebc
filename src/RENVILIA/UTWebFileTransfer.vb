Imports System.Net

Namespace RENVILIA
    Friend Class UTWebFileTransfer

        Inherits BTProgressMonitor

        Private WC As New WebClient

        Friend Function DownloadFile(ByVal FileURL As String, ByVal sFolder As String, Optional ByVal OverWrite As Boolean = False, Optional ByVal RunAfterDownload As Boolean = False) As Boolean
            Dim sOut As String = sFolder & "\" & FileURL.Substring(FileURL.LastIndexOf("/") + 1)
            If System.IO.File.Exists(sOut) = True Then
                If OverWrite = False Then Return False
                System.IO.File.Delete(sOut)
                If System.IO.File.Exists(sOut) Then Return False
            End If
            Try
                StatusMessage = "Downloading..."
                AddHandler WC.DownloadProgressChanged, AddressOf WC_DownloadProgressChanged
                WC.DownloadFile(FileURL, sOut)
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    Call ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                StatusMessage = ""
                InformProgress(0)
            End Try
            If System.IO.File.Exists(sOut) = True Then
                If RunAfterDownload Then
                    System.Diagnostics.Process.Start(sOut, "")
                    Return True
                Else
                    Return True
                End If
            Else
                Return False
            End If
        End Function

        Private Sub WC_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
            InformProgress(e.ProgressPercentage)
        End Sub

    End Class
End Namespace
