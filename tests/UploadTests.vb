''' <summary>
''' Checks fetching files from terminals: FillTerminals fakes terminal contents, WriteINI chooses
''' the terminal names or patterns and the PC targets, and the tests either run the whole form or
''' call Settings directly. Uploaded files take the terminal's address before the extension, so
''' result.csv from A becomes result_A.csv. The session file and the log show what stayed unfinished
''' or was refused.
''' </summary>
<Collection("Program")>
Public Class UploadTests

    ''' <summary>
    ''' Gives each terminal a.txt, b.txt, result.csv and result.log, holding the file's name and the
    ''' terminal's address.
    ''' </summary>
    Private Shared Sub FillTerminals(ByVal ParamArray Addresses() As String)
        ' Reset runs first, clearing earlier runs and creating the folders that the files are
        ' written into.
        Reset(Addresses)
        For Each Address As String In Addresses
            For Each Name As String In {"a.txt", "b.txt", "result.csv", "result.log"}
                File.WriteAllText(Path.Combine(TerminalFolder(Address), Name), Name & " of " & Address)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Deletes and recreates the folder so each test starts with it empty, then returns its full
    ''' path.
    ''' </summary>
    Private Shared Function PCFolder(ByVal Name As String) As String
        Dim FolderPath As String = Path.Combine(Folder, Name)
        If Directory.Exists(FolderPath) Then Directory.Delete(FolderPath, True)
        Directory.CreateDirectory(FolderPath)
        Return FolderPath
    End Function

    <Fact>
    Public Sub FilesArriveFromEveryTerminal()
        FillTerminals("A", "B")
        Dim TXT As String = PCFolder("TXT"), OTHER As String = PCFolder("OTHER")
        WriteINI(0, "AB", "*.txt,result.csv,result.log", TXT & "/*.txt," & OTHER)

        Assert.Equal({"Ready"}, Run())
        For Each Address As String In {"A", "B"}
            Assert.Equal("a.txt of " & Address, File.ReadAllText(Path.Combine(TXT, "a_" & Address & ".txt")))
            Assert.Equal("b.txt of " & Address, File.ReadAllText(Path.Combine(TXT, "b_" & Address & ".txt")))
            Assert.Equal("result.csv of " & Address, File.ReadAllText(Path.Combine(OTHER, "result_" & Address & ".csv")))
            Assert.Equal("result.log of " & Address, File.ReadAllText(Path.Combine(OTHER, "result_" & Address & ".log")))
            ' Delete stays at its default of N, so all four files remain on each terminal.
            Assert.Equal(4, Directory.GetFiles(TerminalFolder(Address)).Length)
        Next
    End Sub

    ''' <summary>
    ''' In these rows, one terminal file with one PC name takes that name (1), a PC pattern collects
    ''' the terminal files that match it (2a), other files go to a plain folder entry (2b, 3a),
    ''' files that nothing matches land in the program folder (2c), and several terminal files set
    ''' against one PC file name keep their own names (3b).
    ''' </summary>
    <Theory>
    <InlineData("1", "result.csv", "DATA.CSV", "DATA_A.CSV")>
    <InlineData("2a", "*.txt", "<dir>/TXT/*.txt,<dir>/OTHER", "TXT/a_A.txt TXT/b_A.txt")>
    <InlineData("2b", "*.csv", "<dir>/TXT/*.txt,<dir>/OTHER", "OTHER/result_A.csv")>
    <InlineData("2c", "*.log", "<dir>/TXT/*.txt", "result_A.log")>
    <InlineData("3a", "result.csv", "<dir>/OTHER", "OTHER/result_A.csv")>
    <InlineData("3b", "result.csv,result.log", "DATA.CSV", "result_A.csv result_A.log")>
    Public Sub UploadedFilesAreNamedByTheTemplateRules(ByVal Rule As String, ByVal OnTerminal As String, ByVal OnPC As String, ByVal Expected As String)
        FillTerminals("A")
        PCFolder("TXT")
        PCFolder("OTHER")
        WriteINI(1, "A", OnTerminal, OnPC.Replace("<dir>", Folder))
        Dim Session As New Settings
        Assert.True(Session.Initialize())
        ' TranslateUploadWildcards asks terminal A for its files, so the port must be open;
        ' Finally closes it for the tests that follow.
        Assert.True(MultiDLL.HM_OpenCommPort(1, MultiDLL.BAUDRATE_ENUM.BaudRate_38400, 8, 0, 1))
        Try
            Assert.True(Session.TranslateUploadWildcards(Asc("A")))
        Finally
            MultiDLL.HM_CloseCommPort(1)
        End Try

        ' Paths are cut to be relative to Folder and then sorted, so each row's expected list is
        ' in alphabetical order.
        Dim Paths = Session.CommunicationInfo(Asc("A")).UploadFiles.Select(Function(Upload) Upload.PathNameOnPC.Substring(Folder.Length + 1))
        Assert.Equal(Expected, String.Join(" ", Paths.OrderBy(Function(Name) Name)))
    End Sub

    <Fact>
    Public Sub RefusedFileIsLoggedAndKeptThenOverwrittenAndDeleted()
        FillTerminals("A")
        File.WriteAllText(Path.Combine(Folder, "DATA_A.CSV"), "older")

        ' Create new refuses the existing file: it is logged and stays on the terminal.
        WriteINI(0, "A", "result.csv", "DATA.CSV", "Y")
        Assert.Empty(Run(Seconds:=1))
        Assert.Matches(",COM1,65,.*result.csv,FileAlreadyExistsSystemCanNotChangeFileName: ", File.ReadAllLines(Path.Combine(Folder, "OneTwoComm.log")).Single())
        ' Delete is Y, yet a refused upload leaves both the older PC file and the terminal's file
        ' in place.
        Assert.Equal("older", File.ReadAllText(Path.Combine(Folder, "DATA_A.CSV")))
        Assert.True(File.Exists(Path.Combine(TerminalFolder("A"), "result.csv")))

        ' Overwrite replaces it, and the terminal's file is deleted after the upload.
        File.Delete(Path.Combine(Folder, "OneTwoComm.xml"))
        WriteINI(1, "A", "result.csv", "DATA.CSV", "Y")
        Assert.Equal({"Ready"}, Run())
        Assert.Equal("result.csv of A", File.ReadAllText(Path.Combine(Folder, "DATA_A.CSV")))
        Assert.False(File.Exists(Path.Combine(TerminalFolder("A"), "result.csv")))
    End Sub

    <Fact>
    Public Sub SessionStaysBetweenPassesWhileATerminalIsUnfinished()
        FillTerminals("A")
        File.Delete(Path.Combine(Folder, "DATA_A.CSV"))
        WriteINI(1, "AB", "result.csv", "DATA.CSV")
        Dim Main As New frmMain, Deadline As Date = Now.AddSeconds(1), Kept As Boolean?

        ' B does not answer, so after the first pass the program waits for the next one.
        Answering(Sub() Application.Run(Main), OnTick:=Sub()
                                                           ' Acts once, after the deadline: once Kept has a
                                                           ' value, later ticks return without checking or
                                                           ' closing again.
                                                           If Now < Deadline OrElse Kept.HasValue Then Exit Sub
                                                           Kept = File.Exists(Path.Combine(Folder, "OneTwoComm.xml"))
                                                           Main.Close()
                                                       End Sub)
        ' A's upload finished even though the session stayed open for B.
        Assert.True(File.Exists(Path.Combine(Folder, "DATA_A.CSV")))
        Assert.True(Kept)
    End Sub

End Class
