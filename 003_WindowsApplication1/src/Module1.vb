Imports System.Text
Module Module1
    Public Const _VERSION As String = "1.0.11.0"
    Public Const _READ_VERSION As Byte = 11 'Get VCI masterversion command
    Public Const _ENABLE_IO As Byte = 21
    Public Const _WARM_RESTART As Byte = 31
    Public Const _CHANGE_CHAN_ADD As Byte = 33
    Public Const _GET_STORAGE_INFO As Byte = 80
    Public Const _ERASE_FLASH As Byte = 81
    Public Const _READ_RAM As Byte = 82
    Public Const _WRITE_RAM As Byte = 83
    ''' <summary>
    ''' _WRITE_RAM_RESPONSE has the same value as _WRITE_RAM, so SendPacket recognises the reply by
    ''' the command code it sent.
    ''' </summary>
    Public Const _WRITE_RAM_RESPONSE As Byte = 83
    Public Const _COPY_SECTOR_TO_RAM As Byte = 84
    Public Const _WRITE_SECTOR As Byte = 85
    Public Const _INIT_RAM As Byte = 87
    ''' <summary>
    ''' _WRITE_SECTOR_RESPONSE is 88, not the 85 of _WRITE_SECTOR, and shares that value with
    ''' _GET_SECTOR_CRC; SendWriteSector waits for a reply carrying it.
    ''' </summary>
    Public Const _WRITE_SECTOR_RESPONSE As Byte = 88
    Public Const _GET_SECTOR_CRC As Byte = 88

    '*****************************************************************************
    '*  Reflash Commands
    '*****************************************************************************
    Public Const _REFLASH_REMOTE As Byte = &H5F

    ''' <summary>
    ''' Every frame built here has the same shape. Byte 0 is _SOM, byte 1 is 0, byte 2 a length,
    ''' byte 3 _VCI_MSG_TYPE, byte 4 _NXP_PROTOCOL or _ST_PROTOCOL, byte 5 the command, then the
    ''' payload and a final Checksum over byte 3 up to the byte before it. The length equals the
    ''' buffer size minus 4: a 7-byte version request carries 3 and the 16-byte sector write carries
    ''' 12.
    ''' </summary>
    Public Const _SOM As Integer = &H7E
    Public Const _VCI_MSG_TYPE As Integer = &H4
    Public Const _NXP_PROTOCOL As Integer = 0
    Public Const _ST_PROTOCOL As Integer = 1
    ''' <summary>
    ''' Bytes gathered per RAM-write frame in WriteDataToFlashBlock; a sector goes out as a run of
    ''' such packets plus one shorter packet for any remainder.
    ''' </summary>
    Public Const _MaxPacketSize As Integer = 50
    Public Const _ST_CODE_BLOCK As Integer = 0
    Public Const _READ_TIMEOUT As Integer = 5000
    '_MAX_NXP_CODE_SIZE is 0xFFFF (65535) because the first 3 sectors have to be erased
    '  plus the sector immediately before the first communication sector.
    Public Const _MAX_NXP_CODE_SIZE As Integer = 65535
    '_MAX_ST_CODE_SIZE is 132000 because the first 2 sectors have to be erased
    '  plus the sector immediately before the first communication sector.
    Public Const _MAX_ST_CODE_SIZE As Integer = 132000
    Public Const _NXPUPDATE As Integer = 0
    Public Const _STBOOTUPDATE As Integer = 1
    Public Const _EOLUpdate As Integer = 2
    Public iUpdateFileResult As Integer
    'From LCVCIDLL
    Public iState As Integer = 0
    ''' <summary>
    ''' Windows API Sleep blocks the calling thread for the given milliseconds; XELSleep calls it in
    ''' one-second steps.
    ''' </summary>
    Public Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    Public iReturncode As Integer
    Public LogPath As String
    Public BaseDataFilePath As String
    ''' <summary>
    ''' WriteDataToFlashBlock saves iProgress here on entry, then sets iProgress to this base plus
    ''' iProgressMultiplier scaled by the fraction of bytes sent, so consecutive writes stack on one
    ''' progress bar.
    ''' </summary>
    Public iProgress As Integer
    Public iPreviousProgress As Integer
    Public iProgressMultiplier As Integer

    ''' <summary>
    ''' Id of the app assumed to run on the unit, one of the constants below, starting as _Unknown
    ''' (0). The Run...App functions set it and skip the switch when it already matches.
    ''' </summary>
    Public iCurrentApp As Integer
    Public Const _Unknown As Integer = 0
    Public Const _FOS As Integer = 1
    Public Const _LCVCI As Integer = 2
    Public Const _STBoot As Integer = 3
    Public Const _EOLTest As Integer = 4

    ''' <summary>
    ''' Decodes the zero-terminated app name in version replies.
    ''' </summary>
    Dim ascii As New ASCIIEncoding

    'Storage for files
    Public NXPFileSize As UInteger
    ''' <summary>
    ''' Version from bytes 2 and 3 of the loaded update file, high byte first.
    ''' </summary>
    Public NXPFileVer As UShort
    ''' <summary>
    ''' The declared 66056 bytes equal an 8-byte header, a 512-byte directory and a 65536-byte
    ''' program; GetNXPFile replaces the array with one of the file's exact size.
    ''' </summary>
    Public NXPFile(66055) As Byte
    Public NXPFileProgram(65535) As Byte
    ''' <summary>
    ''' Receives the 512 directory bytes in ReflashNXP; elements past them stay zero after the
    ''' Array.Clear there.
    ''' </summary>
    Public NXPFileDir(1024) As Byte
    Public NXPDestAddress As UInteger
    ''' <summary>
    ''' Block chosen from NXPDestAddress by SetTargetCodeBlock; it keeps its old value when the
    ''' address is outside every range that function knows.
    ''' </summary>
    Public NXPTargetCodeBlock As Byte
    ''' <summary>
    ''' &amp;HFF once an update file was read, 0 when none was found.
    ''' </summary>
    Public NXPUpdateDetected As Byte

    Public STFileSize As UInteger
    Public STFileVer As UShort
    Public STFile(132008) As Byte
    Public STFileProgram(132000) As Byte
    Public STFileDir(1024) As Byte
    Public STDestAddress As UInteger

    'ST boot info
    Public Sectors As Byte
    ''' <summary>
    ''' Sector size reported by GetStorageInfo. WriteDataToFlashBlock closes a sector each time this
    ''' many bytes have been staged, so it must be set before any flash write.
    ''' </summary>
    Public BytesPerSector As Integer
    'Other data
    Public SectorSum As Long
    ''' <summary>
    ''' Last result of GetNXPAppVersion in CheckNXPFile: positive is the running app's version, 0 a
    ''' different app, -1 no reply.
    ''' </summary>
    Public VCIVersion As Integer

    Public FirmVersion As String
    Public DLLVersion As String
    Public APIVersion As String

    ''' <summary>
    ''' Appends one line, timestamp first, to LogPath, opening and closing file number 1 on every
    ''' call. The explicit vbCrLf ends the line because Print adds no line break.
    ''' </summary>
    Public Sub Log(ByVal LogText As String)
        Dim LogLine As String = Date.Now & " - " & LogText & vbCrLf

        FileOpen(1, LogPath, OpenMode.Append, OpenAccess.Write, OpenShare.Shared)
        Print(1, LogLine)
        FileClose(1)
    End Sub

    ''' <summary>
    ''' Starts at 255, subtracts each element from StartLoc to EndLoc inclusive and keeps the low
    ''' byte. The Long may go negative, but And &amp;HFF still gives the value modulo 256. For a
    ''' version request the summed bytes are 4, 0 and 11, so 255 - 15 = 240, giving &amp;HF0. The
    ''' update files use the same rule for their byte 1.
    ''' </summary>
    Public Function Checksum(ByRef DataToSum As Array, ByVal StartLoc As Integer, ByVal EndLoc As Integer) As Byte
        Dim Index As Integer
        Dim ChkSum As Long

        ChkSum = 255
        For Index = StartLoc To EndLoc
            ChkSum = ChkSum - (DataToSum(Index))
        Next
        Checksum = ChkSum And &HFF
    End Function

    ''' <summary>
    ''' Loads the update file chosen by NXPUpdateType and validates it. Byte 0 is a type, byte 1 a
    ''' checksum, bytes 2-3 the version and bytes 4-7 the destination address, both high byte first.
    ''' Returns 0 when the file cannot be read, with all NXP state reset, -1 on checksum mismatch,
    ''' and 1 when valid, after which NXPFileVer and NXPTargetCodeBlock are set.
    ''' </summary>
    Public Function GetNXPFile(ByVal NXPUpdateType As Integer) As Integer
        Dim LocalChecksum As Long
        Dim Index As Integer
        Dim Filename As String
        Dim LoadedFileInfo As System.IO.FileInfo

        Filename = ""
        NXPFileSize = 0
        LocalChecksum = 255

        ' Any other type leaves Filename empty, so the read below throws and the not-found branch
        ' runs.
        Select Case NXPUpdateType
            Case _NXPUPDATE
                Filename = BaseDataFilePath & "\NXPUpdate"
            Case _STBOOTUPDATE
                Filename = BaseDataFilePath & "\STBootUpdate"
            Case _EOLUpdate
                Filename = BaseDataFilePath & "\EOLUpdate"
        End Select

        Try
            NXPFile = My.Computer.FileSystem.ReadAllBytes(Filename)
            LoadedFileInfo = My.Computer.FileSystem.GetFileInfo(Filename)
            NXPFileSize = CUInt(LoadedFileInfo.Length)
            NXPUpdateDetected = &HFF
            Log("Found " & Filename)
        Catch ex As Exception
            Log(Filename & " not found.")
            NXPFileSize = 0
            NXPTargetCodeBlock = 0
            NXPFileVer = 0
            NXPUpdateDetected = 0
            ' Exit Function leaves the Integer result at its default 0, the not-found code.
            Exit Function
        End Try

        ' AddressByte is UInteger, so the shifts by 24 and 16 keep their bits; bytes 00 01 23 45
        ' give &H12345.
        Dim AddressByte As UInteger = NXPFile(4)
        NXPDestAddress = AddressByte << 24
        AddressByte = NXPFile(5)
        NXPDestAddress = NXPDestAddress + (AddressByte << 16)
        AddressByte = NXPFile(6)
        NXPDestAddress = NXPDestAddress + (AddressByte << 8)
        NXPDestAddress = NXPDestAddress + NXPFile(7)
        ' Same rule as Checksum over every byte after the checksum byte: 255 minus bytes 2 to
        ' NXPFileSize - 1, with the low byte compared against byte 1.
        For Index = 2 To NXPFileSize - 1
            LocalChecksum = LocalChecksum - NXPFile(Index)
        Next

        If (NXPFile(1) = (LocalChecksum And &HFF)) Then
            NXPFileVer = GetMainFileVersion()
            SetTargetCodeBlock(NXPDestAddress)
            Return 1
        Else
            Log("Checksum of NXP update file " & Filename & " is not correct.")
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Maps an absolute flash address to a block number. Blocks 0 and 1 are 32 KB each below
    ''' &amp;H10000, and blocks 2 to 4 are 64 KB each up to &amp;H3FFFF. For example, &amp;H12345
    ''' lies in &amp;H10000-&amp;H1FFFF, giving block 2. An address above &amp;H3FFFF matches no
    ''' case, so NXPTargetCodeBlock stays as it was.
    ''' </summary>
    Public Sub SetTargetCodeBlock(ByVal FlashAddress As UInt32)
        Select Case FlashAddress
            Case 0 To &H7FFF
                NXPTargetCodeBlock = 0
            Case &H8000 To &HFFFF
                NXPTargetCodeBlock = 1
            Case &H10000 To &H1FFFF
                NXPTargetCodeBlock = 2
            Case &H20000 To &H2FFFF
                NXPTargetCodeBlock = 3
            Case &H30000 To &H3FFFF
                NXPTargetCodeBlock = 4
        End Select
    End Sub

    ''' <summary>
    ''' Uses the same ranges as SetTargetCodeBlock and subtracts the base of the matching block, so
    ''' &amp;H12345 becomes &amp;H2345; addresses outside all ranges give 0.
    ''' </summary>
    Public Function BlockReletiveAddress(ByVal FlashAddress As UInt32)
        Select Case FlashAddress
            Case 0 To &H7FFF
                Return FlashAddress
            Case &H8000 To &HFFFF
                Return FlashAddress - &H8000
            Case &H10000 To &H1FFFF
                Return FlashAddress - &H10000
            Case &H20000 To &H2FFFF
                Return FlashAddress - &H20000
            Case &H30000 To &H3FFFF
                Return FlashAddress - &H30000
        End Select

        Return 0
    End Function

    ''' <summary>
    ''' Loads STUpdate with the same header layout as the NXP files but also requires type byte 2.
    ''' Returns 0 when unreadable, -1 on a wrong type byte, -2 on checksum mismatch, and 1 when
    ''' valid with STFileVer set. STFileSize and STDestAddress are set before the type check, so
    ''' they hold the file's values even when -1 or -2 is returned.
    ''' </summary>
    Public Function ReadSlaveFile() As Integer
        Dim Index As Integer
        Dim LocalChecksum As Long
        Dim strFilename As String
        Dim LoadedFileInfo As System.IO.FileInfo

        LocalChecksum = 255
        strFilename = BaseDataFilePath & "\STUpdate"
        Try
            STFile = My.Computer.FileSystem.ReadAllBytes(strFilename)
            Log("Found " & strFilename)
        Catch ex As Exception
            Log(strFilename & " not found.")
            STFileSize = 0
            Return 0
        End Try

        LoadedFileInfo = My.Computer.FileSystem.GetFileInfo(strFilename)
        STFileSize = CUInt(LoadedFileInfo.Length)
        Dim AddressByte As UInteger = STFile(4)
        STDestAddress = AddressByte << 24
        AddressByte = STFile(5)
        STDestAddress = STDestAddress + (AddressByte << 16)
        AddressByte = STFile(6)
        STDestAddress = STDestAddress + (AddressByte << 8)
        STDestAddress = STDestAddress + STFile(7)

        If (STFile(0) = 2) Then
            For Index = 2 To STFileSize - 1
                LocalChecksum = LocalChecksum - STFile(Index)
            Next

            If (STFile(1) = (LocalChecksum And &HFF)) Then
                STFileVer = GetSlaveFileVersion()
                Return 1
            Else
                Log("Checksum of ST update file is not correct.")
                Return -2
            End If
        Else
            Log("File type byte of ST update file is not correct.")
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Compares NXPFileVer with the version the unit reports: 1 when the file is newer, -1 older, 0
    ''' equal. When the unit gives no reply (-1) or runs a different app (0), 1 is returned, so the
    ''' file counts as newer.
    ''' </summary>
    Public Function CheckNXPFile(ByVal Data As Array, ByVal Size As Integer) As Integer
        ' The parameterless overload switches app only for file types 5 and 4; for type 1 it
        ' queries whatever app is running.
        VCIVersion = GetNXPAppVersion()
        If (VCIVersion > 0) Then
            If (NXPFileVer > VCIVersion) Then
                Log("File version " & Format(NXPFileVer, "X") & " newer than VCI main version " & Format(VCIVersion, "X") & ".")
                Return 1
            ElseIf (NXPFileVer < VCIVersion) Then
                Log("File version " & Format(NXPFileVer, "X") & " older than VCI main version " & Format(VCIVersion, "X") & ".")
                Return -1
            Else
                Log("File version " & Format(NXPFileVer, "X") & " is the same as VCI main version " & Format(VCIVersion, "X") & ".")
                Return 0
            End If
        ElseIf (VCIVersion < 0) Then
            Log("We did not get a version response from the VIM so we are considering the file version " & Format(NXPFileVer, "X") & " as newer.")
            Return 1
        Else
            Log("We could not run the VIM app so we are considering the file version " & Format(NXPFileVer, "X") & " as newer.")
            Return 1
        End If
    End Function

    ''' <summary>
    ''' Compares STFileVer with GetVCISlaveVersion: 1 when the file is newer, -1 older, 0 equal. A
    ''' slave version of 0, which GetVCISlaveVersion returns on timeout, gives -1, the reverse of
    ''' how CheckNXPFile treats a missing reply.
    ''' </summary>
    Public Function CheckSTFile(ByVal Data As Array, ByVal Size As Integer) As Integer
        Dim VCISlaveVersion As Short

        VCISlaveVersion = GetVCISlaveVersion()
        If (VCISlaveVersion > 0) Then
            Dim VersionDiff As Integer = STFileVer - VCISlaveVersion
            If (VersionDiff > 0) Then
                Log("File version " & Format(STFileVer, "X") & " newer than VCI slave version " & Format(VCISlaveVersion, "X") & ".")
                Return 1
            ElseIf (VersionDiff < 0) Then
                Log("File version " & Format(STFileVer, "X") & " older than VCI slave version " & Format(VCISlaveVersion, "X") & ".")
                Return -1
            Else
                Log("File version " & Format(STFileVer, "X") & " is the same as VCI slave version " & Format(VCISlaveVersion, "X") & ".")
                Return 0
            End If
        Else
            Log("File version " & Format(STFileVer, "X") & " newer than VCI main version " & Format(VCISlaveVersion, "X") & ".")
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Returns bytes 2 and 3 high byte first, so 01 0B gives &amp;H10B; returns 0 when no file is
    ''' loaded. CodeVersion is UInt16, so the shift by 8 keeps the high byte.
    ''' </summary>
    Public Function GetMainFileVersion() As UInt16
        Dim CodeVersion As UInt16

        If (NXPFileSize > 0) Then
            CodeVersion = NXPFile(2)
            CodeVersion = CodeVersion << 8
            CodeVersion = CodeVersion + NXPFile(3)
            Return CodeVersion
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Same as GetMainFileVersion, reading STFile and STFileSize.
    ''' </summary>
    Public Function GetSlaveFileVersion() As UInt16
        Dim CodeVersion As UInt16

        If (STFileSize > 0) Then
            CodeVersion = STFile(2)
            CodeVersion = CodeVersion << 8
            CodeVersion = CodeVersion + STFile(3)
            Return CodeVersion
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Streams Size bytes of Data into flash sector by sector. Bytes are staged into unit RAM
    ''' through SendPacket frames of up to _MaxPacketSize bytes. Each full sector of BytesPerSector
    ''' bytes, or the final partial one, is committed with SendWriteSector using the CRC in
    ''' SectorSum. Returns Size on success, 1 when Size is 0, and 0 as soon as any packet or sector
    ''' write fails. A non-zero ClearBlocks erases Block first, even when Size is 0.
    ''' </summary>
    Public Function WriteDataToFlashBlock(ByVal Data As Array, ByVal Size As Integer, ByVal Block As Byte, ByVal DestAddress As UInt32, ByVal ClearBlocks As Byte) As Integer
        Dim FileIdx As Integer = 0
        Dim SectorAddress As UInt32
        Dim CurrentBlock As Byte
        Dim PacketIdx As Byte = 0
        Dim SectorIdx As Integer = 0
        Dim SentResponse As UInt16
        Dim PacketData(512) As Byte
        Dim CurrentSector As Byte = 0
        Dim SwitchSectorCount As Byte = 0
        Dim SectorCount As Byte = 0

        iPreviousProgress = iProgress
        SectorAddress = DestAddress
        CurrentBlock = Block
        If (ClearBlocks) Then
            EraseFlash(CurrentBlock)
        End If
        If (Size = 0) Then
            Return (1)
        End If
        'Initialize the sector sum
        InitRAM(&HFF)
        ' InitRAM above fills the unit's RAM buffer with &HFF before each sector. SectorSum is a
        ' module field because SendWriteSector sends and verifies it, so it must restart at 0 with
        ' each sector.
        SectorSum = 0
        Application.DoEvents()
        ' CurrentSector ANDs every byte staged since the sector began, so it stays &HFF only while
        ' all of them are &HFF. It is reset only at sector boundaries. After the first other byte,
        ' every later packet of that sector is sent, while earlier all-&HFF packets stay skipped
        ' and rely on the InitRAM fill.
        CurrentSector = &HFF

        Do
            PacketData(PacketIdx) = Data(FileIdx)
            ' The CRC covers every byte, skipped &HFF ones included, matching what the unit's RAM
            ' holds.
            UpdateRAMDataChecksum(SectorSum, PacketData(PacketIdx))
            CurrentSector = CurrentSector And PacketData(PacketIdx)
            FileIdx = FileIdx + 1
            SectorIdx = SectorIdx + 1
            PacketIdx = PacketIdx + 1
            If (PacketIdx = _MaxPacketSize) Then
                If (CurrentSector <> &HFF) Then
                    ' Passes the last index in PacketData (49) and the packet's start offset in
                    ' the sector; with SectorIdx 100 and PacketIdx 50 the packet starts at offset
                    ' 50.
                    SentResponse = SendPacket(PacketIdx - 1, SectorIdx - PacketIdx, PacketData)
                    If (SentResponse = 0) Then
                        Return (0)
                    End If
                End If
                PacketIdx = 0
                ' With iProgressMultiplier 24 and half of Size sent, this adds 12 to the value
                ' saved on entry.
                iProgress = ((FileIdx / Size) * iProgressMultiplier + iPreviousProgress)
                VCI_Update_Form.ProgressBar1.Value = iProgress
                Application.DoEvents()
            End If

            ' Tested after the packet check, so when BytesPerSector is a multiple of 50 the last
            ' packet is already out. With 512-byte sectors, ten full packets are sent and the
            ' remaining 12 bytes are flushed here with last index 11 at offset 500.
            If (SectorIdx = BytesPerSector) Then
                If (PacketIdx > 0) Then
                    If (CurrentSector <> &HFF) Then
                        SentResponse = SendPacket(PacketIdx - 1, SectorIdx - PacketIdx, PacketData)
                        If (SentResponse = 0) Then
                            Return (0)
                        End If
                    End If
                    PacketIdx = 0
                End If
                ' A sector whose bytes were all &HFF is not written.
                If (CurrentSector <> &HFF) Then
                    SentResponse = SendWriteSector(CurrentBlock, SectorAddress, SectorIdx)
                    If (SentResponse = 0) Then
                        Return (0)
                    End If
                End If
                CurrentSector = &HFF
                SectorAddress = SectorAddress + SectorIdx
                SectorIdx = 0

                ' At the 256th sector boundary the count wraps: CurrentBlock advances by one and
                ' SectorAddress restarts at 0 inside the new block.
                If (SwitchSectorCount = 255) Then
                    SwitchSectorCount = 0
                    CurrentBlock = CurrentBlock + 1
                    SectorAddress = 0
                Else
                    SwitchSectorCount = SwitchSectorCount + 1
                End If
                ' Data ending exactly on a sector boundary returns here, before a new sector is
                ' opened with InitRAM.
                If (FileIdx = Size) Then
                    Return (FileIdx)
                End If

                InitRAM(&HFF)
                SectorSum = 0
                iProgress = ((FileIdx / Size) * iProgressMultiplier + iPreviousProgress)
                VCI_Update_Form.ProgressBar1.Value = iProgress
                Application.DoEvents()
            End If

            ' Data ending mid-sector flushes the open packet, then commits a short sector of
            ' SectorIdx bytes at the current address.
            If (FileIdx = Size) Then
                If (PacketIdx > 0) Then
                    If (CurrentSector <> &HFF) Then
                        SentResponse = SendPacket(PacketIdx - 1, SectorIdx - PacketIdx, PacketData)
                        If (SentResponse = 0) Then
                            Return (0)
                        End If
                    End If
                    PacketIdx = 0
                End If
                If (CurrentSector <> &HFF) Then
                    SentResponse = SendWriteSector(CurrentBlock, SectorAddress, SectorIdx)
                    If (SentResponse = 0) Then
                        Return (0)
                    End If
                End If
                CurrentSector = &HFF
                SectorAddress = SectorAddress + SectorIdx
                iProgress = ((FileIdx / Size) * iProgressMultiplier + iPreviousProgress)
                VCI_Update_Form.ProgressBar1.Value = iProgress
                Application.DoEvents()
                Return (FileIdx)
            End If
        Loop
    End Function

    ''' <summary>
    ''' CRC-16 with polynomial &amp;H1021, processed high bit first; with the start value 0 that
    ''' WriteDataToFlashBlock uses, this is the XMODEM form. Starting from 0 with byte &amp;H01: the
    ''' XOR gives &amp;H0100 and seven shifts reach &amp;H8000. The eighth shift moves bit 15 out
    ''' and XORs &amp;H1021, leaving &amp;H1021 after the mask.
    ''' </summary>
    Public Sub UpdateRAMDataChecksum(ByRef RAMDataChecksum As Long, ByVal NewData As Byte)
        ' The byte is widened to Int32 before shifting because Visual Basic masks a Byte shift
        ' count to 3 bits, so a Byte shifted by 8 would not move.
        RAMDataChecksum = RAMDataChecksum Xor CType(NewData, Int32) << 8

        Dim Bit As Byte = 0
        Do
            If ((RAMDataChecksum And &H8000) <> 0) Then
                RAMDataChecksum = (RAMDataChecksum << 1 Xor &H1021)
            Else
                RAMDataChecksum = (RAMDataChecksum << 1)
            End If
            Bit += 1
        Loop Until Bit > 7

        ' Bits above 15 accumulate during the loop but never reach the bit-15 test, so masking
        ' once here matches masking at every step.
        RAMDataChecksum = RAMDataChecksum And &HFFFF
    End Sub

    ''' <summary>
    ''' Sends PacketIndex + 1 bytes of PacketData as a _WRITE_RAM frame for sector offset FileIndex,
    ''' then waits for the reply. Returns PacketIndex + 1 when the unit confirms that count. Returns
    ''' 0 when it reports a different count or when a read returns nothing within 2000.
    ''' </summary>
    Public Function SendPacket(ByVal PacketIndex As Byte, ByVal FileIndex As Integer, ByRef PacketData As Array)
        Dim SendBuff(8) As Byte
        Dim Index As Integer
        Dim RecvBuff(256) As Byte
        Dim iReturnSize As Integer
        Dim WritePacketResponse As Integer

        'Initialize a base send buffer with the first 8 bytes
        SendBuff(0) = _SOM
        SendBuff(1) = 0
        SendBuff(2) = 5
        SendBuff(3) = _VCI_MSG_TYPE
        SendBuff(4) = _NXP_PROTOCOL
        SendBuff(5) = _WRITE_RAM
        ' The sector offset is sent as 16 bits, high byte first.
        SendBuff(6) = (FileIndex And &HFF00) >> 8
        SendBuff(7) = FileIndex And &HFF
        'Expand the buffer to let room for the data including the packet index
        ReDim Preserve SendBuff(PacketIndex + 9)
        'Add the data
        For Index = 8 To PacketIndex + 8
            ' The array now holds PacketIndex + 10 bytes: 8 header bytes, PacketIndex + 1 data
            ' bytes at indexes 8 to PacketIndex + 8, and one checksum slot. A full packet (index
            ' 49) gives 59 bytes.
            SendBuff(Index) = PacketData(Index - 8)
        Next
        'Add the length
        SendBuff(2) = SendBuff.Length - 4
        'Add the checksum
        SendBuff(Index) = Checksum(SendBuff, 3, Index - 1)
        ' When the For loop ended, Index was PacketIndex + 9, exactly the last slot, so the
        ' checksum covers bytes 3 to PacketIndex + 8. For 59 bytes the length byte is 55.
        NewModule.USB_Transmit_Message(SendBuff.Length, SendBuff(0))
        ' Replies carrying another command code are ignored and reading continues; only a read
        ' returning 0 or less ends the wait.
        Do
            iReturnSize = DirectLCVCIDLL.ReadFromVCI(RecvBuff(0), 2000)
            If (iReturnSize > 0) Then
                If (iReturnSize > 1) Then
                    If (RecvBuff(5) = _WRITE_RAM_RESPONSE) Then
                        WritePacketResponse = RecvBuff(6)
                        WritePacketResponse = WritePacketResponse << 8
                        WritePacketResponse = WritePacketResponse + RecvBuff(7)
                        If (WritePacketResponse = PacketIndex + 1) Then
                            Return (WritePacketResponse)
                        Else
                            Return (0)
                        End If
                    End If
                End If
            Else
                Log("Timeout waiting for response for write RAM command.")
                Return (0)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Tests DataToCheck from index 8 onward, covering BytesToCheck - 1 bytes, so BytesToCheck 4
    ''' checks indexes 8 to 10. Returns 0 at the first byte other than &amp;HFF. For 0 or 1 nothing
    ''' is checked and &amp;HFF is returned, because UInteger minus Integer is computed as Long and
    ''' 0 - 1 is -1.
    ''' </summary>
    Public Function AllFF(ByRef DataToCheck As Array, ByVal BytesToCheck As UInt32) As Byte
        Dim Index As Integer = 8

        Do While (BytesToCheck - 1 > 0)
            If (DataToCheck(Index) <> &HFF) Then
                Return (&H0)
            End If
            BytesToCheck = BytesToCheck - 1
            Index = Index + 1
        Loop
        Return (&HFF) 'Only reach this point if everything was checked and all
        'were FFs
    End Function

    ''' <summary>
    ''' Sends _WARM_RESTART without reading a reply, pauses 2 s and always returns 1; the reflash
    ''' functions use that as their success result.
    ''' </summary>
    Public Function SendRestartToMain() As Integer
        Dim SendBuff(6) As Byte

        SendBuff(0) = _SOM
        SendBuff(1) = 0
        SendBuff(2) = 3
        SendBuff(3) = _VCI_MSG_TYPE
        SendBuff(4) = _NXP_PROTOCOL
        SendBuff(5) = _WARM_RESTART
        SendBuff(6) = Checksum(SendBuff, 3, 5)
        NewModule.USB_Transmit_Message(SendBuff.Length, SendBuff(0))

        XELSleep(2000)

        Return (1)
    End Function

    ''' <summary>
    ''' No reply is read, so the fixed 2 s pause is all the time given to the erase before the next
    ''' frame.
    ''' </summary>
    Public Sub EraseFlash(ByVal Block As Byte)
        Dim SendBuffer(7) As Byte

        SendBuffer(0) = _SOM
        SendBuffer(1) = 0
        SendBuffer(2) = 4
        SendBuffer(3) = _VCI_MSG_TYPE
        SendBuffer(4) = _NXP_PROTOCOL
        SendBuffer(5) = _ERASE_FLASH
        SendBuffer(6) = Block
        SendBuffer(7) = Checksum(SendBuffer, 3, 6)
        NewModule.USB_Transmit_Message(SendBuffer.Length, SendBuffer(0))
        XELSleep(2000)
    End Sub

    ''' <summary>
    ''' Fills the unit's RAM buffer with InitValue; no reply is read and there is no pause.
    ''' </summary>
    Public Sub InitRAM(ByVal InitValue As Byte)
        Dim SendBuffer(7) As Byte

        SendBuffer(0) = _SOM
        SendBuffer(1) = 0
        SendBuffer(2) = 4
        SendBuffer(3) = _VCI_MSG_TYPE
        SendBuffer(4) = _NXP_PROTOCOL
        SendBuffer(5) = _INIT_RAM
        SendBuffer(6) = InitValue
        SendBuffer(7) = Checksum(SendBuffer, 3, 6)
        NewModule.USB_Transmit_Message(SendBuffer.Length, SendBuffer(0))
    End Sub


    ''' <summary>
    ''' Picks the expected app name from the loaded file's type byte (1, 5 or 4; any other type
    ''' expects an empty name) and switches app for types 5 and 4. It then requests the version.
    ''' Returns the 16-bit version from bytes 8-9 when the zero-terminated name from byte 10
    ''' matches, 0 when another app answers, and -1 when a read returns nothing within 1000.
    ''' </summary>
    Public Function GetNXPAppVersion() As Integer
        Dim VersionString As String
        Dim StringLength As Integer
        Dim ExpectedString As String
        Dim iReturnSize As Integer
        Dim SendBuffer(6) As Byte
        Dim RecvBuffer(256) As Byte
        Dim VIMVersion As UInt16

        ExpectedString = ""

        Select Case NXPFile(0)
            Case 1
                ExpectedString = "LCVCI"
            Case 5
                RunEOLApp()
                ExpectedString = "EOLTST"
            Case 4
                RunSTBootApp()
                ExpectedString = "STBOOT"
        End Select

        SendBuffer(0) = _SOM
        SendBuffer(1) = 0
        SendBuffer(2) = 3
        SendBuffer(3) = _VCI_MSG_TYPE
        SendBuffer(4) = _NXP_PROTOCOL
        SendBuffer(5) = _READ_VERSION
        SendBuffer(6) = Checksum(SendBuffer, 3, 5)
        NewModule.USB_Transmit_Message(SendBuffer.Length, SendBuffer(0))
        Do
            iReturnSize = DirectLCVCIDLL.ReadFromVCI(RecvBuffer(0), 1000)
            If (iReturnSize > 0) Then
                If (iReturnSize > 9) Then
                    ' Replies for other protocols or commands are skipped and reading continues.
                    If (RecvBuffer(4) = _NXP_PROTOCOL And RecvBuffer(5) = _READ_VERSION) Then
                        VIMVersion = RecvBuffer(8)
                        VIMVersion = VIMVersion << 8
                        VIMVersion = VIMVersion + RecvBuffer(9)

                        ' StringLength starts at 0 on each call; the scan stops at the first zero
                        ' byte from index 10.
                        Do While (RecvBuffer(StringLength + 10) <> 0)
                            StringLength = StringLength + 1
                        Loop

                        VersionString = ascii.GetString(RecvBuffer, 10, StringLength)
                        If (VersionString = ExpectedString) Then
                            Return (VIMVersion)
                        Else
                            Return (0) 'Means running wrong app and version is undefined
                        End If
                    End If
                End If
            Else
                Log("Timeout waiting for VIM version number from VCI.")
                Return (-1)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Same as the parameterless overload, except that for type 1 a non-zero SwitchIfLCVCI first
    ''' calls RunVCIApp. ReflashNXP passes &amp;HFF so the version is read from the app rather than
    ''' from the flashing app.
    ''' </summary>
    Public Function GetNXPAppVersion(ByVal SwitchIfLCVCI As Byte) As Integer
        Dim VersionString As String
        Dim StringLength As Integer
        Dim ExpectedString As String
        Dim iReturnSize As Integer
        Dim SendBuffer(6) As Byte
        Dim RecvBuffer(256) As Byte
        Dim VIMVersion As UInt16

        ExpectedString = ""

        Select Case NXPFile(0)
            Case 1
                If (SwitchIfLCVCI) Then
                    RunVCIApp()
                End If
                ExpectedString = "LCVCI"
            Case 5
                RunEOLApp()
                ExpectedString = "EOLTST"
            Case 4
                RunSTBootApp()
                ExpectedString = "STBOOT"
        End Select

        SendBuffer(0) = _SOM
        SendBuffer(1) = 0
        SendBuffer(2) = 3
        SendBuffer(3) = _VCI_MSG_TYPE
        SendBuffer(4) = _NXP_PROTOCOL
        SendBuffer(5) = _READ_VERSION
        SendBuffer(6) = Checksum(SendBuffer, 3, 5)
        NewModule.USB_Transmit_Message(SendBuffer.Length, SendBuffer(0))
        Do
            iReturnSize = DirectLCVCIDLL.ReadFromVCI(RecvBuffer(0), 1000)
            If (iReturnSize > 0) Then
                If (iReturnSize > 9) Then
                    If (RecvBuffer(4) = _NXP_PROTOCOL And RecvBuffer(5) = _READ_VERSION) Then
                        VIMVersion = RecvBuffer(8)
                        VIMVersion = VIMVersion << 8
                        VIMVersion = VIMVersion + RecvBuffer(9)

                        Do While (RecvBuffer(StringLength + 10) <> 0)
                            StringLength = StringLength + 1
                        Loop

                        VersionString = ascii.GetString(RecvBuffer, 10, StringLength)
                        If (VersionString = ExpectedString) Then
                            Return (VIMVersion)
                        Else
                            Return (0) 'Means running wrong app and version is undefined
                        End If
                    End If
                End If
            Else
                Log("Timeout waiting for VIM version number from VCI.")
                Return (-1)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Commits the RAM staged for one sector. The frame carries Block, the 32-bit FlashIndex and
    ''' the 16-bit byte count, high byte first, plus the 16-bit SectorSum. Returns 1 when the unit
    ''' echoes the same sum, and 0 on mismatch or when a read returns 6 bytes or fewer.
    ''' </summary>
    Public Function SendWriteSector(ByVal Block As Byte, ByVal FlashIndex As UInt32, ByVal BytesInSector As UInt16) As Integer
        Dim SendBuff(15) As Byte
        Dim iReturnSize As Integer
        Dim RecvBuff(256) As Byte
        Dim WriteSectorResponse As Integer

        SendBuff(0) = _SOM
        SendBuff(1) = 0
        SendBuff(2) = 12
        SendBuff(3) = _VCI_MSG_TYPE
        SendBuff(4) = _NXP_PROTOCOL
        SendBuff(5) = _WRITE_SECTOR
        SendBuff(6) = Block
        SendBuff(7) = (FlashIndex And &HFF000000) >> 24
        SendBuff(8) = (FlashIndex And &HFF0000) >> 16
        SendBuff(9) = (FlashIndex And &HFF00) >> 8
        SendBuff(10) = FlashIndex And &HFF
        SendBuff(11) = (BytesInSector And &HFF00) >> 8
        SendBuff(12) = BytesInSector And &HFF
        SendBuff(13) = (SectorSum And &HFF00) >> 8
        SendBuff(14) = SectorSum And &HFF
        ' Byte 15 is still 0 when summed, so the range 3 to 15 gives the same value as 3 to 14.
        SendBuff(15) = Checksum(SendBuff, 3, 15)
        NewModule.USB_Transmit_Message(SendBuff.Length, SendBuff(0))
        Do
            iReturnSize = DirectLCVCIDLL.ReadFromVCI(RecvBuff(0), 2000)
            If (iReturnSize > 6) Then
                If (RecvBuff(4) = _NXP_PROTOCOL) Then
                    If (RecvBuff(5) = _WRITE_SECTOR_RESPONSE) Then
                        WriteSectorResponse = RecvBuff(7)
                        WriteSectorResponse = WriteSectorResponse << 8
                        WriteSectorResponse = WriteSectorResponse + RecvBuff(8)
                        ' The echoed sum comes from bytes 7 and 8; a match means the unit's RAM
                        ' gave the same CRC as the bytes computed here.
                        If (WriteSectorResponse = SectorSum) Then
                            Return (1)
                        Else
                            Log("Sector sum mismatch during write.")
                            Return (0)
                        End If
                    End If
                End If
            Else
                Log("Timeout waiting for write sector response.")
                Return (0)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Calls RunVCIApp first, then sends _READ_VERSION over _ST_PROTOCOL. Returns bytes 8-9 of the
    ''' matching reply high byte first, or 0 when a read returns nothing within 2000; replies for
    ''' other protocols or commands are skipped.
    ''' </summary>
    Public Function GetVCISlaveVersion() As UInt16
        Dim iReturnSize As Integer
        Dim SendBuffer(6) As Byte
        Dim RecvBuffer(256) As Byte
        Dim SlaveVersion As UInt16

        'First we need to see what's running, FOS or VCI app
        RunVCIApp()

        SendBuffer(0) = _SOM
        SendBuffer(1) = 0
        SendBuffer(2) = 3
        SendBuffer(3) = _VCI_MSG_TYPE
        SendBuffer(4) = _ST_PROTOCOL
        SendBuffer(5) = _READ_VERSION
        SendBuffer(6) = Checksum(SendBuffer, 3, 5)
        NewModule.USB_Transmit_Message(SendBuffer.Length, SendBuffer(0))
        Do
            iReturnSize = DirectLCVCIDLL.ReadFromVCI(RecvBuffer(0), 2000)
            If (iReturnSize > 0) Then
                If (iReturnSize > 9) Then
                    If (RecvBuffer(4) = _ST_PROTOCOL) Then
                        If (RecvBuffer(5) = _READ_VERSION) Then
                            SlaveVersion = RecvBuffer(8)
                            SlaveVersion = SlaveVersion << 8
                            SlaveVersion = SlaveVersion + RecvBuffer(9)
                            Return (SlaveVersion)
                        End If
                    End If
                End If
            Else
                Log("Timeout waiting for slave version number from VCI.")
                Return (0)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Switches to the FOS app and reads the sector size. Then it splits the file into directory
    ''' and program and writes the program, with erase, followed by the directory sector at address
    ''' 0 of the same block. Finally it checks the running version and restarts. Returns 1 on
    ''' success, -1 on any failure.
    ''' </summary>
    Public Function ReflashNXP() As Integer
        Dim UpdateResult As Integer = 0
        Dim VIMVersion As Integer

        If (RunFOSApp()) Then
            If (GetStorageInfo()) Then
                Array.Clear(NXPFileDir, 0, NXPFileDir.Length)
                ' The 512 directory bytes follow the 8-byte header.
                Array.Copy(NXPFile, 8, NXPFileDir, 0, 512)
                ' The program copy starts at BytesPerSector + 8 and takes NXPFileSize - 520 bytes;
                ' start and length describe the same region when the unit reports 512-byte
                ' sectors.
                Array.Copy(NXPFile, BytesPerSector + 8, NXPFileProgram, 0, NXPFileSize - 512 - 8)
                VCI_Update_Form.Yes.Visible = False
                VCI_Update_Form.No.Visible = False
                Log("Transferring NXP firmware version " & Format(NXPFileVer, "X"))
                ' Progress weights are 24 for the program and 1 for the directory, 25 in all,
                ' matching the single 25 used in ReflashST.
                iProgressMultiplier = 24
                ' ClearBlocks &HFF erases NXPTargetCodeBlock first; the address passed is relative
                ' to that block.
                UpdateResult = WriteDataToFlashBlock(NXPFileProgram, NXPFileSize - 512 - 8, NXPTargetCodeBlock, BlockReletiveAddress(NXPDestAddress), &HFF)
                Application.DoEvents()
                ' An empty program still makes WriteDataToFlashBlock return 1 after the erase, so
                ' this test separates the two cases.
                If ((NXPFileSize - 512 - 8) > 0) Then
                    If (UpdateResult > 0) Then
                        iProgressMultiplier = 1
                        ' The directory is written only after the program succeeded, with no
                        ' second erase, at block address 0 and BytesPerSector bytes long.
                        UpdateResult = WriteDataToFlashBlock(NXPFileDir, BytesPerSector, NXPTargetCodeBlock, &H0, &H0)
                        Application.DoEvents()
                        If (UpdateResult > 0) Then
                            VIMVersion = GetNXPAppVersion(&HFF)
                            If (NXPFileVer = VIMVersion) Then
                                UpdateResult = SendRestartToMain()
                            Else
                                Log("Version number is not correct after update. Aborting.")
                                UpdateResult = -1
                            End If
                        Else
                            Log("Unable to transfer directory sector. Aborting.")
                            UpdateResult = -1
                        End If
                    Else
                        Log("Could not transfer firmware. Aborting.")
                        UpdateResult = -1
                    End If
                Else
                    Log("Update file empty so we simply erased flash.")
                    VCI_Update_Form.ProgressBar1.Visible = False
                    UpdateResult = SendRestartToMain()
                End If
            Else
                Log("Could not read storage info from unit. Aborting.")
                UpdateResult = -1
            End If
        Else
            Log("Could not issue command to run FOS. Aborting.")
            UpdateResult = -1
        End If
        If (UpdateResult > 0) Then
            Log("Update of main processor succeeded.")
        ElseIf (UpdateResult < 1) Then
            Log("Update of main processor failed.")
        End If

        Return (UpdateResult)
    End Function

    ''' <summary>
    ''' Switches to _STBoot and reads the sector size. It then writes the program bytes from file
    ''' offset 520, with erase, into _ST_CODE_BLOCK, compares GetVCISlaveVersion with STFileVer and
    ''' restarts. The directory bytes are copied, but no directory write follows. Returns 1 on
    ''' success, -1 otherwise.
    ''' </summary>
    Public Function ReflashST() As Integer
        Dim UpdateResult As Integer = 0

        If (RunSTBootApp()) Then
            If (GetStorageInfo()) Then
                Array.Copy(STFile, 8, STFileDir, 0, 512)
                Array.Copy(STFile, 520, STFileProgram, 0, STFileSize - 512 - 8)

                VCI_Update_Form.Yes.Visible = False
                VCI_Update_Form.No.Visible = False
                VCI_Update_Form.ProgressBar1.Visible = True
                Log("Transferring ST firmware version " & Format(STFileVer, "X"))
                iProgressMultiplier = 25
                ' STDestAddress minus &H8000000 gives the offset passed on, so &H8004000 becomes
                ' &H4000.
                UpdateResult = WriteDataToFlashBlock(STFileProgram, STFileSize - 512 - 8, _ST_CODE_BLOCK, STDestAddress - &H8000000, &HFF)
                If (UpdateResult > 0) Then
                    Dim VCISlaveVersion As UInt16 = GetVCISlaveVersion()
                    If (STFileVer = VCISlaveVersion) Then
                        UpdateResult = SendRestartToMain()
                    Else
                        Log("Version number is not correct after update. Aborting.")
                        UpdateResult = -1
                    End If
                Else
                    Log("Could not transfer firmware. Aborting.")
                    UpdateResult = -1
                End If
            Else
                Log("Could not read storage info from unit. Aborting.")
                UpdateResult = -1
            End If
        Else
            Log("Could not issue command to run STBoot. Aborting.")
            UpdateResult = -1
        End If
        If (UpdateResult > 0) Then
            Log("Update of slave processor succeeded.")
        ElseIf (UpdateResult < 1) Then
            Log("Update of slave processor failed.")
        End If

        Return (UpdateResult)
    End Function

    ''' <summary>
    ''' Requests the storage layout over _NXP_PROTOCOL. From a reply longer than 8 bytes with
    ''' command byte _GET_STORAGE_INFO, it sets Sectors from byte 7 and BytesPerSector from bytes
    ''' 8-9, where 02 00 gives 512. Returns the reply length, which callers test as true, or 0 on
    ''' timeout.
    ''' </summary>
    Public Function GetStorageInfo() As Integer
        Dim iReturnSize As Integer
        Dim SendBuffer(6) As Byte
        Dim RecvBuffer(256) As Byte

        SendBuffer(0) = _SOM
        SendBuffer(1) = 0
        SendBuffer(2) = 3
        SendBuffer(3) = _VCI_MSG_TYPE
        SendBuffer(4) = _NXP_PROTOCOL
        SendBuffer(5) = _GET_STORAGE_INFO
        SendBuffer(6) = Checksum(SendBuffer, 3, 5)
        NewModule.USB_Transmit_Message(SendBuffer.Length, SendBuffer(0))
        Do
            iReturnSize = DirectLCVCIDLL.ReadFromVCI(RecvBuffer(0), 2000)
            If (iReturnSize > 0) Then
                If (iReturnSize > 8) Then
                    If (RecvBuffer(5) = _GET_STORAGE_INFO) Then
                        Sectors = RecvBuffer(7)
                        BytesPerSector = RecvBuffer(8)
                        BytesPerSector = BytesPerSector << 8
                        BytesPerSector = BytesPerSector + RecvBuffer(9)
                        Return (iReturnSize)
                    End If
                End If
            Else
                Log("Timeout waiting for response from storage info command")
                Return (0)
            End If
        Loop
    End Function

    ''' <summary>
    ''' Unless iCurrentApp already equals _FOS, sends _CHANGE_CHAN_ADD with a zero-terminated
    ''' payload, closes the link, waits 10 s and reopens it. iCurrentApp is set without any reply
    ''' being read. Returns 1 on every path.
    ''' </summary>
    Public Function RunFOSApp() As Integer
        Dim Run_FOS(13) As Byte

        If (Not iCurrentApp = _FOS) Then
            Run_FOS(0) = _SOM
            Run_FOS(1) = 0
            Run_FOS(2) = 10
            Run_FOS(3) = _VCI_MSG_TYPE
            Run_FOS(4) = _NXP_PROTOCOL
            Run_FOS(5) = _CHANGE_CHAN_ADD
            Run_FOS(6) = &H45
            Run_FOS(7) = &H7A
            Run_FOS(8) = &H2D
            Run_FOS(9) = &H46
            Run_FOS(10) = &H4F
            Run_FOS(11) = &H53
            Run_FOS(12) = &H0
            Run_FOS(13) = Checksum(Run_FOS, 3, 12)
            NewModule.USB_Transmit_Message(Run_FOS.Length, Run_FOS(0))
            ' The close, 10 s wait and reopen run in the same order in every Run...App function.
            DirectLCVCIDLL.CloseVCIComm()
            XELSleep(10000)
            DirectLCVCIDLL.OpenVCIComm()
            iCurrentApp = _FOS
        End If

        Return (1)
    End Function

    ''' <summary>
    ''' Same switching sequence as RunFOSApp with a payload one byte shorter, so the length byte is
    ''' 9 and the checksum sits at index 12.
    ''' </summary>
    Public Function RunVCIApp() As Integer
        Dim Run_VCI(12) As Byte

        If (Not iCurrentApp = _LCVCI) Then
            Run_VCI(0) = _SOM
            Run_VCI(1) = 0
            Run_VCI(2) = 9
            Run_VCI(3) = _VCI_MSG_TYPE
            Run_VCI(4) = _NXP_PROTOCOL
            Run_VCI(5) = _CHANGE_CHAN_ADD
            Run_VCI(6) = &H4C
            Run_VCI(7) = &H43
            Run_VCI(8) = &H56
            Run_VCI(9) = &H43
            Run_VCI(10) = &H49
            Run_VCI(11) = &H0
            Run_VCI(12) = Checksum(Run_VCI, 3, 11)
            NewModule.USB_Transmit_Message(Run_VCI.Length, Run_VCI(0))
            DirectLCVCIDLL.CloseVCIComm()
            XELSleep(10000)
            DirectLCVCIDLL.OpenVCIComm()
            iCurrentApp = _LCVCI
        End If

        Return (1)
    End Function

    ''' <summary>
    ''' Same switching sequence as RunFOSApp, recording _STBoot, with a 7-byte payload.
    ''' </summary>
    Public Function RunSTBootApp() As Integer
        Dim Run_ST(13) As Byte

        If (Not iCurrentApp = _STBoot) Then
            Run_ST(0) = _SOM
            Run_ST(1) = 0
            Run_ST(2) = 10
            Run_ST(3) = _VCI_MSG_TYPE
            Run_ST(4) = _NXP_PROTOCOL
            Run_ST(5) = _CHANGE_CHAN_ADD
            Run_ST(6) = &H53
            Run_ST(7) = &H54
            Run_ST(8) = &H42
            Run_ST(9) = &H4F
            Run_ST(10) = &H4F
            Run_ST(11) = &H54
            Run_ST(12) = &H0
            Run_ST(13) = Checksum(Run_ST, 3, 12)
            NewModule.USB_Transmit_Message(Run_ST.Length, Run_ST(0))
            DirectLCVCIDLL.CloseVCIComm()
            XELSleep(10000)
            DirectLCVCIDLL.OpenVCIComm()
            iCurrentApp = _STBoot
        End If

        Return (1)
    End Function


    ''' <summary>
    ''' Same switching sequence as RunFOSApp, recording _EOLTest.
    ''' </summary>
    Public Function RunEOLApp() As Integer
        Dim Run_EOL(13) As Byte

        If (Not iCurrentApp = _EOLTest) Then
            Run_EOL(0) = _SOM
            Run_EOL(1) = 0
            Run_EOL(2) = 10
            Run_EOL(3) = _VCI_MSG_TYPE
            Run_EOL(4) = _NXP_PROTOCOL
            Run_EOL(5) = _CHANGE_CHAN_ADD
            Run_EOL(6) = &H45
            Run_EOL(7) = &H4F
            Run_EOL(8) = &H4C
            Run_EOL(9) = &H54
            Run_EOL(10) = &H53
            Run_EOL(11) = &H54
            Run_EOL(12) = &H0
            Run_EOL(13) = Checksum(Run_EOL, 3, 12)
            NewModule.USB_Transmit_Message(Run_EOL.Length, Run_EOL(0))
            DirectLCVCIDLL.CloseVCIComm()
            XELSleep(10000)
            DirectLCVCIDLL.OpenVCIComm()
            iCurrentApp = _EOLTest
        End If

        Return (1)
    End Function


    ''' <summary>
    ''' Waits Duration milliseconds in one-second Sleep steps, calling DoEvents after each so the
    ''' form keeps responding. Duration must be a multiple of 1000 because the loop ends only when
    ''' it reaches exactly 0; callers pass 2000 or 10000.
    ''' </summary>
    Public Sub XELSleep(ByVal Duration As Integer)
        Do Until Duration = 0
            Sleep(1000)
            Duration = Duration - 1000
            Application.DoEvents()
        Loop

    End Sub
End Module
