Imports System.Collections
Imports System.Windows.Forms


''' <summary>
''' Set SortColumn and Order before calling ListView.Sort. With SortOrder.None every pair compares
''' equal.
''' </summary>
Public Class ListViewColumnSorter
  Implements IComparer
  Private ColumnToSort As Integer
  Private OrderOfSort As SortOrder
  Private ObjectCompare As CaseInsensitiveComparer

  Public Sub New()
    ' Initialize the column to '0'.
    ColumnToSort = 0
    ' Initialize the sort order to 'none'.
    OrderOfSort = SortOrder.None
    ' Initialize the CaseInsensitiveComparer object.
    ObjectCompare = New CaseInsensitiveComparer()
  End Sub

  Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
    Dim compareResult As Integer
    Dim listviewX, listviewY As ListViewItem
    Dim compv1 As String
    Dim compv2 As String

    ' Cast the objects to be compared to ListViewItem objects.
    listviewX = CType(x, ListViewItem)
    listviewY = CType(y, ListViewItem)

    'If the objects are numbers do the following
    If IsNumeric(listviewX.SubItems(ColumnToSort).Text) And IsNumeric(listviewY.SubItems(ColumnToSort).Text) Then
      ' Both values are compared as whole numbers after Int, so 2.3 and 2.7 count as equal.
      compareResult = ObjectCompare.Compare(Int(CObj(listviewX.SubItems(ColumnToSort).Text)), Int(CObj(listviewY.SubItems(ColumnToSort).Text)))
    Else
      ' If either value is not numeric, both are compared as text, case-insensitively, using the
      ' current culture.
      compv1 = listviewX.SubItems(ColumnToSort).Text
      compv2 = listviewY.SubItems(ColumnToSort).Text
      ' Compare the two items.
      compareResult = ObjectCompare.Compare(compv1, compv2)
    End If

    ' Calculate the correct return value based on the object 
    ' comparison.
    If (OrderOfSort = SortOrder.Ascending) Then
      ' Ascending sort is selected, return normal result of compare 
      'operation.
      Return compareResult
    ElseIf (OrderOfSort = SortOrder.Descending) Then
      ' Descending sort is selected, return negative result of compare 
      'operation.
      Return (-compareResult)
    Else
      ' Return '0' to indicate they are equal.
      Return 0
    End If
  End Function

  Public Property SortColumn() As Integer
    Set(ByVal Value As Integer)
      ColumnToSort = Value
    End Set
    Get
      Return ColumnToSort
    End Get
  End Property

  Public Property Order() As SortOrder
    Set(ByVal Value As SortOrder)
      OrderOfSort = Value
    End Set
    Get
      Return OrderOfSort
    End Get
  End Property

End Class
