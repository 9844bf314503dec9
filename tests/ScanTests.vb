Imports System.Drawing.Imaging

Public Class ScanTests
    'Each picture put on the drive, kept or deleted, is listed once with its type, and its carved bytes equal it.
    <Fact>
    Public Sub DeepScanCarvesEveryPicture()
        Dim files As New Dictionary(Of String, Byte()) From {
            {"a.jpg", picture(ImageFormat.Jpeg, 300, 200)}, {"b.png", picture(ImageFormat.Png, 90, 60)},
            {"c.gif", picture(ImageFormat.Gif, 64, 64)}, {"d.bmp", picture(ImageFormat.Bmp, 100, 80)},
            {"e.jpg", picture(ImageFormat.Jpeg, 640, 480)}, {"f.png", picture(ImageFormat.Png, 200, 150)},
            {"g.bmp", picture(ImageFormat.Bmp, 400, 300)}, {"h.gif", picture(ImageFormat.Gif, 80, 80)}}
        Dim image = makeDrive(files, "a.jpg b.png c.gif d.bmp --deleted e.jpg f.png g.bmp h.gif")
        Using form As New Form1()
            runScan(form)
            Dim found = form.lstFiles.Items.Cast(Of ListViewItem)().ToList()
            Assert.Equal(files.Count, found.Count)
            For Each f In files
                Dim original = f.Value
                Dim match = found.Single(Function(i) carved(image, i).SequenceEqual(original))
                Assert.Equal(Path.GetExtension(f.Key).Substring(1).ToUpper(), match.SubItems(1).Text)
            Next
        End Using
    End Sub
End Class
