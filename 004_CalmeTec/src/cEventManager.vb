Public Class cEventManager


    ''' <summary>
    ''' With no owner, or an owner that is not an MDI container, the form opens modally. With an MDI
    ''' container owner it opens as a maximized child, and its File menu is merged into the first
    ''' item of the owner's main menu.
    ''' </summary>
    Public Shared Sub Main(Optional ByVal OwnerForm As Form = Nothing)

        Dim FrmEvent As New FrmMain()

        If OwnerForm Is Nothing Then


            ' ShowDialog does not return until the form is closed.
            FrmEvent.ShowDialog()
            FrmEvent.Dispose()
        Else
            'Se OwnerForm è un MdiParent
            If OwnerForm.IsMdiContainer Then


                'Visualizzo il form che desidero
                FrmEvent.MdiParent = OwnerForm
                'ottengo il controllo del mio MdiParent,
                'posto lo stato della finestra a Maximized
                FrmEvent.WindowState = FormWindowState.Maximized
                'Dichiaro il MainMenu che conterrà
                'il mio MainMenu e lo ottengo da OwnerForm
                Dim mymenu As System.Windows.Forms.MainMenu = OwnerForm.Menu.GetMainMenu()

                'Di mymenu assegno l'elemento [0]
                'al MainMenu del mio form MdiParent
                'e in pratica accodo un'ulteriore
                'elemento al MainMenu del Form Padre.
                MergeMenuItem(mymenu.MenuItems(0), FrmEvent.mnuFile)
                ' The items are in the owner's menu now: Windows Forms' own MDI merge leaves the File menu out.
                FrmEvent.mnuFile.MergeType = MenuMerge.Remove
                ' Show returns at once, and the form stays open as an MDI child.
                FrmEvent.Show()

            Else
                FrmEvent.ShowDialog(OwnerForm)
                FrmEvent.Dispose()
            End If


        End If

    End Sub

End Class
