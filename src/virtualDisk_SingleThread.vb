'The drive as the scan sees it: a large buffer of raw bytes loaded from the volume, and reads of any part of it.
Public Class virtualDisk_SingleThread
    Private Const CHUNK As Integer = 1048576 'bytes loaded at once
    Private Const ALIGN As Integer = 4096 'a multiple of every sector size
    Private hDrive As Microsoft.Win32.SafeHandles.SafeFileHandle
    Private diskLock As Object
    Private kept(15) As Byte 'the bytes just before buffer(0), for the searches across a reload
    Public buffer() As Byte = {}
    Public disk_start_pos As Int64 'disk position of buffer(0)
    Public virtual_disk_size As Int64 'bytes loaded into buffer

    Public Sub New(ByVal drive As String, ByVal diskLock As Object)
        hDrive = openVolume(drive)
        Me.diskLock = diskLock
    End Sub

    Protected Overrides Sub Finalize()
        closeVolume(hDrive)
    End Sub

    'Makes buffer hold [pos, pos + n) and the 16 bytes after it, loading a chunk that starts at pos when it does not.
    Public Sub readVirtualDisk_Scan(ByVal pos As Int64, ByVal n As Integer)
        If pos >= disk_start_pos AndAlso pos + n + kept.Length <= disk_start_pos + virtual_disk_size Then Exit Sub
        For i As Integer = 0 To kept.Length - 1
            kept(i) = bridge_cluster(pos - kept.Length + i)
        Next
        Dim loaded(clsCommon.getSectors(Math.Max(CHUNK, n + kept.Length), ALIGN) - 1) As Byte
        virtual_disk_size = readVirtualDisk_valid(pos, loaded, loaded.Length, ALIGN)
        buffer = loaded
        disk_start_pos = pos
    End Sub

    'Fills buf with count bytes from disk position pos, reading whole sectors; returns how many bytes it got.
    Public Function readVirtualDisk_valid(ByVal pos As Int64, ByVal buf() As Byte, ByVal count As Integer, ByVal bytesPerSector As Integer) As Integer
        Dim first As Int64 = pos - pos Mod bytesPerSector
        Dim sectors(clsCommon.getSectors(pos - first + count, bytesPerSector) - 1) As Byte
        Dim nRead As Integer
        SyncLock diskLock
            If pos < 0 OrElse hDrive.IsInvalid OrElse Not SetFilePointerEx(hDrive, first, Nothing, FILE_BEGIN) OrElse
               Not ReadFile(hDrive, sectors, sectors.Length, nRead, IntPtr.Zero) Then Return 0
        End SyncLock
        nRead = Math.Max(0, Math.Min(count, nRead - (pos - first)))
        Array.Copy(sectors, pos - first, buf, 0, nRead)
        Return nRead
    End Function

    'The byte at disk position pos, wherever it lies.
    Public Function bridge_cluster(ByVal pos As Int64) As Byte
        If pos >= disk_start_pos AndAlso pos < disk_start_pos + virtual_disk_size Then Return buffer(pos - disk_start_pos)
        If pos < disk_start_pos AndAlso pos >= disk_start_pos - kept.Length Then Return kept(pos - disk_start_pos + kept.Length)
        Dim b(0) As Byte
        readVirtualDisk_valid(pos, b, 1, ALIGN)
        Return b(0)
    End Function
End Class
