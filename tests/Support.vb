''' <summary>
''' What the tests share: the server details, the ERP rows, the form as Sub Main creates it, and
''' what the platform stand-in received. stubs/start must be running.
''' </summary>
Public Module Support
    ' Where the platform stand-in writes what it holds (stubs/start's PLATFORM_DATA).
    Public ReadOnly PlatformData As String = If(Environ("PLATFORM_DATA") = "", "/tmp/csquare-platform", Environ("PLATFORM_DATA"))
    ' The program's folder, where the runner runs too: the form keeps ErrLog there.
    Public ReadOnly ProgramFolder As String = Application.StartupPath

    ''' <summary>
    ''' Writes ServerDetail.txt for the stand-ins where the form reads it and connects, so that gda
    ''' runs the statements that follow it.
    ''' </summary>
    Public Sub UseServer(lBranchCode As String)
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", {"127.0.0.1", "erp", "erp", "erp", "1", lBranchCode})
        Assert.True(Connect())
    End Sub

    ''' <summary>
    ''' Empties the ERP tables, then makes the test's own rows.
    ''' </summary>
    Public Sub Seed(ParamArray lStatements As String())
        For Each lTable In {"item", "company", "CompanyGroup", "Salt", "rack", "FIFO", "acm", "master", "acmextra", "control", "ModuleName"}
            gda.InsertUpdateDeleteRecord("delete from " & lTable, 0)
        Next
        For Each lStatement In lStatements
            gda.InsertUpdateDeleteRecord(lStatement, 0)
        Next
        If Directory.Exists(Path.Combine(ProgramFolder, "ErrLog")) Then Directory.Delete(Path.Combine(ProgramFolder, "ErrLog"), True)
    End Sub

    ' Pumps the form's messages until lDone holds; False when the seconds run out.
    Public Function WaitFor(lDone As Func(Of Boolean), Optional lSeconds As Integer = 60) As Boolean
        Dim lEnd = Now.AddSeconds(lSeconds)
        While Not lDone() AndAlso Now < lEnd
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Return lDone()
    End Function

    ''' <summary>
    ''' Shows a new form as Sub Main does. The tests never close it: closing kills the process of
    ''' the program's name, here the test runner.
    ''' </summary>
    Public Function OpenForm() As frmExportData
        Dim lForm As New frmExportData
        ' Its tray icon is left to the runner's exit, when Mono's X connection is already gone.
        GC.SuppressFinalize(lForm.NotifyIconAPI)
        lForm.Show()
        Return lForm
    End Function

    ''' <summary>
    ''' Starts a run with a click on lStart (Nothing: the timer starts it), calls lDuring as the run
    ''' goes, waits for its end and stops the timer.
    ''' </summary>
    Public Sub RunUpload(lForm As frmExportData, Optional lStart As Button = Nothing, Optional lDuring As Action = Nothing)
        Dim lDone = False
        Dim lHandler As RunWorkerCompletedEventHandler = Sub() lDone = True
        AddHandler lForm.BackgroundWorker1.RunWorkerCompleted, lHandler
        If lStart IsNot Nothing Then lStart.PerformClick()
        If lDuring IsNot Nothing Then lDuring()
        Assert.True(WaitFor(Function() lDone))
        RemoveHandler lForm.BackgroundWorker1.RunWorkerCompleted, lHandler
        lForm.TimerAPI.Stop()
    End Sub

    ' What the platform stand-in holds for a branch code and type.
    Public Function Received(lBranchCode As String, lType As String) As JArray
        Return JArray.Parse(File.ReadAllText(Path.Combine(PlatformData, lBranchCode & "_" & lType & ".json")))
    End Function

    Public Function ErrLog(lFile As String) As String
        Return Path.Combine(ProgramFolder, "ErrLog", lFile)
    End Function

    ' The program started as its own process, as the README's start command does.
    Public Function StartProgram() As Process
        Return Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(ProgramFolder, "ItemCustUploadCSquare.exe") & """") With {.UseShellExecute = False})
    End Function

    ' Runs xdotool and returns the first line it prints.
    Public Function XDoTool(lArguments As String) As String
        Using lProcess = Process.Start(New ProcessStartInfo("xdotool", lArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            Dim lOutput = lProcess.StandardOutput.ReadToEnd()
            lProcess.WaitForExit()
            Return lOutput.Split(ControlChars.Lf).First().Trim()
        End Using
    End Function
End Module
