' Declares shared enums and a module-level cEventObject instance, plus MergeMenuItem, which folds
' a child form's menu items into an MDI menu item.
Imports System.Drawing.Imaging
Public Enum ImageType
    Avatar = 1
    Image = 2
    Thumbnail = 3
End Enum

Module ModDeclarations
    Enum IdOperation
        Open
        Insert
        Delete
        ExportCurr
        ExportApplication
        ExportLog
        Clear
    End Enum

    Public clEvent As cEventObject = New cEventObject
    Public Sub MergeMenuItem(ByVal MdiMenuItem As MenuItem, ByVal ChildMenuItem As MenuItem)
        Dim CloneObject As MenuItem
        Dim MdiObject As MenuItem
        Dim Merged As Boolean

        For Each CloneObject In ChildMenuItem.MenuItems
            If Not CloneObject Is Nothing Then
                ' Separator items, whose text is "-", are never copied.
                If CloneObject.Text <> "-" Then
                    'Controllo che non esiste già questa voce di menu
                    'Nell'MDI Menù
                    For Each MdiObject In MdiMenuItem.MenuItems
                        ' Text is compared ignoring case, so File and FILE merge, and the first
                        ' match takes in the child's sub-items.
                        If UCase(MdiObject.Text) = UCase(CloneObject.Text) Then
                            MdiObject.MergeType = MenuMerge.MergeItems
                            MdiObject.MergeMenu(CloneObject)
                            Merged = True
                            Exit For
                        Else
                            Merged = False
                        End If
                    Next

                    ' An unmatched item is cloned and inserted at its own index from the child
                    ' menu, leaving the child menu unchanged.
                    If Merged = False Then
                        'Non fondendosi con nessun elemento lo aggiungo all'elemento di Window
                        MdiMenuItem.MenuItems.Add(CloneObject.Index, CloneObject.CloneMenu())
                    End If
                End If
            End If
        Next
    End Sub
End Module
