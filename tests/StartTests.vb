''' <summary>
''' The first start: the dialog that Load shows until ServerDetail.txt exists, and Connect.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub FirstStartSavesTheDetailsThatConnectOpens()
        ' Without ServerDetail.txt, Load shows the dialog, so deleting the file turns this into a
        ' first start even after other tests have written one.
        File.Delete(Application.StartupPath & "\ServerDetail.txt")
        ' Fills and saves the dialog once Load shows it.
        Dim lTimer As New System.Windows.Forms.Timer With {.Interval = 200}
        ' The handler polls every 200 ms and stops the timer at the first ServerDetails it finds,
        ' so the dialog is filled and saved only once.
        AddHandler lTimer.Tick, Sub()
                                    For Each lOpen In Application.OpenForms
                                        Dim lDialog = TryCast(lOpen, ServerDetails)
                                        If lDialog Is Nothing Then Continue For
                                        lTimer.Stop()
                                        lDialog.txtServer.Text = "127.0.0.1"
                                        lDialog.txtDatabase.Text = "erp"
                                        lDialog.txtUserID.Text = "erp"
                                        lDialog.txtPassword.Text = "erp"
                                        lDialog.txtInterval.Text = "2"
                                        lDialog.txtBranchCode.Text = "B01"
                                        lDialog.btnSave.PerformClick()
                                        Exit For
                                    Next
                                End Sub
        lTimer.Start()
        Dim lForm = OpenForm()
        ' Stopping the form's timer keeps a scheduled upload from starting while the assertions
        ' run.
        lForm.TimerAPI.Stop()
        ' The six lines must come back in the order Connect reads them: server, database, user ID,
        ' password, interval and branch code.
        Assert.Equal({"127.0.0.1", "erp", "erp", "erp", "2", "B01"}, File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt"))
        Assert.Equal(ConnectionState.Open, db.State)
        Assert.Equal("B01", gBranchCode)
        Assert.True(lForm.lblGreen.Visible)
        Assert.Equal("Connected", lForm.Label2.Text)
        Assert.Equal("Connection Established for Synchronization ! ", lForm.NotifyIconAPI.BalloonTipText)
    End Sub

    <Fact>
    Public Sub ConnectFailsOnAWrongPassword()
        ' The details match those in Support's UseServer except for the password, so Connect's
        ' False comes from the failed db.Open, which it catches rather than throwing.
        File.WriteAllLines(Application.StartupPath & "\ServerDetail.txt", {"127.0.0.1", "erp", "erp", "wrong", "1", "B01"})
        Assert.False(Connect())
    End Sub
End Class
