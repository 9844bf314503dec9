Imports System.IO.Compression

'Documents and archives carved from a drive image with the right size and extension. Rules on the way: a PDF
'whose footer lies in a later block, a ZIP whose comment length lies past the end of the first 1 MiB buffer,
'and an OLE file whose FAT needs the DIFAT.
Public Class DocumentTests
    <Fact>
    Public Sub DeepScanCarvesDocumentsAndArchives()
        ' The ZIP is placed to end at 1048578 + r, where r is (length - 2) Mod 512, so its start
        ' falls on a 512-byte boundary. For a length of 530, r is 16 and the ZIP starts at
        ' 1048064, one sector before the first buffer ends.
        Dim straddling = zip("a.txt", 0)
        Dim k = 1
        While (straddling.Length - 2) Mod 512 > 16 'the comment length's 2 bytes, 20 past the footer, past 1048576
            straddling = zip("a.txt", k)
            k += 1
        End While
        Dim files As New List(Of Tuple(Of Integer, String, Byte()))
        ' Each tuple holds the disk position, the extension and type as listed, and the file's
        ' bytes. Every position except the straddling ZIP's is a multiple of 8192.
        For Each f In {Tuple.Create(0, "pdf PDF", bytes("%PDF-1.4" & vbLf & New String("x"c, 1500) & "%%EOF")),
                       Tuple.Create(8192, "rar RAR", bytes("Rar!", New Byte() {&H1A, 7, 0, &HCF, &H90, &H73, 0, 0, 13, 0, 0, 0, 0, 0, 0, 0}, New Byte(999) {}, New Byte() {&HC4, &H3D, &H7B, 0, &H40, 7, 0})),
                       Tuple.Create(16384, "7z 7ZIP", bytes("7z", New Byte() {&HBC, &HAF, &H27, &H1C, 0, 4, 0, 0, 0, 0}, BitConverter.GetBytes(2000L), BitConverter.GetBytes(100L), New Byte(2103) {})),
                       Tuple.Create(24576, "sqlite SQLITE", bytes("SQLite format 3", New Byte() {0, 4, 0}, New Byte(9) {}, New Byte() {0, 0, 0, 3}, Enumerable.Repeat(CByte(&H22), 3040).ToArray())),
                       Tuple.Create(32768, "pst OUTLOOK", bytes("!BDN", New Byte(3) {}, "SM", New Byte() {14, 0}, New Byte(155) {}, BitConverter.GetBytes(5000), New Byte(4827) {})),
                       Tuple.Create(40960, "pst OUTLOOK", bytes("!BDN", New Byte(3) {}, "SM", New Byte() {23, 0}, New Byte(171) {}, BitConverter.GetBytes(6000L), New Byte(5807) {})),
                       Tuple.Create(49152, "docx ZIP", zip("word/document.xml", 0)), Tuple.Create(65536, "xlsx ZIP", zip("xl/workbook.xml", 0)),
                       Tuple.Create(81920, "pptx ZIP", zip("ppt/presentation.xml", 0)), Tuple.Create(98304, "xls OLE", ole("Workbook", 1, 10)),
                       Tuple.Create(1048578 + (straddling.Length - 2) Mod 512 - straddling.Length, "zip ZIP", straddling),
                       Tuple.Create(2097152, "doc OLE", ole("WordDocument", 110, 13848))}
            files.Add(f)
        Next
        writeDrive(10 * 1048576, files.ToDictionary(Function(f) f.Item1, Function(f) f.Item3))
        Using form As New Form1()
            runScan(form)
            ' Each file is expected under its position-based name, with its type and size. For
            ' example, the RAR of 4 + 16 + 1000 + 7 bytes gives "f8192.rar RAR 1027".
            Dim expected = files.Select(Function(f) "f" & f.Item1 & "." & f.Item2 & " " & f.Item3.Length).OrderBy(Function(s) s).ToArray()
            Assert.Equal(expected, listed(form))
        End Using
    End Sub

    'A ZIP with [Content_Types].xml, the named entry and an entry of n random bytes.
    Private Function zip(ByVal entry As String, ByVal n As Integer) As Byte()
        Dim pad(n - 1) As Byte
        ' Random bytes barely compress, so the archive grows with n, and seeding with n makes each
        ' size repeatable. For n = 0, pad is empty.
        Call New Random(n).NextBytes(pad)
        Using ms As New MemoryStream()
            Using archive As New ZipArchive(ms, ZipArchiveMode.Create)
                For Each e In {Tuple.Create("[Content_Types].xml", bytes("<Types/>")), Tuple.Create(entry, bytes("<x/>")), Tuple.Create("pad", pad)}
                    Using s = archive.CreateEntry(e.Item1).Open()
                        s.Write(e.Item2, 0, e.Item2.Length)
                    End Using
                Next
            End Using
            ' Disposing the archive writes its central directory and end record. ToArray still
            ' works on the MemoryStream after the archive has closed it.
            Return ms.ToArray()
        End Using
    End Function

    'An OLE file of 512-byte sectors: nFat FAT sectors (a DIFAT sector lists those past 109), the directory
    '(root and the named stream) and nData sectors of the stream.
    Private Function ole(ByVal stream As String, ByVal nFat As Integer, ByVal nData As Integer) As Byte()
        ' Sector s lies at 512 * (s + 1), after the header. The FAT comes first, then a DIFAT
        ' sector only past 109 FAT sectors, then the directory and the data. For nFat = 1 and
        ' nData = 10, nSectors is 12 and the file is 6656 bytes.
        Dim difat = If(nFat > 109, nFat, -1), directory = If(nFat > 109, nFat + 1, nFat)
        Dim nSectors = directory + 1 + nData
        Dim data(512 * (nSectors + 1) - 1) As Byte
        Dim put = Sub(sector As Integer, index As Integer, value As Integer) BitConverter.GetBytes(value).CopyTo(data, 512 * (sector + 1) + 4 * index)
        bytes(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1}).CopyTo(data, 0)
        ' Offsets 44 and 48 hold the FAT count and the directory sector. Offsets 68 and 72 hold
        ' the DIFAT's first sector and its count, which are -2 and 0 when there is none.
        For Each field In {Tuple.Create(24, &H3003E), Tuple.Create(28, &H9FFFE), Tuple.Create(32, 6), Tuple.Create(44, nFat), Tuple.Create(48, directory),
                           Tuple.Create(56, 4096), Tuple.Create(60, -2), Tuple.Create(68, If(difat < 0, -2, difat)), Tuple.Create(72, If(difat < 0, 0, 1))}
            BitConverter.GetBytes(field.Item2).CopyTo(data, field.Item1)
        Next
        For i = 0 To 108
            BitConverter.GetBytes(If(i < nFat, i, -1)).CopyTo(data, 76 + 4 * i)
        Next
        For i = 0 To nFat * 128 - 1
            ' FAT sectors are marked -3 and the DIFAT -4. Both chains end with -2, data sectors
            ' link onward, and unused entries are -1. For the doc, 110 FAT sectors give 14080
            ' entries for its 13960 sectors.
            put(i \ 128, i Mod 128, If(i < nFat, -3, If(i = difat, -4, If(i = directory OrElse i = nSectors - 1, -2, If(i < nSectors, i + 1, -1)))))
        Next
        If difat >= 0 Then
            For i = 0 To 127
                ' The last slot, -2, ends the DIFAT chain.
                put(difat, i, If(i = 127, -2, If(109 + i < nFat, 109 + i, -1)))
            Next
        End If
        For Each e In {Tuple.Create(0, "Root Entry", 5, -2), Tuple.Create(128, stream, 2, directory + 1)}
            ' Each 128-byte entry holds a UTF-16 name, the name's byte length with terminator at
            ' 64, the type at 66 and the first sector at 116.
            Dim at = 512 * (directory + 1) + e.Item1
            Text.Encoding.Unicode.GetBytes(e.Item2).CopyTo(data, at)
            BitConverter.GetBytes(CShort(2 * e.Item2.Length + 2)).CopyTo(data, at + 64)
            data(at + 66) = CByte(e.Item3)
            BitConverter.GetBytes(e.Item4).CopyTo(data, at + 116)
        Next
        For i = 512 * (directory + 2) To data.Length - 1
            data(i) = &H33
        Next
        Return data
    End Function
End Class
