Imports System.Runtime.InteropServices
Public Class VCI_Update_Form

    ''' <summary>
    ''' Win32 import used once, in the Load handler, to pull this window in front of other windows
    ''' when it opens.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow", SetLastError:=True)> _
    Private Shared Function SetForegroundWindow(ByVal hWnd As IntPtr) As Boolean
    End Function

    ''' <summary>
    ''' The Yes and No buttons are only made visible in state 1, when CheckNXPFile returns 0 and the
    ''' timer has been left off. The form then waits for this click. Clearing UserMsg here matters
    ''' because state 2 appends its "updating" lines with +=, so without it the reinstall question
    ''' would stay on screen above them.
    ''' </summary>
    Private Sub Yes_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Yes.Click

        Log("User clicked Yes.")

        iState = 2
        UserMsg.Text = ""
        Yes.Visible = False
        No.Visible = False
        State.Enabled = True
    End Sub

    ''' <summary>
    ''' Choosing No skips all flashing. State 6 closes the connection and exits the application with
    ''' code 1.
    ''' </summary>
    Private Sub No_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles No.Click

        Log("User clicked No.")

        iState = 6
        Yes.Visible = False
        No.Visible = False
        State.Enabled = True
    End Sub

    ''' <summary>
    ''' Timer-driven state machine. State 0 checks the DLL and opens communication. State 1 checks
    ''' the update file. State 2 flashes. States 3, 4 and 5 end with success, flash failure or
    ''' connection failure, and state 6 ends after the user declines. Every case first turns the
    ''' timer off, so that the DoEvents calls inside a long step cannot let another 100-tick fire
    ''' and re-enter. A step moves on by setting iState and turning the timer back on. The terminal
    ''' states leave it off and show the Close button.
    ''' </summary>
    Private Sub State_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles State.Tick
        Dim Status As Short

        'State machine
        Select Case iState
            Case 0
                State.Enabled = False

                ' Any nonzero result is treated as failure and goes to state 5. On success the
                ' call fills FirmVersion and DLLVersion, which later states print.
                If (DirectLCVCIDLL.GetDLLVersionInfo(FirmVersion, DLLVersion, APIVersion) <> 0) Then
                    UserMsg.Text = My.Resources.No_Comm
                    Log("Could not get lcvci32.dll version info")
                    iState = 5
                    State.Enabled = True
                    Exit Sub
                End If

                ' Only the first argument is read. -DRIVER flashes without asking, skipping
                ' CheckNXPFile. -VERSION only displays the versions and never opens communication.
                ' Any other argument, or none, takes the normal path through state 1.
                If (My.Application.CommandLineArgs.Count > 0) Then
                    If (My.Application.CommandLineArgs(0) = "-DRIVER") Then
                        Me.Top = 10
                        Me.Left = 10

                        If (DirectLCVCIDLL.OpenVCIComm() <> 0) Then
                            Application.UseWaitCursor = True
                            Application.DoEvents()
                            UserMsg.Text = My.Resources.No_Comm
                            Log("Could not open communications with VCI")

                            iState = 5
                            State.Enabled = True
                        Else
                            ' A positive status means the NXPUpdate file was found. This path then
                            ' goes straight to state 2, so the same file is not re-read and there
                            ' is no reinstall prompt.
                            Status = GetNXPFile(_NXPUPDATE)
                            If (Status > 0) Then

                                UserMsg.Text = My.Resources.Current_version + " " + FirmVersion
                                UserMsg.Text += vbCr + My.Resources.Available_Update + " " + Format((NXPFileVer And &HF000) >> 12, "D") + "." + Format((NXPFileVer And &HF00) >> 8, "D") + "." + Format((NXPFileVer And &HF0) >> 4, "D") + "." + Format((NXPFileVer And &HF), "D")
                                UserMsg.Text += vbCr + My.Resources.DLL_Version + " " + DLLVersion
                                UserMsg.Text += vbCr
                                UserMsg.Text += vbCr
                                iState = 2
                                State.Enabled = True
                            Else
                                Log("Required NXPUpdate file not found. Update is aborting.")
                                DirectLCVCIDLL.CloseVCIComm()
                                UserMsg.Text = My.Resources.No_Files
                                ' Exit code 1 is also used for success and for declining. Only
                                ' states 4 and 5 set -1, so a caller cannot tell this abort from a
                                ' completed update by exit code.
                                Environment.ExitCode = 1
                                CloseIt.Visible = True
                                Me.UseWaitCursor = False
                                Application.DoEvents()
                            End If
                        End If
                    ElseIf (My.Application.CommandLineArgs(0) = "-VERSION") Then
                        ' The status is ignored here, so the "available update" line shows
                        ' whatever NXPFileVer holds after the call. The timer stays off, leaving
                        ' the form in a finished state with Close shown.
                        Status = GetNXPFile(_NXPUPDATE)

                        UserMsg.Text = My.Resources.Current_version + " " + FirmVersion
                        UserMsg.Text += vbCr + My.Resources.Available_Update + " " + Format((NXPFileVer And &HF000) >> 12, "D") + "." + Format((NXPFileVer And &HF00) >> 8, "D") + "." + Format((NXPFileVer And &HF0) >> 4, "D") + "." + Format((NXPFileVer And &HF), "D")
                        UserMsg.Text += vbCr + My.Resources.DLL_Version + " " + DLLVersion + vbCrLf

                        CloseIt.Visible = True
                        Environment.ExitCode = 1
                        Me.UseWaitCursor = False
                        Application.DoEvents()
                    Else
                        ' An unrecognised first argument is handled exactly like running with no
                        ' arguments.
                        If (DirectLCVCIDLL.OpenVCIComm() <> 0) Then
                            Application.UseWaitCursor = True
                            Application.DoEvents()
                            UserMsg.Text = My.Resources.No_Comm
                            Log("Could not open communications with VCI")

                            iState = 5
                            State.Enabled = True
                        Else
                            iState = 1
                            State.Enabled = True
                        End If
                    End If
                Else

                    If (DirectLCVCIDLL.OpenVCIComm() <> 0) Then
                        Application.UseWaitCursor = True
                        Application.DoEvents()
                        UserMsg.Text = My.Resources.No_Comm
                        Log("Could not open communications with VCI")

                        iState = 5
                        State.Enabled = True
                    Else
                        iState = 1
                        State.Enabled = True
                    End If
                End If

            Case 1
                State.Enabled = False
                Me.UseWaitCursor = True

                ' The CheckNXPFile result picks the path. 1 flashes immediately. 0 asks whether to
                ' reinstall, keeping the timer off until Yes or No is clicked. -1 closes
                ' communication and stops with the "no files" message.
                Status = GetNXPFile(_NXPUPDATE)
                If (Status > 0) Then
                    Select Case (CheckNXPFile(NXPFile, NXPFileSize))
                        Case 1
                            UserMsg.Text = My.Resources.Current_version + " " + FirmVersion
                            UserMsg.Text += vbCr + My.Resources.Available_Update + " " + Format((NXPFileVer And &HF000) >> 12, "D") + "." + Format((NXPFileVer And &HF00) >> 8, "D") + "." + Format((NXPFileVer And &HF0) >> 4, "D") + "." + Format((NXPFileVer And &HF), "D")
                            UserMsg.Text += vbCr + My.Resources.DLL_Version + " " + DLLVersion
                            UserMsg.Text += vbCr
                            UserMsg.Text += vbCr
                            iState = 2
                            State.Enabled = True
                        Case 0
                            UserMsg.Text = My.Resources.Current_version + " " + FirmVersion
                            UserMsg.Text += vbCr + My.Resources.Available_Update + " " + Format((NXPFileVer And &HF000) >> 12, "D") + "." + Format((NXPFileVer And &HF00) >> 8, "D") + "." + Format((NXPFileVer And &HF0) >> 4, "D") + "." + Format((NXPFileVer And &HF), "D")
                            UserMsg.Text += vbCr + My.Resources.DLL_Version + " " + DLLVersion + vbCrLf
                            ' The reinstall question repeats the same four-field version that the
                            ' "available update" line above it shows.
                            UserMsg.Text += vbCr + vbCr + My.Resources.Like_to_reinstall + " " + Format((NXPFileVer And &HF000) >> 12, "D") + "." + Format((NXPFileVer And &HF00) >> 8, "D") + "." + Format((NXPFileVer And &HF0) >> 4, "D") + "." + Format((NXPFileVer And &HF), "D")
                            Yes.Visible = True
                            No.Visible = True
                            Me.UseWaitCursor = False
                            Application.DoEvents()
                        Case -1
                            DirectLCVCIDLL.CloseVCIComm()
                            UserMsg.Text = My.Resources.No_Files
                            CloseIt.Visible = True
                            Environment.ExitCode = 1
                            Me.UseWaitCursor = False
                            Application.DoEvents()
                        Case Else
                    End Select
                Else
                    Log("Did not find a NXPUpdate file.")
                    DirectLCVCIDLL.CloseVCIComm()
                    UserMsg.Text = My.Resources.No_Files
                    Environment.ExitCode = 1
                    CloseIt.Visible = True
                    Me.UseWaitCursor = False
                    Application.DoEvents()
                End If

            Case 2
                State.Enabled = False
                Me.UseWaitCursor = True
                Application.DoEvents()
                ProgressBar1.Maximum = 100
                ' Flashing runs in a fixed order: the NXPUpdate image, then the STBootUpdate and
                ' EOLUpdate images, then the slave file through ReflashST. Any negative status
                ' goes to state 4.
                iProgress = 0
                ProgressBar1.Visible = True
                UserMsg.Text += My.Resources.Updating_to + " " + Format((NXPFileVer And &HF000) >> 12, "D") + "." + Format((NXPFileVer And &HF00) >> 8, "D") + "." + Format((NXPFileVer And &HF0) >> 4, "D") + "." + Format((NXPFileVer And &HF), "D")
                UserMsg.Text += vbCr + My.Resources.Updating
                Application.DoEvents()
                ' ReflashNXP takes no argument. Each call in this sequence comes right after a
                ' GetNXPFile call, and that is how each image is chosen. A failure in the first
                ' flash skips every later step.
                If (ReflashNXP() < 0) Then
                    iState = 4
                    State.Enabled = True
                    Application.DoEvents()
                Else
                    Application.DoEvents()
                    Status = GetNXPFile(_STBOOTUPDATE)
                    Application.DoEvents()
                    ' GetNXPFile has three outcomes for the optional images. Negative is an error
                    ' and goes to state 4. Positive means the file was found and is flashed. Zero
                    ' means it is absent, which is not an error: the bar jumps to 50 and the
                    ' sequence continues.
                    If (Status < 0) Then
                        iState = 4
                        State.Enabled = True
                        Application.DoEvents()
                        Exit Select
                    ElseIf (Status > 0) Then
                        If (ReflashNXP() < 0) Then
                            iState = 4
                            State.Enabled = True
                            Application.DoEvents()
                            Exit Select
                        End If
                    Else
                        ' On this path the bar is set directly. The earlier ReflashNXP call may
                        ' also move it, through the shared iProgress value.
                        iProgress = 50
                        ProgressBar1.Value = iProgress
                    End If
                    Application.DoEvents()
                    ' Same three-way rule as the STBootUpdate step, with 75 as the progress value
                    ' when the file is absent.
                    Status = GetNXPFile(_EOLUpdate)
                    Application.DoEvents()
                    If (Status < 0) Then
                        iState = 4
                        State.Enabled = True
                        Exit Select
                    ElseIf (Status > 0) Then
                        If (ReflashNXP() < 0) Then
                            iState = 4
                            State.Enabled = True
                            Application.DoEvents()
                            Exit Select
                        End If
                    Else
                        iProgress = 75
                        ProgressBar1.Value = iProgress
                    End If
                    Application.DoEvents()
                    ' ReadSlaveFile follows the same status rule. Only a positive result leads to
                    ' ReflashST, and zero completes the bar at 100.
                    Status = ReadSlaveFile()
                    Application.DoEvents()
                    If (Status < 0) Then
                        iState = 4
                        State.Enabled = True
                        Exit Select
                    ElseIf (Status > 0) Then
                        If (ReflashST() < 0) Then
                            iState = 4
                            State.Enabled = True
                            Application.DoEvents()
                            Exit Select
                        End If
                    Else
                        iProgress = 100
                        ProgressBar1.Value = iProgress
                    End If
                    Application.DoEvents()
                    iState = 3
                    ' The state is set to 3 before the XELSleep pause. Re-enabling the timer
                    ' afterwards makes the success state run on the next tick.
                    XELSleep(1000)
                    State.Enabled = True
                    Application.DoEvents()
                End If

            Case 3
                State.Enabled = False

                Yes.Visible = False
                No.Visible = False
                Me.UseWaitCursor = True
                Application.DoEvents()
                ' Both the success and the failure path call RunVCIApp before CloseVCIComm, so it
                ' runs while the connection is still open.
                RunVCIApp()
                Application.DoEvents()
                DirectLCVCIDLL.CloseVCIComm()
                ProgressBar1.Visible = False
                CloseIt.Visible = True
                UserMsg.Text = My.Resources.Complete
                Me.UseWaitCursor = False
                ' Exit code 1 reports success to the caller. The Close button is the only way out
                ' of this state.
                Environment.ExitCode = 1
                Log("Update program ended with success.")
                Application.DoEvents()

            Case 4
                State.Enabled = False

                Yes.Visible = False
                No.Visible = False

                Me.UseWaitCursor = True
                Application.DoEvents()

                RunVCIApp()
                Application.DoEvents()
                DirectLCVCIDLL.CloseVCIComm()
                ProgressBar1.Visible = False
                CloseIt.Visible = True
                ' Assignment replaces the whole message, so the version lines and progress text
                ' written in state 2 are cleared on failure.
                UserMsg.Text = My.Resources.Fail
                UserMsg.Text += vbCr + My.Resources.Check_conn
                Me.UseWaitCursor = False
                Environment.ExitCode = -1
                Log("Update program ended with failure.")
                Application.DoEvents()
            Case 5
                State.Enabled = False

                Yes.Visible = False
                No.Visible = False

                Me.UseWaitCursor = True
                Application.DoEvents()

                DirectLCVCIDLL.CloseVCIComm()
                ProgressBar1.Visible = False
                CloseIt.Visible = True
                ' This appends rather than replaces, so the reason set by state 0 (the No_Comm
                ' text) stays above the connection hint.
                UserMsg.Text += vbCr + My.Resources.Check_conn
                Me.UseWaitCursor = False
                Environment.ExitCode = -1
                Log("Update program ended with failure.")
                Application.DoEvents()
            Case 6
                State.Enabled = False
                Yes.Visible = False
                No.Visible = False
                ' Unlike the other end states, nothing is left for the user to click. The
                ' application exits on its own after logging and closing communication.
                CloseIt.Visible = False
                ProgressBar1.Visible = False
                Me.UseWaitCursor = True
                Application.DoEvents()

                DirectLCVCIDLL.CloseVCIComm()

                Me.UseWaitCursor = False
                Environment.ExitCode = 1
                Log("Update program ended with success.")
                Application.DoEvents()

                Application.Exit()
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' The Close button is only shown by the terminal branches, and each of them has already set
    ''' Environment.ExitCode before this exits.
    ''' </summary>
    Private Sub Close_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseIt.Click

        Log("User clicked the close button.")

        Application.Exit()
    End Sub

    Private Sub VCI_Update_Form_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Handle is this form's window handle. The Boolean result is not checked, so a refused
        ' request leaves the window where it is.
        SetForegroundWindow(Handle)

        ' The timer is held off during setup and turned on only as the last step. This keeps the
        ' first tick from running state 0 before the log path and button texts exist.
        State.Enabled = False

        Yes.Visible = False
        No.Visible = False
        CloseIt.Visible = False

        Yes.Text = My.Resources.Yes
        No.Text = My.Resources.No
        CloseIt.Text = My.Resources.Close

        ' Each tick fires 100 after the timer is enabled, so state 0 starts shortly after the form
        ' loads and each later state follows one interval after the previous step turns the timer
        ' back on.
        State.Interval = 100
        Me.Text = "VIM Updater " + _VERSION


        ' BaseDataFilePath is the folder the executable was started from.
        BaseDataFilePath = Application.StartupPath
        LogPath = Environment.GetEnvironmentVariable("APPDATA")
        LogPath += "\RENTADEX\VIM Updater"
        Try
            ' MkDir throws if the folder already exists. Catching and ignoring the exception lets
            ' later runs reuse the same folder, and any other creation failure is ignored in the
            ' same way.
            MkDir(LogPath)
        Catch ex As Exception

        End Try
        ' LogPath becomes a file path only after the folder has been created, and Log is first
        ' called after that.
        LogPath += "\UpdateLog.txt"

        Log("Update program started.")

        iCurrentApp = _Unknown
        ' -DRIVER positioning is also done again in state 0. Here it places the window before it
        ' is first shown, and -VERSION only changes the title bar text.
        If (My.Application.CommandLineArgs.Count > 0) Then
            If (My.Application.CommandLineArgs(0) = "-DRIVER") Then
                Me.Top = 10
                Me.Left = 10
            ElseIf (My.Application.CommandLineArgs(0) = "-VERSION") Then
                Me.Text = "VIM Details " + _VERSION
            End If
        End If

        ' The first tick runs whatever iState holds. Case 0 is the entry state that every path
        ' through the machine starts from.
        State.Enabled = True
    End Sub

End Class
