''' <summary>
''' Declares native calls for USB message send, receive and hardware setup and restore, plus device
''' open, close and version reading.
''' </summary>
Module NewModule

    ''' <summary>
    ''' ByRef Byte passes the address of one byte, so a message buffer goes in as its first element.
    ''' </summary>
    Public Declare Auto Function USB_Transmit_Message Lib "directlcvci.dll" (ByVal ulDataCount As Integer, ByRef ucMsg As Byte) As Byte

    ''' <summary>
    ''' Both arguments are ByRef, so the native side can write back the byte count and the message
    ''' bytes.
    ''' </summary>
    Public Declare Auto Function USB_Receive_Message Lib "directlcvci.dll" (ByRef uiBytesinMsg As Integer, ByRef ucMsg As Byte) As Byte

    Public Declare Auto Function USB_Initialize_Hardware Lib "directlcvci.dll" () As Byte

    Public Declare Auto Function USB_Restore_Hardware Lib "directlcvci.dll" () As Byte

    Declare Auto Function PassThruReadVersion Lib "lcvci32.dll" (ByVal gulDeviceID As UInt32, ByRef FirmVer As Byte, ByRef DLLVer As Byte, ByRef APIVer As Byte) As UInt32

    ''' <summary>
    ''' ByVal String passes a pointer to the name's narrow (ANSI) text.
    ''' </summary>
    Declare Ansi Function PassThruOpen Lib "lcvci32.dll" (ByVal ucName As String, ByRef DeviceID As UInt32) As UInt32

    Declare Auto Function PassThruClose Lib "lcvci32.dll" (ByVal DeviceID As UInt32) As UInt32

End Module
