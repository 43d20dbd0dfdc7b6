' Loads and keeps the settings for serial transfers between the PC and one or more addressed
' terminals, taken either from an INI file beside the executable or from a saved XML session.
' Initialize sets the order of work: it extracts the two native DLLs from resources if they are
' absent and offers to resume a saved session. Otherwise it parses the INI, builds the download
' list in download mode and one Terminal per address letter, then saves the session. When the INI
' is missing, unreadable or incomplete, WriteEmptyINI uses the ErrorCode left by ReadINI to write
' a commented template or show a message. Upload lists are built later for each terminal by
' TranslateUploadWildcards from that terminal's directory listing, and Dispose keeps the XML
' session while any terminal is unfinished and deletes it otherwise.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Public Class Settings
    Implements IDisposable

    ''' <summary>
    ''' Holds the failure reason left by ReadINI, which WriteEmptyINI reads to choose between
    ''' writing a template and only showing a message.
    ''' </summary>
    Public ErrorCode As ERRORCODE_ENUM
    ''' <summary>
    ''' Initialize builds the INI, log and XML names from the executable's base name, e.g. App.exe
    ''' gives App.ini, App.log and App.xml, all looked up in AppPath.
    ''' </summary>
    Public INIFileName As String = ""
    Public EXEFileName As String = ""
    Public LOGFileName As String = ""
    Public XMLFileName As String = ""
    Public AppPath As String
    ''' <summary>
    ''' All settings and session progress sit in this one object so the XML file can save and
    ''' restore them as a whole; Deserialize replaces this instance.
    ''' </summary>
    Public CommunicationInfo As New Info
    Public IsDone As Boolean

    ''' <summary>
    ''' Open only while WriteEmptyINI writes the template; both Add overloads write through it.
    ''' </summary>
    Private sw As StreamWriter
    ''' <summary>
    ''' Initialize extracts these from the application's resources into AppPath when no copy exists
    ''' there.
    ''' </summary>
    Private Const MULTIDLLNAME As String = "multidll.dll"
    Private Const ONLINEDLLNAME As String = "onlinedll.dll"
    Private Const MAX_DIRSIZE As Integer = 2048
    Private Const MAX_PATH As Integer = 260

    ''' <summary>
    ''' Layout of the template's comment blocks: a border is CommentIndent spaces plus
    ''' CommentBlockWidth asterisks, 59 characters. WhiteSpaceChar is a marker that Add turns into
    ''' blank lines and never writes itself.
    ''' </summary>
    Private Const CommentBlockChar As Char = "*"c
    Private Const WhiteSpaceChar As Char = "\"c
    Private Const CommentBlockWidth As Integer = 56
    Private Const CommentIndent As Integer = 3

    ''' <summary>
    ''' INI keys. ReadINI trims and upper-cases both the key text left of "=" and these constants
    ''' before comparing, so key case does not matter.
    ''' </summary>
    Private Const INIFILE_TIMEOUT_DELAY As String = "Timeout delay"
    Private Const INIFILE_ESC_DELAY As String = "ESC delay"
    Private Const INIFILE_NAK_DELAY As String = "NAK delay"
    Private Const INIFILE_COMPORT_SETTINGS As String = "COMPort settings"
    Private Const INIFILE_TERMINAL_ADDRESSES As String = "Terminal address(es)"
    Private Const INIFILE_FILES_ON_TERMINAL As String = "File(s) on terminal"
    Private Const INIFILE_DELETE_FROM_DEVICE_AFTER_UPLOAD As String = "Delete from device after upload"
    Private Const INIFILE_FILES_ON_PC As String = "File(s) on PC"
    Private Const INIFILE_COMMUNICATION_MODE As String = "Communication mode"

    Private disposedValue As Boolean = False

    ''' <summary>
    ''' Win32 call that gives the short 8.3 form of an existing long path; FillDownloadFileList
    ''' first calls it with no buffer to learn the size it needs.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="GetShortPathName")>
    Private Shared Function GetShortPathName(ByVal lpszLongPath As String, ByVal lpszShortPath As StringBuilder, ByVal cchBuffer As Integer) As Integer
    End Function

    ''' <summary>
    ''' Each failure value selects its own branch in WriteEmptyINI.
    ''' </summary>
    Public Enum ERRORCODE_ENUM
        Success = 0
        FileNotFound = 1
        ErrorWhileReadingINIFile = 2
        FileNotComplete = 3
    End Enum
    Public Sub New()
        ' Every numeric setting starts at -1 and every text setting starts empty, so
        ' SettingsAreComplete can tell which INI keys were never given.
        ClearSettings()
    End Sub
    ''' <summary>
    ''' Returns True when the settings are ready, either resumed from the XML session or read from a
    ''' complete INI. Returns False after WriteEmptyINI has reported the problem.
    ''' </summary>
    Public Function Initialize() As Boolean

        AppPath = My.Application.Info.DirectoryPath
        ' CodeBase is a file URI; GetFileName takes its last segment, which is the executable's
        ' file name.
        EXEFileName = System.IO.Path.GetFileName(System.Reflection.Assembly.GetExecutingAssembly.GetName().CodeBase)
        INIFileName = System.IO.Path.GetFileNameWithoutExtension(EXEFileName) & ".ini"
        LOGFileName = System.IO.Path.GetFileNameWithoutExtension(EXEFileName) & ".log"
        XMLFileName = System.IO.Path.GetFileNameWithoutExtension(EXEFileName) & ".xml"

        ' The native DLLs must sit next to the executable; an existing copy is never overwritten.
        Dim s As String = Path.Combine(AppPath, MULTIDLLNAME)
        If System.IO.File.Exists(s) = False Then
            System.IO.File.WriteAllBytes(s, My.Resources.multidll)
        End If

        s = Path.Combine(AppPath, ONLINEDLLNAME)
        If System.IO.File.Exists(s) = False Then
            System.IO.File.WriteAllBytes(s, My.Resources.OnlineDll)
        End If

        s = Path.Combine(AppPath, XMLFileName)
        ' Initialize writes the XML file on every fresh start, and Dispose removes it once all
        ' terminals have finished, so a file found here holds a session that did not finish.
        ' Answering No, or a file that fails to deserialize, deletes it so the INI is read fresh.
        If System.IO.File.Exists(s) Then
            If MessageBox.Show("Session data found." & ControlChars.CrLf & "Do you want to resume the previous session?", "Continue?", MessageBoxButtons.YesNo, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                If Deserialize() Then
                    ' Resuming skips the INI entirely, so INI edits made since the session was
                    ' saved take no effect until the session file is gone.
                    Return True
                Else
                    System.IO.File.Delete(s)
                End If
            Else
                System.IO.File.Delete(s)
            End If
        End If

        ' On a failed read, ErrorCode says why; WriteEmptyINI reports it and Initialize returns
        ' False.
        If Not ReadINI() Then
            WriteEmptyINI()
            Return False
        End If

        ' Upload mode has no file list at this point; each terminal's upload list is built later
        ' by TranslateUploadWildcards once its directory can be read.
        If CommunicationInfo.Communication_Mode = MultiDLL.COMMUNICATIONMODE_ENUM.DOWNLOAD Then
            FillDownloadFileList()
        End If
        ' Terminals must be built after the download list, because each download-mode terminal
        ' sizes its FileIsDone array from DownloadFiles.Length.
        Dim b As Boolean = FillTerminalClasses()
        ' Saving at once lets a later start offer to resume this session.
        Serialize()
        Return b
    End Function
    Private Sub ClearSettings()
        With CommunicationInfo
            .TimeOut_Delay = -1
            .ESC_Delay = -1
            .NAK_Delay = -1
            .ComPort = -1
            .BaudRate = MultiDLL.BAUDRATE_ENUM.Unknown
            .DataBits = -1
            .StopBits = -1
            .Parity = -1
            .Terminal_Addresses = ""
            .FileNames_On_Terminal = ""
            .Delete_From_Device_After_Upload = False
            .FilePathNames_On_PC = ""
            .Communication_Mode = MultiDLL.COMMUNICATIONMODE_ENUM.NONE
        End With
        IsDone = False
    End Sub
    Private Function SettingsAreComplete() As Boolean
        With CommunicationInfo
            ' Or evaluates every operand, and any single -1, Unknown, empty or NONE value makes
            ' the settings incomplete. Terminal file names may be empty only in download mode,
            ' where the template documents an empty entry as meaning "download files under their
            ' own names".
            If .TimeOut_Delay = -1 _
            Or .ESC_Delay = -1 _
            Or .NAK_Delay = -1 _
            Or .ComPort = -1 _
            Or .BaudRate = MultiDLL.BAUDRATE_ENUM.Unknown _
            Or .DataBits = -1 _
            Or .StopBits = -1 _
            Or .Parity = -1 _
            Or .Terminal_Addresses = "" _
            Or (.FileNames_On_Terminal = "" And Not (.Communication_Mode = MultiDLL.COMMUNICATIONMODE_ENUM.DOWNLOAD)) _
            Or .FilePathNames_On_PC = "" _
            Or .Communication_Mode = MultiDLL.COMMUNICATIONMODE_ENUM.NONE Then
                Return False
            End If
        End With
        Return True
    End Function
    ''' <summary>
    ''' Does its work only once. With disposing False nothing is done apart from marking the object
    ''' disposed.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                With CommunicationInfo
                    Dim HasUnfinishedTerminal As Boolean = False
                    ' A session with any unfinished terminal is saved for resuming. When every
                    ' terminal is done, or no terminals were built, the session file is deleted.
                    If Not (.Terminals Is Nothing) Then
                        For i As Integer = 0 To .Terminals.Length - 1
                            If Not .Terminals(i).IsDone Then
                                HasUnfinishedTerminal = True
                                Exit For
                            End If
                        Next
                    End If
                    If HasUnfinishedTerminal Then
                        Serialize()
                    Else
                        Dim s As String = Path.Combine(AppPath, XMLFileName)
                        If System.IO.File.Exists(s) Then
                            System.IO.File.Delete(s)
                        End If
                    End If
                End With
            End If
        End If
        ' Set even when disposing is False, so later calls do nothing.
        Me.disposedValue = True
    End Sub


#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region
    ''' <summary>
    ''' Reads key = value lines from the INI in AppPath. Blank lines and lines not starting with a
    ''' letter are skipped, and an entry with an empty value leaves its setting at the cleared
    ''' value. Unknown keys are ignored, and a repeated key keeps its last value. Any parse error,
    ''' including a letter line with no "=", ends the read with ErrorWhileReadingINIFile.
    ''' </summary>
    Public Function ReadINI() As Boolean
        Dim Path As String = System.IO.Path.Combine(AppPath, INIFileName)

        Dim index As Integer
        Dim s As String
        Dim VarName As String
        Dim VarValues As String()
        Dim VarValue As String
        Dim Line As String

        If Not System.IO.File.Exists(Path) Then
            ErrorCode = ERRORCODE_ENUM.FileNotFound
            Return False
        End If

        Dim r As New System.IO.StreamReader(Path)

        Try
            With CommunicationInfo
                Do While Not r.EndOfStream
                    Line = r.ReadLine()
                    If Line = "" Then
                        Continue Do
                    End If
                    ' Template comment rows start with spaces and its header lines are indented,
                    ' so only setting lines written flush left reach the parser.
                    If Not Char.IsLetter(Line.Chars(0)) Then
                        Continue Do
                    End If
                    ' Only the first "=" splits the line, so a value may itself contain "=".
                    index = Line.IndexOf("=")
                    VarName = Line.Substring(0, index).Trim().ToUpper()
                    VarValue = Line.Substring(index + 1).Trim()
                    If VarValue = "" Then
                        Continue Do
                    End If

                    Select Case VarName
                        Case INIFILE_TIMEOUT_DELAY.ToUpper()
                            .TimeOut_Delay = Integer.Parse(VarValue)
                        Case INIFILE_ESC_DELAY.ToUpper()
                            .ESC_Delay = Integer.Parse(VarValue)
                        Case INIFILE_NAK_DELAY.ToUpper()
                            .NAK_Delay = Integer.Parse(VarValue)
                        ' Example: "1,38400,8,1,0" gives ComPort 1, the enum member named
                        ' "BaudRate_38400", DataBits 8, StopBits 1 and Parity 0. Fewer than five
                        ' parts, or a rate with no matching member, throws and is caught below.
                        Case INIFILE_COMPORT_SETTINGS.ToUpper()
                            VarValues = VarValue.Split(","c)
                            .ComPort = Integer.Parse(VarValues(0).Trim())
                            .BaudRate = [Enum].Parse(GetType(MultiDLL.BAUDRATE_ENUM), "BaudRate_" & VarValues(1).Trim())
                            .DataBits = Integer.Parse(VarValues(2).Trim())
                            .StopBits = Integer.Parse(VarValues(3).Trim())
                            .Parity = Integer.Parse(VarValues(4).Trim())
                        Case INIFILE_TERMINAL_ADDRESSES.ToUpper()
                            ' The value is upper-cased with spaces removed, e.g. "a bc" becomes
                            ' "ABC"; FillTerminalClasses makes one terminal per remaining
                            ' character.
                            .Terminal_Addresses = VarValue.Trim().ToUpper().Replace(" ", "")
                        Case INIFILE_FILES_ON_TERMINAL.ToUpper()
                            .FileNames_On_Terminal = VarValue.Trim()
                        Case INIFILE_DELETE_FROM_DEVICE_AFTER_UPLOAD.ToUpper()
                            s = VarValue.Trim.ToUpper
                            ' Only Y or N, in any case, is accepted; anything else is handled as a
                            ' read error.
                            If s <> "Y" And s <> "N" Then Throw New InvalidDataException
                            .Delete_From_Device_After_Upload = s = "Y"
                        Case INIFILE_FILES_ON_PC.ToUpper()
                            .FilePathNames_On_PC = VarValue.Trim()
                        Case INIFILE_COMMUNICATION_MODE.ToUpper()
                            ' The integer is stored directly in the mode enum; the template
                            ' documents 0 to 2 as upload variants and 3 as download.
                            .Communication_Mode = Integer.Parse(VarValue)
                    End Select
                Loop
            End With
        Catch ex As Exception
            ' The reader is closed on both paths, and ErrorCode tells WriteEmptyINI which message
            ' to show.
            r.Close()
            ErrorCode = ERRORCODE_ENUM.ErrorWhileReadingINIFile
            Return False
        End Try

        r.Close()

        ' Parsing can succeed while keys are still missing or empty; that case is reported
        ' separately as FileNotComplete.
        If Not SettingsAreComplete() Then
            ErrorCode = ERRORCODE_ENUM.FileNotComplete
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Reports the failure stored in ErrorCode. Only FileNotFound writes a file: a template with
    ''' each key at its default value, written flush left so ReadINI can parse it, followed by a
    ''' boxed HOW-TO block. The other codes only show a message and leave the user's INI untouched.
    ''' </summary>
    Public Sub WriteEmptyINI()
        Dim sCrLf As String = ControlChars.CrLf
        Select Case ErrorCode
            Case ERRORCODE_ENUM.FileNotFound
                sw = New StreamWriter(Path.Combine(AppPath, INIFileName))
                ' Header lines use Repeat 0, which indents them by CommentIndent, so ReadINI skips
                ' them.
                Add(New String("-"c, INIFileName.Length), False, Nothing, 0)
                Add(INIFileName, False, Nothing, 0)
                Add(New String("-"c, INIFileName.Length), False, Nothing, 0)
                Add()
                ' Repeat 0 again gives an indented line, with EXEFileName inserted through
                ' String.Format.
                Add("Please fill in ALL information before you start {0} again!", False, EXEFileName, 0)
                ' Add(n) writes n blank lines, Add(0) writes a block border and Add() writes one
                ' blank line.
                Add(3)
                ' Commented False with the default Repeat of 1 writes the line as it is, so it
                ' becomes a live setting.
                Add("Timeout delay = 500", False)
                Add()
                Add(0)
                ' Lines inside a block use the default Commented True and become rows of the form
                ' "   * text ... *", padded to the border width.
                Add("Needed for problemless execution of ""{0}"".", True, EXEFileName)
                Add("Default value: 500.")
                Add("Example: Timeout delay = 500")
                Add(0)
                Add(3)

                Add("ESC delay = 30", False)
                Add()
                Add(0)
                Add("Needed for problemless execution of ""{0}"".", True, EXEFileName)
                Add("Default value: 30.")
                Add("Example: ESC delay = 30")
                Add(0)
                Add(3)

                Add("NAK delay = 100", False)
                Add()
                Add(0)
                Add("Needed for problemless execution of ""{0}"".", True, EXEFileName)
                Add("Default value: 100.")
                Add("Example: NAK delay = 100")
                Add(0)
                Add(3)

                Add("COMPort settings = 1,38400,8,1,0", False)
                Add()
                Add(0)
                Add("COMPort number, baudrate, databits, stopbits, parity")
                Add("(0: none, 1: odd, 2: even).")
                Add("Separate these values with a comma "","".")
                Add("Example: COMPort settings = 1,57600,8,1,0")
                Add(0)
                Add(3)

                Add("Terminal address(es) = A", False)
                Add()
                Add(0)
                Add("Addresses of the terminals you want to communicate")
                Add("with.")
                Add("Allowed addresses: ABCDEFGHIJKLMNOPQRSTUVWXY0123456.")
                Add("Example: Terminal address(es) = ABC")
                Add(0)
                Add(3)

                Add("File(s) on terminal = FORM.DAT", False)
                Add("File(s) on PC = DATA.CSV", False)
                Add()
                Add(0)
                Add("Use full paths for files on PC.")
                Add("You may use one wildcard ""*"" per filename/filepath.")
                Add("A wildcard stands for the whole filename without")
                Add("extension.")
                Add("Don't use quotes around filenames/filepaths.")
                Add("Separate filenames/filepaths with a comma "","".")
                ' An empty string becomes a single space, so it prints as an empty row inside the
                ' block rather than a blank line.
                Add("")
                Add("Download:")
                Add("---------")
                Add("")
                Add("1. Only one filename, no filepath or wildcards:")
                Add("   The file will be renamed.")
                Add("   Example:")
                Add("")
                Add("   File(s) on terminal = FORM.DAT")
                Add("   File(s) on PC = DATA.CSV")
                Add("")
                Add("2. Leave ""File(s) on terminal"" empty.")
                Add("   The files will be downloaded with their own name.")
                Add("   Example:")
                Add("")
                Add("   File(s) on terminal = ")
                Add("   File(s) on PC = C:\HT580 files\*.txt")
                Add("")
                Add("Upload:")
                Add("-------")
                Add("")
                Add("For each filename on the terminal, " & System.IO.Path.GetFileNameWithoutExtension(EXEFileName) & " tries")
                Add("the following possibilities:")
                Add("1. Only one filename, no filepath or wildcards:")
                Add("   The file will be renamed.")
                Add("   Example:")
                Add("")
                Add("   File(s) on PC = DATA.CSV")
                Add("   File(s) on terminal = FORM.DAT")
                Add("")
                Add("2. Is a wildcard used in the filename on the device?")
                Add("2a. If yes, is there a PC filepath with ")
                Add("    a wildcard and with the same file extension?")
                Add("    If yes, upload the file to this filepath.")
                Add("2b. If no, is there a PC filepath without filename?")
                Add("    If yes, upload the file to this filepath.")
                Add("2c. If no, upload the file to the folder where")
                Add("    " & System.IO.Path.GetFileNameWithoutExtension(EXEFileName) & " is.")
                Add("")
                Add("3.  The filename on the device contains no wildcard?")
                Add("3a. Is there a PC filepath without filename?")
                Add("    If yes, upload the file to this filepath.")
                Add("3b. If no, upload the file to the folder where")
                Add("    " & System.IO.Path.GetFileNameWithoutExtension(EXEFileName) & " is.")
                Add("")
                Add("Example:")
                Add("")
                Add("File(s) on terminal = *.txt,result.csv,result.log")
                Add("File(s) on PC = C:\HT580\TXT\*.txt,C:\HT580\OTHER")
                Add("")
                Add("In this case, "".txt"" files will be uploaded to the")
                Add("""TXT"" folder, the other files to the ""OTHER"" folder.")
                Add("")
                Add("NOTE: the terminal address will be added to the")
                Add("uploaded filename, e.g.: data.txt --> data_A.txt")
                Add(0)
                Add(3)

                Add("Delete from device after upload = Y", False)
                Add()
                Add(0)
                Add("Y (Yes) or N (No).")
                Add("Y: Delete source file after it is transferred")
                Add("succesfully.")
                Add("Example: Delete from device after upload = Y")
                Add(0)
                Add(3)

                Add("Communication mode = 0", False)
                Add()
                Add(0)
                Add("0: upload - create new file")
                Add("1: upload - overwrite target file")
                Add("2: upload - append to target file")
                Add("3: download")
                Add("Example: Communication mode = 3")
                Add(0)

                Add(3)
                ' Closing flushes the template to disk before the message tells the user it is
                ' there.
                sw.Close()

                MessageBox.Show(String.Format("""{0}"" not found!" & sCrLf & "This file has to be in the same directory as ""{1}"".", INIFileName, EXEFileName) & sCrLf & sCrLf & String.Format("For your convenience, an empty INI file ""{0}""" _
                               & sCrLf & "with HOW-TO information" & sCrLf & "is placed in the application folder now!", INIFileName), "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Case ERRORCODE_ENUM.ErrorWhileReadingINIFile
                MessageBox.Show(String.Format("An error occurred while reading the ""{0}"" file." & sCrLf _
                                              & "Please inspect this file and correct any errors!", INIFileName), "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)

            Case ERRORCODE_ENUM.FileNotComplete
                MessageBox.Show(String.Format("The information in ""{0}"" is not complete!", INIFileName) & sCrLf & "Please correct this and try again.", "Error!", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Select
    End Sub
    ''' <summary>
    ''' An argument of 0 writes one border line; any other count writes that many blank lines
    ''' through the marker character.
    ''' </summary>
    Private Sub Add(Optional ByVal WhiteLines As Integer = 1)
        If WhiteLines = 0 Then
            Add(CommentBlockChar, True, Nothing, 1)
        Else
            Add(WhiteSpaceChar, False, "", WhiteLines)
        End If
    End Sub
    ''' <summary>
    ''' Chooses the layout by the first character. A leading CommentBlockChar writes a border and a
    ''' leading WhiteSpaceChar writes Repeat blank lines, so text starting with either marker is
    ''' never written as text. Any other text is formatted with Args when they are given.
    ''' </summary>
    Private Sub Add(ByVal line As String, Optional ByVal Commented As Boolean = True, Optional ByVal Args As Object = Nothing, Optional ByVal Repeat As Integer = 1)
        If line = "" Then line = " "
        Select Case line.Chars(0)
            Case CommentBlockChar
                sw.WriteLine(New String(" "c, CommentIndent) & New String(CommentBlockChar, CommentBlockWidth))
            Case WhiteSpaceChar
                For i As Integer = 1 To Repeat
                    sw.WriteLine("")
                Next
            Case Else
                If Args IsNot Nothing Then line = String.Format(line, Args)
                If Commented Then
                    ' Width check: 3 spaces, "* ", the text padded to 53 characters and a closing
                    ' asterisk make 59 characters, the same as a border. Longer text pushes the
                    ' closing asterisk further out.
                    sw.WriteLine(New String(" "c, CommentIndent) & "* " & line.PadRight(CommentBlockWidth - CommentIndent, " "c) & CommentBlockChar)
                Else
                    ' Repeat serves as a flag here: 1 writes the line unindented, and any other
                    ' value indents it by CommentIndent.
                    If Repeat = 1 Then
                        sw.WriteLine(line)
                    Else
                        sw.WriteLine(New String(" "c, CommentIndent) & line)
                    End If
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Fills DownloadFiles, the one list that all terminals share in download mode.
    ''' </summary>
    Private Sub FillDownloadFileList()
        If Not CommunicationInfo.Communication_Mode = MultiDLL.COMMUNICATIONMODE_ENUM.DOWNLOAD Then
            CommunicationInfo.DownloadFiles = Nothing
            Exit Sub
        End If

        ' Nothing marks the simple rename case: one plain PC name and one plain terminal name.
        Dim met_wildcard() As String = TranslateDownloadWildcards()
        If met_wildcard Is Nothing Then
            With CommunicationInfo
                ReDim .DownloadFiles(0)
                .DownloadFiles(0) = New File
                With .DownloadFiles(0)
                    ' The bare PC name is placed in the application folder.
                    .PathNameOnPC = System.IO.Path.Combine(AppPath, CommunicationInfo.FilePathNames_On_PC)
                    .NameOnPC = System.IO.Path.GetFileName(.PathNameOnPC)
                    Dim s As String = CommunicationInfo.FileNames_On_Terminal
                    Dim ext As String = System.IO.Path.GetExtension(s)
                    ' The terminal name is cut to an 8-character base name and then lower-cased,
                    ' e.g. "FORMULAR1.DAT" becomes "FORMULAR.DAT" and then "formular.dat".
                    If System.IO.Path.GetFileNameWithoutExtension(s).Length > 8 Then
                        s = s.Substring(0, 8) & ext
                    End If
                    .NameOnTerminal = System.IO.Path.GetFileName(s.ToLower())
                End With
            End With
        Else


            ' Each resolved PC path becomes one entry, and its terminal name is the lower-cased
            ' file part of that path's short 8.3 form.
            Dim lFiles As Integer = met_wildcard.Length
            ReDim CommunicationInfo.DownloadFiles(lFiles - 1)
            Dim Short_Length As Integer
            For i As Integer = 0 To lFiles - 1
                CommunicationInfo.DownloadFiles(i) = New File
                With CommunicationInfo.DownloadFiles(i)
                    .PathNameOnPC = met_wildcard(i)
                    .NameOnPC = System.IO.Path.GetFileName(.PathNameOnPC)
                    ' The first call, with no buffer, returns the buffer size needed; the second
                    ' fills a buffer of that size.
                    Short_Length = GetShortPathName(.PathNameOnPC, Nothing, 0)
                    Dim ShortPathName As New StringBuilder(Short_Length)
                    Short_Length = GetShortPathName(.PathNameOnPC, ShortPathName, ShortPathName.Capacity)
                    .NameOnTerminal = System.IO.Path.GetFileName(ShortPathName.ToString.ToLower())
                End With
            Next

        End If
    End Sub
    ''' <summary>
    ''' Builds one Terminal per character of Terminal_Addresses, in order. In download mode each
    ''' terminal gets one FileIsDone flag per shared download file; in upload mode its lists stay
    ''' empty until TranslateUploadWildcards fills them. Always returns True.
    ''' </summary>
    Private Function FillTerminalClasses() As Boolean
        With CommunicationInfo
            Dim mode As MultiDLL.COMMUNICATIONMODE_ENUM = .Communication_Mode
            Dim addresses As String = .Terminal_Addresses
            Dim FileCount As Integer
            Dim i As Integer
            If mode = MultiDLL.COMMUNICATIONMODE_ENUM.DOWNLOAD Then
                FileCount = .DownloadFiles.Length
            End If
            Dim lt As Integer = .Terminal_Addresses.Length
            ReDim .Terminals(lt - 1)
            Dim j As Integer
            For i = 0 To lt - 1
                .Terminals(i) = New Terminal
                With .Terminals(i)
                    .Address = addresses(i)
                    ' AddressByte is the character code, e.g. "A" gives 65; the Info indexer and
                    ' TranslateUploadWildcards look terminals up by this byte.
                    .AddressByte = CByte(Asc(.Address))
                    If mode = MultiDLL.COMMUNICATIONMODE_ENUM.DOWNLOAD Then
                        ' One flag per DownloadFiles entry, at the same index.
                        ReDim .FileIsDone(FileCount - 1)
                        For j = 0 To FileCount - 1
                            .FileIsDone(j) = False
                        Next
                        .UploadFiles = Nothing
                        .FileCount = FileCount
                    Else
                        .FileIsDone = Nothing
                        .FileCount = 0
                    End If
                    .DoneCount = 0
                    .CurrentFileIndex = 0
                    .IsDone = False
                End With
            Next
        End With
        Return True
    End Function
    ''' <summary>
    ''' Turns the PC entries into download paths. It returns Nothing only in the simple rename case
    ''' checked first. Otherwise each wildcard entry expands to the matching files in its folder,
    ''' and each plain entry is kept as typed, trimmed. When nothing matches, the result is an empty
    ''' array and the download list is empty.
    ''' </summary>
    Private Function TranslateDownloadWildcards() As String()
        Dim Download_Filenames() As String = CommunicationInfo.FilePathNames_On_PC.Split(",")
        Dim lPathNames As Integer
        Dim Folder As String
        Dim SearchPattern As String
        Dim PathNames() As String = {}
        Dim i As Integer, j As Integer

        If (UBound(Download_Filenames) = 0) AndAlso (Download_Filenames(0).IndexOf("*") = -1) AndAlso (Download_Filenames(0) = System.IO.Path.GetFileName(Download_Filenames(0))) Then
            ' Check if there is only 1 filename without path
            ' and without wildcards and no filename.
            ' If that is the case, RETURN NOTHING
            ' e.g.:
            ' File(s) on Terminal = 
            ' File(s) on PC = Form

            Dim Files_On_Terminal() As String = CommunicationInfo.FileNames_On_Terminal.Split(",")
            ' Both sides must be a single entry without a folder; an empty terminal entry also
            ' passes this test.
            If (UBound(Files_On_Terminal) = 0) AndAlso (Files_On_Terminal(0) = System.IO.Path.GetFileName(Files_On_Terminal(0))) Then
                Return Nothing
            End If
        End If


        For i = 0 To UBound(Download_Filenames)
            Dim dfn As String = Download_Filenames(i).Trim()
            j = dfn.IndexOf("*")
            ' Example: "C:\Data\*.txt" searches C:\Data for "*.txt" and adds the full path of each
            ' file found.
            If j <> -1 Then
                Folder = System.IO.Path.GetDirectoryName(dfn)
                If Folder = "" Then Folder = AppPath
                SearchPattern = System.IO.Path.GetFileName(dfn)
                ' Only the top folder is searched. A pattern with no folder searches the
                ' application folder, and a pattern that matches nothing, or whose folder is
                ' missing, adds no entry.
                If Not System.IO.Directory.Exists(Folder) Then Continue For
                For Each Filename As String In My.Computer.FileSystem.GetFiles(Folder, FileIO.SearchOption.SearchTopLevelOnly, SearchPattern)
                    ' The array grows by one for each added path.
                    lPathNames += 1
                    ReDim Preserve PathNames(lPathNames - 1)
                    PathNames(lPathNames - 1) = Filename
                Next
            Else
                ' A plain entry is kept as typed, without checking that the file exists.
                lPathNames += 1
                ReDim Preserve PathNames(lPathNames - 1)
                PathNames(lPathNames - 1) = dfn
            End If
        Next
        Return PathNames
    End Function
    ''' <summary>
    ''' Builds the terminal's upload list by the rules that WriteEmptyINI writes into the template's
    ''' Upload section. Returns False when the terminal does not answer.
    ''' </summary>
    Public Function TranslateUploadWildcards(ByVal AddressByte As Byte) As Boolean
        ' Asks the terminal for its directory listing, returned in DirList as names separated by
        ' CRLF.
        Dim DirList As New StringBuilder(MAX_DIRSIZE)
        If MultiDLL.HM_dir(CommunicationInfo.ComPort, AddressByte, DirList) <> MultiDLL.COMMUNICATION_RETURNCODE.Successfully Then
            Return False
        End If

        Dim Address As String = Chr(AddressByte)
        ' Entries are trimmed, so "a.txt, b.txt" gives "a.txt" and "b.txt".
        Dim Files_On_Terminal() As String = Array.ConvertAll(CommunicationInfo.FileNames_On_Terminal.Split(","c), Function(Name) Name.Trim())
        Dim Files_On_PC() As String = Array.ConvertAll(CommunicationInfo.FilePathNames_On_PC.Split(","c), Function(Name) Name.Trim())
        Dim Names_On_Device() As String = DirList.ToString.Split(New String() {ControlChars.CrLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim UploadFiles As New List(Of File)

        ' The PC entry without file name, for rules 2b and 3a.
        Dim PCFolder As String = Array.Find(Files_On_PC, Function(p) p.IndexOf("*") = -1 AndAlso Directory.Exists(p))
        If PCFolder Is Nothing Then PCFolder = AppPath

        ' Rule 1 applies only with exactly one terminal name and one PC entry, neither containing
        ' a wildcard, and with the PC entry having no folder.
        If UBound(Files_On_Terminal) = 0 AndAlso UBound(Files_On_PC) = 0 AndAlso Files_On_Terminal(0).IndexOf("*") = -1 _
        AndAlso Files_On_PC(0).IndexOf("*") = -1 AndAlso Files_On_PC(0) = Path.GetFileName(Files_On_PC(0)) Then
            ' 1. The file is renamed, into the application folder.
            UploadFiles.Add(NewUploadFile(Files_On_Terminal(0), Path.Combine(AppPath, Files_On_PC(0)), Address))
        Else
            For Each Name As String In Files_On_Terminal
                ' Plain terminal names are not checked against the device listing.
                If Name.IndexOf("*") = -1 Then
                    ' 3a. A PC folder, else 3b. the application folder.
                    UploadFiles.Add(NewUploadFile(Name, Path.Combine(PCFolder, Name), Address))
                    Continue For
                End If
                For Each Match As String In Names_On_Device
                    ' Like, with both sides upper-cased, matches regardless of case, e.g. "*.TXT"
                    ' matches "DATA.TXT". Every matching device file is added, so one pattern can
                    ' yield several files.
                    If Not Match.ToUpper() Like Name.ToUpper() Then Continue For
                    Dim Extension As String = Path.GetExtension(Match)
                    ' 2a. The folder of a PC entry with a wildcard and the same extension, else 2b. a
                    ' PC folder, else 2c. the application folder.
                    Dim Folder As String = Array.Find(Files_On_PC, Function(p) p.IndexOf("*") <> -1 AndAlso String.Compare(Path.GetExtension(p), Extension, True) = 0)
                    If Folder Is Nothing Then
                        Folder = PCFolder
                    Else
                        Folder = Path.GetDirectoryName(Folder)
                        ' A PC pattern without a folder, e.g. "*.txt", sends the file to the
                        ' application folder.
                        If Folder = "" Then Folder = AppPath
                    End If
                    UploadFiles.Add(NewUploadFile(Match, Path.Combine(Folder, Match), Address))
                Next
            Next
        End If

        ' AddressByte must belong to a terminal built by FillTerminalClasses, since the indexer
        ' returns Nothing otherwise. The terminal's progress is reset so it starts over on this
        ' fresh list.
        With CommunicationInfo(AddressByte)
            .UploadFiles = UploadFiles.ToArray()
            .FileCount = UploadFiles.Count
            ' One flag per upload file; no files gives an empty array.
            ReDim .FileIsDone(.FileCount - 1)
            .DoneCount = 0
            .CurrentFileIndex = 0
            .IsDone = False
        End With
        Return True
    End Function
    ''' <summary>
    ''' The terminal address is added to the uploaded file name, e.g. data.txt gives data_A.txt.
    ''' </summary>
    Private Function NewUploadFile(ByVal NameOnTerminal As String, ByVal PathOnPC As String, ByVal Address As String) As File
        Dim UploadFile As New File
        UploadFile.NameOnTerminal = NameOnTerminal
        ' The address goes before the extension. A path without a folder has an empty folder part,
        ' so PathNameOnPC is then just the new name.
        UploadFile.NameOnPC = Path.GetFileNameWithoutExtension(PathOnPC) & "_" & Address & Path.GetExtension(PathOnPC)
        UploadFile.PathNameOnPC = Path.Combine(Path.GetDirectoryName(PathOnPC), UploadFile.NameOnPC)
        Return UploadFile
    End Function
    ''' <summary>
    ''' Writes the whole CommunicationInfo to the XML file in AppPath, replacing any earlier copy.
    ''' </summary>
    Public Sub Serialize()
        Dim writer As New StreamWriter(Path.Combine(AppPath, XMLFileName))
        Dim xs As New XmlSerializer(GetType(Info))
        xs.Serialize(writer, CommunicationInfo)
        writer.Close()

    End Sub
    ''' <summary>
    ''' Replaces CommunicationInfo with the saved session, or returns False on any read or format
    ''' error; Initialize then deletes the file.
    ''' </summary>
    Public Function Deserialize() As Boolean
        Dim reader As New StreamReader(Path.Combine(AppPath, XMLFileName))
        Dim xs As New XmlSerializer(GetType(Info))
        Try
            CommunicationInfo = CType(xs.Deserialize(reader), Info)
            With CommunicationInfo
                ' A session without terminals fails here and counts as unreadable. Unfinished
                ' terminals restart at file index 0 while keeping their FileIsDone flags.
                For Each d As Terminal In .Terminals
                    If Not d.IsDone Then
                        d.CurrentFileIndex = 0
                    End If
                Next
            End With
            Return True
        Catch ex As Exception
            Return False
        Finally
            reader.Close()
        End Try
    End Function
    ''' <summary>
    ''' Progress for one terminal. FileIsDone runs parallel to the file list the terminal uses:
    ''' DownloadFiles in download mode, UploadFiles otherwise.
    ''' </summary>
    Public Class Terminal
        Public Address As Char
        Public AddressByte As Byte
        Public FileIsDone() As Boolean
        Public FileCount As Integer
        Public DoneCount As Integer
        Public CurrentFileIndex As Integer
        Public UploadFiles() As File
        Public IsDone As Boolean
    End Class
    ''' <summary>
    ''' One transfer: the full and short PC names, and the name used on the terminal.
    ''' </summary>
    Public Class File
        Public PathNameOnPC As String
        Public NameOnPC As String
        Public NameOnTerminal As String
    End Class
    Public Class Info
        ''' <summary>
        ''' Searches Terminals in order by AddressByte and returns Nothing when no terminal has that
        ''' byte.
        ''' </summary>
        Default Public ReadOnly Property GetTerminal(ByVal AddressByte As Byte) As Terminal
            Get
                Dim lTerminals As Integer = Terminals.Length
                For i As Integer = 0 To lTerminals - 1
                    If Terminals(i).AddressByte = AddressByte Then Return Terminals(i)
                Next
                Return Nothing
            End Get
        End Property
        Public TimeOut_Delay As Integer
        Public ESC_Delay As Integer
        Public NAK_Delay As Integer
        Public ComPort As Integer
        Public BaudRate As MultiDLL.BAUDRATE_ENUM
        Public DataBits As Integer
        Public StopBits As Integer
        Public Parity As Integer
        ''' <summary>
        ''' Each character is one terminal address.
        ''' </summary>
        Public Terminal_Addresses As String
        Public FileNames_On_Terminal As String
        Public Delete_From_Device_After_Upload As Boolean
        Public FilePathNames_On_PC As String
        Public Communication_Mode As MultiDLL.COMMUNICATIONMODE_ENUM
        Public DownloadFiles() As File
        Public Terminals() As Terminal
    End Class
End Class
