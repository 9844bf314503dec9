Imports System.Drawing.Imaging

Public Class FreeSpaceTests
    'With "Deleted files only" ticked, a scan lists the deleted pictures and none of the kept ones; unticked, both.
    <Theory>
    <InlineData("")>
    <InlineData("--ntfs")>
    Public Sub FreeOnlyScanFindsJustTheDeleted(ByVal fs As String)
        Dim files As New Dictionary(Of String, Byte()) From {
            {"kept.jpg", picture(ImageFormat.Jpeg, 160, 120)}, {"lost.jpg", picture(ImageFormat.Jpeg, 150, 100)},
            {"kept.png", picture(ImageFormat.Png, 60, 60)}, {"lost.png", picture(ImageFormat.Png, 50, 50)}}
        Dim image = makeDrive(files, "kept.jpg kept.png --deleted lost.jpg lost.png", fs)
        For Each freeOnly In {True, False}
            Using form As New Form1()
                form.Show()
                form.cbDelOnly.Checked = freeOnly
                runScan(form)
                Dim found = form.lstFiles.Items.Cast(Of ListViewItem)().Select(Function(i) files.First(Function(f) f.Value.SequenceEqual(carved(image, i))).Key).OrderBy(Function(n) n).ToArray()
                Assert.Equal(If(freeOnly, {"lost.jpg", "lost.png"}, {"kept.jpg", "kept.png", "lost.jpg", "lost.png"}), found)
            End Using
        Next
    End Sub

    'A block over a used and a free cluster counts as free; the sectors before the FAT data area count as used.
    <Fact>
    Public Sub MixedBlocksAndTheAreaBeforeTheData()
        Dim kept = picture(ImageFormat.Png, 8, 8)
        Dim image = makeDrive(New Dictionary(Of String, Byte()) From {{"k.png", kept}}, "k.png")
        Dim bytes = File.ReadAllBytes(image)
        Dim sector = Enumerable.Range(0, bytes.Length \ 512).First(Function(s) bytes.Skip(s * 512).Take(kept.Length).SequenceEqual(kept))
        Dim fat As New clsFATNTFS("E:") 'a 16 MiB FAT16 volume, 4 sectors a cluster; the file takes its first cluster
        Assert.False(fat.areSectorsFree(sector, 4))
        Assert.True(fat.areSectorsFree(sector + 4, 4))
        Assert.True(fat.areSectorsFree(sector + 3, 2))
        Assert.False(fat.areSectorsFree(0, sector))
    End Sub
End Class
