'The volume's file system: which sectors its files use (FAT12, FAT16, FAT32 and NTFS).
Public Class clsFATNTFS
    Public Event reportProgress(ByVal percent As Integer)

    Public Sub New(ByVal rDrive As String)
    End Sub

    'False only when every cluster under sectors [firstSector, firstSector + count) is in use.
    Public Function areSectorsFree(ByVal firstSector As Int64, ByVal count As Int64) As Boolean
        Throw New NotImplementedException()
    End Function
End Class
