Imports System.IO
Imports xPhoto.ctrsNF


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private resumeInfo As resumeStack

    Public hDevice As Microsoft.Win32.SafeHandles.SafeFileHandle 'handler to access the disk. an invalid handle means the disk is in use.
    Public BytesPerBlock As Integer
    Public BytesPerSector As Short
    Public PysicalDrive 'Pysical drive
    Public LogicalDrive 'logical drive
    Public LogicalDriveSize As Int64
    Private kvpReoveryFileList As Dictionary(Of String, clsFileRecovery) 'list of all found files
    Private currentPos As Long 'current position on the disk
    Private justFound As Boolean
    Private currentDrive As String
    Private diskLock
    Private ScanStatus As Short
    Private bFreeOnly As Boolean
    Private mem2disk As virtualDisk_SingleThread 'disk-buffer handler, and buffer primitives. loads sectors and access content.

    'Exact signatures
    Dim gifFooter() As Byte
    Dim padding_iso_end() As Byte
    Dim sequence_end_iso_end() As Byte
    Dim rar_footer() As Byte
    Dim pdfFooter() As Byte
    Dim asf_file_prop_id() As Byte
    Dim zip_footer() As Byte

    Dim tmpFR As clsFileRecovery 'storing partial file signature recovery infomation per search
    Dim tmpNewFR As clsFileRecovery 'storing new patial file signature recovery information for one search operation which possibly invlovs in a new file

    Public Function scan(ByVal rDrive As String) As Short
        'The whole scanning algorithm is different from the sequence-based approach (for each file header, search to file footer) that we'd seen in some recovery
        'tools. We adpot a position-based scaning, for each position of the disk, search and see if any signature can be matched.
        '****************The mixed sector use
        'For cases where used and unused clusters are mixed together, e.g., one or more used sectors sit in a unsused cluster. Our recovery tool can indentify such
        'used sectors, the chance is really little for them to contain a file and we just skip them.

        'The SignatureMatching logic
        'Signatures could be exact or a speicific type of pattern strings. Dedicated pattern matchers should be deisgned for these pattern strings, i.e.
        'OLE, PNG header, PNG footer, compressed XML formats. Those patterns whose footer is not unique like "0xff 0xd9" we should use dedicated matchers
        'to verify. FOr exact signatures searching, just search the header. If it is invlovs in a new file, get the file recovery information accordingly.

        Try
            Dim intj As Short
            Dim nChecks As Integer
            Dim PatternMatchers As PatternMatch()
            Dim posImageLH As Int64
            Dim u_ImageLH() As Int64
            Dim nCurrProgress As Int64 'progress in percent reported last
            Dim allSignatures() As ISignature
            Dim NTFSF As clsFATNTFS
            Dim nCurrOffset As Integer

            u_ImageLH = New Int64(10) {}
            nCurrProgress = 0
            allSignatures = initSignatureImp()
            PatternMatchers = initPatternMatchers()
            Dim retainSector As Boolean = True


            getGeometry(rDrive)
            ' NTFSF is created only in free-only mode and is used only there.
            If bFreeOnly Then
                'The used/free boundary has to be respect when recovering files with metadata
                NTFSF = New clsFATNTFS(rDrive)
            End If
            'Get handlers to access the hard disk
            getHandleDrive(rDrive)
            ' An invalid handle ends the scan with status 4 before anything is read.
            If hDevice.IsInvalid Then
                MsgBox(String.Format(My.Resources.msgDriveOccupied, rDrive), vbCritical + vbOKOnly, My.Resources.appTitle)
                ScanStatus = 4
                Exit Function
            End If

            ' On resume the state saved at the pause is restored. BytesPerSector and
            ' LogicalDriveSize are not read again and keep their earlier values.
            If resumeInfo.paused Then
                nChecks = resumeInfo.nReadSize
                u_ImageLH = resumeInfo.Postions
                posImageLH = resumeInfo.last
                tmpFR = resumeInfo.tmpFR
                tmpNewFR = resumeInfo.tmpNewFR
                mem2disk = resumeInfo.mem2disk
                nCurrProgress = resumeInfo.previousProgress
            Else
                BytesPerSector = PysicalDrive.BytesPerSector
                ' Until a block size is known, each step covers one sector.
                If BytesPerBlock = 0 Then
                    nChecks = PysicalDrive.BytesPerSector
                Else
                    nChecks = BytesPerBlock
                End If
                posImageLH = 0

                LogicalDriveSize = LogicalDrive.size
                mem2disk = New virtualDisk_SingleThread(currentDrive, diskLock)

                tmpFR.reset()
                tmpNewFR.reset()
                nCurrProgress = 0
            End If

            Do While currentPos < LogicalDriveSize
                ' Pausing saves the loop state in resumeInfo and returns. currentPos is a field
                ' and is not stored there, so it must keep its value until the scan resumes.
                If bwThread.CancellationPending Then
                    'Pause search
                    resumeInfo.paused = True
                    resumeInfo.last = posImageLH
                    resumeInfo.mem2disk = mem2disk
                    resumeInfo.nReadSize = nChecks
                    resumeInfo.Postions = u_ImageLH
                    resumeInfo.previousProgress = nCurrProgress
                    resumeInfo.tmpFR = tmpFR
                    resumeInfo.tmpNewFR = tmpNewFR

                    ' ScanStatus is left as it was on pause; only completion sets 3 and failure
                    ' sets 4.
                    Exit Function
                Else
                    '********************** Start data buffering using the resume buffering system
                    If Not bFreeOnly Then
                        mem2disk.readVirtualDisk_Scan(currentPos, nChecks)
                        retainSector = True
                    Else    'Free clusters only
                        ' Positions are converted to sector units for the free-space lookup. At
                        ' 512 bytes per sector, currentPos 8192 and nChecks 4096 ask whether
                        ' sectors 16 to 23 are free.
                        If NTFSF.areSectorsFree(currentPos / PysicalDrive.BytesPerSector, nChecks / PysicalDrive.BytesPerSector) Then
                            'free clusters only flagged as true
                            mem2disk.readVirtualDisk_Scan(currentPos, nChecks)
                            retainSector = True
                        Else
                            retainSector = False    'skip this sector, save time and avoid file system interfering
                        End If

                    End If

                    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$
                    '********************** Searching signatures(headers) on disk, and locates the first file to which this block belongs.
                    '********************** signature matching and test matching
                    '********************** Check new file masks and overwrite previous one.
                    'For the block only containing used clusters, just skip it.
                    ' Those blocks containing both free clusters and used clusters just add the signature checking.
                    tmpNewFR.reset()
                    ' A skipped block is never read into mem2disk, so the buffer holds older data.
                    ' Nothing below reads the buffer for it, since the header checks are bypassed
                    ' and the "USED" record clears tmpFR.
                    If bFreeOnly And Not retainSector Then 'skip used sectors
                        tmpNewFR.file_type = "USED"
                    Else
                        For intj = 0 To UBound(allSignatures) 'loop for each new possible file
                            If allSignatures(intj).headerCheck(mem2disk, currentPos, nChecks, 0, tmpFR, tmpNewFR) Then
                                ' The start is always the current block position, so a file is
                                ' taken to begin on a block boundary. The first signature whose
                                ' header matches wins, so the order from initSignatureImp decides
                                ' between formats that could both match.
                                tmpNewFR.pos_offset = currentPos  'calculate the start position.
                                tmpNewFR.jpg_next_checkpoint = tmpNewFR.pos_offset
                                Exit For
                            End If
                        Next intj
                    End If


                    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$
                    '*********************  Managing the scuenec buffer
                    ' 1)If any previous file been buffered, save it to file.
                    ' 2)Starting buffering the new file.
                    ' 3)decide to wether to buffer the new file.
                    ' **** 
                    'file were labeled by numbers now.
                    'Save the previous partial file or not
                    If (tmpNewFR.file_type <> "") Then 'We find current buffer contains a new file.
                        ' This section runs for any new header and also for the "USED" record of a
                        ' skipped block. A partially rebuilt file is therefore saved before tmpFR
                        ' is replaced below. Files too small to save here are still dropped,
                        ' because tmpFR is always overwritten or cleared after these checks.
                        If (tmpFR.file_type = "JPG") Then
                            If (tmpFR.file_size > 0) Then
                                FoundFile(tmpFR)
                            End If
                            tmpFR.reset()
                        End If

                        If (tmpFR.file_type = "MP3") Then
                            If (tmpFR.file_size > 0) Then
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If
                        End If


                        If (tmpFR.file_type = "GIF") Then
                            If (tmpFR.file_size > 13) Then
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If
                        End If

                        If (tmpFR.file_type = "PDF") Then
                            If (tmpFR.file_size > 6) Then
                                tmpFR.reset()   'the remaing section less than 4K, merge forward that is omitted due to no sepcial structure.
                            End If
                        End If

                        If (tmpFR.file_type = "MOV") Then
                            If (tmpFR.file_size > 8) Then
                                FoundFile(tmpFR)
                                tmpFR.reset()   'the remaing section less than 4K, merge forward that is omitted due to no sepcial structure.
                            End If
                        End If

                        If (tmpFR.file_type = "AMR") Then
                            If (tmpFR.file_size > 6) Then
                                FoundFile(tmpFR)
                                tmpFR.reset()   'the remaing section less than 4K, merge forward that is omitted due to no sepcial structure.
                            End If
                        End If
                        ' When no header matched, intj ends one past UBound, so the guard fails
                        ' and tmpFR is cleared. For a skipped used block the loop above never ran
                        ' and intj keeps its last value, but tmpFR still ends up empty, either
                        ' here or at the "USED" check below. A matched signature that is not
                        ' enabled by default also clears the buffered file.
                        If intj <= UBound(allSignatures) AndAlso allSignatures(intj).enable_by_default Then 'for debug convenience
                            tmpFR = clsFileRecovery.cpFR(tmpNewFR)
                        Else
                            tmpFR.reset()
                        End If

                    End If

                    'we handle buffering of the new file here, don't forget that we can buffer nonenew file too! no need to set it now, the scopy will assign it.

                    '$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$$
                    '********************** Analysing signatures for the buffering(may be new) file. 
                    If (tmpFR.file_type <> "") Then
                        ' if we have something buffered, either buffering a previous one or a new one, continue buffering it.
                        If (tmpFR.file_type = "USED") Then
                            ' "USED" is only a marker and is cleared before any of the type checks
                            ' below.
                            tmpFR.reset()   'The non-free clusters
                        End If

                        'Below all handle buffering, not a newly discovered file.
                        'Bitmap matching
                        If (tmpFR.file_type = "BMP") Then
                            Dim posBMP As Int64
                            'Set expected file size according to last signature test.
                            posBMP = tmpFR.calculated_file_size + tmpFR.pos_offset
                            If posBMP > currentPos And posBMP <= currentPos + nChecks Then
                                tmpFR.file_size = tmpFR.calculated_file_size
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If
                        End If
                        'Jpeg Matching
                        If (tmpFR.file_type = "JPG") Then
                            Dim jpgStatus As Short
                            ' calculated_file_size counts this block before validation, while
                            ' file_size keeps the size up to the previous block. On status -1 or
                            ' 3, only that earlier size is saved, and only if it is above zero.
                            tmpFR.calculated_file_size += nChecks
                            jpgStatus = jpgSignature.validateJPG_n(mem2disk.buffer, mem2disk.disk_start_pos, currentPos, nChecks, tmpFR)

                            If (jpgStatus = 2) Then
                                tmpFR.file_size = tmpFR.calculated_file_size
                                tmpFR.jpg_file_intact = 2
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            ElseIf (jpgStatus = -1) Then
                                If (tmpFR.file_size > 0) Then
                                    FoundFile(tmpFR)
                                End If
                                tmpFR.reset()
                            ElseIf (jpgStatus = 0 Or jpgStatus = 1) Then
                                tmpFR.jpg_file_intact = jpgStatus
                                ' The size cap is read from allSignatures(1), so changing the
                                ' order in initSignatureImp changes which limit applies here.
                                If tmpFR.calculated_file_size >= allSignatures(1).max_filesize Then
                                    FoundFile(tmpFR)
                                    tmpFR.reset()
                                Else
                                    tmpFR.file_size = tmpFR.calculated_file_size
                                End If
                            ElseIf (jpgStatus = 3) Then
                                If (tmpFR.file_size > 0) Then
                                    FoundFile(tmpFR)
                                End If
                                tmpFR.reset()
                            End If

                        End If

                        'PNG matching
                        If (tmpFR.file_type = "PNG") Then
                            Dim posPNG As Int64
                            posPNG = 0
                            If tmpFR.pos_offset = currentPos Then
                                ' There are three cases. A file whose header is in this block is
                                ' searched only within this block. A block at the start of the
                                ' buffer uses indexOf_bridge to reach bytes loaded earlier.
                                ' Otherwise the search starts footer length minus one bytes early,
                                ' so a footer split across blocks is still matched.
                                posPNG = PatternMatchers(0).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)
                                If posPNG = -1 Then
                                    posPNG = PatternMatchers(1).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)
                                End If
                            ElseIf currentPos = mem2disk.disk_start_pos Then
                                posPNG = PatternMatchers(0).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                                If posPNG = -1 Then
                                    posPNG = PatternMatchers(1).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                                End If
                            Else
                                ' Starting 3 bytes back lets a PNG footer that began in the
                                ' previous block still be found inside the same buffer.
                                posPNG = PatternMatchers(0).indexOf(mem2disk.buffer, nChecks + 3, currentPos - mem2disk.disk_start_pos - 3)
                                'must find 3 extra, 1 for backward matching, 2 for the escaped two '\', see the table in the reference for an explanation 
                                If posPNG = -1 Then
                                    posPNG = PatternMatchers(1).indexOf(mem2disk.buffer, nChecks + 3, currentPos - mem2disk.disk_start_pos - 3)
                                End If

                            End If

                            If Not (posPNG = -1) Then
                                ' posPNG is an index into mem2disk.buffer, and disk_start_pos -
                                ' pos_offset turns it into an offset inside the file. With the
                                ' buffer at 1048576, the file at 1040384 and a match at 100, the
                                ' size is 8192 + 100 + 8 = 8300.
                                tmpFR.file_size = mem2disk.disk_start_pos - tmpFR.pos_offset + posPNG + 8
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If
                        End If


                        'GIF matching
                        If (tmpFR.file_type = "GIF") Then
                            Dim posGIF As Int64
                            ' 52428800 bytes is 50 MiB. A GIF larger than 13 bytes that has run
                            ' past this distance from its start is saved at its last validated
                            ' size.
                            If tmpFR.file_size > 13 And currentPos - tmpFR.pos_offset > 52428800 Then
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If

                            posGIF = 0
                            If tmpFR.pos_offset = currentPos Then
                                posGIF = PatternMatchers(2).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)

                            ElseIf currentPos = mem2disk.disk_start_pos Then
                                posGIF = PatternMatchers(2).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)

                            Else
                                posGIF = PatternMatchers(2).indexOf(mem2disk.buffer, nChecks + gifFooter.Length - 1, currentPos - mem2disk.disk_start_pos - gifFooter.Length + 1)

                            End If

                            'If a gif footer gets found we calculate the file_size
                            If Not (posGIF = -1) Then
                                tmpFR.calculated_file_size = mem2disk.disk_start_pos - tmpFR.pos_offset + posGIF + gifFooter.Length
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                'validate image
                                If ValidateImg(tmpFR) Then
                                    tmpFR.file_size = tmpFR.calculated_file_size
                                ElseIf tmpFR.file_size > 13 Then
                                    'For GIF small footage, merge them forward
                                    FoundFile(tmpFR)
                                    tmpFR.reset()
                                End If
                            End If

                        End If


                        'MPG matching
                        If (tmpFR.file_type = "MPG") Then
                            Dim posMPG As Int64
                            posMPG = 0
                            nCurrOffset = 0
                            If tmpFR.pos_offset = currentPos Then
                                posMPG = PatternMatchers(3).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)
                                If posMPG = -1 Then
                                    posMPG = PatternMatchers(4).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)
                                Else
                                    nCurrOffset = posMPG + padding_iso_end.Length
                                End If
                                If Not posMPG = -1 Then
                                    nCurrOffset = posMPG + sequence_end_iso_end.Length
                                End If
                            ElseIf currentPos = mem2disk.disk_start_pos Then
                                posMPG = PatternMatchers(3).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                                If posMPG = -1 Then
                                    posMPG = PatternMatchers(4).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                                Else
                                    nCurrOffset = posMPG + padding_iso_end.Length
                                End If
                                If Not posMPG = -1 Then
                                    nCurrOffset = posMPG + sequence_end_iso_end.Length
                                End If
                            Else
                                posMPG = PatternMatchers(3).indexOf(mem2disk.buffer, nChecks + padding_iso_end.Length - 1, currentPos - mem2disk.disk_start_pos - padding_iso_end.Length + 1)
                                If posMPG = -1 Then
                                    posMPG = PatternMatchers(4).indexOf(mem2disk.buffer, nChecks + sequence_end_iso_end.Length - 1, currentPos - mem2disk.disk_start_pos - sequence_end_iso_end.Length + 1)
                                Else
                                    nCurrOffset = posMPG + padding_iso_end.Length
                                End If
                                If Not posMPG = -1 Then
                                    nCurrOffset = posMPG + sequence_end_iso_end.Length
                                End If
                            End If

                            'If a mpg endsq gets found
                            If Not (posMPG = -1) Then
                                tmpFR.file_size = mem2disk.disk_start_pos - tmpFR.pos_offset + nCurrOffset
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If

                        End If

                        'RAR formal or proprietary matching
                        If (tmpFR.file_type = "RAR") Then
                            Dim posRAR As Int64
                            posRAR = 0
                            If tmpFR.pos_offset = currentPos Then
                                posRAR = PatternMatchers(5).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)
                            ElseIf currentPos = mem2disk.disk_start_pos Then
                                posRAR = PatternMatchers(5).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                            Else
                                posRAR = PatternMatchers(5).indexOf(mem2disk.buffer, nChecks + rar_footer.Length - 1, currentPos - mem2disk.disk_start_pos - rar_footer.Length + 1)
                            End If

                            If Not (posRAR = -1) Then
                                tmpFR.calculated_file_size = mem2disk.disk_start_pos - tmpFR.pos_offset + posRAR + rar_footer.Length
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                tmpFR.file_size = tmpFR.calculated_file_size
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If

                        End If

                        '7ZIP, SQLITE, OUTLOOK
                        If (tmpFR.file_type = "7ZIP" Or tmpFR.file_type = "SQLITE" Or tmpFR.file_type = "OUTLOOK") = True Then
                            ' These three types follow the same rule: a known size above zero is
                            ' saved once it ends within this block.
                            If tmpFR.calculated_file_size > 0 And tmpFR.calculated_file_size <= currentPos - tmpFR.pos_offset + nChecks Then
                                tmpFR.file_size = tmpFR.calculated_file_size
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If
                        End If

                        'PDF matching
                        If (tmpFR.file_type = "PDF") Then
                            Dim posPDF As Int64
                            posPDF = 0
                            If tmpFR.pos_offset = currentPos Then
                                posPDF = PatternMatchers(6).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)
                            ElseIf currentPos = mem2disk.disk_start_pos Then
                                posPDF = PatternMatchers(6).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                            Else
                                posPDF = PatternMatchers(6).indexOf(mem2disk.buffer, nChecks + pdfFooter.Length - 1, currentPos - mem2disk.disk_start_pos - pdfFooter.Length + 1)
                            End If

                            If Not (posPDF = -1) Then
                                tmpFR.file_size = mem2disk.disk_start_pos - tmpFR.pos_offset + posPDF + pdfFooter.Length
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                            End If

                            ' A footer that ends before the expected size discards the file.
                            ' Otherwise a known expected size is saved once it is reached, and
                            ' without one the size at the footer is used.
                            If tmpFR.file_size < tmpFR.calculated_file_size Then
                                tmpFR.reset()
                            ElseIf tmpFR.calculated_file_size > 0 AndAlso tmpFR.calculated_file_size <= currentPos - tmpFR.pos_offset + nChecks Then
                                tmpFR.file_size = tmpFR.calculated_file_size
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            ElseIf tmpFR.file_size > 0 AndAlso tmpFR.calculated_file_size = 0 Then
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If

                        End If

                        'mp3Signature
                        If tmpFR.file_type = "MP3" Then
                            Dim nNext As Short
                            Dim nTail As Short
                            ' A frame header split over the previous block was kept in
                            ' bridge_array, and its remaining bytes come from the start of this
                            ' block. With 2 bytes kept, buffer bytes 0 and 1 fill positions 2 and
                            ' 3 before the frame length is read.
                            If tmpFR.bridge_array_flag Then
                                For nNext = tmpFR.ubound_bridge_array To 3 '4 bytes to recognize the frame length
                                    tmpFR.bridge_array(nNext) = mem2disk.buffer(currentPos - mem2disk.disk_start_pos + nNext - tmpFR.ubound_bridge_array)
                                Next nNext
                                tmpFR.calculated_file_size += mp3Signature.framelength(tmpFR.bridge_array, 0, 0)
                                tmpFR.reset_bridge_array()
                            End If

                            Dim nOffset_mp3 As Int64 = tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset)

                            ' nOffset_mp3 is where the next frame should start inside this block.
                            ' A frame starts with 255 followed by a byte whose top three bits are
                            ' set. The bound of nChecks - 1 keeps that second byte within the
                            ' block.
                            While ((nOffset_mp3 < nChecks - 1) And (nOffset_mp3 >= 0))
                                'indicate a mp3 start
                                If mem2disk.buffer(currentPos - mem2disk.disk_start_pos + nOffset_mp3) = 255 And ((mem2disk.buffer(currentPos - mem2disk.disk_start_pos + nOffset_mp3 + 1) And _
                                              224) = 224) Then
                                    tmpFR.file_size = tmpFR.calculated_file_size
                                    tmpFR.calculated_file_size += mp3Signature.framelength(mem2disk.buffer, nOffset_mp3, currentPos - mem2disk.disk_start_pos)

                                ElseIf clsCommon.memcmp(mem2disk.buffer, "TAG", nOffset_mp3 + currentPos - mem2disk.disk_start_pos) = True Then
                                    ' An ID3v1 tag starting with "TAG" is 128 bytes long and ends
                                    ' the file.
                                    tmpFR.file_size = tmpFR.calculated_file_size + 128
                                    tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                    FoundFile(tmpFR)
                                    tmpFR.reset()
                                    Exit While

                                Else
                                    ' Any other byte where a frame should start ends the file
                                    ' after the last whole frame.
                                    tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                    If tmpFR.file_size > 0 Then
                                        tmpFR.file_size = tmpFR.calculated_file_size
                                        FoundFile(tmpFR)
                                    End If
                                    tmpFR.reset()
                                    Exit While
                                End If
                                nOffset_mp3 = tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset)
                                ' Fewer than 4 bytes of the next frame header remain in this
                                ' block, so they are copied to bridge_array and the header is
                                ' completed on the next block. With nChecks 4096 and nOffset_mp3
                                ' 4094, 2 bytes are copied and ubound_bridge_array becomes 2.
                                If nOffset_mp3 > nChecks - 4 And nOffset_mp3 < nChecks Then
                                    For nTail = 0 To nChecks - nOffset_mp3 - 1

                                        tmpFR.bridge_array(nTail) = mem2disk.buffer(nOffset_mp3 + nTail + currentPos - mem2disk.disk_start_pos)
                                    Next nTail
                                    tmpFR.ubound_bridge_array = nTail
                                    tmpFR.bridge_array_flag = True
                                    Exit While
                                End If
                            End While

                        End If

                        'RIFF matching,the RIFF here mean AVI or WAV
                        If tmpFR.file_type = "RIFF" Then
                            ' The file is saved once the expected size ends within or before the
                            ' end of this block. With the file at 0, a size of 10000 and 4096-byte
                            ' blocks, that happens at currentPos 8192, since 10000 - 12288 <= 0.
                            If tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset + nChecks) <= 0 Then
                                tmpFR.file_size = tmpFR.calculated_file_size
                                tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            End If

                        End If

                        'Ole matching ppt, doc, xls matching
                        If tmpFR.file_type = "OLE" Then 'Only checks the content of FAT, this should be enough
                            ' Zero means the size has not been worked out yet, so
                            ' cal_ole_file_size runs once per file.
                            If tmpFR.calculated_file_size = 0 Then
                                tmpFR.calculated_file_size = cal_ole_file_size(tmpFR)
                            End If
                            ' Anything shorter than one OLE sector is dropped rather than saved.
                            If tmpFR.calculated_file_size < tmpFR.bytes_per_ole_sector Then 'small files just reset
                                tmpFR.reset()
                            Else
                                If tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset + nChecks) <= 0 Then
                                    tmpFR.file_size = tmpFR.calculated_file_size 'unlike other files types, it is fine for ole files to be the biggest file an increase of file size is not valid
                                    If Not tmpFR.extension = "" Then
                                        tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                        FoundFile(tmpFR)
                                        tmpFR.reset()
                                    Else
                                        ' The extension is looked up only when none is known, and
                                        ' an OLE file for which none is found is dropped.
                                        ole_get_file_extenstion(tmpFR)
                                        If Not tmpFR.extension = "" Then
                                            tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension
                                            FoundFile(tmpFR)
                                            tmpFR.reset()
                                        Else
                                            tmpFR.reset()
                                        End If
                                    End If
                                End If

                            End If
                        End If

                        'Asf matching, asf may be the largest file buffering for asf header expect a buffer multiple of 10M
                        If tmpFR.file_type = "ASF" Then
                            ' The file is saved when the size taken from its header ends inside
                            ' this block.
                            If tmpFR.calculated_file_size > currentPos - tmpFR.pos_offset And tmpFR.calculated_file_size <= (currentPos - tmpFR.pos_offset + nChecks) Then
                                tmpFR.file_size = tmpFR.calculated_file_size
                                FoundFile(tmpFR)
                                tmpFR.reset()
                            ElseIf tmpFR.calculated_file_size <= 0 Then
                                Dim nSectors As Int64 = clsCommon.getSectors(tmpFR.asf_header_size, nChecks)
                                Dim buffer_asf(nSectors - 1) As Byte
                                mem2disk.readVirtualDisk_valid(tmpFR.pos_offset, buffer_asf, nSectors, BytesPerSector)
                                Dim pos_magic As Integer = clsCommon.locateMagicPos(buffer_asf, asf_file_prop_id)

                                If pos_magic < 30 Then
                                    tmpFR.reset()
                                Else
                                    tmpFR.calculated_file_size = clsCommon.le(buffer_asf, pos_magic + 40, pos_magic + 47, 0)
                                End If

                            End If

                        End If

                        'Zip matching
                        If tmpFR.file_type = "ZIP" Then
                            'zip signature stores its function by loacting the third byte num of digits>>32 a figure of 2
                            'same Hex File signatures may display distinctive behavior in this second phase of signature recovery

                            If tmpFR.calculated_file_size <> 0 Then
                                ' Equal sizes mean the comment length was already added, so the
                                ' file is saved when that size ends inside this block.
                                If tmpFR.calculated_file_size = tmpFR.file_size Then
                                    If tmpFR.calculated_file_size > currentPos - tmpFR.pos_offset AndAlso tmpFR.calculated_file_size <= (currentPos - tmpFR.pos_offset + nChecks) Then
                                        tmpFR.file_size = tmpFR.calculated_file_size
                                        FoundFile(tmpFR)
                                        tmpFR.reset()
                                    End If
                                Else

                                    ' This is reached when the footer was found but its comment
                                    ' length lay past the buffer. The length is read now across
                                    ' the cluster boundary, plus 2 for the length field itself,
                                    ' and file_size is set so the next block takes the branch
                                    ' above.
                                    Dim posZip As Int64 = tmpFR.pos_offset + tmpFR.calculated_file_size
                                    tmpFR.calculated_file_size += mem2disk.bridge_cluster(posZip) + (CInt(mem2disk.bridge_cluster(posZip + 1)) << 8) + 2 'the extra comment_length and 2 is added

                                    tmpFR.file_size = tmpFR.calculated_file_size
                                End If
                            Else

                                ' An empty extension means the details have not been read yet, so
                                ' they are taken from a 4096-byte read at this block.
                                If tmpFR.extension = "" Then
                                    Dim buffer_zip(4095) As Byte
                                    mem2disk.readVirtualDisk_valid(currentPos, buffer_zip, 4096, BytesPerSector)
                                    zipSignature.getFRDetails(buffer_zip, tmpFR, 0)
                                End If

                                Dim posZip As Int64 = 0
                                If tmpFR.pos_offset = currentPos Then
                                    posZip = PatternMatchers(7).indexOf(mem2disk.buffer, nChecks, currentPos - mem2disk.disk_start_pos)

                                ElseIf currentPos = mem2disk.disk_start_pos Then
                                    posZip = PatternMatchers(7).indexOf_bridge(mem2disk, nChecks, currentPos - mem2disk.disk_start_pos)
                                Else
                                    posZip = PatternMatchers(7).indexOf(mem2disk.buffer, nChecks + zip_footer.Length - 1, currentPos - mem2disk.disk_start_pos - zip_footer.Length + 1)

                                End If

                                'zip file footer
                                If Not posZip = -1 Then
                                    ' The 2 bytes at footer end + 16 hold the comment length.
                                    ' Adding it and 2 more below gives the size through the end of
                                    ' the comment.
                                    tmpFR.calculated_file_size = mem2disk.disk_start_pos - tmpFR.pos_offset + posZip + zip_footer.Length + 16 'zip's estimate file size approxiametely, the comment length byte and the magic no of the end of central signature

                                    tmpFR.filename = "f" & tmpFR.pos_offset & "." & tmpFR.extension

                                    ' The comment length is only read when both of its bytes are
                                    ' inside the loaded buffer. Otherwise file_size stays 0 and
                                    ' the next block finishes the size.
                                    If posZip + zip_footer.Length + 16 + 2 <= mem2disk.virtual_disk_size Then
                                        tmpFR.calculated_file_size += clsCommon.le(mem2disk.buffer, 0, 1, posZip + zip_footer.Length + 16) + 2
                                        tmpFR.file_size = tmpFR.calculated_file_size

                                        If tmpFR.calculated_file_size > currentPos - tmpFR.pos_offset AndAlso tmpFR.calculated_file_size <= (currentPos - tmpFR.pos_offset + nChecks) Then
                                            FoundFile(tmpFR)
                                            tmpFR.reset()
                                        End If
                                    End If

                                End If
                            End If

                        End If

                        'AMR
                        If tmpFR.file_type = "AMR" Then
                            Dim nOffset As Int64 = tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset)

                            ' The loop steps one frame at a time. When end_of_amr reports the end,
                            ' the file is saved up to the start of that frame. A frame that starts
                            ' past this block is picked up on the next one.
                            While (nOffset >= 0 AndAlso nOffset < nChecks)
                                If clsCommon.end_of_amr(mem2disk.buffer(nOffset + currentPos - mem2disk.disk_start_pos), tmpFR.amr_frame_length) Then 'reach the end of current frame

                                    tmpFR.file_size = tmpFR.calculated_file_size
                                    FoundFile(tmpFR)
                                    tmpFR.reset()
                                    Exit While
                                End If
                                tmpFR.file_size = tmpFR.calculated_file_size
                                tmpFR.calculated_file_size += tmpFR.amr_frame_length
                                nOffset = tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset)
                            End While

                        End If

                        'MOV
                        If tmpFR.file_type = "MOV" Then

                            ' nOffset is where the next atom starts inside this block; zero or
                            ' less drops the file.
                            Dim nOffset As Int64 = tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset)
                            If nOffset > 0 Then

                                While (clsCommon.readNextPiece(mem2disk.buffer, tmpFR, nOffset + (currentPos - mem2disk.disk_start_pos), 16, nChecks))
                                    ' The first 4 bytes of a piece give the atom size; a value of
                                    ' 1 means the size in bytes 8 to 15 is used instead.
                                    Dim valueCurrAtom As Int64 = clsCommon.evaluateBytes(tmpFR.bridge_array, 0, 3, 0)
                                    If valueCurrAtom = 1 Then 'extended atom
                                        valueCurrAtom = clsCommon.evaluateBytes(tmpFR.bridge_array, 8, 15, 0)
                                    End If

                                    ' A zero size or a failed data check ends the file after the
                                    ' last whole atom.
                                    If valueCurrAtom = 0 Or movSignature.data_check_mov(tmpFR.bridge_array) = False Then 'Not a valid atom, and not fragmented 
                                        tmpFR.file_size = tmpFR.calculated_file_size
                                        FoundFile(tmpFR)
                                        tmpFR.reset()
                                        Exit While
                                    Else    'next atom is coming
                                        tmpFR.file_size = tmpFR.calculated_file_size 'save the previous size as the actually flie size
                                        tmpFR.calculated_file_size += valueCurrAtom
                                        nOffset = tmpFR.calculated_file_size - (currentPos - tmpFR.pos_offset)
                                        tmpFR.ubound_bridge_array = -1

                                    End If
                                End While

                            Else

                                tmpFR.reset()

                            End If


                        End If

                    End If

                    'Progress dection and report BackWorker
                    If currentPos * 100 \ LogicalDriveSize >= nCurrProgress + 1 Then
                        bwThread.ReportProgress(currentPos * 100 \ LogicalDriveSize)
                        nCurrProgress = currentPos * 100 \ LogicalDriveSize
                    End If

                    'determine the block by''usage of physical sector by Emdedded files Then store it.
                    If (kvpReoveryFileList.Count <= 10) And (kvpReoveryFileList.Count > posImageLH) Then
                        u_ImageLH(posImageLH) = tmpFR.pos_offset
                        posImageLH += 1
                    ElseIf posImageLH >= 20 And BytesPerBlock = 0 Then
                        'Get the greatest common divisor of the u_ImageLH() to be figured out as block size
                        BytesPerBlock = AnalysisPosition(u_ImageLH, posImageLH)
                        ' This makes the next step realign currentPos to the new block size.
                        justFound = True
                    End If

                    currentPos += nChecks
                    ' Once a block size is first known, this step reads only up to the next block
                    ' boundary, so later reads stay aligned. With 4096-byte blocks and currentPos
                    ' at 10240, nChecks becomes 4096 - 2048 = 2048 and the next position is 12288.
                    ' Mod binds tighter than the minus, and an already aligned position gives a
                    ' full block.
                    If justFound Then nChecks = BytesPerBlock - currentPos Mod BytesPerBlock : justFound = False Else If BytesPerBlock <> 0 Then nChecks = BytesPerBlock
                    'finding the block size with the compromise that the largest image should be over
                End If
            Loop
            'The file still followed when the drive ends is kept as far as it was confirmed.
            If tmpFR.file_size > 0 Then FoundFile(tmpFR)

            bwThread.ReportProgress(100)
            closeDrive()
            ScanStatus = 3
        Catch ex As Exception
            closeDrive()
            ScanStatus = 4
            MsgBox(My.Resources.msgExitUnexceptedly, vbCritical + vbOKOnly, My.Resources.appTitle)
        End Try
    End Function

    Public Sub New()
        InitializeComponent()
        tmpFR = New clsFileRecovery
        tmpNewFR = New clsFileRecovery
        kvpReoveryFileList = New Dictionary(Of String, clsFileRecovery)
        diskLock = New Object
        resumeInfo = New resumeStack
    End Sub

    'Lists one row per drive.
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Dim names(1023) As Byte
        Dim n As Integer = GetLogicalDriveStrings(names.Length, names)
        For Each root As String In System.Text.Encoding.ASCII.GetString(names, 0, Math.Min(n, names.Length)).Split(New Char() {ChrW(0)}, StringSplitOptions.RemoveEmptyEntries)
            ListView1.Items.Add(root.TrimEnd("\"c))
        Next
    End Sub

    'Starts a scan of the selected drive; while it runs, pauses it; when paused, resumes it.
    Private Sub btnNext_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnNext.Click
        If bwThread.IsBusy Then
            bwThread.CancelAsync()
            Exit Sub
        End If
        If ListView1.SelectedItems.Count = 0 Then Exit Sub
        If ScanStatus <> 1 OrElse ListView1.SelectedItems(0).Text <> currentDrive Then
            currentDrive = ListView1.SelectedItems(0).Text
            currentPos = 0
            BytesPerBlock = 0
            resumeInfo = New resumeStack
            kvpReoveryFileList.Clear()
            lstFiles.Items.Clear()
            bFreeOnly = cbDelOnly.Checked
        End If
        ScanStatus = 1
        btnNext.Text = My.Resources.btnPause
        recStatusDescr.Text = My.Resources.msgScanning
        bwThread.RunWorkerAsync()
    End Sub

    Private Sub bwThread_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwThread.DoWork
        scan(currentDrive)
    End Sub

    Private Sub bwThread_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles bwThread.ProgressChanged
        deepScanner_reportProgress(e.ProgressPercentage)
    End Sub

    Private Sub deepScanner_reportProgress(ByVal percent As Integer) Handles deepScanner.reportProgress, quickScanner.reportProgress
        ProgressRecovery.Value = percent
        recStatusDescr.Text = String.Format(My.Resources.msgProgress, percent)
    End Sub

    'Shows the found files once the scan has ended or paused.
    Private Sub bwThread_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwThread.RunWorkerCompleted
        Select Case ScanStatus
            Case 3
                btnNext.Text = My.Resources.btnScan
                recStatusDescr.Text = String.Format(My.Resources.msgScanDone, kvpReoveryFileList.Count)
            Case 4
                btnNext.Text = My.Resources.btnScan
                recStatusDescr.Text = My.Resources.msgScanFailed
            Case Else
                btnNext.Text = My.Resources.btnResume
                recStatusDescr.Text = String.Format(My.Resources.msgScanPaused, kvpReoveryFileList.Count)
        End Select
        lstFiles.Items.Clear()
        For Each fr As clsFileRecovery In kvpReoveryFileList.Values
            lstFiles.Items.Add(New ListViewItem(New String() {fr.filename, fr.file_type, fr.file_size.ToString()}))
        Next
    End Sub

    'Checks or unchecks every found file.
    Private Sub cbSelAll_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles cbSelAll.CheckedChanged
        For Each item As ListViewItem In lstFiles.Items
            item.Checked = cbSelAll.Checked
        Next
    End Sub

    'Asks for a folder and has bwRecover write the checked files there.
    Private Sub btnRecover_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRecover.Click
        If bwRecover.IsBusy OrElse targetFolderDialog.ShowDialog() <> DialogResult.OK Then Exit Sub
        bwRecover.RunWorkerAsync(New Object() {targetFolderDialog.SelectedPath, lstFiles.CheckedItems.Cast(Of ListViewItem)().Select(Function(i) kvpReoveryFileList(i.Text)).ToList()})
    End Sub

    'Writes each file under its filename, its bytes read from the drive at pos_offset.
    Private Sub bwRecover_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwRecover.DoWork
        For Each fr As clsFileRecovery In e.Argument(1)
            Dim data(fr.file_size - 1) As Byte
            mem2disk.readVirtualDisk_valid(fr.pos_offset, data, data.Length, BytesPerSector)
            File.WriteAllBytes(Path.Combine(e.Argument(0), fr.filename), data)
        Next
        e.Result = e.Argument(1).Count
    End Sub

    Private Sub bwRecover_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles bwRecover.RunWorkerCompleted
        recStatusDescr.Text = String.Format(My.Resources.msgRecovered, e.Result)
    End Sub

    'Keeps a copy of a carved file in the found list, under its filename.
    Private Sub FoundFile(ByVal fr As clsFileRecovery)
        If fr.filename = "" Then fr.filename = "f" & fr.pos_offset & "." & fr.extension
        kvpReoveryFileList(fr.filename) = clsFileRecovery.cpFR(fr)
    End Sub

    'The greatest common divisor of the first n positions.
    Private Function AnalysisPosition(ByVal positions() As Int64, ByVal n As Int64) As Int64
        For i As Integer = 0 To n - 1
            Dim b As Int64 = positions(i)
            While b <> 0
                Dim r As Int64 = AnalysisPosition Mod b
                AnalysisPosition = b
                b = r
            End While
        Next
    End Function

    'Sets PysicalDrive (its BytesPerSector) and LogicalDrive (its size, the volume's length); a drive in use leaves them.
    Public Sub getGeometry(ByVal rDrive As String)
        Dim geometry(23) As Byte, length(7) As Byte, nReturned As Integer
        getHandleDrive(rDrive)
        If hDevice.IsInvalid Then Exit Sub
        DeviceIoControl(hDevice, IOCTL_DISK_GET_DRIVE_GEOMETRY, IntPtr.Zero, 0, geometry, geometry.Length, nReturned, IntPtr.Zero)
        DeviceIoControl(hDevice, IOCTL_DISK_GET_LENGTH_INFO, IntPtr.Zero, 0, length, length.Length, nReturned, IntPtr.Zero)
        PysicalDrive = New With {.BytesPerSector = BitConverter.ToInt32(geometry, 20)}
        LogicalDrive = New With {.size = BitConverter.ToInt64(length, 0)}
        closeDrive()
    End Sub

    Public Sub getHandleDrive(ByVal rDrive As String)
        hDevice = openVolume(rDrive)
    End Sub

    Public Sub closeDrive()
        closeVolume(hDevice)
    End Sub

    'Footers and the other exact byte strings the scan searches for; the matchers in the order scan uses them.
    Private Function initPatternMatchers() As PatternMatch()
        gifFooter = {&H0, &H3B}
        padding_iso_end = {&HFF, &HFF, &HFF, &HFF, &H0, &H0, &H1, &HB9}
        sequence_end_iso_end = {&H0, &H0, &H1, &HB7, &H0, &H0, &H1, &HB9}
        rar_footer = {&HC4, &H3D, &H7B, &H0, &H40, &H7, &H0}
        pdfFooter = System.Text.Encoding.ASCII.GetBytes("%%EOF")
        zip_footer = {&H50, &H4B, &H5, &H6}
        asf_file_prop_id = {&HA1, &HDC, &HAB, &H8C, &H47, &HA9, &HCF, &H11, &H8E, &HE4, &H0, &HC0, &HC, &H20, &H53, &H65}
        Return New PatternMatch() {New PatternMatch(System.Text.Encoding.ASCII.GetBytes("IEND").Concat(New Byte() {&HAE, &H42, &H60, &H82}).ToArray()),
            New PatternMatch(System.Text.Encoding.ASCII.GetBytes("IEND")), New PatternMatch(gifFooter), New PatternMatch(padding_iso_end),
            New PatternMatch(sequence_end_iso_end), New PatternMatch(rar_footer), New PatternMatch(pdfFooter), New PatternMatch(zip_footer)}
    End Function

    'The signatures the deep scan tries at each block, in this order; index 1 stays JPG (scan reads its size cap).
    Private Function initSignatureImp() As ISignature()
        Return New ISignature() {
            New clsSignature("BMP", "bmp", "BM", Sub(b, i, fr)
                                                     'bfSize; the reserved words are zero and the DIB header has a known size
                                                     fr.calculated_file_size = clsCommon.le(b, 2, 5, i)
                                                     If clsCommon.le(b, 6, 9, i) <> 0 OrElse Array.IndexOf(New Long() {12, 40, 52, 56, 108, 124}, clsCommon.le(b, 14, 17, i)) < 0 Then fr.file_type = ""
                                                 End Sub),
            New jpgSignature(),
            New clsSignature("PNG", "png", ChrW(&H89) & "PNG" & vbCrLf & ChrW(&H1A) & vbLf),
            New clsSignature("GIF", "gif", "GIF8"),
            New clsSignature("MPG", "mpg", ChrW(0) & ChrW(0) & ChrW(1) & ChrW(&HBA), repeated:=True),
            New clsSignature("RAR", "rar", "Rar!" & ChrW(&H1A) & ChrW(7)),
            New clsSignature("7ZIP", "7z", "7z" & ChrW(&HBC) & ChrW(&HAF) & ChrW(&H27) & ChrW(&H1C), Sub(b, i, fr) fr.calculated_file_size = 32 + clsCommon.le(b, 12, 19, i) + clsCommon.le(b, 20, 27, i)),
            New clsSignature("SQLITE", "sqlite", "SQLite format 3" & ChrW(0), Sub(b, i, fr)
                                                                                  'page size (1 stands for 65536) times page count
                                                                                  Dim pageSize As Int64 = clsCommon.evaluateBytes(b, 16, 17, i)
                                                                                  fr.calculated_file_size = If(pageSize = 1, 65536, pageSize) * clsCommon.evaluateBytes(b, 28, 31, i)
                                                                              End Sub),
            New clsSignature("OUTLOOK", "pst", "!BDN", Sub(b, i, fr)
                                                           'the file's end (ibFileEof): ANSI files (version 14, 15) and Unicode files (23 and up) keep it apart
                                                           fr.calculated_file_size = If(clsCommon.le(b, 10, 11, i) >= 23, clsCommon.le(b, 184, 191, i), clsCommon.le(b, 168, 171, i))
                                                       End Sub),
            New clsSignature("PDF", "pdf", "%PDF"),
            New mp3Signature(),
            New clsSignature("RIFF", "", "RIFF", Sub(b, i, fr)
                                                     fr.calculated_file_size = clsCommon.le(b, 4, 7, i) + 8
                                                     fr.extension = If(clsCommon.memcmp(b, "AVI ", i + 8), "avi", If(clsCommon.memcmp(b, "WAVE", i + 8), "wav", ""))
                                                     If fr.extension = "" Then fr.file_type = ""
                                                 End Sub),
            New clsSignature("OLE", "", ChrW(&HD0) & ChrW(&HCF) & ChrW(&H11) & ChrW(&HE0) & ChrW(&HA1) & ChrW(&HB1) & ChrW(&H1A) & ChrW(&HE1), Sub(b, i, fr) fr.bytes_per_ole_sector = 1 << clsCommon.le(b, 30, 31, i)),
            New clsSignature("ASF", "asf", ChrW(&H30) & ChrW(&H26) & ChrW(&HB2) & ChrW(&H75) & ChrW(&H8E) & ChrW(&H66) & ChrW(&HCF) & ChrW(&H11) & ChrW(&HA6) & ChrW(&HD9) & ChrW(0) & ChrW(&HAA) & ChrW(0) & ChrW(&H62) & ChrW(&HCE) & ChrW(&H6C), Sub(b, i, fr) fr.asf_header_size = clsCommon.le(b, 16, 23, i)),
            New zipSignature(),
            New clsSignature("AMR", "amr", "#!AMR" & vbLf, Sub(b, i, fr) fr.calculated_file_size = 6),
            New movSignature()}
    End Function

    'True when the bytes fr covers decode as an image.
    Private Function ValidateImg(ByVal fr As clsFileRecovery) As Boolean
        Dim data(fr.calculated_file_size - 1) As Byte
        mem2disk.readVirtualDisk_valid(fr.pos_offset, data, data.Length, BytesPerSector)
        Try
            System.Drawing.Image.FromStream(New MemoryStream(data)).Dispose()
            Return True
        Catch
            Return False
        End Try
    End Function

    'The OLE file's size: its header and every sector up to the last one its FAT marks used.
    Private Function cal_ole_file_size(ByVal fr As clsFileRecovery) As Int64
        Dim fat() As Int64 = ole_fat(fr, New Byte(511) {})
        Return (Array.FindLastIndex(fat, Function(entry) entry <> &HFFFFFFFFL) + 2) * CLng(fr.bytes_per_ole_sector)
    End Function

    'Sets fr.extension from the OLE file's directory entries: doc, xls or ppt; "" when none of them is there.
    Private Sub ole_get_file_extenstion(ByVal fr As clsFileRecovery)
        Dim header(511) As Byte, sector(fr.bytes_per_ole_sector - 1) As Byte
        Dim fat() As Int64 = ole_fat(fr, header)
        Dim directory As Int64 = clsCommon.le(header, 48, 51, 0)
        For n As Integer = 0 To fat.Length - 1
            If directory >= fat.Length Then Exit For
            mem2disk.readVirtualDisk_valid(fr.pos_offset + (directory + 1) * sector.Length, sector, sector.Length, BytesPerSector)
            For entry As Integer = 0 To sector.Length - 128 Step 128
                Select Case System.Text.Encoding.Unicode.GetString(sector, entry, Math.Max(0, Math.Min(64, clsCommon.le(sector, 64, 65, entry)) - 2))
                    Case "WordDocument" : fr.extension = "doc" : Exit Sub
                    Case "Workbook", "Book" : fr.extension = "xls" : Exit Sub
                    Case "PowerPoint Document" : fr.extension = "ppt" : Exit Sub
                End Select
            Next
            directory = fat(directory)
        Next
    End Sub

    'The OLE file's FAT, from the FAT sectors that its header lists (the first 109) and its DIFAT sectors list (the rest).
    Private Function ole_fat(ByVal fr As clsFileRecovery, ByVal header() As Byte) As Int64()
        Dim size As Integer = fr.bytes_per_ole_sector
        Dim sector(size - 1) As Byte, fatSectors As New List(Of Int64), fat As New List(Of Int64)
        mem2disk.readVirtualDisk_valid(fr.pos_offset, header, header.Length, BytesPerSector)
        Dim nFat As Int64 = clsCommon.le(header, 44, 47, 0), difat As Int64 = clsCommon.le(header, 68, 71, 0)
        For i As Integer = 76 To 508 Step 4
            fatSectors.Add(clsCommon.le(header, 0, 3, i))
        Next
        While fatSectors.Count < nFat AndAlso difat < &HFFFFFFFAL
            mem2disk.readVirtualDisk_valid(fr.pos_offset + (difat + 1) * size, sector, size, BytesPerSector)
            For i As Integer = 0 To size - 8 Step 4
                fatSectors.Add(clsCommon.le(sector, 0, 3, i))
            Next
            difat = clsCommon.le(sector, 0, 3, size - 4)
        End While
        For Each fatSector As Int64 In fatSectors.Take(Math.Min(nFat, fatSectors.Count))
            mem2disk.readVirtualDisk_valid(fr.pos_offset + (fatSector + 1) * size, sector, size, BytesPerSector)
            For i As Integer = 0 To size - 4 Step 4
                fat.Add(clsCommon.le(sector, 0, 3, i))
            Next
        Next
        Return fat.ToArray()
    End Function
End Class
