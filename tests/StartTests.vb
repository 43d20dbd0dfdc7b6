''' <summary>
''' Checks program starts: a first start without the DLLs writes them along with an INI template
''' that reads back complete, and an unreadable INI is reported without being overwritten.
''' </summary>
<Collection("Program")>
Public Class StartTests

    <Fact>
    Public Sub FirstStartWritesTemplateThatReadsBackComplete()
        Reset()
        File.Delete(Path.Combine(Folder, "multidll.dll"))
        File.Delete(Path.Combine(Folder, "onlinedll.dll"))
        ' With no INI present, the start shows a single "Error!" box and writes the template that
        ' is read below.
        Assert.Equal({"Error!"}, Run())
        Assert.True(File.Exists(Path.Combine(Folder, "multidll.dll")))
        Assert.True(File.Exists(Path.Combine(Folder, "onlinedll.dll")))

        Dim Template As New Settings With {.AppPath = Folder, .INIFileName = "OneTwoComm.ini"}
        Assert.True(Template.ReadINI())
        Assert.Equal("A", Template.CommunicationInfo.Terminal_Addresses)
        Assert.Equal(MultiDLL.BAUDRATE_ENUM.BaudRate_38400, Template.CommunicationInfo.BaudRate)
    End Sub

    ''' <summary>
    ''' The first row drops the equals sign, and the second leaves the value empty.
    ''' </summary>
    <Theory>
    <InlineData("Terminal address(es) A", Settings.ERRORCODE_ENUM.ErrorWhileReadingINIFile)>
    <InlineData("Terminal address(es) =", Settings.ERRORCODE_ENUM.FileNotComplete)>
    Public Sub BadINIIsReportedAndLeftAsItWas(ByVal Line As String, ByVal Expected As Settings.ERRORCODE_ENUM)
        Reset()
        WriteINI(3, "A", "", "DATA.CSV")
        Dim INIPath As String = Path.Combine(Folder, "OneTwoComm.ini")
        File.WriteAllText(INIPath, File.ReadAllText(INIPath).Replace("Terminal address(es) = A", Line))
        Dim Before As String = File.ReadAllText(INIPath)

        Dim Bad As New Settings With {.AppPath = Folder, .INIFileName = "OneTwoComm.ini"}
        Assert.False(Bad.ReadINI())
        Assert.Equal(Expected, Bad.ErrorCode)
        ' WriteEmptyINI finds the file present, shows "Error!" and leaves the file unchanged.
        Assert.Equal({"Error!"}, Answering(AddressOf Bad.WriteEmptyINI))
        Assert.Equal(Before, File.ReadAllText(INIPath))
    End Sub

End Class
