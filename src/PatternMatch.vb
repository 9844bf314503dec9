'Finds one exact byte string, such as a file's footer, in the scan buffer.
Public Class PatternMatch
    Private pattern() As Byte

    Public Sub New(ByVal pattern() As Byte)
        Me.pattern = pattern
    End Sub

    'Buffer index of the first match lying wholly inside [start, start + length), else -1.
    Public Function indexOf(ByVal buffer() As Byte, ByVal length As Integer, ByVal start As Integer) As Integer
        Return search(Function(i) buffer(i), Math.Max(start, 0), Math.Min(start + length, buffer.Length))
    End Function

    'As indexOf, and also a match that begins in the bytes kept before the buffer (an index below 0).
    Public Function indexOf_bridge(ByVal vd As virtualDisk_SingleThread, ByVal length As Integer, ByVal start As Integer) As Integer
        Return search(Function(i) vd.bridge_cluster(vd.disk_start_pos + i), start - pattern.Length + 1, start + length)
    End Function

    Private Function search(ByVal at As Func(Of Integer, Byte), ByVal first As Integer, ByVal last As Integer) As Integer
        For i As Integer = first To last - pattern.Length
            Dim k As Integer = 0
            While k < pattern.Length AndAlso at(i + k) = pattern(k)
                k += 1
            End While
            If k = pattern.Length Then Return i
        Next
        Return -1
    End Function
End Class
