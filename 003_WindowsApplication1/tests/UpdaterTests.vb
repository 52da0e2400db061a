Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs VIM Updater as its Main does, on the VCI stand-in, and answers its buttons as a user would.
''' </summary>
Public Class UpdaterTests

    Private ReadOnly StateFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' The poll timer copies these from the form, and the tests check them after Run returns;
    ''' Question stays Nothing unless a Yes/No prompt appeared.
    ''' </summary>
    Private Message, Title, Question As String
    Private Location As Drawing.Point
    Private Progress As Integer

    ''' <summary>
    ''' APPDATA points to a fresh random folder so UpdateLog.txt starts empty, and update files in
    ''' the startup folder are deleted so only the ones a test writes are found.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("APPDATA", Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()))
        Environment.SetEnvironmentVariable("VCI_STATE", StateFile)
        File.WriteAllText(StateFile, "LCVCI 100B" & vbLf & "STBOOT 0102" & vbLf & "EOLTST 0100" & vbLf & "ST 0201" & vbLf)
        For Each Name In {"NXPUpdate", "STBootUpdate", "EOLUpdate", "STUpdate"}
            File.Delete(Path.Combine(Application.StartupPath, Name))
        Next
    End Sub

    ''' <summary>
    ''' Writes an update file as GetNXPFile reads it. By the stand-in's rule the device reports the
    ''' version in the directory sector after a flash (for the slave, in the first code sector).
    ''' </summary>
    Private Sub WriteImage(ByVal Name As String, ByVal Type As Byte, ByVal Version As Integer, ByVal App As String, Optional ByVal Reported As Integer = -1)
        ' The image is an 8-byte header, then 512 bytes, then 1100 more; (Index * 7 + 3) And 0xFF
        ' fills from byte 520 on, so byte 520 gets 59.
        Dim Image(8 + 512 + 1100 - 1) As Byte
        ' A Reported value that differs from Version makes the version read back after flashing
        ' mismatch.
        If Reported < 0 Then Reported = Version
        Image(0) = Type
        Image(2) = Version >> 8
        Image(3) = Version And &HFF
        ' Bytes 4 to 7 hold the destination address big-endian; for type 1 they read 0, 0, 0x80,
        ' 0.
        Image(4) = If(Type = 2, 8, 0)
        Image(6) = &H80
        For Index = 520 To Image.Length - 1
            Image(Index) = (Index * 7 + 3) And &HFF
        Next
        Dim Directory = If(Type = 2, 520, 8)
        Image(Directory) = Reported >> 8
        Image(Directory + 1) = Reported And &HFF
        ' The app name follows the two version bytes and ends with a NUL; the slave image passes
        ' an empty name.
        Text.Encoding.ASCII.GetBytes(App & vbNullChar).CopyTo(Image, Directory + 2)
        ' The checksum covers bytes 2 to the end, so it is written after every other byte.
        Image(1) = Checksum(Image, 2, Image.Length - 1)
        File.WriteAllBytes(Path.Combine(Application.StartupPath, Name), Image)
    End Sub

    Private Function Run(ByVal Answer As String, ByVal ParamArray Args() As String) As Integer
        ' The program runs on its own STA thread, as Windows Forms needs, and the timer is made on
        ' that thread so its Tick fires in the message loop that Application.Run starts.
        Dim Runner As New Thread(
            Sub()
                iState = 0
                Dim Poll As New System.Windows.Forms.Timer With {.Interval = 200, .Enabled = True}
                AddHandler Poll.Tick,
                    Sub()
                        If Application.OpenForms.Count = 0 Then Exit Sub
                        Dim Form = CType(Application.OpenForms(0), VCI_Update_Form)
                        Message = Form.UserMsg.Text
                        Title = Form.Text
                        Location = Form.Location
                        Progress = Form.ProgressBar1.Value
                        ' Any Answer but Yes clicks No; when no prompt is shown, Close is clicked
                        ' once visible, so each run ends without a person.
                        If Form.Yes.Visible Then
                            Question = Message
                            If Answer = "Yes" Then Form.Yes.PerformClick() Else Form.No.PerformClick()
                        ElseIf Form.CloseIt.Visible Then
                            Form.CloseIt.PerformClick()
                        End If
                    End Sub
                My.MyProject.Application.Run(Args)
            End Sub)
        Runner.SetApartmentState(ApartmentState.STA)
        ' As a background thread it cannot keep the test process alive if the program hangs; Join
        ' waits up to five minutes.
        Runner.IsBackground = True
        Runner.Start()
        Assert.True(Runner.Join(300000), "The program did not end.")
        Run = Environment.ExitCode
        ' The reset lets a second Run in the same test read only its own exit code.
        Environment.ExitCode = 0
    End Function

    Private Function LogText() As String
        Return File.ReadAllText(Path.Combine(Environment.GetEnvironmentVariable("APPDATA"), "RENTADEX", "VIM Updater", "UpdateLog.txt"))
    End Function

    <Fact>
    Public Sub NewerFilesAreFlashedAndCloseEndsOnComplete()
        WriteImage("NXPUpdate", 1, &H100C, "LCVCI")
        WriteImage("STBootUpdate", 4, &H103, "STBOOT")
        WriteImage("EOLUpdate", 5, &H101, "EOLTST")
        WriteImage("STUpdate", 2, &H202, "")

        Assert.Equal(1, Run(""))

        Assert.Null(Question)
        Assert.Equal(My.Resources.Complete, Message)
        Assert.Equal(100, Progress)
        ' Each flashed file raises its device version by one, for example LCVCI from 100B to 100C.
        Assert.Equal("LCVCI 100C" & vbLf & "STBOOT 0103" & vbLf & "EOLTST 0101" & vbLf & "ST 0202" & vbLf, File.ReadAllText(StateFile))
        Assert.Contains("Update of slave processor succeeded.", LogText())
        Assert.Contains("User clicked the close button.", LogText())
    End Sub

    <Fact>
    Public Sub SameVersionAsksToReinstall()
        WriteImage("NXPUpdate", 1, &H100B, "LCVCI")

        Assert.Equal(1, Run("No"))
        Assert.Contains(My.Resources.Like_to_reinstall & " 1.0.0.11", Question)
        Assert.Contains("User clicked No.", LogText())

        Assert.Equal(1, Run("Yes"))
        Assert.Equal(My.Resources.Complete, Message)
        Assert.Contains("Update of main processor succeeded.", LogText())
    End Sub

    <Fact>
    Public Sub OlderFileEndsOnNoFiles()
        ' 0x100A is below the device's 100B, so the file is skipped and logged as older.
        WriteImage("NXPUpdate", 1, &H100A, "LCVCI")

        Assert.Equal(1, Run(""))

        Assert.Null(Question)
        Assert.Equal(My.Resources.No_Files, Message)
        Assert.Contains("older than VCI main version", LogText())
    End Sub

    <Fact>
    Public Sub DriverFlashesWithoutAskingAtTopLeft()
        WriteImage("NXPUpdate", 1, &H100B, "LCVCI")

        ' With -DRIVER an equal version is flashed with no prompt, and the form sits at (10, 10).
        Assert.Equal(1, Run("", "-DRIVER"))

        Assert.Null(Question)
        Assert.Equal(New Drawing.Point(10, 10), Location)
        Assert.Equal(My.Resources.Complete, Message)
        Assert.Contains("Update of main processor succeeded.", LogText())
    End Sub

    <Fact>
    Public Sub VersionShowsVersionsWithoutOpeningCommunications()
        WriteImage("NXPUpdate", 1, &H100C, "LCVCI")

        Assert.Equal(1, Run("", "-VERSION"))

        Assert.Equal("VIM Details 1.0.11.0", Title)
        Assert.StartsWith(My.Resources.Current_version & " 1.0.0.11 ", Message)
        Assert.Contains(My.Resources.Available_Update & " 1.0.0.12", Message)
        Assert.Contains(My.Resources.DLL_Version & " 1.0.0.0", Message)
        Assert.DoesNotContain("File version", LogText())
    End Sub

    <Fact>
    Public Sub MissingDeviceOrFileEndsWithTheirMessages()
        Environment.SetEnvironmentVariable("VCI_STATE", Nothing)
        Assert.Equal(-1, Run(""))
        Assert.Equal(My.Resources.No_Comm & vbCr & My.Resources.Check_conn, Message)

        Environment.SetEnvironmentVariable("VCI_STATE", StateFile)
        Assert.Equal(1, Run(""))
        Assert.Equal(My.Resources.No_Files, Message)

        WriteImage("NXPUpdate", 1, &H100C, "LCVCI")
        ' One byte added after writing breaks the checksum, so the file is rejected and nothing is
        ' left to flash.
        File.AppendAllText(Path.Combine(Application.StartupPath, "NXPUpdate"), "x")
        Assert.Equal(1, Run(""))
        Assert.Equal(My.Resources.No_Files, Message)
        Assert.Contains("is not correct.", LogText())
    End Sub

    <Fact>
    Public Sub FlashWithWrongVersionReadBackFails()
        ' The device reports 0x100D after a flash of 0x100C, so the check after the update fails
        ' and the run returns -1.
        WriteImage("NXPUpdate", 1, &H100C, "LCVCI", &H100D)

        Assert.Equal(-1, Run(""))

        Assert.Equal(My.Resources.Fail & vbCr & My.Resources.Check_conn, Message)
        Assert.Contains("Version number is not correct after update.", LogText())
    End Sub

End Class
