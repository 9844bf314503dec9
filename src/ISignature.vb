'A file type the deep scan recognises at the start of a block.
Public Interface ISignature
    'True when a header of this type starts at disk position pos (+ offset); fills newFR for it.
    Function headerCheck(ByVal vd As virtualDisk_SingleThread, ByVal pos As Int64, ByVal nChecks As Integer, ByVal offset As Integer, ByVal fr As clsFileRecovery, ByVal newFR As clsFileRecovery) As Boolean
    ReadOnly Property enable_by_default As Boolean
    ReadOnly Property max_filesize As Int64
End Interface

'A signature known by the bytes at its start. details reads the rest of the header into newFR,
'and refuses it by clearing file_type. With repeated, the header also stands inside files of its type
'(a ZIP's local headers, an MPEG's packs), so it starts no new file while one of them is followed (fr).
Public Class clsSignature
    Implements ISignature
    Private ReadOnly fileType, extension, magic As String
    Private ReadOnly details As Action(Of Byte(), Int64, clsFileRecovery)
    Private ReadOnly repeated As Boolean

    Public Sub New(ByVal fileType As String, ByVal extension As String, ByVal magic As String, Optional ByVal details As Action(Of Byte(), Int64, clsFileRecovery) = Nothing, Optional ByVal repeated As Boolean = False)
        Me.fileType = fileType
        Me.extension = extension
        Me.magic = magic
        Me.details = details
        Me.repeated = repeated
    End Sub

    Public Function headerCheck(ByVal vd As virtualDisk_SingleThread, ByVal pos As Int64, ByVal nChecks As Integer, ByVal offset As Integer, ByVal fr As clsFileRecovery, ByVal newFR As clsFileRecovery) As Boolean Implements ISignature.headerCheck
        Dim index As Int64 = pos - vd.disk_start_pos + offset
        If (repeated AndAlso fr.file_type = fileType) OrElse Not clsCommon.memcmp(vd.buffer, magic, index) Then Return False
        newFR.file_type = fileType
        newFR.extension = extension
        If details IsNot Nothing Then details(vd.buffer, index, newFR)
        Return newFR.file_type <> ""
    End Function

    Public ReadOnly Property enable_by_default As Boolean Implements ISignature.enable_by_default
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property max_filesize As Int64 Implements ISignature.max_filesize
        Get
            Return 52428800
        End Get
    End Property
End Class

Public Class jpgSignature
    Inherits clsSignature

    Public Sub New()
        MyBase.New("JPG", "jpg", ChrW(&HFF) & ChrW(&HD8) & ChrW(&HFF))
    End Sub

    'Walks the JPEG's markers and scan data through this block, from fr.jpg_next_checkpoint.
    'Returns 2 when its end (EOI) is found, 0 (in markers) or 1 (in scan data) while it goes on,
    '-1 when a marker is broken and 3 when the scan data is.
    Public Shared Function validateJPG_n(ByVal buffer() As Byte, ByVal disk_start_pos As Int64, ByVal currentPos As Int64, ByVal nChecks As Integer, ByVal fr As clsFileRecovery) As Short
        Dim blockEnd As Int64 = currentPos + nChecks
        Dim p As Int64 = fr.jpg_next_checkpoint
        Dim state As Short = fr.jpg_file_intact
        'the previous block's last 16 bytes are kept in bridge_array for a marker that runs across a reload
        Dim at = Function(q As Int64) If(q >= disk_start_pos, buffer(q - disk_start_pos), fr.bridge_array(q - currentPos + 16))
        Do While p + 2 <= blockEnd
            Dim m As Byte = at(p + 1)
            If state = 1 Then
                If at(p) <> &HFF OrElse m = &HFF Then
                    p += 1
                ElseIf m = 0 OrElse (m >= &HD0 AndAlso m <= &HD7) Then
                    p += 2 'stuffed byte or restart marker
                ElseIf m < &HC0 Then
                    Return 3
                Else
                    state = 0 'a marker ends the scan data
                End If
            ElseIf at(p) <> &HFF Then
                Return -1
            ElseIf m = &HD9 Then
                fr.calculated_file_size = p + 2 - fr.pos_offset
                Return 2
            ElseIf m = &HFF Then
                p += 1
            ElseIf (m = &HD8 AndAlso p = fr.pos_offset) OrElse (m >= &HD0 AndAlso m <= &HD7) OrElse m = 1 Then
                p += 2
            ElseIf m = 0 OrElse m = &HD8 Then
                Return -1
            ElseIf p + 4 > blockEnd Then
                Exit Do 'the segment's length lies in the next block
            Else
                Dim length As Integer = CInt(at(p + 2)) << 8 Or at(p + 3)
                If length < 2 Then Return -1
                If m = &HDA Then state = 1
                p += 2 + length
            End If
        Loop
        fr.jpg_next_checkpoint = p
        Array.Copy(buffer, blockEnd - 16 - disk_start_pos, fr.bridge_array, 0, 16)
        Return state
    End Function
End Class

Public Class mp3Signature
    Inherits clsSignature

    Public Sub New()
        'the ID3v2 tag's size is syncsafe; the first frame follows the tag (and its footer)
        MyBase.New("MP3", "mp3", "ID3", Sub(b, i, fr) fr.calculated_file_size = (CLng(b(i + 6)) << 21 Or CLng(b(i + 7)) << 14 Or CLng(b(i + 8)) << 7 Or b(i + 9)) + If((b(i + 5) And &H10) <> 0, 20, 10))
    End Sub

    'kbit/s by bitrate index: MPEG 1 layers 1, 2, 3, then MPEG 2 and 2.5 layer 1, then their layers 2 and 3
    Private Shared ReadOnly bitrates()() As Integer = {
        New Integer() {0, 32, 64, 96, 128, 160, 192, 224, 256, 288, 320, 352, 384, 416, 448, 0},
        New Integer() {0, 32, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 384, 0},
        New Integer() {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320, 0},
        New Integer() {0, 32, 48, 56, 64, 80, 96, 112, 128, 144, 160, 176, 192, 224, 256, 0},
        New Integer() {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160, 0}}
    Private Shared ReadOnly sampleRates() As Integer = {44100, 48000, 32000}

    'Length of the MPEG audio frame whose 4-byte header is at buf(base + offset); 1 for no valid header, never 0.
    Public Shared Function framelength(ByVal buf() As Byte, ByVal offset As Int64, ByVal base As Int64) As Int64
        Dim h1 As Integer = buf(base + offset + 1), h2 As Integer = buf(base + offset + 2)
        Dim version As Integer = (h1 >> 3) And 3 '3 MPEG 1, 2 MPEG 2, 0 MPEG 2.5
        Dim layer As Integer = 4 - ((h1 >> 1) And 3) '1, 2 or 3
        Dim rateIndex As Integer = (h2 >> 2) And 3
        If version = 1 OrElse layer = 4 OrElse rateIndex = 3 Then Return 1
        Dim bitrate As Integer = bitrates(If(version = 3, layer - 1, If(layer = 1, 3, 4)))(h2 >> 4) * 1000
        Dim sampleRate As Integer = sampleRates(rateIndex) >> If(version = 3, 0, If(version = 2, 1, 2))
        Dim padding As Integer = (h2 >> 1) And 1
        If bitrate = 0 Then Return 1
        If layer = 1 Then Return (12 * bitrate \ sampleRate + padding) * 4
        Return If(layer = 3 AndAlso version <> 3, 72, 144) * bitrate \ sampleRate + padding
    End Function
End Class

Public Class zipSignature
    Inherits clsSignature

    Public Sub New()
        MyBase.New("ZIP", "", "PK" & ChrW(3) & ChrW(4), repeated:=True)
    End Sub

    'Sets fr.extension from the entry names at the ZIP's start: docx, xlsx or pptx, else zip.
    Public Shared Sub getFRDetails(ByVal buffer() As Byte, ByVal fr As clsFileRecovery, ByVal offset As Integer)
        Dim part() As Byte = buffer.Skip(offset).ToArray()
        fr.extension = "zip"
        For Each kind() As String In {New String() {"word/", "docx"}, New String() {"xl/", "xlsx"}, New String() {"ppt/", "pptx"}}
            If clsCommon.locateMagicPos(part, System.Text.Encoding.ASCII.GetBytes(kind(0))) >= 0 Then fr.extension = kind(1) : Exit For
        Next
    End Sub
End Class

Public Class movSignature
    Inherits clsSignature

    'An "ftyp" atom first (the magic is empty: details checks it); the brand tells mov, 3gp or mp4, and the next atom follows the first.
    Public Sub New()
        MyBase.New("MOV", "", "", Sub(b, i, fr)
                                      If Not clsCommon.memcmp(b, "ftyp", i + 4) OrElse clsCommon.evaluateBytes(b, 0, 3, i) < 8 Then fr.file_type = "" : Return
                                      fr.calculated_file_size = clsCommon.evaluateBytes(b, 0, 3, i)
                                      fr.extension = If(clsCommon.memcmp(b, "qt  ", i + 8), "mov", If(clsCommon.memcmp(b, "3g", i + 8), "3gp", "mp4"))
                                  End Sub)
    End Sub

    'True when the piece's type field (bytes 4 to 7) reads as an atom type: letters, digits, spaces or ©.
    Public Shared Function data_check_mov(ByVal piece() As Byte) As Boolean
        For i As Integer = 4 To 7
            If Not ((piece(i) < 128 AndAlso Char.IsLetterOrDigit(ChrW(piece(i)))) OrElse piece(i) = &H20 OrElse piece(i) = &HA9) Then Return False
        Next
        Return True
    End Function
End Class
