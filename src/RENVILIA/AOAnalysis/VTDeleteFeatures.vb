' Deletes the features of a feature class that match an attribute where clause, inside an edit
' session in load-only mode, reporting progress and checking the global cancel flag after each
' deletion. The caller sets the feature class interface and the where clause, then calls
' Calculate, which returns how many features it deleted.
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
    Friend Class VTDeleteFeatures
        Inherits BTProgressMonitor

#Region "Member Variables"
        Private FCI As UTFeatureClassInterface
        Private sWhere As String = ""
#End Region

#Region "Properties"
        Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCI = Value
                End If
            End Set
        End Property
        ''' <summary>
        ''' An empty clause is rejected by Calculate, so this cannot be used to delete every
        ''' feature.
        ''' </summary>
        Friend WriteOnly Property WhereClause() As String
            Set(ByVal Value As String)
                sWhere = Value
            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Returns the number of deleted features, or 0 when validation fails or a caught error is
        ''' shown in debug mode.
        ''' </summary>
        Friend Function Calculate() As Integer
            Dim lRetVal As Integer
            If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If sWhere = "" Then
                MsgLog.AddMessage("The where clause has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            Dim pFtrCur As IFeatureCursor = Nothing
            ' These flags record which modes are open so Finally closes only those still active.
            Dim bEditing As Boolean = False
            Dim bLoadOnly As Boolean = False
            Try
                FCI.WhereClause = sWhere
                pFtrCur = FCI.GetFeatureCursor(Nothing)
                Dim lFeatureCount As Integer = FCI.FeatureCount
                FCI.StartEditing()
                bEditing = True
                FCI.StartLoadOnlyMode()
                bLoadOnly = True

                Dim lCounter As Integer
                Dim pFtr As IFeature = pFtrCur.NextFeature

                StatusMessage = "Deleting features..."

                lCounter = 0
                Do Until pFtr Is Nothing
                    ' CInt rounds rather than truncates: deleting the 1st of 8 gives CInt(12.5) =
                    ' 12 under banker's rounding.
                    InformProgress(CInt(lCounter * 100 / lFeatureCount))
                    pFtr.Delete()
                    ReleaseCOMObject(pFtr)
                    pFtr = pFtrCur.NextFeature
                    lCounter += 1

                    ' The counter is already incremented, so after a cancel the returned value
                    ' still equals the features actually deleted.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do

                Loop
                ' After a cancel, pFtr holds the next feature, which was fetched but not deleted
                ' and must still be released.
                If Not pFtr Is Nothing Then ReleaseCOMObject(pFtr)

                ' Each flag is cleared before its Stop call so Finally does not stop the same mode
                ' a second time.
                bLoadOnly = False
                FCI.StopLoadOnlyMode()
                bEditing = False
                FCI.StopEditing()
                lRetVal = lCounter
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                If bLoadOnly Then FCI.StopLoadOnlyMode()
                If bEditing Then FCI.StopEditing()
                ReleaseCOMObject(pFtrCur)
                StatusMessage = ""
                InformProgress(0)
            End Try
            Return lRetVal
        End Function
#End Region

    End Class
End Namespace
