' Moves data between a DataSet or DataTable and a WinForms ListView, and sorts ListView rows.
' PopolaGriglia reads the column names to show from the grid's Tag, GetDatatableFromGrid copies
' the rows back out as strings keyed by header text, and ListViewItemComparer orders items on one
' column for use as a ListView sorter.
Imports System.Collections
Imports System.Windows.Forms
Imports System.Data

Namespace ListViewMan

  Public Class cListView

    Public Sub PopolaGriglia(ByVal Grid As ListView, ByVal DS As DataSet, Optional ByVal HideIID As Boolean = True)
      Dim v As String
      Dim r As Integer, c As Integer, n As Integer
      Dim Cols() As String
      If Grid.FocusedItem Is Nothing = False Then
        n = Grid.FocusedItem.Index
      End If
      ' Grid.Tag must hold pipe-separated column names: the first fills the item text and each
      ' further one a subitem, e.g. "Name|City" gives two columns from table 0.
      Cols = Split(CStr(Grid.Tag), "|")
      Grid.Items.Clear()
      For r = 0 To DS.Tables(0).Rows.Count - 1
        With Grid
          v = CStr(DS.Tables(0).Rows(r).Item(Cols(0)))
          .Items.Add(v)
          If HideIID Then
            .Items(r).Tag = DS.Tables(0).Rows(r).Item("iId") 'Hide Primary Key
          End If
          For c = 1 To Cols.Length - 1
            v = CStr(DS.Tables(0).Rows(r).Item(Cols(c)))
            .Items(r).SubItems.Add(v)
          Next
        End With
      Next
      ' Restores the selection by index; with no focused item n stays 0, so the first row is
      ' selected whenever rows exist.
      If Grid.Items.Count > n Then
        Grid.Items(n).Selected = True
      End If
    End Sub

    Public Shared Function GetDatatableFromGrid(ByVal Grid As ListView) As DataTable
      Dim c As Integer = 0
      Dim r As Integer
      Dim dr As DataRow
      Dim dt As New DataTable
      Dim col As System.Windows.Forms.ColumnHeader
      For c = 0 To Grid.Columns.Count - 1
        col = Grid.Columns.Item(c)
        ' Every column is typed String and named by its header text, so two headers with the same
        ' text make Add throw; each item needs at least as many subitems as the grid has columns.
        dt.Columns.Add(col.Text, GetType(String))
      Next
      For c = 0 To Grid.Items.Count - 1 ' per ogni voce...
        dr = dt.NewRow
        For r = 0 To Grid.Columns.Count - 1 'scorro gli elementi dei sottovoci...
          dr.Item(r) = Grid.Items(c).SubItems(r).Text
        Next
        dt.Rows.Add(dr)
      Next
      Return dt
    End Function

  End Class


  Public Class ListViewItemComparer
    Implements IComparer
    'M_ASC = SortAsc quando è TRUE il sort è Ascendente
    'M_ASC = SortAsc quando è False il sort è Descedente
    Private M_ASC As Boolean
    Dim col As Integer
    ''' <summary>
    ''' The parameterless constructor sorts column 0 with M_ASC left False, which is descending.
    ''' </summary>
    Public Sub New()
      col = 0
    End Sub
    Public Sub New(ByVal column As Integer, ByVal SortAsc As Boolean)
      col = column
      M_ASC = SortAsc
    End Sub
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
      Dim cx As String = ""
      Dim cy As String = ""
      Try
        ' Values that parse as dates are rearranged from dd/mm/yyyy text into yyyymmdd, e.g.
        ' "05/03/2021" becomes "20210305", so string order matches date order.
        If IsDate(CType(x, ListViewItem).SubItems(col).Text) And IsDate(CType(y, ListViewItem).SubItems(col).Text) Then
          cx = Right(CType(x, ListViewItem).SubItems(col).Text, 4) & Mid(CType(x, ListViewItem).SubItems(col).Text, 4, 2) & Left(CType(x, ListViewItem).SubItems(col).Text, 2)
          cy = Right(CType(y, ListViewItem).SubItems(col).Text, 4) & Mid(CType(y, ListViewItem).SubItems(col).Text, 4, 2) & Left(CType(y, ListViewItem).SubItems(col).Text, 2)
        ElseIf IsNumeric(CType(x, ListViewItem).SubItems(col).Text) And IsNumeric(CType(y, ListViewItem).SubItems(col).Text) Then
          ' Numbers are truncated by Int and padded to eight digits, so 42 becomes "00000042" and
          ' sorts before "00000100".
          cx = Format(Int(CObj(CType(x, ListViewItem).SubItems(col).Text)), "00000000")
          cy = Format(Int(CObj(CType(y, ListViewItem).SubItems(col).Text)), "00000000")
        Else
          cx = CType(x, ListViewItem).SubItems(col).Text
          cy = CType(y, ListViewItem).SubItems(col).Text
        End If
      Catch ex As Exception
      End Try
      ' Any failure above leaves both keys empty, so those items compare as equal.
      If cx = cy Then Return 0
      If M_ASC = True Then
        If cx > cy Then
          Compare = 1
        Else
          Compare = -1
        End If
      Else
        If cx > cy Then
          Compare = -1
        Else
          Compare = 1
        End If
      End If
    End Function
  End Class
End Namespace
