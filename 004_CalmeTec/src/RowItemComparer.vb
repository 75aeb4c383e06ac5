' Orders DataRow objects by the value of one named column, for sorts that take a non-generic
' IComparer.
Imports System.Collections
Imports System.Data
Public Class RowItemComparer
    Implements IComparer
    ''' <summary>
    ''' Both rows must have this column, and the first row's value must implement IComparable.
    ''' </summary>
    Public CompareFieldName As String = ""
    Public Sub New(ByVal FieldName As String)
        CompareFieldName = FieldName
    End Sub
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
    Implements IComparer.Compare
        ' Compare the given field of two DataRow objects.
        Return CType(CType(x, DataRow).Item(Me.CompareFieldName), IComparable).CompareTo(CType(y, DataRow).Item(Me.CompareFieldName))
    End Function
End Class
