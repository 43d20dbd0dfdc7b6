''' <summary>
''' Mono binds a DLL function when the first method that calls it is compiled, so the program's first
''' start, which writes multidll.dll beside it, runs before the tests, one after another.
''' </summary>
<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of FirstStart)
End Class

Public Class FirstStart
    Public Sub New()
        Reset()
        Answering(Sub() Call New Settings().Initialize())
    End Sub
End Class

''' <summary>
''' Starts the program's main form as My.MyApplication does, in the test output folder (the
''' program's AppPath), with the terminal folders of the stand-in there. Every message box shown
''' meanwhile is answered at once, so that no test waits on a dialog.
''' </summary>
Friend Module Program
    Public ReadOnly Folder As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
    Public ReadOnly Terminals As String = Path.Combine(Folder, "terminals")

    ''' <summary>
    ''' Removes what earlier runs left and makes an empty folder for each terminal address on COM1.
    ''' </summary>
    Public Sub Reset(ByVal ParamArray Addresses() As String)
        For Each Name As String In {"OneTwoComm.ini", "OneTwoComm.xml", "OneTwoComm.log"}
            File.Delete(Path.Combine(Folder, Name))
        Next
        If Directory.Exists(Terminals) Then Directory.Delete(Terminals, True)
        For Each Address As String In Addresses
            Directory.CreateDirectory(TerminalFolder(Address))
        Next
        Environment.SetEnvironmentVariable("MULTIDLL_TERMINALS", Terminals)
    End Sub

    Public Function TerminalFolder(ByVal Address As String) As String
        Return Path.Combine(Terminals, "COM1", Address)
    End Function

    Public Sub WriteINI(ByVal Mode As Integer, ByVal Addresses As String, ByVal OnTerminal As String, ByVal OnPC As String, Optional ByVal Delete As String = "N")
        File.WriteAllLines(Path.Combine(Folder, "OneTwoComm.ini"), {"Timeout delay = 500", "ESC delay = 30", "NAK delay = 100",
            "COMPort settings = 1,38400,8,1,0", "Terminal address(es) = " & Addresses, "File(s) on terminal = " & OnTerminal,
            "File(s) on PC = " & OnPC, "Delete from device after upload = " & Delete, "Communication mode = " & Mode})
    End Sub

    ''' <summary>
    ''' Runs the main form until it closes, or closes it after Seconds, as the tray's Exit does.
    ''' Returns the captions of the message boxes, each answered with Answer.
    ''' </summary>
    Public Function Run(Optional ByVal Answer As DialogResult = DialogResult.OK, Optional ByVal Seconds As Integer = 20) As List(Of String)
        Dim Main As New frmMain
        Dim Deadline As Date = Now.AddSeconds(Seconds)
        Return Answering(Sub() Application.Run(Main), Answer, Sub() If Now > Deadline Then Main.Close())
    End Function

    Public Function Answering(ByVal Action As Action, Optional ByVal Answer As DialogResult = DialogResult.OK, Optional ByVal OnTick As Action = Nothing) As List(Of String)
        Dim Captions As New List(Of String)
        Dim Answered As New List(Of Form)
        Using Answerer As New Timer With {.Interval = 50}
            AddHandler Answerer.Tick, Sub()
                                          For Each Box As Form In Application.OpenForms.Cast(Of Form).ToList()
                                              If TypeOf Box Is frmMain OrElse Answered.Contains(Box) Then Continue For
                                              Answered.Add(Box)
                                              Captions.Add(Box.Text)
                                              Box.DialogResult = Answer
                                          Next
                                          If OnTick IsNot Nothing Then OnTick()
                                      End Sub
            Answerer.Start()
            Action()
        End Using
        Return Captions
    End Function
End Module
