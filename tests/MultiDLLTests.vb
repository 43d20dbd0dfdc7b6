''' <summary>
''' Drives the port layer directly: a command sent to an address that has a terminal folder is
''' acknowledged, and one sent to another address times out.
''' </summary>
<Collection("Program")>
Public Class MultiDLLTests

    <Fact>
    Public Sub SendCommandIsAnsweredByTheTerminalAtItsAddress()
        Reset("A")
        Assert.True(MultiDLL.HM_OpenCommPort(1, MultiDLL.BAUDRATE_ENUM.BaudRate_38400, 8, 0, 1))
        Try
            Dim Line As New MultiDLL
            Dim Sent As String = "", Received As String = ""
            Assert.Equal(MultiDLL.COMMUNICATION_RETURNCODE.Successfully, Line.SendCommand("A", sSent:=Sent, sReceived:=Received))
            Assert.Equal("02 41 40 43 C1", Sent)
            Assert.Equal("06", Received)

            ' There is no folder for B, so nothing answers and Received stays empty.
            Line.TERMINAL_ADDRESS = Asc("B")
            Received = ""
            Assert.Equal(MultiDLL.COMMUNICATION_RETURNCODE.TimeOut, Line.SendCommand("A", sReceived:=Received))
            Assert.Equal("", Received)
        Finally
            MultiDLL.HM_CloseCommPort(1)
        End Try
    End Sub

End Class
