Imports System.Data
Imports System.Drawing.Imaging
Imports CalmeTec
Imports CalmeTec.ListViewMan

Public Class ListImageTests
    ''' <summary>
    ''' Builds a two-column ListView in Details view with one item per row array. Its handle is
    ''' created before any items are added.
    ''' </summary>
    Private Shared Function Grid(ByVal ParamArray rows()() As String) As ListView
        Dim lv As New ListView With {.View = View.Details}
        lv.CreateControl()
        lv.Columns.Add("Nome")
        lv.Columns.Add("Valore")
        For Each r As String() In rows
            lv.Items.Add(New ListViewItem(r))
        Next
        Return lv
    End Function

    Private Shared Function Col(ByVal lv As ListView, ByVal c As Integer) As String()
        Return lv.Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(c).Text).ToArray()
    End Function

    <Fact>
    Sub ListViewColumnSorter_numbers_as_numbers_text_case_insensitive_and_both_orders()
        ' Numbers compare as numbers, giving 9, 10, 100 rather than the text order 10, 100, 9.
        Dim lv As ListView = Grid({"b", "10"}, {"C", "9"}, {"a", "100"})
        Dim sorter As New ListViewColumnSorter With {.SortColumn = 1, .Order = SortOrder.Ascending}
        lv.ListViewItemSorter = sorter
        lv.Sort()
        Assert.Equal({"9", "10", "100"}, Col(lv, 1))
        sorter.SortColumn = 0
        ' Descending and case-insensitive gives C, b, a. Case-sensitive ordinal order would place
        ' "C" before the lowercase letters.
        sorter.Order = SortOrder.Descending
        lv.Sort()
        Assert.Equal({"C", "b", "a"}, Col(lv, 0))
        sorter.Order = SortOrder.None
        ' With SortOrder.None every comparison returns 0.
        Assert.Equal(0, sorter.Compare(lv.Items(0), lv.Items(1)))
    End Sub

    <Fact>
    Sub ListViewItemComparer_orders_day_month_year_dates_and_numbers()
        Dim lv As ListView = Grid({"01/03/2021", "42"}, {"05/12/2020", "1234"}, {"28/02/2021", "7"})
        lv.ListViewItemSorter = New ListViewItemComparer(0, True)
        Dim old = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("it-IT")
        Try
            lv.Sort()
            ' Dates are read day-first under it-IT: 5 Dec 2020, then 28 Feb 2021, then 1 Mar 2021.
            Assert.Equal({"05/12/2020", "28/02/2021", "01/03/2021"}, Col(lv, 0))
            ' Assigning a new sorter re-sorts the list without a call to Sort. Numbers in
            ' descending order give 1234, 42, 7.
            lv.ListViewItemSorter = New ListViewItemComparer(1, False)
            Assert.Equal({"1234", "42", "7"}, Col(lv, 1))
            ' Equal values compare equal, in either order.
            Dim same As ListViewItem = New ListViewItem({"01/03/2021", "42"})
            Assert.Equal(0, New ListViewItemComparer(0, True).Compare(lv.Items(0), lv.Items(0)))
            Assert.Equal(0, New ListViewItemComparer(1, False).Compare(same, lv.Items(1)))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = old
        End Try
    End Sub

    <Fact>
    Sub PopolaGriglia_fills_from_the_Tag_columns_and_GetDatatableFromGrid_reads_back()
        Dim dt As New DataTable
        dt.Columns.Add("iId", GetType(Integer))
        dt.Columns.Add("Nome")
        dt.Columns.Add("Eta", GetType(Integer))
        dt.Rows.Add(7, "Anna", 30)
        dt.Rows.Add(9, "Bruno", 25)
        Dim ds As New DataSet
        ds.Tables.Add(dt)
        Dim lv As ListView = Grid()
        ' The Tag names the DataTable columns to show, separated by "|", in grid order. The old
        ' "vecchio" item is replaced, each item's Tag receives the row's iId (9 for the second
        ' row) and the first item is selected.
        lv.Tag = "Nome|Eta"
        lv.Items.Add("vecchio")
        Call New cListView().PopolaGriglia(lv, ds)
        Assert.Equal({"Anna", "Bruno"}, Col(lv, 0))
        Assert.Equal({"30", "25"}, Col(lv, 1))
        Assert.Equal(9, lv.Items(1).Tag)
        Assert.True(lv.Items(0).Selected)
        Dim back As DataTable = cListView.GetDatatableFromGrid(lv)
        ' Columns are named after the grid headers, and values come back as text.
        Assert.Equal({"Nome", "Valore"}, back.Columns.Cast(Of DataColumn)().Select(Function(c) c.ColumnName))
        Assert.Equal("25", back.Rows(1)("Valore"))
        Dim rows() As DataRow = dt.Select()
        ' Sorting by Eta puts 25 before 30.
        Array.Sort(rows, New RowItemComparer("Eta"))
        Assert.Equal("Bruno", rows(0)("Nome"))
    End Sub

    Private Shared Function Picture(ByVal dir As String, ByVal name As String, ByVal w As Integer, ByVal h As Integer, ByVal c As Color, ByVal fmt As ImageFormat) As String
        Dim f As String = Path.Combine(dir, name)
        Using b As New Bitmap(w, h), g As Graphics = Graphics.FromImage(b)
            g.Clear(c)
            b.Save(f, fmt)
        End Using
        Return f
    End Function

    Private Shared Function SizeOf(ByVal f As String) As Size
        Using b As New Bitmap(f)
            Return b.Size
        End Using
    End Function

    <Fact>
    Sub ImageUtil_resize_crop_overlay_and_merge_sizes_and_placement()
        Dim d As String = NewDir()
        Dim wide As String = Picture(d, "wide.jpg", 800, 600, Color.Blue, ImageFormat.Jpeg)
        Dim tall As String = Picture(d, "tall.png", 600, 800, Color.Blue, ImageFormat.Png)
        ImageUtil.ResizeImage(wide, Path.Combine(d, "r1.jpg"), 200, 200)
        ImageUtil.ResizeImage(tall, Path.Combine(d, "r2.jpg"), 200, 200)
        ' The image is scaled to fit within 200×200 while keeping its aspect ratio: 800×600 × 0.25
        ' gives 200×150, and 600×800 gives 150×200.
        Assert.Equal(New Size(200, 150), SizeOf(Path.Combine(d, "r1.jpg")))
        Assert.Equal(New Size(150, 200), SizeOf(Path.Combine(d, "r2.jpg")))
        ' Crop keeps the source's DPI: libgdiplus reads it back from a PNG, not from its own JPEG.
        ImageUtil.CropImage(tall, Path.Combine(d, "c.jpg"), 100, 120)
        Assert.Equal(New Size(100, 120), SizeOf(Path.Combine(d, "c.jpg")))

        ' Top half red, bottom half green: the anchor picks which part survives the crop.
        Using halves As New Bitmap(100, 200), g As Graphics = Graphics.FromImage(halves)
            halves.SetResolution(72, 72)
            g.Clear(Color.Red)
            g.FillRectangle(Brushes.Lime, 0, 100, 100, 100)
            ' With the Top anchor the kept area comes from the red half, and with the Bottom
            ' anchor from the green half.
            Dim top As Bitmap = CType(ImageUtil.Crop(halves, 50, 50, AnchorPosition.Top), Bitmap)
            Dim bottom As Bitmap = CType(ImageUtil.Crop(halves, 50, 50, AnchorPosition.Bottom), Bitmap)
            Assert.Equal(New Size(50, 50), top.Size)
            Assert.True(top.GetPixel(25, 45).R > 200 And top.GetPixel(25, 45).G < 50)
            Assert.True(bottom.GetPixel(25, 5).G > 200 And bottom.GetPixel(25, 5).R < 50)
        End Using

        Dim target As String = Picture(d, "t.jpg", 100, 100, Color.White, ImageFormat.Jpeg)
        ' A 40×40 black mask over a 100×100 white image darkens (10,10) but leaves (80,80) white.
        ' A mask file that does not exist leaves the target unchanged, as the next line shows.
        ImageUtil.OverlayImage(target, Picture(d, "mask.png", 40, 40, Color.Black, ImageFormat.Png))
        ImageUtil.OverlayImage(target, Path.Combine(d, "assente.png"))
        Using b As New Bitmap(target)
            Assert.True(b.GetPixel(10, 10).R < 30 And b.GetPixel(80, 80).R > 220)
        End Using
        Dim merged As String = Path.Combine(d, "m.jpg")
        ' The merged output keeps the base's 100×100 size. The 20×20 layer covers the centre pixel
        ' (50,50) but not (70,30).
        Call New ImageUtil().MergeImages(target, Picture(d, "layer.png", 20, 20, Color.Black, ImageFormat.Png), merged)
        Using b As New Bitmap(merged)
            Assert.Equal(New Size(100, 100), b.Size)
            Assert.True(b.GetPixel(50, 50).R < 30 And b.GetPixel(70, 30).R > 220)
        End Using
    End Sub
End Class
