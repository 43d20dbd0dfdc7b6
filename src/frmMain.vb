' Runs unattended file transfers between the PC and a list of terminals over one COM port through
' MultiDLL, with a tray icon and progress display. On load the settings object is initialized,
' then a timer fires almost at once and again five seconds after each pass, calling
' DoCommunication, which picks Download or Upload by the configured mode. Both routines open the
' port, walk the terminal addresses and move each file with a first DLL call followed by
' SendPackets. Per-file and per-terminal done flags in the settings let a broken-off run resume on
' a later tick. When all terminals are done, the XML settings file is deleted and the application
' exits.
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class frmMain

    Private CS As New Settings

    ''' <summary>
    ''' A 16x16 copy of the application icon, used for the tray icon built in InitializeNotifyIcon.
    ''' </summary>
    Private HT580Icon As Icon = New Icon(My.Resources.HT580, New Size(16, 16))
    ''' <summary>
    ''' Two entries, Show and Exit; element 0 is also enabled or disabled on a right click.
    ''' </summary>
    Private MenuItems(1) As MenuItem

    Private Const DEFAULTTEXT_TERMINAL As String = ""
    Private Const DEFAULTTEXT_FILEINDEX As String = ""
    Private Const DEFAULTTEXT_FILE As String = ""

    ''' <summary>
    ''' Set by the Break button and by closing; checked only between terminals and between files, so
    ''' a file already in transfer is finished first.
    ''' </summary>
    Private IsCanceled As Boolean = False
    ''' <summary>
    ''' Once set, the timer tick closes the form instead of scheduling another pass.
    ''' </summary>
    Private IsClosingRequested As Boolean = False
    ''' <summary>
    ''' True only while DoCommunication runs, so FormClosing can refuse to close in the middle of a
    ''' pass.
    ''' </summary>
    Private IsCommunicating As Boolean = False

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' If initialization fails the form closes before any DLL function is called, so nothing
        ' below runs.
        If Not Me.CS.Initialize() Then
            Me.Close()
            Exit Sub
        End If

        Me.Icon = My.Resources.HT580
        InitializeNotifyIcon()

        Me.lblTerminal.Text = DEFAULTTEXT_TERMINAL
        Me.lblFileIndex.Text = DEFAULTTEXT_FILEINDEX
        Me.lblFile.Text = DEFAULTTEXT_FILE
        Me.lblError.Text = ""
        ' Read here, after Initialize succeeded, so the DLL is in place when DLLVersion is
        ' compiled.
        Me.lblDLLVersion.Text = "DLL version " & DLLVersion().ToString()

        Me.IsClosingRequested = False
        Me.IsCommunicating = False

        ' A 1 ms first interval starts the first pass right after the form has loaded; the tick
        ' handler then switches to 5000 ms.
        With Me.CommunicationTimer
            ' The following values will only be applied at first time
            .Interval = 1
            .Enabled = True
        End With

    End Sub

    ''' <summary>
    ''' Mono looks up a DLL function when the method that calls it is compiled. Called from a method of
    ''' its own, multidll.dll is looked up after Settings.Initialize has written it beside the exe.
    ''' </summary>
    <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Function DLLVersion() As Integer
        Return MultiDLL.HM_version()
    End Function

    Private Sub frmMain_Resize(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' Minimizing sends the window to the tray; Show on the tray menu restores it.
        If Me.WindowState = FormWindowState.Minimized Then Me.Hide()
    End Sub

    ''' <summary>
    ''' A close during a pass is refused here but remembered in IsClosingRequested, and the flag set
    ''' in IsCanceled makes the pass stop at the next file; the tick handler then calls Close again
    ''' once IsCommunicating is False.
    ''' </summary>
    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Me.IsCanceled = True
        Me.IsClosingRequested = True

        If Me.IsCommunicating Then
            e.Cancel = True
            Exit Sub
        End If

        ' Stop timer
        Me.CommunicationTimer.Enabled = False

        ' Release system resources
        Me.NotifyIcon.Dispose()
        ' Saves the session while a terminal is unfinished, so the next start can resume it.
        Me.CS.Dispose()
    End Sub

#Region " Notify Icon Handling "
    Private Sub InitializeNotifyIcon()

        ' Define MenuItems for Shortcut menu
        MenuItems(0) = New MenuItem("Show...", AddressOf MenuShow_Click)
        ' Exit goes through Close, so it takes the same FormClosing path as the window's close
        ' button.
        MenuItems(1) = New MenuItem("Exit", AddressOf MenuExit_Click)

        MenuItems(0).DefaultItem = True

        ' Make ContextMenu and fill with MenuItems
        Dim CMenu As ContextMenu = New ContextMenu(MenuItems)

        ' Assign properties to NotifyIcon
        Me.NotifyIcon = New NotifyIcon()
        Me.NotifyIcon.Icon = HT580Icon
        Me.NotifyIcon.ContextMenu = CMenu
        Me.NotifyIcon.Text = "Unitech HT580Comm"
        Me.NotifyIcon.Visible = True

    End Sub

    Private Sub MenuShow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If Not Me.Visible Then
            Me.Visible = True
            Me.WindowState = FormWindowState.Normal
        End If
        Me.Activate()
    End Sub

    Private Sub MenuExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub NotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon.DoubleClick
        MenuShow_Click(sender, e)
    End Sub

    Private Sub NotifyIcon_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles NotifyIcon.MouseDown
        If e.Button = MouseButtons.Right Then
            ' Show is only offered while the window is hidden.
            Me.MenuItems(0).Enabled = Not Me.Visible
            Me.Activate()
        End If
    End Sub

#End Region

    Private Sub BreakButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BreakButton.Click
        Me.IsCanceled = True
    End Sub

    Private Sub CommunicationTimer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles CommunicationTimer.Tick

        ' Disabled before the pass because SendPackets calls Application.DoEvents, which could
        ' otherwise run another tick and start a nested pass on the same port.
        Me.CommunicationTimer.Enabled = False

        Me.IsCommunicating = True
        DoCommunication()
        Me.IsCommunicating = False

        ' For example, if the user closes during a pass, FormClosing cancels, the pass ends early,
        ' and this branch calls Close, which now succeeds because IsCommunicating is False.
        If Not Me.IsClosingRequested Then
            With Me.CommunicationTimer
                .Interval = 5000
                .Enabled = True
            End With
        Else
            Me.Close()
        End If


    End Sub

    Private Sub DoCommunication()

        ' The error label is cleared at the start of every pass, so an error stays visible only
        ' until the next tick.
        Me.lblError.Text = ""
        Select Case Me.CS.CommunicationInfo.Communication_Mode

            Case MultiDLL.COMMUNICATIONMODE_ENUM.DOWNLOAD

                Download()

            Case MultiDLL.COMMUNICATIONMODE_ENUM.NONE

                ' With mode NONE nothing is transferred, but the timer still keeps ticking every
                ' five seconds.
                System.Diagnostics.Debug.Write("(None)")

            Case MultiDLL.COMMUNICATIONMODE_ENUM.UPLOAD_APPEND_TO_TARGET_FILE, _
            MultiDLL.COMMUNICATIONMODE_ENUM.UPLOAD_OVERWRITE_TARGET_FILE, _
            MultiDLL.COMMUNICATIONMODE_ENUM.UPLOAD_CREATE_NEW_FILE

                Upload()

        End Select

    End Sub

    Private Sub Download()

        ' Reset for each pass, so a Break press only stops the pass that was running.
        Me.IsCanceled = False

        '(Re)initialize MultiDLL
        With Me.CS.CommunicationInfo
            Call MultiDLL.HM_set_time_out(.TimeOut_Delay)
            Call MultiDLL.HM_set_ESC_delay(.ESC_Delay)
            Call MultiDLL.HM_set_NAK_delay(.NAK_Delay)
            ' If the port cannot be opened, the display is reset and the pass ends; the timer
            ' tries again five seconds later.
            If Not MultiDLL.HM_OpenCommPort(.ComPort, .BaudRate, .DataBits, .Parity, .StopBits) Then
                Me.lblTerminal.Text = DEFAULTTEXT_TERMINAL
                Me.lblFileIndex.Text = DEFAULTTEXT_FILEINDEX
                Me.ProgressBarFileIndex.Value = 0
                Me.lblFile.Text = DEFAULTTEXT_FILE
                Me.ProgressBarFile.Value = 0
                Exit Sub
            End If
        End With

        With Me.CS
            Dim TerminalCount As Integer
            Dim TerminalAddress As Char
            Dim TerminalAddressByte As Byte
            Dim TerminalIndex As Integer

            TerminalCount = .CommunicationInfo.Terminal_Addresses.Length

            With Me.ProgressBarTerminal
                .Minimum = 0
                .Maximum = TerminalCount
                .Value = 0
            End With

            ' Terminals are handled in the order of Terminal_Addresses; each address is one
            ' character sent to the DLL as its character code.
            For TerminalIndex = 1 To TerminalCount

                If IsCanceled Then Exit For

                TerminalAddress = .CommunicationInfo.Terminal_Addresses(TerminalIndex - 1)
                TerminalAddressByte = Asc(TerminalAddress)

                Me.lblTerminal.Text = String.Format("Terminal: {0}", TerminalAddress)

                Me.DownloadToTerminal(TerminalAddressByte)

                ' Download stops at the first terminal that is not fully done, whether from an
                ' error or a cancel, so later terminals wait until it succeeds on a later pass.
                If Not .CommunicationInfo.Terminals(TerminalIndex - 1).IsDone Then
                    MultiDLL.HM_CloseCommPort(.CommunicationInfo.ComPort)
                    Exit Sub
                Else
                    Me.ProgressBarTerminal.Value = TerminalIndex
                End If

            Next

            ' After a completed For loop the counter is one past the end: with three terminals, a
            ' full run leaves TerminalIndex at 4, while a cancel before the second leaves it at 2.
            MultiDLL.HM_CloseCommPort(.CommunicationInfo.ComPort)
            ' Broken off before the last terminal: the session stays for the next start.
            If TerminalIndex <= TerminalCount Then Exit Sub

            ' Since 1.1.3
            MessageBox.Show("All files are downloaded!" & ControlChars.CrLf & .EXEFileName & " will close now.", "Ready", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
            ' Deleting the XML file after all terminals succeed means the next start does not
            ' resume a finished session.
            Dim XMLPath As String = System.IO.Path.Combine(.AppPath, .XMLFileName)
            If System.IO.File.Exists(XMLPath) Then System.IO.File.Delete(XMLPath)
            System.Windows.Forms.Application.Exit()

        End With

    End Sub

    Private Sub Upload()

        ' Unlike Download, a failed port open here leaves the labels as they are.
        Me.IsCanceled = False

        '(Re)initialize MultiDLL
        With Me.CS.CommunicationInfo

            Call MultiDLL.HM_set_time_out(.TimeOut_Delay)
            Call MultiDLL.HM_set_ESC_delay(.ESC_Delay)
            Call MultiDLL.HM_set_NAK_delay(.NAK_Delay)

            If Not MultiDLL.HM_OpenCommPort(.ComPort, .BaudRate, .DataBits, .Parity, .StopBits) Then
                Exit Sub
            End If

        End With

        With Me.CS

            ' The current mode, one of the three upload modes selected in DoCommunication, tells
            ' the DLL how to treat an existing target file on the PC.
            Call MultiDLL.HM_set_upload_file_save_mode(.CommunicationInfo.Communication_Mode)

            Dim TerminalCount As Integer
            Dim TerminalAddress As Char
            Dim TerminalAddressByte As Byte
            Dim TerminalIndex As Integer

            TerminalCount = .CommunicationInfo.Terminal_Addresses.Length

            With Me.ProgressBarTerminal
                .Minimum = 0
                .Maximum = TerminalCount
                .Value = 0
            End With

            For TerminalIndex = 1 To TerminalCount

                If IsCanceled Then Exit For

                TerminalAddress = .CommunicationInfo.Terminal_Addresses(TerminalIndex - 1)
                TerminalAddressByte = Asc(TerminalAddress)

                Me.lblTerminal.Text = String.Format("Terminal: {0}", TerminalAddress)

                ' A terminal whose wildcard translation fails is skipped without advancing the
                ' terminal progress bar and is tried again on the next pass.
                If .CommunicationInfo.Terminals(TerminalIndex - 1).UploadFiles Is Nothing Then
                    ' Only translate unto wildcards to file names when
                    ' it has not been done before.
                    If Not .TranslateUploadWildcards(TerminalAddressByte) Then Continue For
                    ' Save the settings into the XML file.
                    ' So the user can see the final settings in XML format.
                    .Serialize()
                End If
                ' Unlike Download, the loop goes on to the next terminal even if files failed
                ' here.
                Me.UploadFromTerminal(TerminalAddressByte)
                Me.ProgressBarTerminal.Value = TerminalIndex
            Next

            Me.ProgressBarTerminal.Value = 0
            MultiDLL.HM_CloseCommPort(.CommunicationInfo.ComPort)

            ' Completion is judged over all terminals after the loop, because the loop itself does
            ' not stop on unfinished terminals.
            Dim FinishedAll As Boolean = True

            With .CommunicationInfo
                For TerminalIndex = 0 To TerminalCount - 1
                    If Not .Terminals(TerminalIndex).IsDone Then
                        FinishedAll = False
                        Exit For
                    End If
                Next
            End With

            ' If any terminal is unfinished, the XML file stays and the timer retries the
            ' remaining files on the next pass.
            If FinishedAll Then
                Dim XMLPath As String = System.IO.Path.Combine(.AppPath, .XMLFileName)
                If System.IO.File.Exists(XMLPath) Then System.IO.File.Delete(XMLPath)
                ' Since 1.1.3
                MessageBox.Show("All files are uploaded!" & ControlChars.CrLf & .EXEFileName & " will close now.", "Ready", MessageBoxButtons.OK, MessageBoxIcon.Information, MessageBoxDefaultButton.Button1)
                System.Windows.Forms.Application.Exit()
            End If

        End With

    End Sub

    ''' <summary>
    ''' Matches HM_download2 and HM_upload2; the DLL updates both counters by reference on each
    ''' call.
    ''' </summary>
    Private Delegate Function NextPacket(ByRef ByteCount As Integer, ByRef PacketCount As Integer) As MultiDLL.COMMUNICATION_RETURNCODE

    Private Sub DownloadToTerminal(ByVal Address As Byte)
        Dim ReturnCode As MultiDLL.COMMUNICATION_RETURNCODE
        Dim TotalLength As Integer

        ' The per-terminal record for this address holds the resume position, done flags and
        ' counts, while the file list itself comes from the shared DownloadFiles.
        With Me.CS.CommunicationInfo(Address)
            ' Starts at the saved CurrentFileIndex, so a terminal broken off at file 3 resumes
            ' there rather than at file 1.
            For Index As Integer = .CurrentFileIndex To .FileCount - 1
                If Me.IsCanceled Then Exit Sub
                ' Stored before the transfer, so a cancel or error leaves the position on this
                ' file for the next pass.
                .CurrentFileIndex = Index
                If .FileIsDone(Index) Then Continue For

                Dim DownloadFile As Settings.File = Me.CS.CommunicationInfo.DownloadFiles(Index)
                ShowFile(Index, .FileCount, DownloadFile.PathNameOnPC)
                ' TotalLength is filled in by this first call and becomes the maximum of the file
                ' progress bar.
                ReturnCode = MultiDLL.HM_download1(Me.CS.CommunicationInfo.ComPort, Address, DownloadFile.PathNameOnPC, DownloadFile.NameOnTerminal, TotalLength)
                If ReturnCode = MultiDLL.COMMUNICATION_RETURNCODE.Successfully Then
                    ReturnCode = SendPackets(AddressOf MultiDLL.HM_download2, TotalLength)
                End If

                If ReturnCode <> MultiDLL.COMMUNICATION_RETURNCODE.Successfully Then
                    ShowError(Address, "Download " & DownloadFile.PathNameOnPC, ReturnCode)
                    Exit Sub
                End If
                .FileIsDone(Index) = True
                .DoneCount += 1
            Next
            ' Only reached when no file failed and no cancel occurred; for example, with 4 files
            ' and DoneCount 4, the terminal is marked done.
            .IsDone = (.DoneCount = .FileCount)
        End With
    End Sub

    Private Sub UploadFromTerminal(ByVal Address As Byte)
        Dim ReturnCode As MultiDLL.COMMUNICATION_RETURNCODE

        With Me.CS.CommunicationInfo(Address)
            ' Each pass scans every file from the start and skips the ones already marked done, so
            ' files that failed earlier are retried.
            For Index As Integer = 0 To .FileCount - 1
                If Me.IsCanceled Then Exit Sub
                If .FileIsDone(Index) Then Continue For

                Dim UploadFile As Settings.File = .UploadFiles(Index)
                ShowFile(Index, .FileCount, UploadFile.PathNameOnPC)
                ' The size is asked for before the upload so the progress bar has a maximum; a
                ' missing file gives 0.
                Dim Size As Integer = GetFileSize(Address, UploadFile.NameOnTerminal)
                ReturnCode = MultiDLL.HM_upload1(Me.CS.CommunicationInfo.ComPort, Address, UploadFile.NameOnTerminal, New System.Text.StringBuilder(UploadFile.PathNameOnPC))
                If ReturnCode = MultiDLL.COMMUNICATION_RETURNCODE.Successfully Then
                    ReturnCode = SendPackets(AddressOf MultiDLL.HM_upload2, Size)
                End If

                If ReturnCode <> MultiDLL.COMMUNICATION_RETURNCODE.Successfully Then
                    ' The file stays for the next pass.
                    ShowError(Address, "Upload " & UploadFile.NameOnTerminal, ReturnCode)
                    Continue For
                End If
                .FileIsDone(Index) = True
                .DoneCount += 1
                ' Only files uploaded successfully in this pass are deleted from the terminal.
                If Me.CS.CommunicationInfo.Delete_From_Device_After_Upload Then
                    MultiDLL.HM_delete(Me.CS.CommunicationInfo.ComPort, Address, UploadFile.NameOnTerminal)
                End If
            Next
            ' A cancel exits before this line, so the done flag keeps its previous value.
            .IsDone = (.DoneCount = .FileCount)
        End With
    End Sub

    Private Sub ShowFile(ByVal Index As Integer, ByVal FileCount As Integer, ByVal PathNameOnPC As String)
        ' Index is zero-based but shown one-based: index 0 of 3 files reads "File 1 of 3" and
        ' fills the bar to 1 of 3.
        Me.lblFileIndex.Text = String.Format("File {0} of {1}", Index + 1, FileCount)
        With Me.ProgressBarFileIndex
            ' Maximum is set before Value so that Index + 1, at most FileCount, is always within
            ' range.
            .Maximum = FileCount
            .Value = Index + 1
        End With
        Me.lblFile.Text = CompactString(PathNameOnPC, Me.lblFile.Width, Me.lblFile.Font, TextFormatFlags.PathEllipsis)
    End Sub

    ''' <summary>
    ''' Calls the DLL's second transfer function while it answers one packet (Unsuccesful), moving
    ''' ProgressBarFile and letting the form handle its events in between.
    ''' </summary>
    Private Function SendPackets(ByVal Transfer As NextPacket, ByVal TotalLength As Integer) As MultiDLL.COMMUNICATION_RETURNCODE
        Dim ReturnCode As MultiDLL.COMMUNICATION_RETURNCODE
        Dim ByteCount, PacketCount As Integer

        Me.ProgressBarFile.Value = 0
        Me.ProgressBarFile.Maximum = TotalLength
        Do
            ReturnCode = Transfer(ByteCount, PacketCount)
            ' Clamped to the expected total, so with a size of 0 from GetFileSize the bar simply
            ' stays at 0.
            Me.ProgressBarFile.Value = Math.Min(ByteCount, TotalLength)
            ' Lets the Break button, the tray menu and closing be handled between packets, though
            ' they take effect only at the next file.
            Application.DoEvents()
        Loop While ReturnCode = MultiDLL.COMMUNICATION_RETURNCODE.Unsuccesful
        Return ReturnCode
    End Function

    Private Sub ShowError(ByVal Address As Byte, ByVal Message As String, ByVal ReturnCode As MultiDLL.COMMUNICATION_RETURNCODE)
        WriteMessageToLog(Address, Message, ReturnCode)
        ' The log gets the detailed description, while the label gets the default form of the same
        ' code.
        Me.lblError.Text = MultiDLL.GetReturnCodeDescription(ReturnCode)
    End Sub

    ''' <summary>
    ''' Builds the text from the end of the path, one backslash-separated part at a time, until it
    ''' is at least 60 characters long or no part is left, and prefixes "…" when leading parts were
    ''' dropped. For a short path such as C:\data\a\file.txt, the parts \file.txt, \a and \data are
    ''' added, then C: with no backslash ends the loop, and the full path comes back without the
    ''' ellipsis.
    ''' </summary>
    Private Function CompactString(ByVal MyString As String, ByVal Width As Integer, ByVal Font As Font, ByVal FormatFlags As TextFormatFlags) As String
        Dim idx As Integer, Result As String

        Result = ""
        Do
            ' Find the last back slash
            idx = MyString.LastIndexOf("\")
            ' If no backslash is founded, BREAK
            If idx = -1 Then
                Result = MyString & Result
                MyString = ""
                Exit Do
            End If

            Result = MyString.Substring(idx) & Result
            MyString = MyString.Substring(0, idx)
        Loop While Result.Length < 60

        If MyString <> "" Then
            Result = "…" & Result
        End If

        Return Result
    End Function

    Private Function GetFileSize(ByVal Address As Byte, ByVal FileName As String) As Integer
        Dim Size As Integer, ReturnCode As MultiDLL.COMMUNICATION_RETURNCODE

        With Me.CS
            ReturnCode = MultiDLL.HM_file_exist(.CommunicationInfo.ComPort, Address, FileName, Size)
        End With

        ' FileExistsOnFlashROM also counts as success, so files on either kind of storage report
        ' their size.
        Select Case ReturnCode
            Case MultiDLL.COMMUNICATION_RETURNCODE.FileExistsOnFlashROM, _
            MultiDLL.COMMUNICATION_RETURNCODE.Successfully
                Return Size
            Case Else
                Return 0
        End Select

    End Function

    Private Sub WriteMessageToLog(ByVal Address As Byte, ByVal Message As String, ByVal ReturnCode As MultiDLL.COMMUNICATION_RETURNCODE)
        ' Successes and timeouts are not logged, so a terminal that does not answer does not fill
        ' the log.
        Select Case ReturnCode

            Case MultiDLL.COMMUNICATION_RETURNCODE.Successfully, _
            MultiDLL.COMMUNICATION_RETURNCODE.TimeOut

                Exit Sub

            Case Else

                ' One comma-separated line per error: time, COM port, terminal address as its byte
                ' value, message, and description.
                Dim Line As String = String.Format("{0},COM{1},{2},{3},{4}", _
                    Now.ToString, _
                    Me.CS.CommunicationInfo.ComPort, _
                    Address, _
                    Message, _
                    MultiDLL.GetReturnCodeDescription(ReturnCode, True, False, True))

                ' Opened in append mode, so the log grows across passes and runs, and the file is
                ' created if it does not exist.
                With New System.IO.StreamWriter(System.IO.Path.Combine(Me.CS.AppPath, Me.CS.LOGFileName), True)
                    .WriteLine(Line)
                    .Close()
                End With
        End Select
    End Sub

End Class
