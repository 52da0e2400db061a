''' <summary>
''' The file and message rules that the update jobs rest on.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Each test gets its own new temporary folder as BaseDataFilePath, with LogPath inside it, so
    ''' no test sees files another test wrote.
    ''' </summary>
    Public Sub New()
        BaseDataFilePath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(BaseDataFilePath)
        LogPath = Path.Combine(BaseDataFilePath, "UpdateLog.txt")
    End Sub

    <Fact>
    Public Sub ChecksumAndSectorCrc()
        Assert.Equal(240, Checksum(New Byte() {&H7E, 0, 3, 4, 0, _READ_VERSION, 0}, 3, 5))

        Dim Crc As Long = 0
        For Each Letter In Text.Encoding.ASCII.GetBytes("123456789")
            UpdateRAMDataChecksum(Crc, Letter)
        Next
        ' 0x31C3 is the CRC-16/XMODEM check value for the ASCII digits 1 to 9, fed into Crc one
        ' byte at a time.
        Assert.Equal(&H31C3, Crc)
    End Sub

    <Fact>
    Public Sub NXPFileHeaderGivesVersionAddressAndBlock()
        Dim Image() As Byte = {1, 0, &H10, &HC, 0, 1, 0, &H4, 9, 9}
        Image(1) = Checksum(Image, 2, Image.Length - 1)
        File.WriteAllBytes(BaseDataFilePath & "\NXPUpdate", Image)

        Assert.Equal(1, GetNXPFile(_NXPUPDATE))

        Assert.Equal(&H100C, NXPFileVer)
        ' Bytes 4 to 7 read big-endian, so 0, 1, 0, 4 gives 0x10004, which lands in code block 2
        ' at offset 4.
        Assert.Equal(&H10004UI, NXPDestAddress)
        Assert.Equal(2, NXPTargetCodeBlock)
        Assert.Equal(4, BlockReletiveAddress(NXPDestAddress))
    End Sub

    <Fact>
    Public Sub SlaveFileNeedsTypeTwoAndItsChecksum()
        Dim Image() As Byte = {2, 0, 2, 2, 8, 0, 0, 0, 9}
        Dim SlaveFile = BaseDataFilePath & "\STUpdate"
        Image(1) = Checksum(Image, 2, Image.Length - 1)
        File.WriteAllBytes(SlaveFile, Image)
        Assert.Equal(1, ReadSlaveFile())
        Assert.Equal(&H202, STFileVer)

        Image(8) = 8
        File.WriteAllBytes(SlaveFile, Image)
        Assert.Equal(-2, ReadSlaveFile())

        ' Byte 8 still breaks the checksum here, so -1 rather than -2 shows the type byte is
        ' checked before the checksum.
        Image(0) = 1
        File.WriteAllBytes(SlaveFile, Image)
        Assert.Equal(-1, ReadSlaveFile())
    End Sub

End Class
