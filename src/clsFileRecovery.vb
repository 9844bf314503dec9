'One file the scan follows: where it starts, its type, and what is known of its size so far.
Public Class clsFileRecovery
    Public file_type As String = ""
    Public extension As String = ""
    Public filename As String = ""
    Public pos_offset As Int64 'disk position of the file's first byte
    Public file_size As Int64 'size confirmed so far
    Public calculated_file_size As Int64 'size expected or walked so far
    Public jpg_next_checkpoint As Int64 'disk position where the JPEG walk goes on
    Public jpg_file_intact As Short 'the JPEG walk's state: 0 in markers, 1 in scan data
    Public bridge_array(15) As Byte 'bytes of a header that runs across a block end
    Public bridge_array_flag As Boolean
    Public ubound_bridge_array As Integer
    Public bytes_per_ole_sector As Integer
    Public asf_header_size As Int64
    Public amr_frame_length As Integer

    Public Sub reset()
        file_type = ""
        extension = ""
        filename = ""
        pos_offset = 0
        file_size = 0
        calculated_file_size = 0
        jpg_next_checkpoint = 0
        jpg_file_intact = 0
        bytes_per_ole_sector = 0
        asf_header_size = 0
        amr_frame_length = 0
        reset_bridge_array()
    End Sub

    Public Sub reset_bridge_array()
        Array.Clear(bridge_array, 0, bridge_array.Length)
        bridge_array_flag = False
        ubound_bridge_array = 0
    End Sub

    Public Shared Function cpFR(ByVal fr As clsFileRecovery) As clsFileRecovery
        cpFR = fr.MemberwiseClone()
        cpFR.bridge_array = fr.bridge_array.Clone()
    End Function
End Class
