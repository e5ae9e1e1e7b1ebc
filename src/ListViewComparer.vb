''' <summary>
''' Sorts ListView rows by the text of a single column. The column index and direction are fixed at
''' construction. Compare reads that sub-item's text from both rows and orders them with
''' String.Compare, swapping the operands for any order other than Ascending.
''' </summary>
Public Class ListViewComparer
  Implements IComparer

  Private m_ColumnNumber As Integer
  Private m_SortOrder As SortOrder

  Public Sub New(ByVal column_number As Integer, ByVal sort_order As SortOrder)
    m_ColumnNumber = column_number
    m_SortOrder = sort_order
  End Sub

  '-------------
  ' Compare the items in the appropriate column for objects x and y.
  Public Function Compare(ByVal x As Object, ByVal y As Object) As Int32 Implements System.Collections.IComparer.Compare
    Dim item_x As ListViewItem = DirectCast(x, ListViewItem)
    Dim item_y As ListViewItem = DirectCast(y, ListViewItem)

    '-------------
    ' Get the sub-item values.
    Dim string_x As String
    ' A row with too few sub-items counts as an empty string. For example, with column 3 and a row
    ' holding 2 sub-items, that row sorts before any non-empty text in ascending order.
    If item_x.SubItems.Count <= m_ColumnNumber Then
      string_x = ""
    Else
      string_x = item_x.SubItems(m_ColumnNumber).Text
    End If

    Dim string_y As String
    If item_y.SubItems.Count <= m_ColumnNumber Then
      string_y = ""
    Else
      string_y = item_y.SubItems(m_ColumnNumber).Text
    End If

    '-------------
    ' Compare them.
    If m_SortOrder = SortOrder.Ascending Then
      Return String.Compare(string_x, string_y)
    Else
      ' Swapping the operands reverses the order. SortOrder.None also takes this branch.
      Return String.Compare(string_y, string_x)
    End If
  End Function

End Class
