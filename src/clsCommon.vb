'Byte helpers shared by the scan and the signatures.
Public Class clsCommon
    'size rounded up to whole units, in bytes
    Public Shared Function getSectors(ByVal size As Int64, ByVal unit As Integer) As Int64
        Return ((size + unit - 1) \ unit) * unit
    End Function

    'index of the first magic in buffer, else -1
    Public Shared Function locateMagicPos(ByVal buffer() As Byte, ByVal magic() As Byte) As Integer
        Return New PatternMatch(magic).indexOf(buffer, buffer.Length, 0)
    End Function

    'little-endian value of buf(offset + first .. offset + last)
    Public Shared Function le(ByVal buf() As Byte, ByVal first As Integer, ByVal last As Integer, ByVal offset As Int64) As Int64
        For i As Integer = last To first Step -1
            le = (le << 8) Or buf(offset + i)
        Next
    End Function

    'big-endian value of buf(offset + first .. offset + last)
    Public Shared Function evaluateBytes(ByVal buf() As Byte, ByVal first As Integer, ByVal last As Integer, ByVal offset As Int64) As Int64
        For i As Integer = first To last
            evaluateBytes = (evaluateBytes << 8) Or buf(offset + i)
        Next
    End Function

    'True when the characters of tag stand in buf at index
    Public Shared Function memcmp(ByVal buf() As Byte, ByVal tag As String, ByVal index As Int64) As Boolean
        If index < 0 OrElse index + tag.Length > buf.Length Then Return False
        For i As Integer = 0 To tag.Length - 1
            If buf(index + i) <> AscW(tag(i)) Then Return False
        Next
        Return True
    End Function

    'AMR frame length by frame type, header byte included; 0 for no valid type
    Private Shared ReadOnly amrSizes() As Integer = {13, 14, 16, 18, 20, 21, 27, 32, 6, 0, 0, 0, 0, 0, 0, 1}

    'True when b is no AMR frame header; else sets the frame's length, header byte included.
    Public Shared Function end_of_amr(ByVal b As Byte, ByRef frameLength As Integer) As Boolean
        If (b And &H83) <> 0 OrElse (b And 4) = 0 OrElse amrSizes(b >> 3) = 0 Then Return True
        frameLength = amrSizes(b >> 3)
        Return False
    End Function

    'Gathers count bytes from buf at index into fr.bridge_array, past the block's end where the buffer holds them;
    'True when all of them were there.
    Public Shared Function readNextPiece(ByVal buf() As Byte, ByVal fr As clsFileRecovery, ByVal index As Int64, ByVal count As Integer, ByVal nChecks As Integer) As Boolean
        If index < 0 OrElse index + count > buf.Length Then Return False
        Array.Copy(buf, index, fr.bridge_array, 0, count)
        Return True
    End Function
End Class
