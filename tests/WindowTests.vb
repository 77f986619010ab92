''' <summary>
''' The start-up checks and the window's jobs. Closing kills the program's own process, so
''' what closes the form runs in the program started as its own process.
''' </summary>
Public Class WindowTests
    <Fact>
    Public Sub NoInternetTurnsTheStatusRedAndSchedulesNoRun()
        UseServer("B01")
        Dim lCheckUrl = gCheckUrl
        gCheckUrl = "http://127.0.0.1:9/"
        Try
            Dim lForm = OpenForm()
            Assert.True(lForm.lblRed.Visible)
            Assert.Equal("No Internet Connectivity !!! Try later !", lForm.Label2.Text)
            Assert.False(lForm.TimerAPI.Enabled)
        Finally
            gCheckUrl = lCheckUrl
        End Try
    End Sub

    <Fact>
    Public Sub EmptyBranchCodeClosesTheProgram()
        UseServer("")
        Dim lProgram = StartProgram()
        Try
            Assert.True(lProgram.WaitForExit(30000))
        Finally
            If Not lProgram.HasExited Then lProgram.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub ExitEndsTheProgram()
        UseServer("B01")
        Dim lProgram = StartProgram()
        Try
            ' Load names the window after the process, so the name says that Load has run.
            Dim lWindow = ""
            Assert.True(WaitFor(Function()
                                    lWindow = XDoTool("search --onlyvisible --name ^ItemCustUploadCSquare$")
                                    Return lWindow <> ""
                                End Function, 30))
            Assert.False(lProgram.HasExited)
            XDoTool("mousemove --window " & lWindow & " 212 136 click 1")
            Assert.True(lProgram.WaitForExit(30000))
        Finally
            If Not lProgram.HasExited Then lProgram.Kill()
        End Try
    End Sub
End Class
