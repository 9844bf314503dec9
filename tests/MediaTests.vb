'Audio and video carved from a drive image with the right size and extension. Rules on the way: an MP3 frame
'header split across a block end, an MOV atom header split across the end of the 1 MiB buffer, and an AMR
'whose next byte is no frame header.
Public Class MediaTests
    <Fact>
    Public Sub DeepScanCarvesAudioAndVideo()
        Dim files As New Dictionary(Of Integer, Byte()) From {
            {0, mp3()}, {8192, riff("WAVE", 3000)}, {16384, riff("AVI ", 5000)}, {24576, asf(3000)}, {32768, mpg()},
            {40960, amr(20)}, {1044480, mov(4067)}}
        writeDrive(2 * 1048576, files)
        Using form As New Form1()
            runScan(form)
            Dim expected = {"f0.mp3 MP3 4903", "f8192.wav RIFF 3020", "f16384.avi RIFF 5020", "f24576.asf ASF 3000",
                            "f32768.mpg MPG 2000", "f40960.amr AMR 646", "f1044480.mp4 MOV 6191"}
            Assert.Equal(expected.OrderBy(Function(s) s).ToArray(), listed(form))
        End Using
    End Sub

    Private Function be(ByVal value As Integer) As Byte()
        Return BitConverter.GetBytes(value).Reverse().ToArray()
    End Function

    'ID3v2 tag of 595 bytes (syncsafe 4, 83) and header, so frame 1 starts 2 bytes before the end of block 1;
    'ten 417-byte frames (MPEG 1 layer III, 128 kbit/s, 44100 Hz) and an ID3v1 tag: 605 + 4170 + 128 bytes.
    Private Function mp3() As Byte()
        Dim frames = Enumerable.Repeat(bytes(New Byte() {&HFF, &HFB, &H90, &H64}, New Byte(412) {}), 10).SelectMany(Function(f) f)
        Return bytes("ID3", New Byte() {3, 0, 0, 0, 0, 4, 83}, New Byte(594) {}, frames.ToArray(), "TAG", New Byte(124) {})
    End Function

    Private Function riff(ByVal form As String, ByVal size As Integer) As Byte()
        Return bytes("RIFF", BitConverter.GetBytes(size + 12), form, "data", BitConverter.GetBytes(size), Enumerable.Repeat(CByte(7), size).ToArray())
    End Function

    'Header object (30 bytes) and a File Properties object whose file size field says size.
    Private Function asf(ByVal size As Integer) As Byte()
        Dim header = bytes(New Byte() {&H30, &H26, &HB2, &H75, &H8E, &H66, &HCF, &H11, &HA6, &HD9, 0, &HAA, 0, &H62, &HCE, &H6C}, BitConverter.GetBytes(134L), BitConverter.GetBytes(1), New Byte() {1, 2},
                           New Byte() {&HA1, &HDC, &HAB, &H8C, &H47, &HA9, &HCF, &H11, &H8E, &HE4, 0, &HC0, &HC, &H20, &H53, &H65}, BitConverter.GetBytes(104L), New Byte(15) {}, BitConverter.GetBytes(CLng(size)))
        Return bytes(header, New Byte(size - header.Length - 1) {})
    End Function

    'Two packs (the second starts a block, and no new file), and the sequence end code followed by the program end code.
    Private Function mpg() As Byte()
        Dim pack() As Byte = {0, 0, 1, &HBA, &H44}
        Return bytes(pack, New Byte(506) {}, pack, New Byte(1474) {}, New Byte() {0, 0, 1, &HB7, 0, 0, 1, &HB9})
    End Function

    '"#!AMR", then n 32-byte frames (12.2 kbit/s, header 3C), then bytes that are no frame header.
    Private Function amr(ByVal n As Integer) As Byte()
        Return bytes("#!AMR" & vbLf, Enumerable.Repeat(bytes(New Byte() {&H3C}, Enumerable.Repeat(CByte(&H55), 31).ToArray()), n).SelectMany(Function(f) f).ToArray(), Enumerable.Repeat(CByte(&HFF), 40).ToArray())
    End Function

    'ftyp (24), free (freeSize), mdat (2000) and moov (100) atoms.
    Private Function mov(ByVal freeSize As Integer) As Byte()
        Return bytes(be(24), "ftypisom", be(512), "isommp41", be(freeSize), "free", New Byte(freeSize - 9) {}, be(2000), "mdat", New Byte(1991) {}, be(100), "moov", New Byte(91) {})
    End Function
End Class
