'Windows' volume API: the raw drive is opened, positioned and read through kernel32.
Module win32
    ''' <summary>
    ''' CreateFile in openVolume asks only for read access but shares both reading and writing, so
    ''' the system and other programs can keep using the volume during the scan.
    ''' </summary>
    Public Const GENERIC_READ As UInteger = &H80000000UI
    Public Const FILE_SHARE_READ As UInteger = 1
    Public Const FILE_SHARE_WRITE As UInteger = 2
    Public Const OPEN_EXISTING As UInteger = 3
    ''' <summary>
    ''' With FILE_BEGIN, SetFilePointerEx seeks from the volume's start. readVirtualDisk_valid
    ''' passes it a position already rounded down to a sector boundary.
    ''' </summary>
    Public Const FILE_BEGIN As Integer = 0
    Public Const IOCTL_DISK_GET_DRIVE_GEOMETRY As Integer = &H70000
    Public Const IOCTL_DISK_GET_LENGTH_INFO As Integer = &H7405C

    ''' <summary>
    ''' Returns a bare IntPtr, which openVolume wraps. Auto picks the Unicode or ANSI entry point by
    ''' platform.
    ''' </summary>
    Public Declare Auto Function CreateFile Lib "kernel32" (ByVal lpFileName As String, ByVal dwDesiredAccess As UInteger, ByVal dwShareMode As UInteger, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As UInteger, ByVal dwFlagsAndAttributes As UInteger, ByVal hTemplateFile As IntPtr) As IntPtr
    Public Declare Function ReadFile Lib "kernel32" (ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, ByVal lpBuffer() As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Public Declare Function SetFilePointerEx Lib "kernel32" (ByVal hFile As Microsoft.Win32.SafeHandles.SafeFileHandle, ByVal liDistanceToMove As Long, ByRef lpNewFilePointer As Long, ByVal dwMoveMethod As Integer) As Boolean
    Public Declare Function DeviceIoControl Lib "kernel32" (ByVal hDevice As Microsoft.Win32.SafeHandles.SafeFileHandle, ByVal dwIoControlCode As Integer, ByVal lpInBuffer As IntPtr, ByVal nInBufferSize As Integer, ByVal lpOutBuffer() As Byte, ByVal nOutBufferSize As Integer, ByRef lpBytesReturned As Integer, ByVal lpOverlapped As IntPtr) As Boolean
    Public Declare Function GetLogicalDriveStrings Lib "kernel32" (ByVal nBufferLength As Integer, ByVal lpBuffer() As Byte) As Integer
    Public Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Microsoft.Win32.SafeHandles.SafeFileHandle) As Boolean

    'Opens the volume (rDrive as "E:") for reading; the handle is closed by closeVolume, once, not by the runtime.
    Public Function openVolume(ByVal rDrive As String) As Microsoft.Win32.SafeHandles.SafeFileHandle
        ' The \\.\ prefix opens the volume device rather than a file on it. A failed open still
        ' yields a SafeFileHandle, and its IsInvalid makes readVirtualDisk_valid return 0.
        Return New Microsoft.Win32.SafeHandles.SafeFileHandle(CreateFile("\\.\" & rDrive, GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, 0, IntPtr.Zero), False)
    End Function

    Public Sub closeVolume(ByVal handle As Microsoft.Win32.SafeHandles.SafeFileHandle)
        ' Marking the handle invalid after closing it makes any repeated call skip it. A handle
        ' that never opened is skipped as well.
        If Not handle.IsInvalid AndAlso Not handle.IsClosed Then CloseHandle(handle) : handle.SetHandleAsInvalid()
    End Sub
End Module
