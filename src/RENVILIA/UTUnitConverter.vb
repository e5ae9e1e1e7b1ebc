Namespace RENVILIA

    Friend Class UTUnitConverter

        Inherits BTProgressMonitor

        '' Length unit list
        Private LUnitCnt As Integer = 4
        '' Area unit list
        Private AUnitCnt As Integer = 6
        Private LUnits() As String = {"METERS", "FEET", "KILOMETERS", "MILES"}
        Private AUnits() As String = {"METERS SQUARED", "ACRES", "HECTARES", "FEET SQUARED", "KILOMETERS SQUARED", "MILES SQUARED"}

        Friend Sub New()
        End Sub

        Friend ReadOnly Property LengthUnitListCount()
            Get
                Return LUnitCnt
            End Get
        End Property

        Default Friend ReadOnly Property LengthUnit(ByVal Index As Integer) As String
            Get
                If Index < LUnitCnt And Index >= 0 Then
                    Return LUnits(Index)
                Else
                    Return ""
                End If
            End Get
        End Property

        Friend ReadOnly Property AreaUnitListCount()
            Get
                Return AUnitCnt
            End Get
        End Property

        Friend ReadOnly Property AreaUnit(ByVal Index As Integer) As String
            Get
                If Index < AUnitCnt And Index >= 0 Then
                    Return AUnits(Index)
                Else
                    Return ""
                End If
            End Get
        End Property

        Private dLConv As Double = 1.0
        Private dAConv As Double = 1.0
        Private InLI As Integer = -1
        Private OutLI As Integer = -1
        Private InAI As Integer = -1
        Private OutAI As Integer = -1

        Friend Sub SetLengthUnits(ByVal InputUnitName As String, ByVal OutputUnitName As String)
            InLI = -1
            OutLI = -1
            For i As Integer = 0 To LUnitCnt - 1
                If InputUnitName.ToUpper = LUnits(i) Then InLI = i
                If OutputUnitName.ToUpper = LUnits(i) Then OutLI = i
            Next
            If InLI = -1 Then Call MsgLog.AddMessage("Unable to resolve specified input length units. Please check the unit specification format.", SEMessageType.mtWarning)
            If OutLI = -1 Then Call MsgLog.AddMessage("Unable to resolve specified output length units. Please check the unit specification format.", SEMessageType.mtWarning)

            Select Case InLI
                ' Input units METERS
                Case 0
                    Select Case OutLI
                        Case 0 ' Meters to meters
                            dLConv = 1.0
                            Call MsgLog.AddMessage("Length unit conversion (meters to meters): x" & dLConv, SEMessageType.mtPlainText)
                        Case 1 ' Meters to feet
                            dLConv = 3.2808399
                            Call MsgLog.AddMessage("Length unit conversion (meters to feet): x" & dLConv, SEMessageType.mtPlainText)
                        Case 2 ' Meters to kilometers
                            dLConv = 0.001
                            Call MsgLog.AddMessage("Length unit conversion (meters to kilometers): x" & dLConv, SEMessageType.mtPlainText)
                        Case 3 ' Meters to miles
                            dLConv = 0.000621371192
                            Call MsgLog.AddMessage("Length unit conversion (meters to miles): x" & dLConv, SEMessageType.mtPlainText)
                    End Select
                ' Input units FEET
                Case 1
                    Select Case OutLI
                        Case 0 ' Feet to meters
                            dLConv = 0.3048
                            Call MsgLog.AddMessage("Length unit conversion (feet to meters): x" & dLConv, SEMessageType.mtPlainText)
                        Case 1 ' Feet to feet
                            dLConv = 1.0
                            Call MsgLog.AddMessage("Length unit conversion (feet to feet): x" & dLConv, SEMessageType.mtPlainText)
                        Case 2 ' Feet to kilometers
                            dLConv = 0.0003048
                            Call MsgLog.AddMessage("Length unit conversion (feet to kilometers): x" & dLConv, SEMessageType.mtPlainText)
                        Case 3 ' Feet to miles
                            dLConv = 0.000189393939
                            Call MsgLog.AddMessage("Length unit conversion (feet to miles): x" & dLConv, SEMessageType.mtPlainText)
                    End Select
                ' Input units KILOMETERS
                Case 2
                    Select Case OutLI
                        Case 0 ' Kilometers to meters
                            dLConv = 1000.0
                            Call MsgLog.AddMessage("Length unit conversion (kilometers to meters): x" & dLConv, SEMessageType.mtPlainText)
                        Case 1 ' Kilometers to feet
                            dLConv = 3280.8399
                            Call MsgLog.AddMessage("Length unit conversion (kilometers to feet): x" & dLConv, SEMessageType.mtPlainText)
                        Case 2 ' Kilometers to kilometers
                            dLConv = 1.0
                            Call MsgLog.AddMessage("Length unit conversion (kilometers to kilometers): x" & dLConv, SEMessageType.mtPlainText)
                        Case 3 ' Kilometers to miles
                            dLConv = 0.621371192
                            Call MsgLog.AddMessage("Length unit conversion (kilometers to miles): x" & dLConv, SEMessageType.mtPlainText)
                    End Select
                ' Input units MILES
                Case 3
                    Select Case OutLI
                        Case 0 ' Miles to meters
                            dLConv = 1609.344
                            Call MsgLog.AddMessage("Length unit conversion (miles to meters): x" & dLConv, SEMessageType.mtPlainText)
                        Case 1 ' Miles to feet
                            dLConv = 5280.0
                            Call MsgLog.AddMessage("Length unit conversion (miles to feet): x" & dLConv, SEMessageType.mtPlainText)
                        Case 2 ' Miles to kilometers
                            dLConv = 1.609344
                            Call MsgLog.AddMessage("Length unit conversion (miles to kilometers): x" & dLConv, SEMessageType.mtPlainText)
                        Case 3 ' Miles to miles
                            dLConv = 1.0
                            Call MsgLog.AddMessage("Length unit conversion (miles to miles): x" & dLConv, SEMessageType.mtPlainText)
                    End Select
            End Select
        End Sub

        Friend Sub SetAreaUnits(ByVal InputUnitName As String, ByVal OutputUnitName As String)
            InAI = -1
            OutAI = -1
            For i As Integer = 0 To AUnitCnt - 1
                If InputUnitName.ToUpper = AUnits(i) Then InAI = i
                If OutputUnitName.ToUpper = AUnits(i) Then OutAI = i
            Next
            If InAI = -1 Then Call MsgLog.AddMessage("Unable to resolve specified input area units. Please check the unit specification format.", SEMessageType.mtWarning)
            If OutAI = -1 Then Call MsgLog.AddMessage("Unable to resolve specified output area units. Please check the unit specification format.", SEMessageType.mtWarning)

            Select Case InAI
                ' Input units METERS SQUARED
                Case 0
                    Select Case OutAI
                        Case 0 ' Meters to meters
                            dAConv = 1.0
                            Call MsgLog.AddMessage("Area unit conversion (meters to meters): x" & dAConv, SEMessageType.mtPlainText)
                        Case 1 ' Meters to acres
                            dAConv = 0.000247105381
                            Call MsgLog.AddMessage("Area unit conversion (meters to acres): x" & dAConv, SEMessageType.mtPlainText)
                        Case 2 ' Meters to hectares
                            dAConv = 0.0001
                            Call MsgLog.AddMessage("Area unit conversion (meters to hectares): x" & dAConv, SEMessageType.mtPlainText)
                        Case 3 ' Meters to feet
                            dAConv = 10.7639104
                            Call MsgLog.AddMessage("Area unit conversion (meters to feet): x" & dAConv, SEMessageType.mtPlainText)
                        Case 4 ' Meters to kilometers
                            dAConv = 0.000001
                            Call MsgLog.AddMessage("Area unit conversion (meters to kilometers): x" & dAConv, SEMessageType.mtPlainText)
                        Case 5 ' Meters to miles
                            dAConv = 0.000000386102159
                            Call MsgLog.AddMessage("Area unit conversion (meters to miles): x" & dAConv, SEMessageType.mtPlainText)
                    End Select
                    ' Input units ACRES
                Case 1
                    Select Case OutAI
                        Case 0 ' Acres to meters
                            dAConv = 4046.85642
                            Call MsgLog.AddMessage("Area unit conversion (acres to meters): x" & dAConv, SEMessageType.mtPlainText)
                        Case 1 ' Acres to acres
                            dAConv = 1.0
                            Call MsgLog.AddMessage("Area unit conversion (acres to acres): x" & dAConv, SEMessageType.mtPlainText)
                        Case 2 ' Acres to hectares
                            dAConv = 0.404685642
                            Call MsgLog.AddMessage("Area unit conversion (acres to hectares): x" & dAConv, SEMessageType.mtPlainText)
                        Case 3 ' Acres to feet
                            dAConv = 43560.0
                            Call MsgLog.AddMessage("Area unit conversion (acres to feet): x" & dAConv, SEMessageType.mtPlainText)
                        Case 4 ' Acres to kilometers
                            dAConv = 0.00404685642
                            Call MsgLog.AddMessage("Area unit conversion (acres to kilometers): x" & dAConv, SEMessageType.mtPlainText)
                        Case 5 ' Acres to miles
                            dAConv = 0.0015625
                            Call MsgLog.AddMessage("Area unit conversion (acres to miles): x" & dAConv, SEMessageType.mtPlainText)
                    End Select
                    ' Input units HECTARES
                Case 2
                    Select Case OutAI
                        Case 0 ' Hectares to meters
                            dAConv = 10000.0
                            Call MsgLog.AddMessage("Area unit conversion (hectares to meters): x" & dAConv, SEMessageType.mtPlainText)
                        Case 1 ' Hectares to acres
                            dAConv = 2.47105381
                            Call MsgLog.AddMessage("Area unit conversion (hectares to acres): x" & dAConv, SEMessageType.mtPlainText)
                        Case 2 ' Hectares to hectares
                            dAConv = 1.0
                            Call MsgLog.AddMessage("Area unit conversion (hectares to hectares): x" & dAConv, SEMessageType.mtPlainText)
                        Case 3 ' Hectares to feet
                            dAConv = 107639.104
                            Call MsgLog.AddMessage("Area unit conversion (hectares to feet): x" & dAConv, SEMessageType.mtPlainText)
                        Case 4 ' Hectares to kilometers
                            dAConv = 0.01
                            Call MsgLog.AddMessage("Area unit conversion (hectares to kilometers): x" & dAConv, SEMessageType.mtPlainText)
                        Case 5 ' Hectares to miles
                            dAConv = 0.00386102159
                            Call MsgLog.AddMessage("Area unit conversion (hectares to miles): x" & dAConv, SEMessageType.mtPlainText)
                    End Select
                    ' Input units FEET
                Case 3
                    Select Case OutAI
                        Case 0 ' Feet to meters
                            dAConv = 0.09290304
                            Call MsgLog.AddMessage("Area unit conversion (feet to meters): x" & dAConv, SEMessageType.mtPlainText)
                        Case 1 ' Feet to acres
                            dAConv = 0.0000229568411
                            Call MsgLog.AddMessage("Area unit conversion (feet to acres): x" & dAConv, SEMessageType.mtPlainText)
                        Case 2 ' Feet to hectares
                            dAConv = 0.000009290304
                            Call MsgLog.AddMessage("Area unit conversion (feet to hectares): x" & dAConv, SEMessageType.mtPlainText)
                        Case 3 ' Feet to feet
                            dAConv = 1.0
                            Call MsgLog.AddMessage("Area unit conversion (feet to feet): x" & dAConv, SEMessageType.mtPlainText)
                        Case 4 ' Feet to km
                            dAConv = 0.00000009290304
                            Call MsgLog.AddMessage("Area unit conversion (feet to kilometers): x" & dAConv, SEMessageType.mtPlainText)
                        Case 5 ' Feet to miles
                            dAConv = 0.0000000358700643
                            Call MsgLog.AddMessage("Area unit conversion (feet to miles): x" & dAConv, SEMessageType.mtPlainText)
                    End Select
                    ' Input units KILOMETERS
                Case 4
                    Select Case OutAI
                        Case 0 ' Kilometers to meters
                            dAConv = 1000000.0
                            Call MsgLog.AddMessage("Area unit conversion (kilometers to meters): x" & dAConv, SEMessageType.mtPlainText)
                        Case 1 ' kilometers to acres
                            dAConv = 247.105381
                            Call MsgLog.AddMessage("Area unit conversion (kilometers to acres): x" & dAConv, SEMessageType.mtPlainText)
                        Case 2 ' kilometers to hectares
                            dAConv = 100.0
                            Call MsgLog.AddMessage("Area unit conversion (kilometers to hectares): x" & dAConv, SEMessageType.mtPlainText)
                        Case 3 ' kilometers to feet
                            dAConv = 10763910.4
                            Call MsgLog.AddMessage("Area unit conversion (kilometers to feet): x" & dAConv, SEMessageType.mtPlainText)
                        Case 4 ' Kilometers to kilometers
                            dAConv = 1.0
                            Call MsgLog.AddMessage("Area unit conversion (kilometers to kilometers): x" & dAConv, SEMessageType.mtPlainText)
                        Case 5 ' kilometers to miles
                            dAConv = 0.386102159
                            Call MsgLog.AddMessage("Area unit conversion (kilometers to miles): x" & dAConv, SEMessageType.mtPlainText)
                    End Select
                    ' Input units MILES
                Case 5
                    Select Case OutAI
                        Case 0 ' Miles to meters
                            dAConv = 2589988.11
                            Call MsgLog.AddMessage("Area unit conversion (miles to meters): x" & dAConv, SEMessageType.mtPlainText)
                        Case 1 ' Miles to acres
                            dAConv = 640.0
                            Call MsgLog.AddMessage("Area unit conversion (miles to acres): x" & dAConv, SEMessageType.mtPlainText)
                        Case 2 ' Miles to hectares
                            dAConv = 258.998811
                            Call MsgLog.AddMessage("Area unit conversion (miles to hectares): x" & dAConv, SEMessageType.mtPlainText)
                        Case 3 ' Miles to feet
                            dAConv = 27878400.0
                            Call MsgLog.AddMessage("Area unit conversion (miles to feet): x" & dAConv, SEMessageType.mtPlainText)
                        Case 4 ' miles to kilometers
                            dAConv = 2.58998811
                            Call MsgLog.AddMessage("Area unit conversion (miles to kilometers): x" & dAConv, SEMessageType.mtPlainText)
                        Case 5 ' Miles to miles
                            dAConv = 1.0
                            Call MsgLog.AddMessage("Area unit conversion (miles to miles): x" & dAConv, SEMessageType.mtPlainText)
                    End Select
            End Select
        End Sub

        Friend Function ConvertLength(ByVal value As Double) As Double
            Return value * dLConv
        End Function

        Friend Function ConvertArea(ByVal value As Double) As Double
            Return value * dAConv
        End Function

    End Class

    Friend Class UTValueCountTracker

        Private N As Integer
        Private Vals() As Integer
        Private Cnt() As Integer
        Private ValCnt As Integer

        Friend Sub New()
            N = 10
            ReDim Vals(0 To N)
            ReDim Cnt(0 To N)
            ValCnt = 0
        End Sub
        Friend Sub New(ByVal Dimension As Integer)
            N = Dimension
            ReDim Vals(0 To N)
            ReDim Cnt(0 To N)
            ValCnt = 0
        End Sub

        Friend Sub Reset()
            ReDim Vals(0 To N)
            ReDim Cnt(0 To N)
            ValCnt = 0
        End Sub

        Friend Sub Add(ByVal [Value] As Integer)
            If ValCnt = 0 Then
                Vals(0) = [Value]
                Cnt(0) = 1
                ValCnt += 1
            Else
                Dim Exist As Boolean = False
                For i As Long = 0 To ValCnt - 1
                    If Vals(i) = [Value] Then
                        Cnt(i) += 1
                        Exist = True
                        Exit For
                    End If
                Next
                If Exist = False Then
                    If ValCnt > UBound(Vals) Then
                        ReDim Preserve Vals(0 To UBound(Vals) + N)
                        ReDim Preserve Cnt(0 To UBound(Vals) + N)
                    End If
                    Vals(ValCnt) = [Value]
                    Cnt(ValCnt) += 1
                    ValCnt += 1
                End If
            End If
        End Sub

        Friend Function GetValue(ByVal Index As Integer) As Integer
            If Index >= 0 And Index < ValCnt Then
                Return Vals(Index)
            Else
                Return Int32.MinValue
            End If
        End Function

        Friend Function GetCount(ByVal Index As Integer) As Integer
            If Index >= 0 And Index < ValCnt Then
                Return Cnt(Index)
            Else
                Return 0
            End If
        End Function

        Friend ReadOnly Property Count() As Integer
            Get
                Return ValCnt
            End Get
        End Property

        Friend Function GetOrderedList() As Integer(,)
            Dim V(0 To ValCnt - 1) As Integer
            Dim O(0 To ValCnt - 1, 0 To 1) As Integer
            Array.Copy(Vals, V, ValCnt)
            Array.Sort(V)
            For i As Integer = 0 To ValCnt - 1
                O(i, 0) = V(i)
                For j As Integer = 0 To ValCnt - 1
                    If V(i) = Vals(j) Then
                        O(i, 1) = Cnt(j)
                        Exit For
                    End If
                Next
            Next
            Return O
        End Function

    End Class
End Namespace
