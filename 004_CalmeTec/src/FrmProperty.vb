Public Class FrmProperty

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub lblOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblOK.Click
        Close()
    End Sub

    ''' <summary>
    ''' Does the same as Ok; no DialogResult is set, so callers can't tell which was pressed.
    ''' </summary>
    Private Sub lblAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblAnnulla.Click
        Close()
    End Sub
End Class
