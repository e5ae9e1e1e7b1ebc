' Wraps the ArcGIS AoInitialize object to choose, check out, report and release a product license.
' The constructor binds the runtime to the Desktop product, creates the initializer, picks a
' product level and refreshes LicenseIsAvailable. AcquireLocalArcGISLicense then initializes with
' that level, and ReleaseLicense shuts the initializer down and drops it. A later acquire or
' status call recreates the initializer and picks the level again. Exceptions in these members are
' shown in a message box instead of being propagated.
Option Strict On
Option Explicit On

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS
Imports System.Windows.Forms

' --- ArcGIS Engine Runtime license manager.
Friend Class UTLicenseManager
    '-------------------------------------------------
    '---------- ESRI PRODUCTION LICENSE MGR ----------
    '-------------------------------------------------
    Private m_pAoInitialize As AoInitialize
    Private pLicenseInformation As ILicenseInformation
    ''' <summary>
    ''' Holds the result of the last Initialize call. GetLicenseStatus reads it only while a license
    ''' is held.
    ''' </summary>
    Private m_LicenseStatus As esriLicenseStatus = esriLicenseStatus.esriLicenseUnavailable
    ''' <summary>
    ''' Set to True only when Initialize reports the license as checked out; ReleaseLicense clears
    ''' it.
    ''' </summary>
    Private bHasLicense As Boolean = False
    ''' <summary>
    ''' Written only by GetLicenseStatus, so LicenseIsAvailable reflects the most recent status
    ''' query.
    ''' </summary>
    Private bIsAvailable As Boolean = False
    ''' <summary>
    ''' The product level in use. It keeps its default enum value until SetLicenseProduct finds an
    ''' available level.
    ''' </summary>
    Private LP As esriLicenseProductCode

    Public Sub New()
        Try
            ' The runtime is bound before any ArcObjects instance is created.
            RuntimeManager.Bind(ProductCode.Desktop)
            m_pAoInitialize = New AoInitializeClass()
            SetLicenseProduct()
            pLicenseInformation = CType(m_pAoInitialize, ILicenseInformation)
            ' The returned text is ignored; this call is made only to set bIsAvailable.
            GetLicenseStatus()
        Catch ex As Exception
            ' If construction fails partway, m_pAoInitialize may still be Nothing; the acquire and
            ' status methods recreate it when that happens.
            MessageBox.Show("LM New: " & ex.Message)
        End Try
    End Sub

    Friend ReadOnly Property LicenseIsAvailable() As Boolean
        Get
            Return bIsAvailable
        End Get
    End Property
    Friend Function AcquireLocalArcGISLicense() As Boolean
        ' Purpose: Initializes to the selected license product.  
        ' Parameters: None
        '------------------------------------------------------------------------
        Try
            ' Recreates the initializer after a release, so acquiring works again.
            If m_pAoInitialize Is Nothing Then
                m_pAoInitialize = New AoInitializeClass()
                SetLicenseProduct()
            End If
            ' Initialize is attempted only when the chosen level reports as available. Otherwise
            ' the method returns False and m_LicenseStatus is left unchanged.
            If m_pAoInitialize.IsProductCodeAvailable(LP) = esriLicenseStatus.esriLicenseAvailable Then
                m_LicenseStatus = m_pAoInitialize.Initialize(LP)
                bHasLicense = False
                ' Any other result, such as already initialized, counts as not holding a license
                ' and returns False.
                If m_LicenseStatus = esriLicenseStatus.esriLicenseCheckedOut Then
                    bHasLicense = True
                    Return True
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("LM Error: " & ex.Message)
        Finally
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Returns True even when there is nothing to release. If Shutdown throws, the function ends
    ''' without a Return and yields False.
    ''' </summary>
    Friend Function ReleaseLicense() As Boolean
        Dim query As String = "Releasing licenses" & vbNewLine
        Try
            If Not (m_pAoInitialize Is Nothing) Then
                m_pAoInitialize.Shutdown()
                m_pAoInitialize = Nothing
                bHasLicense = False
            End If
            Return True
        Catch ex As Exception
            MessageBox.Show("LM Error: " & ex.Message)
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Tries ArcView, ArcEditor, ArcInfo, ArcServer and Engine in that order and takes the first
    ''' level reported as available. If none is available, LP keeps its previous value. Without an
    ''' initializer, ArcView is chosen.
    ''' </summary>
    Private Sub SetLicenseProduct()
        ' --- Set the license product to be used by this app
        If m_pAoInitialize Is Nothing Then
            LP = esriLicenseProductCode.esriLicenseProductCodeArcView
            Exit Sub
        End If
        If m_pAoInitialize.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcView) = _
            esriLicenseStatus.esriLicenseAvailable Then
            LP = esriLicenseProductCode.esriLicenseProductCodeArcView
        ElseIf m_pAoInitialize.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcEditor) = _
            esriLicenseStatus.esriLicenseAvailable Then
            LP = esriLicenseProductCode.esriLicenseProductCodeArcEditor
        ElseIf m_pAoInitialize.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcInfo) = _
            esriLicenseStatus.esriLicenseAvailable Then
            LP = esriLicenseProductCode.esriLicenseProductCodeArcInfo
        ElseIf m_pAoInitialize.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcServer) = _
            esriLicenseStatus.esriLicenseAvailable Then
            LP = esriLicenseProductCode.esriLicenseProductCodeArcServer
        ElseIf m_pAoInitialize.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeEngine) = _
            esriLicenseStatus.esriLicenseAvailable Then
            LP = esriLicenseProductCode.esriLicenseProductCodeEngine
        End If
    End Sub
    ''' <summary>
    ''' While a license is held, this reports the last Initialize result; otherwise it asks the
    ''' initializer about LP without checking anything out. The statuses already initialized,
    ''' available, checked in and checked out set bIsAvailable, and a label for the level is
    ''' appended. For example, before acquiring, with ArcView available, it returns "License
    ''' Available (license level: ArcView)" and LicenseIsAvailable becomes True.
    ''' </summary>
    Friend Function GetLicenseStatus() As String
        Dim query As String = ""
        Try
            If m_pAoInitialize Is Nothing Then
                m_pAoInitialize = New AoInitializeClass()
                SetLicenseProduct()
            End If

            ' Cleared first so that a failing status or an exception leaves it False.
            bIsAvailable = False
            If bHasLicense Then
                Select Case m_LicenseStatus
                    Case esriLicenseStatus.esriLicenseAlreadyInitialized
                        query = "License Already Initialized"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseAvailable
                        query = "License Available"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseCheckedIn
                        query = "License CheckedIn"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseCheckedOut
                        query = "License Checked Out"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseFailure
                        query = "License Failure"
                    Case esriLicenseStatus.esriLicenseNotInitialized
                        query = "License Not Initialized"
                    Case esriLicenseStatus.esriLicenseNotLicensed
                        query = "License Not Licensed"
                    Case esriLicenseStatus.esriLicenseUnavailable
                        query = "License Unavailable"
                    Case Else
                        query = "No response"
                End Select
            Else
                Select Case m_pAoInitialize.IsProductCodeAvailable(LP)
                    Case esriLicenseStatus.esriLicenseAlreadyInitialized
                        query = "License Already Initialized"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseAvailable
                        query = "License Available"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseCheckedIn
                        query = "License CheckedIn"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseCheckedOut
                        query = "License Checked Out"
                        bIsAvailable = True
                    Case esriLicenseStatus.esriLicenseFailure
                        query = "License Failure"
                    Case esriLicenseStatus.esriLicenseNotInitialized
                        query = "License Not Initialized"
                    Case esriLicenseStatus.esriLicenseNotLicensed
                        query = "License Not Licensed"
                    Case esriLicenseStatus.esriLicenseUnavailable
                        query = "License Unavailable"
                    Case Else
                        query = "No response"
                End Select
            End If
            Select Case LP
                Case esriLicenseProductCode.esriLicenseProductCodeArcView
                    query &= " (license level: ArcView)"
                Case esriLicenseProductCode.esriLicenseProductCodeArcEditor
                    query &= " (license level: ArcEditor)"
                Case esriLicenseProductCode.esriLicenseProductCodeArcInfo
                    query &= " (license level: ArcInfo)"
                Case esriLicenseProductCode.esriLicenseProductCodeArcServer
                    query &= " (license level: ArcServer)"
                Case esriLicenseProductCode.esriLicenseProductCodeEngine
                    query &= " (license level: ArcEngine)"
            End Select

        Catch ex As Exception
            ' After an exception, the text built so far is returned, which may be empty.
            MessageBox.Show("LM2: " & ex.Message)
        End Try
        Return query
    End Function


End Class
