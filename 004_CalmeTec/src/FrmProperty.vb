''' <summary>
''' Form that builds its designer controls when constructed; clicking either cmdOK or cmdAnnulla
''' just closes it, with no other action in these handlers.
''' </summary>
Public Class FrmProperty

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Close()
    End Sub

    Private Sub cmdAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAnnulla.Click
        Close()
    End Sub
End Class
