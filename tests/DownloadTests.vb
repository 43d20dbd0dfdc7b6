''' <summary>
''' Checks sending PC files to terminals: each test sets up terminal folders and the INI through the
''' Program module, starts the main form with Run or Answering, then inspects the terminal folders,
''' the log and the saved session file. The message box captions those helpers return show how a
''' start ended: "Ready" after a finished session, and none when the form was closed first.
''' </summary>
<Collection("Program")>
Public Class DownloadTests

    ''' <summary>
    ''' Seeding Random with Length makes the bytes depend only on the length, and the returned copy
    ''' is what the terminal's file is compared against.
    ''' </summary>
    Private Shared Function PCFile(ByVal Name As String, ByVal Length As Integer) As Byte()
        Dim Data(Length - 1) As Byte
        Call New Random(Length).NextBytes(Data)
        File.WriteAllBytes(Path.Combine(Folder, Name), Data)
        Return Data
    End Function

    <Fact>
    Public Sub FileArrivesOnEveryTerminal()
        Reset("A", "B")
        Dim Data() As Byte = PCFile("DATA.CSV", 1000)
        ' A terminal name is given, so the PC file should arrive as form.dat, in lower case, on
        ' both A and B.
        WriteINI(3, "AB", "FORM.DAT", "DATA.CSV")

        Assert.Equal({"Ready"}, Run())
        Assert.Equal(Data, File.ReadAllBytes(Path.Combine(TerminalFolder("A"), "form.dat")))
        Assert.Equal(Data, File.ReadAllBytes(Path.Combine(TerminalFolder("B"), "form.dat")))
        ' A session that finishes leaves no saved session file behind.
        Assert.False(File.Exists(Path.Combine(Folder, "OneTwoComm.xml")))
    End Sub

    <Fact>
    Public Sub FailedFileStopsTheTerminalAndResumedSessionSkipsDoneFiles()
        Reset("A", "B")
        PCFile("DATA.CSV", 300)
        File.Delete(Path.Combine(Folder, "MISSING.CSV"))
        ' No terminal name is given, so each file keeps its PC name, lower-cased on the terminal
        ' as data.csv.
        WriteINI(3, "AB", "", "DATA.CSV,MISSING.CSV")

        ' MISSING.CSV fails on A: the pass ends there, and closing saves the session.
        Assert.Empty(Run(Seconds:=2))
        Assert.Equal({"data.csv"}, Directory.GetFiles(TerminalFolder("A")).Select(AddressOf Path.GetFileName))
        Assert.Empty(Directory.GetFiles(TerminalFolder("B")))
        Dim Log() As String = File.ReadAllLines(Path.Combine(Folder, "OneTwoComm.log"))
        Assert.Single(Log)
        ' 65 is the character code of address A.
        Assert.Matches(",COM1,65,.*MISSING.CSV,FileOpenError: File open error$", Log(0))

        ' Resumed, A gets only the file it lacks, and B both.
        File.Delete(Path.Combine(TerminalFolder("A"), "data.csv"))
        Dim Missing() As Byte = PCFile("MISSING.CSV", 10)
        ' Answering Yes to the resume prompt continues the saved session; A ends with a single
        ' file holding MISSING's bytes, so DATA.CSV was not sent again.
        Assert.Equal({"Continue?", "Ready"}, Run(DialogResult.Yes))
        Assert.Equal(Missing, File.ReadAllBytes(Directory.GetFiles(TerminalFolder("A")).Single()))
        Assert.Equal(2, Directory.GetFiles(TerminalFolder("B")).Length)
    End Sub

    <Theory>
    <InlineData("*.NONE")>
    <InlineData("NOFOLDER/*.CSV")>
    Public Sub PatternWithoutMatchesDownloadsNothing(ByVal OnPC As String)
        Reset("A")
        WriteINI(3, "A", "", Path.Combine(Folder, OnPC))

        Assert.Equal({"Ready"}, Run(Seconds:=2))
        Assert.Empty(Directory.GetFiles(TerminalFolder("A")))
    End Sub

    <Fact>
    Public Sub ClosingDuringATransferKeepsTheNextTerminalForTheSession()
        Reset("A", "B")
        PCFile("DATA.CSV", 1000)
        WriteINI(3, "AB", "", "DATA.CSV")
        Dim Main As New frmMain, FileLabel As Control = Main.Controls.Find("lblFile", True).Single()

        ' Closed as A's file starts: A finishes it, and B is left for the next start.
        AddHandler FileLabel.TextChanged, Sub() If FileLabel.Text <> "" Then Main.Close()
        ' No timed close is given, so the form ends only through the label handler, and no message
        ' box appears before it does.
        Assert.Empty(Answering(Sub() Application.Run(Main)))
        Assert.Single(Directory.GetFiles(TerminalFolder("A")))
        Assert.Empty(Directory.GetFiles(TerminalFolder("B")))
        Assert.True(File.Exists(Path.Combine(Folder, "OneTwoComm.xml")))
    End Sub

End Class
