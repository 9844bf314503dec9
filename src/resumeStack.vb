'What a paused scan keeps so that it goes on where it stopped.
Public Class resumeStack
    Public paused As Boolean
    Public nReadSize As Integer
    Public Postions() As Int64
    Public last As Int64
    Public tmpFR As clsFileRecovery
    Public tmpNewFR As clsFileRecovery
    Public mem2disk As virtualDisk_SingleThread
    Public previousProgress As Int64
End Class
