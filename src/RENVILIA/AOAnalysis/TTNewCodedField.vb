' Fills one field of a table, either new or existing, with generated values: a constant, an
' arithmetic sequence, a cycling comma-separated list, or random draws from a normal or uniform
' distribution. Callers set the table, field name and type, then pick a strategy with one of the
' five strategy methods. They may also allow updating an existing field before calling Calculate.
' Calculate walks every row with an update cursor inside an editing session and load-only mode,
' and returns how many rows it wrote.
Option Explicit On
Imports System.Math
Imports System.Collections.Generic
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
    Friend Class TTNewCodedField : Inherits BTProgressMonitor

        Private TI As UTTableInterface
        Private sFld As String = ""
        ''' <summary>
        ''' Each strategy method sets this code along with its own parameters. The last one called
        ''' wins; parameters stored by other strategies are kept but ignored.
        ''' </summary>
        Private CodeType As Integer = 0 '1 = constant; 2 = sequence; 3 = repeat; 4 = normal; 5 = uniform
        ''' <summary>
        ''' Used only when the field has to be created; an existing field keeps its own type.
        ''' </summary>
        Private FldType As ESRI.ArcGIS.Geodatabase.esriFieldType
        Private Val As Object
        Private Init As Double, Incr As Double
        Private sList As String = ""
        Private dMean As Double, dSD As Double
        Private dMin As Double, dMax As Double
        ''' <summary>
        ''' When False, Calculate refuses a field name that already exists. When True, it writes
        ''' over that field's values.
        ''' </summary>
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
        Friend WriteOnly Property FieldType() As ESRI.ArcGIS.Geodatabase.esriFieldType
            Set(ByVal Value As ESRI.ArcGIS.Geodatabase.esriFieldType)
                FldType = Value
            End Set
        End Property

        Friend Sub FieldTypeConstant(ByVal Value As Object)
            Val = Value
            CodeType = 1
        End Sub
        Friend Sub FieldTypeSequence(ByVal StartValue As Double, ByVal Increment As Double)
            Init = StartValue
            Incr = Increment
            CodeType = 2
        End Sub
        Friend Sub FieldTypeRepeat(ByVal ValueList As String)
            sList = ValueList
            CodeType = 3
        End Sub
        Friend Sub FieldTypeNormal(ByVal Mean As Double, ByVal SD As Double)
            dMean = Mean
            dSD = SD
            CodeType = 4
        End Sub
        Friend Sub FieldTypeUniform(ByVal Minimum As Double, ByVal Maximum As Double)
            dMin = Minimum
            dMax = Maximum
            CodeType = 5
        End Sub


        Friend WriteOnly Property UpdateField() As Boolean
            Set(ByVal Value As Boolean)
                bUpdate = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns the number of rows written. It returns 0 when the table or strategy is missing,
        ''' when the field exists and updating is not allowed, or when the table has no rows.
        ''' </summary>
        Friend Function Calculate() As Integer

            'Updates the specified column with a sequence of the specified type. Currently supports constant, sequence,
            'repeated list and random data.

            If (TI Is Nothing OrElse TI.Table Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input table has not been correctly specified.", SEMessageType.mtError)
                Return 0
            End If
            If (CodeType = 0) Then
                MsgLog.AddMessage("The field coding strategy has not been defined.", SEMessageType.mtError)
                Return 0
            End If

            Dim iFldID As Integer, uCursor As ICursor = Nothing, lNumRecs As Integer, iCnt As Integer, iRecsUpdated As Integer
            Try
                iFldID = TI.Table.FindField(sFld)
                If (iFldID <> -1 And Not bUpdate) Then
                    MsgLog.AddMessage("A field with that name (" & sFld & ") already exists. Please specify a new name.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                ElseIf (iFldID = -1) Then
                    ' The field is created before the row count is checked, so an empty table
                    ' still gains the new field while 0 is returned.
                    iFldID = Utilities.AddNewField(sFld, TI.Table, FldType, 0, 0)
                End If
                uCursor = TI.GetUpdateCursor("")
                Dim uRow As IRow

                lNumRecs = TI.RowCount
                If (lNumRecs = 0) Then Return 0

                TI.StartEditing()
                TI.StartLoadOnlyMode()
                uRow = uCursor.NextRow
                StatusMessage = "Updating table..."
                iCnt = 1 : iRecsUpdated = 0
                Select Case CodeType
                    Case 1

                        While Not uRow Is Nothing
                            ' CInt rounds rather than truncates. For example, row 3 of 8 gives
                            ' CInt(37.5) = 38, whereas the TTFieldOps loops truncate with Int.
                            InformProgress(CInt(iCnt * 100 / lNumRecs))
                            ' The same Val object is written to every row; converting it to the
                            ' field's type is left to the row.
                            uRow.Value(iFldID) = Val
                            uCursor.UpdateRow(uRow) : iRecsUpdated += 1
                            ReleaseCOMObject(uRow)
                            uRow = uCursor.NextRow
                            iCnt += 1
                            If (G_CANCEL_ALL_PROCESSING) Then Exit While
                        End While

                    Case 2

                        ' The sequence advances once per row. For example, Init 10 and Incr 2.5
                        ' give 10, 12.5, 15 and so on.
                        Dim i As Double = Init
                        While Not uRow Is Nothing
                            InformProgress(CInt(iCnt * 100 / lNumRecs))
                            uRow.Value(iFldID) = i
                            i += Incr
                            uCursor.UpdateRow(uRow) : iRecsUpdated += 1
                            ReleaseCOMObject(uRow)
                            uRow = uCursor.NextRow
                            iCnt += 1
                            If (G_CANCEL_ALL_PROCESSING) Then Exit While
                        End While

                    Case 3

                        Dim lPos As Integer = 0, n As Integer, d As String()
                        ' n is the last index, so the list cycles; for example, "A,B,C" gives n =
                        ' 2 and rows A, B, C, A and so on. Items are not trimmed, and an empty
                        ' list yields a single empty item that is written to every row.
                        d = Split(sList, ",") : n = d.GetUpperBound(0)
                        While Not uRow Is Nothing
                            InformProgress(CInt(iCnt * 100 / lNumRecs))
                            uRow.Value(iFldID) = d(lPos)
                            lPos += 1
                            If (lPos > n) Then lPos = 0
                            uCursor.UpdateRow(uRow) : iRecsUpdated += 1
                            ReleaseCOMObject(uRow)
                            uRow = uCursor.NextRow
                            iCnt += 1
                            If (G_CANCEL_ALL_PROCESSING) Then Exit While
                        End While

                    Case 4

                        ' A new generator is created on each call and configured with the stored
                        ' mean and SD. It supplies one draw per row.
                        Dim rnd As GardaTia.RENVILIA.Math.RandomNumberGenerator = New GardaTia.RENVILIA.Math.RandomNumberGenerator
                        rnd.SetDistributionNormal(dMean, dSD)
                        While Not uRow Is Nothing
                            InformProgress(CInt(iCnt * 100 / lNumRecs))
                            uRow.Value(iFldID) = rnd.NextValue
                            uCursor.UpdateRow(uRow) : iRecsUpdated += 1
                            ReleaseCOMObject(uRow)
                            uRow = uCursor.NextRow
                            iCnt += 1
                            If (G_CANCEL_ALL_PROCESSING) Then Exit While
                        End While
                        rnd = Nothing

                    Case 5

                        Dim rnd As GardaTia.RENVILIA.Math.RandomNumberGenerator = New GardaTia.RENVILIA.Math.RandomNumberGenerator
                        ' Draws between 0 and 1 are scaled onto dMin to dMax. For example, dMin 5,
                        ' dMax 15 and a draw of 0.3 give 5 + 0.3 * 10 = 8.
                        rnd.SetDistributionUniform(0, 1)
                        Dim tmp As Double = dMax - dMin
                        While Not uRow Is Nothing
                            InformProgress(CInt(iCnt * 100 / lNumRecs))
                            uRow.Value(iFldID) = dMin + (rnd.NextValue * tmp)
                            uCursor.UpdateRow(uRow) : iRecsUpdated += 1
                            ReleaseCOMObject(uRow)
                            uRow = uCursor.NextRow
                            iCnt += 1
                            If (G_CANCEL_ALL_PROCESSING) Then Exit While
                        End While
                        rnd = Nothing

                End Select
                ' These calls also run after cancellation, so rows written before the cancel are
                ' kept and counted in the result.
                TI.StopLoadOnlyMode()
                TI.StopEditing()

                Return iRecsUpdated

            Catch thrownException As Exception
                G_ERROR = True
                ' In debug mode the exception is shown and the function ends with its default
                ' value, 0.
                If (G_DEBUG) Then ShowErrorMessage(thrownException) Else Throw
            Finally
                ReleaseCOMObject(uCursor)
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Function

    End Class
End Namespace
