' Keeps nodes in a growable array in insertion order and issues IDs from the counter NID. Adding a
' whole node pushes NID past its ID, and Add(XC, YC) takes NID and then advances it, so each ID it
' issues is above every ID added before it. Lookups by ID or by coordinates scan linearly and
' return the first match, or a not-found value.
Namespace RENVILIA.Geometry
Friend Class CGNodeICCollection

    ''' <summary>
    ''' The array starts with 101 slots (0 to 100). When Cnt passes the upper bound, both Add
    ''' overloads grow it by 100, so the 102nd node triggers a resize to upper bound 200.
    ''' </summary>
    Private Nodes(100) As CGNodeIC
    Private Cnt As Integer
    Private NID As Integer

    Public Sub New()

    End Sub

    Friend ReadOnly Property Count() As Integer
        Get
            Return Me.Cnt
        End Get
    End Property

    ''' <summary>
    ''' Node must not be Nothing, since its ID is read. Duplicate IDs or coordinates are stored as
    ''' given.
    ''' </summary>
    Friend Sub Add(ByVal [Node] As CGNodeIC)

        If Me.Cnt > Me.Nodes.GetUpperBound(0) Then
            ReDim Preserve Nodes(Me.Nodes.GetUpperBound(0) + 100)
        End If

        ' When the added node's ID reaches or exceeds NID, NID moves past it so the next Add(XC, YC)
        ' issues a higher ID.
        If [Node].ID >= Me.NID Then
            Me.NID = [Node].ID + 1
        End If

        Me.Nodes(Me.Cnt) = [Node]

        'Increment Count
        Me.Cnt = Me.Cnt + 1

    End Sub

    ''' <summary>
    ''' Returns the new node's ID. No check is made for a node already at these coordinates, so
    ''' FindNode(XC, YC) keeps returning the earlier one.
    ''' </summary>
    Friend Function Add(ByVal XC As Integer, ByVal YC As Integer) As Integer

        Dim N As New CGNodeIC(Me.NID, XC, YC)

        Me.NID = Me.NID + 1

        If Me.Cnt > Me.Nodes.GetUpperBound(0) Then
            ReDim Preserve Nodes(Me.Nodes.GetUpperBound(0) + 100)
        End If

        Me.Nodes(Me.Cnt) = N

        'Increment Count
        Me.Cnt = Me.Cnt + 1

        Return N.ID

    End Function

    Friend Function FindNode(ByVal XC As Integer, ByVal YC As Integer) As CGNodeIC

        For I As Integer = 0 To Me.Cnt - 1

            If Me.Nodes(I).X = XC Then
                If Me.Nodes(I).Y = YC Then
                    Return Me.Nodes(I)
                End If
            End If

        Next I

        Return Nothing

    End Function

    Friend Function FindNode(ByVal ID As Integer) As CGNodeIC

        For I As Integer = 0 To Me.Cnt - 1

            If Me.Nodes(I).ID = ID Then
                Return Me.Nodes(I)
            End If

        Next I

        Return Nothing

    End Function

    ''' <summary>
    ''' Integer.MinValue marks not found, which sets it apart from every ID that Add(XC, YC) issues,
    ''' since those start at zero.
    ''' </summary>
    Friend Function FindNodeID(ByVal XC As Integer, ByVal YC As Integer) As Integer

        For I As Integer = 0 To Cnt - 1

            If Nodes(I).X = XC Then
                If Nodes(I).Y = YC Then
                    Return Nodes(I).ID
                End If
            End If

        Next I

        Return Integer.MinValue

    End Function

    Friend Function Item(ByVal index As Integer) As CGNodeIC

        ' An index at or past Count returns Nothing; a negative index reaches the array and throws
        ' IndexOutOfRangeException.
        If index >= Me.Cnt Then
            Return Nothing
        Else
            Return Me.Nodes(index)
        End If

    End Function

End Class
End Namespace
