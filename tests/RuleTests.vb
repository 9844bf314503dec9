Imports System.Drawing.Imaging

Public Class RuleTests
    'Walks data as a drive holding a JPEG at 0, one 512-byte block at a time; each block comes as a new buffer,
    'so every marker that runs across a block end runs across a reload. Returns each block's status.
    Private Function walk(ByVal data() As Byte, ByVal fr As clsFileRecovery) As List(Of Short)
        Dim statuses As New List(Of Short)
        fr.file_type = "JPG"
        For pos As Integer = 0 To data.Length - 1 Step 512
            Dim buffer = data.Skip(pos).Concat(New Byte(527) {}).Take(528).ToArray()
            fr.calculated_file_size += 512
            statuses.Add(jpgSignature.validateJPG_n(buffer, pos, pos, 512, fr))
            If statuses.Last() <> 0 AndAlso statuses.Last() <> 1 Then Exit For
            fr.jpg_file_intact = statuses.Last() 'as scan keeps it
        Next
        Return statuses
    End Function

    <Fact>
    Public Sub JpegWalkEndStates()
        Dim jpeg = picture(ImageFormat.Jpeg, 200, 150)
        Dim fr As New clsFileRecovery()
        Dim statuses = walk(jpeg.Concat(New Byte(2000) {}).ToArray(), fr)
        Assert.Equal(2, statuses.Last())
        Assert.Contains(CShort(1), statuses)
        Assert.Equal(jpeg.Length, fr.calculated_file_size)
        'a segment whose length points at no marker
        Dim broken = CType(jpeg.Clone(), Byte())
        broken(5) = 3
        Assert.Equal(-1, walk(broken, New clsFileRecovery()).Last())
        'FF followed by a byte that no marker has, inside the scan data
        broken = jpeg.Clone()
        broken(jpeg.Length - 100) = &HFF
        broken(jpeg.Length - 99) = 5
        Assert.Equal(3, walk(broken, New clsFileRecovery()).Last())
    End Sub

    'PNG footers across a block end and across the buffer reload at 1048064 (a 1 MiB buffer reloads for the
    'block that ends within 16 bytes of its end), and a GIF footer across a block end.
    <Fact>
    Public Sub FootersAcrossBlockEndsAndReloads()
        Dim files As New Dictionary(Of Integer, Byte()) From {
            {0, png(1536 - 2 + 8)}, {8192, gif(512 * 6 + 1)}, {1048064 - 4096, png(4096 - 2 + 8)}}
        writeDrive(2 * 1048576, files)
        Using form As New Form1()
            runScan(form)
            Assert.Equal(files.Select(Function(f) "f" & f.Key & "." & If(f.Value(0) = &H89, "png PNG ", "gif GIF ") & f.Value.Length).OrderBy(Function(s) s).ToArray(), listed(form))
        End Using
    End Sub

    'A PNG of the given length: signature, zeros, and the IEND chunk.
    Private Function png(ByVal length As Integer) As Byte()
        Dim data(length - 1) As Byte
        Dim head() As Byte = {&H89, &H50, &H4E, &H47, &HD, &HA, &H1A, &HA}
        Dim tail() As Byte = {0, 0, 0, 0, &H49, &H45, &H4E, &H44, &HAE, &H42, &H60, &H82}
        head.CopyTo(data, 0)
        tail.CopyTo(data, length - tail.Length)
        Return data
    End Function

    'A real GIF made the given length by a comment extension before its trailer.
    Private Function gif(ByVal length As Integer) As Byte()
        Dim image = picture(ImageFormat.Gif, 16, 16)
        Dim comment As New List(Of Byte) From {&H21, &HFE}
        Dim remaining = length - image.Length - 3
        While remaining > 0
            Dim n = If(remaining > 256, 200, remaining - 1)
            comment.Add(n)
            comment.AddRange(Enumerable.Repeat(CByte(&H78), n))
            remaining -= n + 1
        End While
        comment.Add(0)
        Return image.Take(image.Length - 1).Concat(comment).Concat({CByte(&H3B)}).ToArray()
    End Function
End Class
