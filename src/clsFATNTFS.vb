'The volume's file system, read from its boot sector: which clusters its files use (FAT12, FAT16, FAT32 and NTFS).
Public Class clsFATNTFS
    Public Event reportProgress(ByVal percent As Integer)

    Private fatBits As Integer '12, 16 or 32 for FAT; 0 for NTFS; -1 for a volume of neither kind
    Private sectorsPerCluster As Int64
    Private firstDataSector As Int64 'sector of cluster 2 (FAT), of cluster 0 (NTFS)
    Private nClusters As Int64
    Private allocation() As Byte = {} 'the first FAT, or NTFS' $Bitmap

    Public Sub New(ByVal rDrive As String)
        Dim disk As New virtualDisk_SingleThread(rDrive, New Object)
        Dim boot(511) As Byte
        disk.readVirtualDisk_valid(0, boot, 512, 512)
        Dim bytesPerSector As Integer = clsCommon.le(boot, 11, 12, 0)
        sectorsPerCluster = boot(13)
        fatBits = -1
        If bytesPerSector = 0 OrElse sectorsPerCluster = 0 Then Exit Sub
        If clsCommon.memcmp(boot, "NTFS    ", 3) Then
            fatBits = 0
            Dim clusterSize As Int64 = bytesPerSector * sectorsPerCluster
            nClusters = clsCommon.le(boot, 40, 47, 0) \ sectorsPerCluster
            'a record size byte below 128 counts clusters, above it is -log2 of the size in bytes
            Dim recordSize As Integer = If(boot(64) < 128, boot(64) * clusterSize, 1 << (256 - boot(64)))
            Dim record(recordSize - 1) As Byte
            disk.readVirtualDisk_valid(clsCommon.le(boot, 48, 55, 0) * clusterSize + 6 * recordSize, record, recordSize, bytesPerSector)
            'fixups: the last two bytes of each sector of the record are kept in the update sequence array
            Dim usa As Integer = clsCommon.le(record, 4, 5, 0)
            For i As Integer = 1 To clsCommon.le(record, 6, 7, 0) - 1
                If i * bytesPerSector <= recordSize Then Array.Copy(record, usa + 2 * i, record, i * bytesPerSector - 2, 2)
            Next
            'the non-resident $DATA attribute of $Bitmap (MFT record 6), and its runs
            Dim attr As Integer = clsCommon.le(record, 20, 21, 0)
            While attr + 8 < recordSize AndAlso clsCommon.le(record, 0, 3, attr) <> &HFFFFFFFFL
                If clsCommon.le(record, 0, 3, attr) = &H80 AndAlso record(attr + 8) = 1 Then
                    Dim bitmap As New List(Of Byte)
                    Dim run As Integer = attr + clsCommon.le(record, 32, 33, attr), lcn As Int64 = 0
                    While record(run) <> 0
                        Dim lengthBytes As Integer = record(run) And 15, offsetBytes As Integer = record(run) >> 4
                        Dim clusters As Int64 = clsCommon.le(record, 1, lengthBytes, run)
                        Dim delta As Int64 = clsCommon.le(record, lengthBytes + 1, lengthBytes + offsetBytes, run)
                        If offsetBytes > 0 AndAlso record(run + lengthBytes + offsetBytes) >= 128 Then delta -= 1L << (8 * offsetBytes)
                        lcn += delta
                        Dim part(clusters * clusterSize - 1) As Byte
                        disk.readVirtualDisk_valid(lcn * clusterSize, part, part.Length, bytesPerSector)
                        bitmap.AddRange(part)
                        run += 1 + lengthBytes + offsetBytes
                    End While
                    allocation = bitmap.ToArray()
                    Exit While
                End If
                attr += clsCommon.le(record, 4, 7, attr)
            End While
        Else
            Dim fatSize As Int64 = clsCommon.le(boot, 22, 23, 0)
            If fatSize = 0 Then fatSize = clsCommon.le(boot, 36, 39, 0)
            Dim totalSectors As Int64 = clsCommon.le(boot, 19, 20, 0)
            If totalSectors = 0 Then totalSectors = clsCommon.le(boot, 32, 35, 0)
            Dim reserved As Int64 = clsCommon.le(boot, 14, 15, 0)
            firstDataSector = reserved + boot(16) * fatSize + (clsCommon.le(boot, 17, 18, 0) * 32 + bytesPerSector - 1) \ bytesPerSector
            nClusters = (totalSectors - firstDataSector) \ sectorsPerCluster
            fatBits = If(nClusters < 4085, 12, If(nClusters < 65525, 16, 32))
            ReDim allocation(fatSize * bytesPerSector - 1)
            disk.readVirtualDisk_valid(reserved * bytesPerSector, allocation, allocation.Length, bytesPerSector)
        End If
    End Sub

    'False only when every cluster under sectors [firstSector, firstSector + count) is in use; sectors before
    'the data area count as used. On a volume that is neither FAT nor NTFS every sector counts as free.
    Public Function areSectorsFree(ByVal firstSector As Int64, ByVal count As Int64) As Boolean
        If fatBits < 0 Then Return True
        For sector As Int64 = Math.Max(firstSector, firstDataSector) To firstSector + count - 1
            If clusterFree((sector - firstDataSector) \ sectorsPerCluster) Then Return True
        Next
        Return False
    End Function

    'Whether the n-th cluster of the data area is free: by the FAT (where it is cluster n + 2), or by the $Bitmap.
    Private Function clusterFree(ByVal n As Int64) As Boolean
        If n >= nClusters Then Return False
        Select Case fatBits
            Case 0
                Return n \ 8 < allocation.Length AndAlso (allocation(n \ 8) >> (n Mod 8) And 1) = 0
            Case 12
                Dim entry As Int64 = clsCommon.le(allocation, 0, 1, (n + 2) * 3 \ 2)
                Return If((n And 1) = 0, entry And &HFFF, entry >> 4) = 0
            Case 16
                Return clsCommon.le(allocation, 0, 1, (n + 2) * 2) = 0
            Case Else
                Return (clsCommon.le(allocation, 0, 3, (n + 2) * 4) And &HFFFFFFF) = 0
        End Select
    End Function
End Class
