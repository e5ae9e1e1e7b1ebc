' Sets one field from a text file of rules, each line in the form expression -> value. Calculate
' first writes a default into every row: an empty string for string-typed fields, -999 otherwise.
' Then, for each rule line, it opens an update cursor filtered by the expression as a where clause
' and writes the value into the matching rows. Rules run in file order, so a later rule overwrites
' an earlier one on rows that both select.
Option Explicit On
Imports System.IO
Imports System.Math
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
    Friend Class TTReclassifyRecords : Inherits BTProgressMonitor

        Private TI As UTTableInterface, sFld As String = "", sFileName As String = ""
        Private FldType As ESRI.ArcGIS.Geodatabase.esriFieldType
        Private bUpdate As Boolean = False

        Friend WriteOnly Property InputTableInterface() As UTTableInterface
            Set(ByVal Value As UTTableInterface)
                If Not (Value Is Nothing) Then TI = Value
            End Set
        End Property
        Friend WriteOnly Property FieldName() As String
            Set(ByVal Value As String)
                sFld = Value
            End Set
        End Property
        ''' <summary>
        ''' Sets the type of a newly created field, and also decides whether the blank-string or the
        ''' -999 default is written.
        ''' </summary>
        Friend WriteOnly Property FieldType() As ESRI.ArcGIS.Geodatabase.esriFieldType
            Set(ByVal Value As ESRI.ArcGIS.Geodatabase.esriFieldType)
                FldType = Value
            End Set
        End Property
        Friend WriteOnly Property UpdateField() As Boolean
            Set(ByVal Value As Boolean)
                bUpdate = Value
            End Set
        End Property

        Friend WriteOnly Property ReclassifyFileName() As String
            Set(ByVal Value As String)
                sFileName = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the number of writes made by the rule lines, not counting the default pass. A
        ''' row selected by two rules counts twice.
        ''' </summary>
        Friend Function Calculate() As Integer

            'Updates specified column based on values in another column.
            'The input text file contains instructions based on logical expressions,
            'one per line in the form: expression -> value.

            If (TI Is Nothing OrElse TI.Table Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If (sFileName = "" Or Not File.Exists(sFileName)) Then
                MsgLog.AddMessage("The input reclassify file has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If

            ' The file is opened before the Try, and the Finally block closes it on every exit
            ' path from inside the Try.
            Dim iFldID As Integer, fs As FileStream = New FileStream(sFileName, FileMode.Open)
            Dim sr As StreamReader = New StreamReader(fs), uCursor As ICursor = Nothing, qf As IQueryFilter
            Dim uRow As IRow, d As String(), lRecsUpdated As Integer, i As Integer

            Try
                iFldID = TI.Table.FindField(sFld)
                If (iFldID <> -1 And Not bUpdate) Then
                    MsgLog.AddMessage("A field with that name (" & sFld & ") already exists. Please specify a new name, or set the 'update' option to TRUE.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                ElseIf (iFldID = -1) Then
                    iFldID = Utilities.AddNewField(sFld, TI.Table, FldType, 0, 0)
                End If

                StatusMessage = "Reclassifying records..."
                uCursor = TI.GetUpdateCursor("")
                TI.StartEditing()
                TI.StartLoadOnlyMode()

                uRow = uCursor.NextRow
                ' The default pass touches every row, so rows that no rule selects still end with
                ' a defined value.
                If (FldType = esriFieldType.esriFieldTypeString) Then
                    While Not uRow Is Nothing
                        uRow.Value(iFldID) = "" : uCursor.UpdateRow(uRow)
                        ReleaseCOMObject(uRow)
                        uRow = uCursor.NextRow
                        If (G_CANCEL_ALL_PROCESSING) Then Exit While
                    End While
                    MsgLog.AddMessage("Default blank string applied to all records", SEMessageType.mtPlainText)
                Else
                    While Not uRow Is Nothing
                        uRow.Value(iFldID) = -999 : uCursor.UpdateRow(uRow)
                        ReleaseCOMObject(uRow)
                        uRow = uCursor.NextRow
                        If (G_CANCEL_ALL_PROCESSING) Then Exit While
                    End While
                    MsgLog.AddMessage("Default nodata value -999 applied to all records", SEMessageType.mtPlainText)
                End If

                ReleaseCOMObject(uCursor)
                qf = New QueryFilterClass

                While sr.EndOfStream = False
                    If (G_CANCEL_ALL_PROCESSING) Then Exit While

                    ' Only lines with exactly one "->" are used, and other lines, including blank
                    ' ones, are skipped without a message. For example, "POP > 1000 -> urban"
                    ' gives the clause POP > 1000 and the value urban.
                    d = Split(sr.ReadLine, "->")
                    If (d.GetUpperBound(0) = 1) Then
                        ' The trimmed left side is passed unchanged as the where clause, so it has
                        ' to be a clause the table's workspace accepts.
                        qf.WhereClause = d(0).Trim() : uCursor = TI.Table.Update(qf, False)
                        uRow = uCursor.NextRow : i = 0
                        While Not uRow Is Nothing
                            ' The value is written as trimmed text; converting it to the field's
                            ' type is left to the row.
                            uRow.Value(iFldID) = d(1).Trim() : uCursor.UpdateRow(uRow)
                            ReleaseCOMObject(uRow)
                            uRow = uCursor.NextRow : lRecsUpdated += 1
                            If (G_CANCEL_ALL_PROCESSING) Then Exit While
                        End While
                        ReleaseCOMObject(uCursor)
                        MsgLog.AddMessage(d(1).Trim & " applied to records selected by: " & d(0).Trim, SEMessageType.mtPlainText)
                    End If

                End While
                ' Setting both to Nothing stops the Finally block from closing them a second time.
                sr.Close() : sr = Nothing : fs.Close() : fs = Nothing
                TI.StopLoadOnlyMode()
                TI.StopEditing()

                Return lRecsUpdated

            Catch thrownException As Exception
                G_ERROR = True
                If (G_DEBUG) Then ShowErrorMessage(thrownException) Else Throw
            Finally
                If Not (sr Is Nothing) Then sr.Close()
                If Not (fs Is Nothing) Then fs.Close()
                ReleaseCOMObject(uCursor)
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Function

    End Class
End Namespace
