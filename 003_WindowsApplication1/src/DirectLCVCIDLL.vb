' Wraps a USB vehicle-communication interface driver. Opening initializes the hardware and then
' drains stale input, reads poll the driver with growing sleeps until data arrives or time runs
' out, and closing restores the hardware. Version lookup opens its own pass-through session, reads
' three version buffers, closes it, and decodes the bytes as ASCII.
Imports System
Imports System.Text
Module DirectLCVCIDLL

    Private ascii As New ASCIIEncoding()

    Function OpenVCIComm() As Integer
        Try
            OpenVCIComm = USB_Initialize_Hardware()
            ' Discards messages already queued so later reads see only fresh replies; an exception
            ' here also yields -1.
            FlushUSB()
        Catch ex As Exception
            Log("Unable to Open VCI Comm")
            OpenVCIComm = -1
        End Try
    End Function

    Function GetDLLVersionInfo(ByRef FirmVersion As String, ByRef DLLVersion As String, ByRef APIVersion As String)

        Dim lRet As UInteger
        Dim lHandle As UInteger
        Dim FirmDLLApi_version(1024) As Byte
        Dim DLL_version(1024) As Byte
        Dim API_version(1024) As Byte
        Dim pName = "                      "

        Try
            lRet = PassThruOpen(pName, lHandle)
        Catch ex As Exception
            GetDLLVersionInfo = -1
            Exit Function
        End Try

        ' Positive driver codes are errors and are returned unchanged, while -1, -2 and -3 mark
        ' exceptions in open, read and close.
        If lRet > 0 Then
            GetDLLVersionInfo = lRet
            Exit Function
        End If

        Try
            lRet = PassThruReadVersion(lHandle, FirmDLLApi_version(0), DLL_version(0), API_version(0))
        Catch ex As Exception
            ' The session is closed before every early return after a successful open.
            PassThruClose(lHandle)
            GetDLLVersionInfo = -2
            Exit Function
        End Try

        If lRet > 0 Then
            PassThruClose(lHandle)
            GetDLLVersionInfo = lRet
            Exit Function
        End If

        Try
            lRet = PassThruClose(lHandle)
        Catch ex As Exception
            GetDLLVersionInfo = -3
            Exit Function
        End Try

        If lRet > 0 Then
            GetDLLVersionInfo = lRet
            Exit Function
        End If

        FirmVersion = ascii.GetString(FirmDLLApi_version, 0, 64)
        If (FirmDLLApi_version(0) = 0) Then
            FirmVersion = "0.0.0.0"
        End If

        ' The DLL version text starts at byte 14 of its buffer.
        DLLVersion = ascii.GetString(DLL_version, 14, 64)
        If (DLL_version(14) = 0) Then
            DLLVersion = "0.0.0.0"
        End If

        APIVersion = ascii.GetString(API_version, 0, 64)

        Return 0
    End Function

    Function CloseVCIComm() As Integer
        CloseVCIComm = USB_Restore_Hardware()
    End Function

    Sub FlushUSB()
        Dim Entry(256) As Byte
        Dim result As Integer = 1

        ' Each pass waits up to 500 ms and ends on a 0 (timeout or read error).
        Do While result > 0
            result = ReadFromVCI(Entry(0), 500)
        Loop
    End Sub

    Function VCIRead(ByRef MessageBuffer As Byte) As Integer
        Dim CommSuccess As Byte
        Dim Length As UInt32

        Try
            CommSuccess = USB_Receive_Message(Length, MessageBuffer)
        Catch ex As Exception
            CommSuccess = 1
        End Try

        If CommSuccess = 0 Then
            VCIRead = Length
        Else
            VCIRead = -1
        End If

        Exit Function
    End Function

    Function ReadFromVCI(ByRef Message As Byte, ByVal RemainingTime As Integer) As Integer
        ' Sleeps grow 5, 10, 20, 40, 80, then stay 80; with 500 ms that is about ten attempts.
        Dim InterimTime As Integer = 5
        Dim length As Integer
        While (RemainingTime > 0)
            ' Keeps the UI responsive while polling.
            Application.DoEvents()
            length = VCIRead(Message)
            If length > 0 Then
                Return length
            ElseIf length < 0 Then
                Log("Read error " & Format(length, "D"))
                Return 0
            End If
            Sleep(InterimTime)
            RemainingTime -= InterimTime
            If (InterimTime < 50) Then
                InterimTime += InterimTime
            End If
        End While
        Return 0
    End Function

End Module
