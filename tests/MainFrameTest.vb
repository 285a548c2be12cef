''' <summary>
''' Clicks MainFrame's buttons in a fresh working folder, as a user would, and reads the message that
''' ends the click.
''' </summary>
Public Class MainFrameTest
    Private Message As String
    Private Bar As Integer

    ''' <summary>
    ''' Makes a fresh working folder holding a copy of source, from the test's folder, as sample.pdf
    ''' (none when source is Nothing), then shows a MainFrame and clicks the button named caption.
    ''' MsgBox is modal: a timer started before the click reads the message box's text and closes it.
    ''' </summary>
    Private Sub ClickIn(source As String, caption As String)
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        If source IsNot Nothing Then File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, source), Path.Combine(folder, "sample.pdf"))
        Environment.CurrentDirectory = folder
        Message = Nothing
        Using frame As New MainFrame(), timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, AddressOf CloseMessageBox
            frame.Show()
            timer.Start()
            frame.Controls.OfType(Of Button).Single(Function(b) b.Text = caption).PerformClick()
            Bar = frame.Controls.OfType(Of ProgressBar).Single().Value
        End Using
    End Sub

    Private Sub CloseMessageBox(sender As Object, e As EventArgs)
        For Each box As Form In Application.OpenForms
            Dim text As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Message = text.GetValue(box)
                box.Close()
                Exit For
            End If
        Next
    End Sub

    Private Shared Sub AssertImage(file As String, format As ImageFormat, pages As Integer)
        Using image As Image = Image.FromFile(file)
            Assert.Equal(format, image.RawFormat)
            Assert.Equal(pages, image.GetFrameCount(FrameDimension.Page))
            ' sample.pdf's pages are 612 x 792 points, 8.5 x 11 inches: 1020 x 1320 dots at 120 dpi.
            Assert.Equal(New Size(1020, 1320), image.Size)
            Assert.Equal(120.0F, image.HorizontalResolution)
            Assert.Equal(120.0F, image.VerticalResolution)
        End Using
    End Sub

    <Fact>
    Public Sub Demo1WritesEachPageAsJpeg()
        ClickIn("sample.pdf", "Demo1")
        For page As Integer = 1 To 3
            AssertImage("demo1/myimg" & page & ".jpg", ImageFormat.Jpeg, 1)
        Next
        Assert.False(File.Exists("demo1/myimg4.jpg"))
        Assert.Equal(100, Bar)
        Assert.StartsWith("Conversion successful", Message)
    End Sub

    <Fact>
    Public Sub Demo2WritesOneLzwTiffOfAllPages()
        ClickIn("sample.pdf", "Demo2")
        AssertImage("demo2/myimgaaa.tif", ImageFormat.Tiff, 3)
        Using image As Image = Image.FromFile("demo2/myimgaaa.tif")
            For page As Integer = 0 To 2
                image.SelectActiveFrame(FrameDimension.Page, page)
                ' TIFF tag 259, Compression: 5 is LZW.
                Assert.Equal(5S, BitConverter.ToInt16(image.GetPropertyItem(259).Value, 0))
            Next
        End Using
        Assert.Equal(100, Bar)
        Assert.StartsWith("Conversion successful", Message)
    End Sub

    <Fact>
    Public Sub Demo1ReportsSourcesThatCannotBeOpened()
        ClickIn(Nothing, "Demo1")
        Assert.Equal("Source pdf file unexist!", Message)
        Assert.Empty(Directory.GetFileSystemEntries("."))

        ClickIn("VB2008Demo.Tests.dll", "Demo1")
        Assert.Equal("Source pdf file damaged!", Message)

        ClickIn("restricted.pdf", "Demo1")
        Assert.Equal("Source pdf file restricted!", Message)
    End Sub
End Class
