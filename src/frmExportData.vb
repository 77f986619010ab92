' Runs as a tray form that sends item, customer and stock records from the database to a remote
' web API as JSON, on a timer or from the Sync and Full Upload buttons. Load checks the setup,
' builds the endpoint URLs and starts TimerAPI. Each tick starts BackgroundWorker1, whose DoWork
' uploads items, then customers, then stock, calling GetLastUpdatedDate before each. Every upload
' copies source rows into a zzTmp table, replaces punctuation with backticks, and sends pages
' keyed on a rising code or Recid. The request helpers share mStrResponse and mStatusCode, which
' CheckStatusErr reads after each call to decide whether to write a file under ErrLog.
Imports System.Data.SqlClient
Imports System.Net
Imports System.IO
Imports System.Text
Imports System.ComponentModel
Imports Newtonsoft.Json.Linq
Imports System.Web.Script.Serialization
Imports System.Windows.Forms
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Math
Public Class frmExportData
    ''' <summary>
    ''' Value of the TRADENAME row in ModuleName, read in DoWork before CreateCustomer; its first
    ''' seven characters decide whether customers are filtered by branch.
    ''' </summary>
    Dim mTradename As String
    ''' <summary>
    ''' Sync period in milliseconds, set once in Load from gInterval hours; CreateItems and
    ''' CreateCustomer copy it into TimerAPI.Interval.
    ''' </summary>
    Dim mInterval As Integer
    Dim mStrsql As String
    ''' <summary>
    ''' One reader field serves every query on the worker thread; each use is closed before the next
    ''' GetRecords call reassigns it, and the early exits inside the upload loops close it first.
    ''' </summary>
    Dim dr As SqlDataReader
    Dim mJsonStr As String
    ''' <summary>
    ''' Body of the most recent request, shared by methodRequest and methodRequestGet; when a call
    ''' fails to read a body, the text from the earlier call stays here and is returned again.
    ''' </summary>
    Dim mStrResponse As String
    ''' <summary>
    ''' Numeric HTTP status set only by methodRequest; CheckStatusErr tests it and the error file
    ''' names include it.
    ''' </summary>
    Dim mStatusCode As Integer
    Dim mResError As Boolean
    ''' <summary>
    ''' Set by ProgramStop; RunWorkerCompleted skips re-enabling TimerAPI while it is True and then
    ''' clears it.
    ''' </summary>
    Dim mError As Boolean
    ''' <summary>
    ''' Set by the Full Upload button and cleared at the end of each DoWork pass.
    ''' </summary>
    Dim mFullUpload As Boolean = False
    ''' <summary>
    ''' Base URLs for uploads and for the last-date query, both ending with the branch code; Load
    ''' builds them.
    ''' </summary>
    Dim murl, murldt As String
    ''' <summary>
    ''' Row buffer for one customer page; CreateTable replaces it with a new table on each
    ''' CreateCustomer run.
    ''' </summary>
    Dim mdt As New DataTable()
    Dim mUrlCustomerCreate, mUrlItemCreate, mUrlItemStock As String
    ''' <summary>
    ''' mLastUpdatedDate holds the server's last date as dd-MMM-yyyy; mBranchcode comes from the
    ''' control table and feeds the customer branch filter.
    ''' </summary>
    Dim mLastUpdatedDate, mBranchcode As String

    ''' <summary>
    ''' Treats the network as up only when a stream to gCheckUrl opens; any exception gives False.
    ''' Nothing is read, and the Using blocks close the stream at once.
    ''' </summary>
    Public Function CheckForInternetConnection() As Boolean
        Try
            Using client = New WebClient()
                Using stream = client.OpenRead(gCheckUrl)
                    Return True
                End Using
            End Using
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends reqString as a UTF-8 JSON body with the given verb and returns the response body, also
    ''' storing it in mStrResponse and the status in mStatusCode. An HTTP error status arrives as a
    ''' WebException, so the catch reads the error body and status the same way and sets mResError.
    ''' Callers tell success from failure through CheckStatusErr, not through an exception.
    ''' </summary>
    Public Function methodRequest(ByVal url As String, ByVal reqString As String, Optional ByVal lReqMethod As String = "POST") As String
        Dim request As HttpWebRequest = WebRequest.Create(url)
        request.Method = lReqMethod
        request.ContentType = "application/json"
        request.UserAgent = "Mozilla/5.0 (Windows NT 6.1; WOW64) AppleWebKit/537.36 (KHTML, like Gecko) Chrome/43.0.2357.134 Safari/537.36"
        request.KeepAlive = True
        ' ContentLength must be the byte count, not the character count, because a non-ASCII
        ' character such as é takes two bytes in UTF-8.
        Dim sendString As Byte() = Encoding.UTF8.GetBytes(reqString)
        request.ContentLength = sendString.Length
        Using requestStream As Stream = request.GetRequestStream()
            requestStream.Write(sendString, 0, sendString.Length)
        End Using
        If IsDBNull(request) Then
            Throw New ArgumentNullException("request")
        Else
            Try
                ' GetResponse is where the request actually goes out and the call waits for the
                ' server.
                Using Response As WebResponse = request.GetResponse
                    ' A 200 OK reply stores 200 here, which CheckStatusErr treats as success.
                    mStatusCode = CType(CType(Response, HttpWebResponse).StatusCode, Integer)
                    Dim sr As New StreamReader(Response.GetResponseStream())
                    ' If reading the body fails, the exception is swallowed and mStrResponse keeps
                    ' the previous call's text.
                    Try
                        mStrResponse = sr.ReadToEnd
                    Catch ex As Exception
                    Finally
                        sr.Close()
                    End Try
                End Using
            Catch ex As WebException
                ' A 404 reply lands here and stores 404, which CheckStatusErr then reports as an
                ' error.
                mStatusCode = CType(CType(ex.Response, HttpWebResponse).StatusCode, Integer)
                mResError = True
                Dim sr As New StreamReader(ex.Response.GetResponseStream())
                Try
                    mStrResponse = sr.ReadToEnd
                Catch eex As Exception
                Finally
                    sr.Close()
                End Try
            Catch ex As Exception
            End Try
            ' After an exception other than WebException, both shared fields keep their earlier
            ' values, so the caller sees the previous response and status.
            Return mStrResponse
        End If
    End Function

    ''' <summary>
    ''' Downloads url as a string into mStrResponse. It leaves mStatusCode and mResError unchanged,
    ''' and on a WebException it returns whatever mStrResponse already held.
    ''' </summary>
    Public Function methodRequestGet(ByVal url As String) As String
        Try
            Dim wclient As New WebClient()
            mStrResponse = wclient.DownloadString(url)
        Catch ex As WebException

        End Try
        Return mStrResponse
    End Function

    Private Sub frmExportData_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The first activation sends the form to the tray through the Resize handler. Later ones,
        ' from the tray icon or ProgramStop, leave it shown.
        RemoveHandler Activated, AddressOf frmExportData_Activated
        WindowState = FormWindowState.Minimized
        frmExportData_Resize(sender, e)
    End Sub

    ''' <summary>
    ''' When the form is disposed, this stops the worker and drops the two upload temp tables; each
    ''' drop has its own Try, so a missing table does not stop the other. zzTmpC2Fifo is not dropped
    ''' here; UpdateItemStock drops it itself at the start of each run.
    ''' </summary>
    Private Sub frmExportData_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
        If db.State = ConnectionState.Open Then
            db.Close()
        End If
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpitemuploadCSquare", 0)
        Catch ex As Exception
        End Try
        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpcustomeruploadCSquare", 0)
        Catch ex As Exception
        End Try

        Me.Close()

    End Sub

    ''' <summary>
    ''' Closing the form ends the process: the lookup always finds at least this process, so the
    ''' Kill branch runs whenever GetProcessesByName succeeds.
    ''' </summary>
    Private Sub frmExportData_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try

            Dim processes As Process()
            ' The list includes this process and any other running copy; only this one is killed.
            processes = Process.GetProcessesByName(gAppName)
            If processes.Length > 0 Then
                Process.GetCurrentProcess.Kill()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors. Load installs
    ''' it on ServicePointManager, so it applies to every HTTPS request in the process, including
    ''' WebClient calls.
    ''' </summary>
    Public Shared Function ValidateRemoteCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return sslPolicyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Startup: sets up the tray menu, refuses a second instance, waits for the server settings
    ''' file, connects, checks the branch code and the network, then builds URLs and starts the
    ''' timer. The branch-code and network checks return before TimerAPI starts, so no timed sync
    ''' runs after either of them fails.
    ''' </summary>
    Private Sub frmExportData_Load(sender As Object, e As EventArgs) Handles Me.Load
        Dim mContextMenu As New ContextMenu
        Dim mMenuItem = New MenuItem("Close")
        ' The tray menu's Close item reuses the Close button handler.
        AddHandler mMenuItem.Click, AddressOf btnClose_Click
        mContextMenu.MenuItems.Add(mMenuItem)
        NotifyIconAPI.ContextMenu = mContextMenu

        Try
            ' gAppName, the running process name, is used for the instance check, the window
            ' title, the tray text and FormClosing.
            gAppName = Process.GetCurrentProcess.ProcessName
            Me.Text = gAppName

            Dim processes As Process()
            processes = Process.GetProcessesByName(gAppName)
            ' More than one process with this name means another copy is running; closing this
            ' form triggers FormClosing, which kills this process.
            If processes.Length > 1 Then
                Me.Close()
            End If


        Catch ex As Exception
        End Try
        ' The ServerDetails dialog keeps reopening until ServerDetail.txt exists in the startup
        ' folder, so dismissing it without that file shows it again.
        Do While Not System.IO.File.Exists(Application.StartupPath & "\ServerDetail.txt")
            ServerDetails.ShowDialog()
        Loop

        If Connect() Then
            ' gInterval is in hours: 2 gives 2 × 3,600,000 = 7,200,000 ms. At 597 hours the
            ' product passes 2,147,483,647 and no longer fits in an Integer.
            mInterval = gInterval * 3600000
        Else
            MessageBox.Show("Failed Database Connectivity!!", "DorreTra")
            Application.Exit()
        End If
        ' With an empty branch code the form closes, which through FormClosing ends the process.
        If gBranchCode = "" Then
            btnClose_Click(Nothing, Nothing)
            Exit Sub
        End If

        If Not CheckForInternetConnection() Then
            ' mStatusCode is still zero in this message because no request has run yet.
            Switch(False, "No Internet Connectivity !!! Try later !")
            ShowNotify("Please Check Internet !!! ErrorCode=" & mStatusCode.ToString)
            Exit Sub
        End If
        ' The callback is installed before any HTTPS request so that the first request already
        ' uses it.
        System.Net.ServicePointManager.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(AddressOf frmExportData.ValidateRemoteCertificate)
        murldt = gApiUrl & "/backend/web/lclo/getldate?idx=100&res_format=1&c2code=" & gBranchCode
        murl = gApiUrl & "/backend/web/lclo/upload?idx=100&res_format=1&c2code=" & gBranchCode
        ' The item, stock and customer upload URLs differ only in the type parameter added to
        ' murl.
        mUrlItemCreate = murl & "&type=item&provider=ES"
        mUrlItemStock = murl & "&type=stock&provider=ES"
        mUrlCustomerCreate = murl & "&type=customer&provider=ES"
        Switch(True)
        ShowNotify("Connection Established for Synchronization ! ")

        ' The first tick fires five seconds after load; CreateItems and CreateCustomer then set
        ' the interval to mInterval, so later ticks follow the configured period.
        TimerAPI.Interval = 5000
        TimerAPI.Start()

        ' With this check off, the worker thread can set button cursors and TimerAPI without
        ' WinForms raising a cross-thread exception.
        Control.CheckForIllegalCrossThreadCalls = False

    End Sub

    ''' <summary>
    ''' Minimizing hides the form so it lives only in the tray, with a balloon; any other window
    ''' state hides the tray icon.
    ''' </summary>
    Private Sub frmExportData_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If Me.WindowState = FormWindowState.Minimized Then
            ShowNotify(gAppName & " CSquare Minimized.")
            Me.Hide()
        Else
            NotifyIconAPI.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' The icon is made visible first because a balloon tip only shows on a visible tray icon;
    ''' 25000 ms is the requested display time.
    ''' </summary>
    Public Sub ShowNotify(ByVal Msg As String)
        NotifyIconAPI.Visible = True
        NotifyIconAPI.BalloonTipTitle = gAppName & " CSquare"
        NotifyIconAPI.BalloonTipText = Msg
        NotifyIconAPI.Text = gAppName
        NotifyIconAPI.ShowBalloonTip(25000)
    End Sub

    ''' <summary>
    ''' Returns True for any status of 400 or above and False otherwise, including the initial 0 and
    ''' all 2xx and 3xx codes. The listed cases 401 to 412 are also caught by the greater-than test,
    ''' so the Select only adds 400. Example: 200 gives False, 400 True, 500 True.
    ''' </summary>
    Public Function CheckStatusErr() As Boolean
        Select Case mStatusCode
            Case 400
                CheckStatusErr = True
            Case 401
                CheckStatusErr = True
            Case 403
                CheckStatusErr = True
            Case 404
                CheckStatusErr = True
            Case 405
                CheckStatusErr = True
            Case 412
                CheckStatusErr = True
        End Select
        If mStatusCode > 400 Then
            CheckStatusErr = True
        End If
    End Function

    ''' <summary>
    ''' Has the same signature as Switch, so Invoke can call Switch back on the UI thread.
    ''' </summary>
    Private Delegate Sub SwitchDelegate(ByVal lConnected As Boolean, ByVal lMessage As String)

    ''' <summary>
    ''' Shows the connection state: the red label and lMessage when disconnected, the green label
    ''' and "Connected" otherwise. Load and ProgramStop call it.
    ''' </summary>
    Protected Sub Switch(ByVal lConnected As Boolean, Optional ByVal lMessage As String = "")

        ' InvokeRequired compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.lblGreen.InvokeRequired Then
            Me.lblGreen.Invoke(New SwitchDelegate(AddressOf Switch), lConnected, lMessage)
        End If
        If Me.lblRed.InvokeRequired Then
            Me.lblRed.Invoke(New SwitchDelegate(AddressOf Switch), lConnected, lMessage)
        End If
        If Me.Label2.InvokeRequired Then
            Me.Label2.Invoke(New SwitchDelegate(AddressOf Switch), lConnected, lMessage)
        End If

        If Not lConnected Then
            Me.lblRed.Visible = True
            Me.lblGreen.Visible = False
            Me.Label2.Text = lMessage
        Else
            Me.lblRed.Visible = False
            Me.lblGreen.Visible = True
            Me.Label2.Text = "Connected"
        End If

    End Sub

    Public Delegate Sub ProgramStopDel(lMessage As String)

    ''' <summary>
    ''' Halts automatic syncing and brings the form back: stops the timer, asks the worker to
    ''' cancel, hides the progress bar and restores the window.
    ''' </summary>
    Public Sub ProgramStop(Optional ByVal lMessage As String = "")
        ' mError is set before any marshalling so RunWorkerCompleted sees it and does not
        ' re-enable TimerAPI.
        mError = True
        If Me.InvokeRequired Then
            Me.Invoke(New ProgramStopDel(AddressOf ProgramStop), lMessage)
        End If
        WindowState = FormWindowState.Normal
        Switch(False, lMessage)
        TimerAPI.Stop()
        BackgroundWorker1.CancelAsync()
        BackgroundWorker1.Dispose()
        ProgressBar1.Value = 0
        ProgressBar1.Visible = False
        Me.Show()
        Me.BringToFront()
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub btnMinimize_Click(sender As Object, e As EventArgs) Handles btnMinimize.Click
        WindowState = FormWindowState.Minimized
    End Sub

    ''' <summary>
    ''' Both double-click handlers run on one double click; only the mouse one also restores the
    ''' window from Minimized.
    ''' </summary>
    Private Sub NotifyIconAPI_DoubleClick(sender As Object, e As EventArgs) Handles NotifyIconAPI.DoubleClick
        Me.Show()
        Me.BringToFront()
    End Sub

    Private Sub NotifyIconAPI_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles NotifyIconAPI.MouseDoubleClick
        Me.Show()
        WindowState = FormWindowState.Normal
        Me.BringToFront()
    End Sub
    Private Sub btnSync_Click(sender As Object, e As EventArgs) Handles btnSync.Click
        ' RunWorkerAsync throws InvalidOperationException while the worker is running, so a busy
        ' worker makes the click do nothing.
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub
    Private Sub btnFullUpload_Click(sender As Object, e As EventArgs) Handles btnFullUpload.Click
        ' The flag is set even when the worker is busy; DoWork clears it when its pass ends.
        mFullUpload = True
        If Not BackgroundWorker1.IsBusy Then
            btnFullUpload.Cursor = Cursors.WaitCursor
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' One sync pass: items, then customers, then stock, each preceded by GetLastUpdatedDate for
    ''' its type. The branch code and trade name are read between items and customers because
    ''' CreateCustomer's branch filter needs both. TimerAPI stays disabled for the whole pass and
    ''' RunWorkerCompleted turns it back on.
    ''' </summary>
    Private Sub BackgroundWorker1_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker1.DoWork
        TimerAPI.Enabled = False

        GetLastUpdatedDate("Item")
        CreateItems()

        ' Only the first row is used; if the table is empty, mBranchcode keeps its value from the
        ' last pass.
        dr = gda.GetRecords("select BranchCode from control")
        If dr.HasRows Then
            dr.Read()
            mBranchcode = dr.Item("BranchCode")
        End If
        dr.Close()

        ' As above, an empty result leaves mTradename unchanged from the previous pass.
        dr = gda.GetRecords("select * from ModuleName where mCaption = 'TRADENAME'")
        If dr.HasRows Then
            dr.Read()
            mTradename = dr.Item("mValue")
        End If
        dr.Close()

        GetLastUpdatedDate("Customer")
        CreateCustomer()

        GetLastUpdatedDate("Stock")
        UpdateItemStock()

        mFullUpload = False
        If db.State = ConnectionState.Open Then
            db.Close()
        End If
    End Sub

    ''' <summary>
    ''' Asks the server for the last date it holds for one record type and stores it in
    ''' mLastUpdatedDate. When the network check fails it returns at once, and mLastUpdatedDate
    ''' keeps its previous value.
    ''' </summary>
    Private Sub GetLastUpdatedDate(ByVal lFlag As String)
        Dim lrurlDt As String = ""
        Try
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If

        Catch ex As Exception
        End Try
        If lFlag = "Item" Then
            lrurlDt = murldt & "&type=item&provider=ES"
        ElseIf lFlag = "Stock" Then
            lrurlDt = murldt & "&type=stock&provider=ES"
        ElseIf lFlag = "Customer" Then
            ' Same query parameters as the other two types, only in a different order.
            lrurlDt = murldt & "&provider=ES&type=customer"
        End If
        Try
            mStrResponse = methodRequestGet(lrurlDt)
            ' mStatusCode is not set by methodRequestGet, so this test sees the status left by the
            ' latest methodRequest call.
            If CheckStatusErr() Then
                CreateTextFile("Errlog_DtStart_" & mStatusCode.ToString & ".txt", mStrResponse)
                btnSync.Cursor = Cursors.Default
                Exit Sub
            End If

            Dim obj As JToken = JToken.Parse(mStrResponse)
            mLastUpdatedDate = obj.SelectToken("response.result.lDate")
            ' A reply without response.result.lDate gives Nothing, which falls back to
            ' 01-Jan-1900.
            If mLastUpdatedDate Is Nothing Then
                mLastUpdatedDate = "01-Jan-1900"
            Else
                ' Both CDate parsing and the MMM month abbreviation follow the current culture.
                mLastUpdatedDate = Format$(CDate(mLastUpdatedDate), "dd-MMM-yyyy")
            End If
            obj = Nothing
        Catch ex As Exception
            CreateTextFile("Errlog_DtEnd_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Uploads current stock per item batch in pages of 500 to mUrlItemStock. It rebuilds
    ''' zzTmpC2Fifo from FIFO rows with a nonzero balance and numbers the rows with an identity
    ''' column. The first HTTP error is logged and ends the upload, so later pages wait for the next
    ''' pass.
    ''' </summary>
    Private Sub UpdateItemStock()
        Dim mPagingCount As Integer = 500
        Dim mTotalRecord, mPageCount As Integer
        Dim mBatch, LTime As String
        Dim mLastRecid As Integer = 0
        Dim mBalQty As String
        Dim mExpiry, mMrp, mPtr As String
        Dim mCode As Object
        Try
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If

        Catch ex As Exception
            CreateTextFile("Errlog_Stock_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try
        Try
            ' The drop fails when the table does not exist yet; that error is ignored so SELECT
            ' INTO can create it fresh.
            gda.InsertUpdateDeleteRecord("drop table zzTmpC2Fifo", 0)
        Catch ex As Exception
        End Try
        ' Grouping uses the raw expiry, mrp and Srate values; only the output is converted, with
        ' BQty summed as a whole number and mrp and srate to two decimal places.
        gda.InsertUpdateDeleteRecord("select itemc,batch,sum(convert(decimal(18,0),BQty)) as BQty,Expiry,convert(decimal(18,2),mrp) as mrp,convert(decimal(18,2),srate) as srate into zzTmpC2Fifo from FIFO with (nolock) where BQty <> 0  group by itemc,batch,Expiry,mrp,Srate ", 0)
        gda.InsertUpdateDeleteRecord("update zzTmpC2Fifo set batch = REPLACE(REPLACE(batch,'""','`'),'\','`')", 0)
        mTotalRecord = gda.GetRecordsCount("select Count(*) from zzTmpC2Fifo")
        ' Page count is rounded up: 1201 rows gives 2.402, stored as 2, which is below 2.402, so 3
        ' pages. 1300 rows gives 2.6, rounded to 3 on assignment, and 3 is not below 2.6, so it
        ' stays 3.
        mPageCount = mTotalRecord / mPagingCount
        If mPageCount < mTotalRecord / mPagingCount Then
            mPageCount = mPageCount + 1
        End If
        mCode = 0
        ' With no rows, the identity column is never added and nothing is sent.
        If mTotalRecord = 0 Then
            Exit Sub
        End If
        ' The identity column is added after SELECT INTO, so Recid numbers the rows from 1.
        ' mLastRecid keeps the last Recid read, and each page asks for Recid above it. That keeps
        ' pages from overlapping.
        gda.InsertUpdateDeleteRecord("alter table zzTmpC2Fifo add Recid integer identity", 0)
        Try
            ' This first call passes the page count rather than a percentage; ProgressChanged
            ' shows 1 for any count above 100.
            BackgroundWorker1.ReportProgress(mPageCount)
            For i As Integer = 1 To mPageCount

                ' Page i of n reports 100 / n × i, converted to Integer: with 3 pages that is 33,
                ' 67, then 100.
                BackgroundWorker1.ReportProgress(100.0 / mPageCount * i)
                mStrsql = "select Top " & mPagingCount & " Recid,itemc as code,batch,BQty,Expiry,mrp,srate from zzTmpC2Fifo where Recid >" & mLastRecid & " order by Recid"
                mJsonStr = ""

                dr = gda.GetRecords(mStrsql)
                If dr.HasRows Then
                    While dr.Read
                        mCode = dr("code").ToString
                        mBatch = dr("batch").ToString
                        mBalQty = dr("BQty").ToString
                        If dr("expiry").ToString <> "" Then
                            ' Expiry is read as text whose first two characters are the month and
                            ' last two the year after 2000, so a value shaped MM/YY becomes
                            ' 20YY-MM-01; the day is always 01.
                            mExpiry = "20" & Strings.Right(CStr(dr("expiry")), 2) & "-" & Strings.Left(CStr(dr("expiry")), 2) & "-01"
                        Else
                            mExpiry = ""
                        End If
                        ' A null rate is sent as 0 rather than as an empty string.
                        mMrp = IIf(IsDBNull(dr("mrp")), 0, dr("mrp")).ToString.Trim
                        mPtr = IIf(IsDBNull(dr("srate")), 0, dr("srate")).ToString.Trim
                        ' Each row carries the local time one day back as its ltime.
                        LTime = Format(Now.AddDays(-1), "yyyy-MM-dd HH:mm:ss")
                        mLastRecid = dr("Recid").ToString

                        ' Values are placed into the JSON text without escaping. A double quote or
                        ' backslash in a value would break the payload. This is why the batch
                        ' column in the temp table has those characters replaced with a backtick
                        ' first.
                        mJsonStr = mJsonStr & "{""itmCode"": """ & mCode & """,""batchNo"": """ & mBatch & """,""balQty"": """ & mBalQty & """,""expDate"": """ & mExpiry & """,""mrp"": """ & mMrp & """,""ptr"": """ & mPtr & """,""ltime"": """ & LTime & """},"
                    End While
                    If mJsonStr <> "" Then
                        ' The trailing comma is dropped, so "{a},{b}," becomes "{a},{b}" before it
                        ' is wrapped in stkList.
                        mJsonStr = Strings.Left(mJsonStr, Len(mJsonStr) - 1)
                        mJsonStr = "{""stkList"": [ " & mJsonStr & " ]}"

                        mStrResponse = methodRequest(mUrlItemStock, mJsonStr, "POST")

                        ' On an HTTP error the reader is closed before leaving, since the Exit Sub
                        ' skips the Close after the loop body.
                        If CheckStatusErr() Then
                            CreateTextFile("Errlog_Stock_" & mStatusCode.ToString & ".txt", mStrResponse)
                            dr.Close()
                            Exit Sub
                        End If
                    End If
                End If
                dr.Close()
            Next
        Catch ex As Exception
            CreateTextFile("Errlog_Stock_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Uploads the whole item table in pages of 500 ordered by code. It copies item into
    ''' zzTmpitemuploadCSquare and replaces a fixed set of punctuation in name, trimname, pack, pic,
    ''' compname and Barcode with backticks. Each page then joins company, company group, up to six
    ''' salts and rack, builds one JSON object per item and posts the list. Unlike the stock and
    ''' customer uploads, an HTTP error here is logged and the loop moves on to the next page.
    ''' </summary>
    Private Sub CreateItems()
        Dim mPagingCount As Integer = 500
        Dim mTotalRecord, mPageCount As Integer
        Dim mItemC As Object
        Dim mTrimname, mUnit, mClqty, mMinQty, mMaxQty As String
        Dim mMrp As String
        Dim mActiveFlag As String
        Dim mSchemeParts, mScheme As String
        Dim mVDt As String
        Dim mContName, LDate, mVat, mDpcoFlag, mLockFlag As String
        Dim mGrp, mGroup, msubs, mLocation As String
        Dim mSrate As String
        Dim mCompName, mCompCode, mItemPic, mBoxC As String

        TimerAPI.Interval = mInterval

        Try
            ' A failed network check only writes a log file here; the upload still goes ahead.
            If Not CheckForInternetConnection() Then
                CreateTextFile("Errlog_Item.txt", "No Internet Connectivity !!!")
            End If
        Catch
        End Try

        ' Counting only codes above 0 matches the page filter, which starts from mItemC = 0.
        mTotalRecord = gda.GetRecordsCount("Select count(*) from item with (nolock) where code > 0 ")
        mPageCount = mTotalRecord / mPagingCount
        If mPageCount < mTotalRecord / mPagingCount Then
            mPageCount = mPageCount + 1
        End If
        mItemC = 0
        Try
            ' The old copy is dropped before the empty check, so a run with no items leaves no
            ' temp table behind.
            gda.InsertUpdateDeleteRecord("drop table zzTmpitemuploadCSquare", 0)
        Catch ex As Exception
        End Try
        If mTotalRecord = 0 Then
            Exit Sub
        End If

        Try

            gda.InsertUpdateDeleteRecord("select * into zzTmpitemuploadCSquare from item with (nolock)", 0)
            ' The name column's set leaves out * and #, which the other five columns also replace.
            mStrsql = "update zzTmpitemuploadCSquare set name = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Name,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'?','`'),'^','`'),'%','`'),'$','`'),'@','`'),'+','`'),'&','`'),'/','`'),'\','`'), " & _
           "trimname = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(trimname,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),'*','`'),';','`'),'?','`'),'^','`'),'%','`'),'$','`'),'#','`'),'@','`'),'+','`'),'&','`'),'/','`'),'\','`'), " & _
           "pack = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(pack,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),'*','`'),';','`'),'?','`'),'^','`'),'%','`'),'$','`'),'#','`'),'@','`'),'+','`'),'&','`'),'/','`'),'\','`'), " & _
           "pic = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(pic,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),'*','`'),';','`'),'?','`'),'^','`'),'%','`'),'$','`'),'#','`'),'@','`'),'+','`'),'&','`'),'/','`'),'\','`'), " & _
           "compname = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(compname,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),'*','`'),';','`'),'?','`'),'^','`'),'%','`'),'$','`'),'#','`'),'@','`'),'+','`'),'&','`'),'/','`'),'\','`'), " & _
           "Barcode = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(barcode,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),'*','`'),';','`'),'?','`'),'^','`'),'%','`'),'$','`'),'#','`'),'@','`'),'+','`'),'&','`'),'/','`'),'\','`')"
            gda.InsertUpdateDeleteRecord(mStrsql, 0)


            BackgroundWorker1.ReportProgress(mPageCount)
            For i As Integer = 1 To mPageCount

                BackgroundWorker1.ReportProgress(100.0 / mPageCount * i)
                mJsonStr = ""
                mScheme = ""
                ' The inner join to company skips items whose compcode has no company row. VAT 4
                ' is sent as 5.50 and 12.50 as 14.50; other rates pass through to two decimals.
                ' Scheme joins sscm1 and sscm2, for example 10 and 1 become "10 + 1", and both
                ' zero give an empty string. rackCode is the rack row followed by the item
                ' location.
                mStrsql = "select Top " & mPagingCount & " i.code,i.name,i.trimname,Convert(decimal(18,0),i.clqty) as clqty,i.Pack,i.Pic,i.Box,i.ItCase,i.unit," & _
                "i.Mrp,i.Srate,i.Flag,i.status,i.Margin,i.compname,i.minqty,i.maxqty,i.Substitute,cg.code as grpcode,cg.name as grpname,i.saltcode," & _
        " case when i.VAT = 4 then 5.50 else case when i.VAT = 12.50 then 14.50 else Convert(decimal(18,2),i.VAT) end end as VatPer,i.Barcode,i.compcode,i.vdt,isnull(s1.Name,'') as s1n,isnull(i.Strength,'') as Strength,isnull(s2.Name,'') as s2n,isnull(i.Strength1,'') as Strength1," & _
     " isnull(s3.Name,'') as s3n,isnull(i.Strength2,'') as Strength2,isnull(s4.Name,'') as s4n,isnull(i.Strength3,'') as Strength3,isnull(s5.Name,'') as s5n,isnull(i.Strength4,'') as Strength4,isnull(s6.Name,'') as s6n," & _
     " isnull(i.Strength5,'') as Strength5,case when i.sscm1 = 0 and i.sscm2 = 0 then '' else convert(varchar,i.sscm1) + ' + ' +  CONVERT(varchar,i.sscm2) end as Scheme,i.FDisp,r.row+i.location as rackCode,i.status " & _
     " from (((((zzTmpitemuploadCSquare i with (nolock) inner join company c with (nolock) on (i.compcode=c.code)" & _
     " left join CompanyGroup cg on (c.CompGroup=cg.code) left join Salt s1 with (nolock) on i.Saltcode=s1.code) left join Salt s2  with (nolock) on i.saltcode1=s2.code) left join Salt s3 with (nolock)" & _
     " on i.saltcode2=s3.code) left join Salt s4 with (nolock) on i.saltcode3=s4.code) left join Salt s5 with (nolock) on i.saltcode4=s5.code)" & _
    " left join rack r with (nolock) on r.rack=i.location left join Salt s6 with (nolock) on i.saltcode5=s6.code where i.code > " & mItemC & " order by i.code"

                dr = gda.GetRecords(mStrsql)
                If dr.HasRows Then
                    While dr.Read

                        ' The last code read becomes the lower bound for the next page, since the
                        ' query orders by code.
                        mItemC = dr("code").ToString

                        ' An item with status "*" is sent with "*" in front of its name.
                        If dr("status").ToString = "*" Then
                            mTrimname = "*" & dr("name").ToString
                        Else
                            mTrimname = dr("name").ToString
                        End If
                        mClqty = IIf(IsDBNull(dr("clqty")), 0, dr("clqty")).ToString.Trim
                        mUnit = IIf(IsDBNull(dr("Pack")), "", dr("Pack")).ToString.Trim
                        mMrp = IIf(IsDBNull(dr("mrp")), 0, dr("mrp")).ToString.Trim
                        mSrate = IIf(IsDBNull(dr("srate")), 0, dr("srate")).ToString.Trim
                        mActiveFlag = IIf(IsDBNull(dr("flag")), "", dr("flag")).ToString.Trim
                        mCompName = IIf(IsDBNull(dr("compname")), "", dr("compname")).ToString.Trim
                        mVat = IIf(IsDBNull(dr("VatPer")), 0, dr("VatPer")).ToString.Trim
                        mSchemeParts = IIf(IsDBNull(dr("Scheme")), "", dr("Scheme")).ToString.Trim
                        mCompCode = dr("compcode").ToString
                        mVDt = IIf(IsDBNull(dr("vdt")), "", dr("vdt")).ToString.Trim
                        ' The null check above runs on the trimmed text; only a non-empty value is
                        ' reparsed and sent as yyyy-MM-dd HH:mm:ss.
                        If mVDt <> "" Then mVDt = Format$(CDate(dr("vdt")), "yyyy-MM-dd HH:mm:ss")
                        mItemPic = IIf(IsDBNull(dr("Pic")), "", dr("Pic")).ToString.Trim
                        mBoxC = IIf(IsDBNull(dr("Box")), 0, dr("Box")).ToString.Trim
                        mMinQty = IIf(IsDBNull(dr("MinQty")), 0, dr("MinQty")).ToString.Trim
                        mMaxQty = IIf(IsDBNull(dr("MaxQty")), 0, dr("MaxQty")).ToString.Trim

                        LDate = Format(Now.AddDays(-1), "yyyy-MM-dd HH:mm:ss")
                        mGrp = IIf(IsDBNull(dr("grpcode")), 0, dr("grpcode")).ToString.Trim
                        ' The If operator is used instead of IIf because IIf evaluates both arms,
                        ' and NameFilter would then run on a DBNull value.
                        mGroup = If(IsDBNull(dr("grpname")), "", NameFilter(dr("grpname")))
                        msubs = IIf(IsDBNull(dr("Substitute")), "", dr("Substitute")).ToString.Trim
                        mLocation = IIf(IsDBNull(dr("rackCode")), "", dr("rackCode")).ToString.Trim
                        ' Both flags are always sent as "0".
                        mDpcoFlag = "0"
                        mLockFlag = "0"
                        ' The composition has one part per salt: s1n "A" with Strength "500mg" and
                        ' s2n "B" with an empty Strength1 gives "A [500mg]+B " plus a space for
                        ' each empty pair, trimmed to "A [500mg]+B".
                        mContName = IIf(IsDBNull(dr("s1n")), "", dr("s1n")) & " " & IIf(IsDBNull(dr("Strength")) Or dr("Strength") = "", "", "[" & dr("Strength") & "]")
                        mContName = mContName & _
                        IIf(IsDBNull(dr("s2n")) Or dr("s2n").ToString.Trim = "", "", "+" & dr("s2n")) & " " & _
                        IIf(IsDBNull(dr("Strength1")) Or dr("Strength1").ToString.Trim = "", "", "[" & dr("Strength1") & "]")
                        mContName = mContName & _
                        IIf(IsDBNull(dr("s3n")) Or dr("s3n").ToString.Trim = "", "", "+" & dr("s3n")) & " " & _
                        IIf(IsDBNull(dr("Strength2")) Or dr("Strength2").ToString.Trim = "", "", "[" & dr("Strength2") & "]")
                        mContName = mContName & _
                        IIf(IsDBNull(dr("s4n")) Or dr("s4n").ToString.Trim = "", "", "+" & dr("s4n")) & " " & _
                        IIf(IsDBNull(dr("Strength3")) Or dr("Strength3").ToString.Trim = "", "", "[" & dr("Strength3") & "]")
                        mContName = mContName & _
                        IIf(IsDBNull(dr("s5n")) Or dr("s5n").ToString.Trim = "", "", "+" & dr("s5n")) & " " & _
                        IIf(IsDBNull(dr("Strength4")) Or dr("Strength4").ToString.Trim = "", "", "[" & dr("Strength4") & "]")
                        mContName = mContName & _
                        IIf(IsDBNull(dr("s6n")) Or dr("s6n").ToString.Trim = "", "", "+" & dr("s6n")) & " " & _
                        IIf(IsDBNull(dr("Strength5")) Or dr("Strength5").ToString.Trim = "", "", "[" & dr("Strength5") & "]")
                        mContName = mContName.Trim



                        ' Values are inserted without escaping, like the stock payload; the
                        ' backtick replacements in the temp table and NameFilter keep quotes and
                        ' backslashes out of the text columns they cover.
                        mJsonStr = mJsonStr & "{""itmCode"": """ & mItemC & """,""itmName"": """ & mTrimname & """,""pkName"": """ & mItemPic & """,""pkUnit"": """ & mUnit & """,""mfacCode"": """ & mCompCode & """,""mfacName"": """ & mCompName & """,""mfacGrpCode"": """ & mGrp & _
                                              """,""mfacGrpName"": """ & mGroup & """,""activeFlag"":""" & mActiveFlag & """,""contCode"": """ & msubs & """,""contName"": """ & mContName & """,""mrp"": """ & mMrp & """,""ptr"": """ & mSrate & _
                                              """,""scheme"": """ & mSchemeParts & """,""balQty"": """ & mClqty & """,""createDate"": """ & mVDt & """,""lockFlag"": """ & mLockFlag & """,""taxRate"": """ & mVat & """,""qtyPerBox"": """ & mBoxC & _
                                              """,""minSaleQty"": """ & mMinQty & """,""maxSaleQty"": """ & mMaxQty & """,""ldate"": """ & LDate & """,""dpcoFlag"": """ & mDpcoFlag & """,""rackCode"": """ & mLocation & """},"

                    End While
                    If mJsonStr <> "" Then
                        mJsonStr = Strings.Left(mJsonStr, Len(mJsonStr) - 1)
                        mJsonStr = "{""itmList"": [ " & mJsonStr & " ]}"
                        mStrResponse = methodRequest(mUrlItemCreate, mJsonStr, "POST")
                        ' Each page's JSON is also written to ItemjsonFiles_i.txt, replacing the
                        ' file with the same page number from an earlier run.
                        CreateTextFile("ItemjsonFiles_" & i & ".txt", mJsonStr)
                        If CheckStatusErr() Then
                            CreateTextFile("Errlog_Item_" & mStatusCode.ToString & ".txt", mJsonStr & vbCrLf & mStrResponse)
                        End If
                    End If
                End If
                dr.Close()
            Next
        Catch ex As Exception
            CreateTextFile("Errlog_Item_" & mStatusCode.ToString & ".txt", ex.Message)
            btnFullUpload.Cursor = Cursors.Default
        End Try
        btnFullUpload.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Writes lErrMessage to ErrLog\lFileName under the application folder, creating the folder
    ''' first. WriteAllText replaces an existing file, so a later error with the same status
    ''' overwrites the earlier one: two 500 replies during a stock upload leave only the second in
    ''' Errlog_Stock_500.txt.
    ''' </summary>
    Private Sub CreateTextFile(lFileName As String, lErrMessage As String)
        If Not System.IO.Directory.Exists(My.Application.Info.DirectoryPath & "\" & "ErrLog") Then
            System.IO.Directory.CreateDirectory(My.Application.Info.DirectoryPath & "\" & "ErrLog")
        End If
        File.WriteAllText(My.Application.Info.DirectoryPath & "\" & "ErrLog" & "\" & lFileName, lErrMessage)
    End Sub

    ''' <summary>
    ''' Replaces each of 17 characters with a backtick and trims the result: "A&amp;B [X] " becomes
    ''' "A`B `X`".
    ''' </summary>
    Public Function NameFilter(lName As String) As String
        Dim InvalidCharacters As String() = New String() {"""", "\", "&", "+", "@", "#", "$", "%", "^", "?", ";", "*", "'", "{", "}", "[", "]"}
        For Each character As String In InvalidCharacters
            If (lName.Contains(character)) Then
                lName = Replace(lName, character, "`")
            End If
        Next
        Return lName.Trim
    End Function

    ''' <summary>
    ''' Replaces mdt with a new, empty table whose columns depend on lFlag; any other value leaves
    ''' the table with no columns. CreateCustomer fills rows by position, so the Customer column
    ''' order here must match its Rows.Add arguments, and through CreateJson the column names become
    ''' the JSON keys.
    ''' </summary>
    Private Sub CreateTable(ByVal lFlag As String)
        mdt = New System.Data.DataTable()
        If lFlag = "Customer" Then
            mdt.Columns.Add(New DataColumn("code", GetType(String)))
            mdt.Columns.Add(New DataColumn("name", GetType(String)))
            mdt.Columns.Add(New DataColumn("add1", GetType(String)))
            mdt.Columns.Add(New DataColumn("add2", GetType(String)))
            mdt.Columns.Add(New DataColumn("add3", GetType(String)))
            mdt.Columns.Add(New DataColumn("city", GetType(String)))
            mdt.Columns.Add(New DataColumn("smanCode", GetType(String)))
            mdt.Columns.Add(New DataColumn("smanName", GetType(String)))
            mdt.Columns.Add(New DataColumn("routeCode", GetType(String)))
            mdt.Columns.Add(New DataColumn("routeName", GetType(String)))
            mdt.Columns.Add(New DataColumn("custCatCode", GetType(String)))
            mdt.Columns.Add(New DataColumn("custCatName", GetType(String)))
            mdt.Columns.Add(New DataColumn("lockFlag", GetType(String)))
            mdt.Columns.Add(New DataColumn("discPer", GetType(String)))
            mdt.Columns.Add(New DataColumn("creditDays", GetType(String)))
            mdt.Columns.Add(New DataColumn("message", GetType(String)))
            mdt.Columns.Add(New DataColumn("phone1", GetType(String)))
            mdt.Columns.Add(New DataColumn("phone2", GetType(String)))
            mdt.Columns.Add(New DataColumn("mobile", GetType(String)))
            mdt.Columns.Add(New DataColumn("ldate", GetType(String)))
            mdt.Columns.Add(New DataColumn("createDate", GetType(String)))
            mdt.Columns.Add(New DataColumn("maxBillAmt", GetType(String)))
            mdt.Columns.Add(New DataColumn("maxItems", GetType(String)))
            mdt.Columns.Add(New DataColumn("creditLimit", GetType(String)))
            mdt.Columns.Add(New DataColumn("dl1", GetType(String)))
            mdt.Columns.Add(New DataColumn("dl2", GetType(String)))
            mdt.Columns.Add(New DataColumn("dl3", GetType(String)))
            mdt.Columns.Add(New DataColumn("stNo", GetType(String)))

        ElseIf lFlag = "Invoice" Then
            ' The Invoice layout has 21 string columns.
            mdt.Columns.Add(New DataColumn("itemCode", GetType(String)))
            mdt.Columns.Add(New DataColumn("itemName", GetType(String)))
            mdt.Columns.Add(New DataColumn("itemPackName", GetType(String)))
            mdt.Columns.Add(New DataColumn("batchNo", GetType(String)))
            mdt.Columns.Add(New DataColumn("expDate", GetType(String)))
            mdt.Columns.Add(New DataColumn("qty", GetType(String)))
            mdt.Columns.Add(New DataColumn("schemeQty", GetType(String)))
            mdt.Columns.Add(New DataColumn("schemeDisc", GetType(String)))
            mdt.Columns.Add(New DataColumn("schemePer", GetType(String)))
            mdt.Columns.Add(New DataColumn("discPer", GetType(String)))
            mdt.Columns.Add(New DataColumn("saleRate", GetType(String)))
            mdt.Columns.Add(New DataColumn("taxPer", GetType(String)))
            mdt.Columns.Add(New DataColumn("cstPer", GetType(String)))
            mdt.Columns.Add(New DataColumn("secSaleFlag", GetType(String)))
            mdt.Columns.Add(New DataColumn("cstSaleFlag", GetType(String)))
            mdt.Columns.Add(New DataColumn("taxOnMrpFlag", GetType(String)))
            mdt.Columns.Add(New DataColumn("mrpExcl", GetType(String)))
            mdt.Columns.Add(New DataColumn("mrpIncl", GetType(String)))
            mdt.Columns.Add(New DataColumn("taxOnSchFlag", GetType(String)))
            mdt.Columns.Add(New DataColumn("mfacCode", GetType(String)))
            mdt.Columns.Add(New DataColumn("mfacName", GetType(String)))
        End If
    End Sub

    ''' <summary>
    ''' Uploads acm rows with slcd 'CL' whose code is above a checkpoint, stored as Int1 of the
    ''' CSquareLastCustSync row in ModuleName. Matching rows are copied into
    ''' zzTmpcustomeruploadCSquare and sent in pages of 1000 through CreateJson, and after each
    ''' accepted page the checkpoint moves to that page's last code. The first HTTP error stops the
    ''' run and leaves the checkpoint at the last accepted page, so that page is sent again next
    ''' time. A row at or below the checkpoint is never sent again, even if it changes.
    ''' </summary>
    Private Sub CreateCustomer()
        Dim mCond As String

        Dim mTotalRecord, mPageCount As Integer

        Dim mLastcode As Long = 0

        TimerAPI.Interval = mInterval

        Dim mPagingCount As Integer = 1000

        Try
            If Not CheckForInternetConnection() Then
                Exit Sub
            End If
        Catch ex As Exception
            CreateTextFile("Errlog_Cust_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

        mStrsql = "select Int1 from modulename where mCaption = 'CSquareLastCustSync'"
        dr = gda.GetRecords(mStrsql)
        ' Read runs before HasRows; with no checkpoint row, mLastcode stays 0 and every matching
        ' row is sent.
        dr.Read()
        If dr.HasRows Then
            mLastcode = dr.Item(0)
        End If
        dr.Close()
        ' When mTradename starts with the seven-character prefix tested here, only rows for
        ' mBranchcode are included, with single quotes doubled for the SQL literal. Otherwise
        ' mCond is Nothing, which concatenates as an empty string.
        If Microsoft.VisualBasic.Left(mTradename, 7) = "CYNODEX" Then
            mCond = " and a.branchcode = '" & Replace(mBranchcode, "'", "''") & "'"
        End If
        ' The count uses the same checkpoint and branch filter as the copy below, so the page
        ' count matches the rows that get copied.
        mTotalRecord = gda.GetRecordsCount("Select count(*) from acm a with (nolock) where a.code > " & mLastcode & " and a.slcd = 'CL' " & mCond)
        mPageCount = mTotalRecord / mPagingCount

        If mPageCount < mTotalRecord / mPagingCount Then
            mPageCount = mPageCount + 1
        End If

        Try
            gda.InsertUpdateDeleteRecord("drop table zzTmpcustomeruploadCSquare", 0)
        Catch ex As Exception
        End Try

        If mTotalRecord = 0 Then
            Exit Sub
        End If

        Try
            ' Salesman, area and route names and codes come from master rows with slcd SM, AR and
            ' RT, and CustCat comes from acmextra.
            gda.InsertUpdateDeleteRecord("select a.*,m.name as sname,m.altercode as smancode,m1.altercode as areacode,m1.name as areaname,m2.altercode as routecode,m2.name as routename,ae.CustCat into zzTmpcustomeruploadCSquare from Acm a with (nolock)" & _
                                         " left join master m on(m.code = a.sman and m.slcd = 'SM') left join master m1 on (m1.code = a.area and m1.slcd = 'AR')" & _
                                         " left join master m2 on (m2.code = a.route and m2.slcd = 'RT') left join acmextra ae on (a.code = ae.code) where a.code > " & mLastcode & " and a.slcd = 'CL' " & mCond, 0)

            ' Unlike the item replacements, this set also turns single quotes ('''') into
            ' backticks.
            mStrsql = "update zzTmpcustomeruploadCSquare set name = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Name,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "altercode = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(altercode,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "address = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(address,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "address1 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(address1,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "address2 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(address2,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "flag = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(flag,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "telephone = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(telephone,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "telephone1 = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(telephone1,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "mobile = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(mobile,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "Remarks = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(Remarks,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "sname = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(sname,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "smancode = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(smancode,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "areacode = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(areacode,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "areaname = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(areaname,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "routecode = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(routecode,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "routename = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(routename,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "DLNO = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(DLNO,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "LSTNO = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(LSTNO,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "CSTNO = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(CSTNO,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`'), " & _
                      "TIN = REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(REPLACE(TIN,'""','`'),']','`'),'[','`'),'}','`'),'{','`'),';','`'),'%','`'),'\','`'),'''','`')"
            gda.InsertUpdateDeleteRecord(mStrsql, 0)

            CreateTable("Customer")
            BackgroundWorker1.ReportProgress(mPageCount)
            For i As Integer = 1 To mPageCount


                BackgroundWorker1.ReportProgress(100.0 / mPageCount * i)
                mJsonStr = ""

                ' The buffer is emptied for each page, so each payload holds only that page's
                ' rows.
                mdt.Rows.Clear()
                ' The alias city is the area name, and the page lower bound is mLastcode, which
                ' advances with each page.
                mStrsql = "select Top " & mPagingCount & " a.Code,a.altercode,a.Name,a.address,a.address1,a.address2,a.smancode,a.sname," & _
                               "a.areacode,a.areaname as city,a.routecode,a.routename,a.flag as lockflag,a.dis,a.CrLimitLock as creditdays,a.Remarks as message,a.telephone,a.telephone1,a.mobile," & _
                               "a.MaxInvAmt as maxbillamt,a.NOILimit as maxitems,a.crlimit as creditlimit, a.DLNO as dl1, a.LSTNO as dl2, a.CSTNO as dl3, a.TIN as stno," & _
                               "a.OpDate,m.altercode as custcatcode,m.name as custcatname from zzTmpcustomeruploadCSquare a" & _
                               " left join master m on (m.code = a.custcat and m.slcd = 'CC') " & _
                               " where a.code > " & mLastcode & " order by a.code"

                dr = gda.GetRecords(mStrsql)

                If dr.HasRows Then

                    While dr.Read

                        ' Values go in the column order of CreateTable("Customer"): altercode
                        ' lands in code, areaname in city and dis in discPer. ldate is the time of
                        ' the upload, unlike the one-day-back time used for items.
                        mdt.Rows.Add(IIf(IsDBNull(dr("Altercode")), "", dr("Altercode")).ToString.Trim, _
                                         dr("Name").ToString, _
                                         IIf(IsDBNull(dr("address")), "", dr("address")).ToString.Trim, _
                                         IIf(IsDBNull(dr("address1")), "", dr("address1")).ToString.Trim, _
                                         IIf(IsDBNull(dr("address2")), "", dr("address2")).ToString.Trim, _
                                         IIf(IsDBNull(dr("city")), "", dr("city")).ToString.Trim, _
                                         IIf(IsDBNull(dr("smancode")), "", dr("smancode")).ToString.Trim, _
                                         IIf(IsDBNull(dr("sname")), "", dr("sname")).ToString.Trim, _
                                         IIf(IsDBNull(dr("routecode")), "", dr("routecode")).ToString.Trim, _
                                         IIf(IsDBNull(dr("routename")), "", dr("routename")).ToString.Trim, _
                                         IIf(IsDBNull(dr("custcatcode")), "", dr("custcatcode")).ToString.Trim, _
                                         IIf(IsDBNull(dr("custcatname")), "", dr("custcatname")).ToString.Trim, _
                                         IIf(IsDBNull(dr("lockflag")), "", dr("lockflag")).ToString.Trim, _
                                         IIf(IsDBNull(dr("dis")), 0, dr("dis")).ToString.Trim, _
                                         IIf(IsDBNull(dr("creditdays")), 0, dr("creditdays")).ToString.Trim, _
                                         IIf(IsDBNull(dr("message")), "", dr("message")).ToString.Trim, _
                                         IIf(IsDBNull(dr("telephone")), "", dr("telephone")).ToString.Trim, _
                                         IIf(IsDBNull(dr("telephone1")), "", dr("telephone1")).ToString.Trim, _
                                         IIf(IsDBNull(dr("mobile")), "", dr("mobile")).ToString.Trim, _
                                         Format$(Now, "yyyy-MM-dd HH:mm:ss"), _
                                         IIf(IsDBNull(dr("OpDate")), "", dr("OpDate")).ToString.Trim, _
                                         IIf(IsDBNull(dr("maxbillamt")), 0, dr("maxbillamt")).ToString.Trim, _
                                         IIf(IsDBNull(dr("maxitems")), "", dr("maxitems")).ToString.Trim, _
                                         IIf(IsDBNull(dr("creditlimit")), "", dr("creditlimit")).ToString.Trim, _
                                         IIf(IsDBNull(dr("dl1")), "", dr("dl1")).ToString.Trim, _
                                         IIf(IsDBNull(dr("dl2")), "", dr("dl2")).ToString.Trim, _
                                         IIf(IsDBNull(dr("dl3")), "", dr("dl3")).ToString.Trim, _
                                         IIf(IsDBNull(dr("stno")), "", dr("stno")).ToString.Trim)

                        ' The acm code, not altercode, drives both the paging and the checkpoint.
                        mLastcode = dr("code").ToString

                    End While

                    mJsonStr = CreateJson(mdt)

                    If mJsonStr <> "" Then
                        ' CreateJson returns an array, so the body becomes {"custList": [ {...} ]
                        ' }.
                        mJsonStr = "{""custList"":  " & mJsonStr & " }"

                        mStrResponse = methodRequest(mUrlCustomerCreate, mJsonStr, "POST")
                        CreateTextFile("CustjsonFiles_" & i & ".txt", mJsonStr)
                        If CheckStatusErr() Then
                            CreateTextFile("Errlog_Cust_" & mStatusCode.ToString & ".txt", mJsonStr & vbCrLf & mStrResponse)
                            dr.Close()
                            Exit Sub
                        Else
                            ' The delete-then-insert leaves a single checkpoint row; a page that
                            ' ends at code 2450 stores 2450 in Int1.
                            If Not mLastcode = 0 Then
                                gda.InsertUpdateDeleteRecord("Delete from modulename where mCaption='CSquareLastCustSync'", 0)
                                gda.InsertUpdateDeleteRecord("Insert into ModuleName (mCaption,Int1) values('CSquareLastCustSync'," & mLastcode & ")", 0)
                            End If
                        End If

                    End If
                End If
                dr.Close()
            Next
            ' Only a run that finishes the loop reaches this; the next run builds a new table
            ' through CreateTable either way.
            mdt.Dispose()
            mdt = Nothing
        Catch ex As Exception
            CreateTextFile("Errlog_Cust_" & mStatusCode.ToString & ".txt", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Shows the bar for any positive value, and shows 1 for values above 100, such as the page
    ''' count reported at the start of an upload of more than 100 pages.
    ''' </summary>
    Private Sub BackgroundWorker1_ProgressChanged(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs) Handles BackgroundWorker1.ProgressChanged
        If e.ProgressPercentage > 0 Then
            Me.ProgressBar1.Visible = True
        End If
        If e.ProgressPercentage > 100 Then Me.ProgressBar1.Value = 1 Else Me.ProgressBar1.Value = e.ProgressPercentage
    End Sub

    ''' <summary>
    ''' Runs after DoWork ends. TimerAPI is re-enabled unless ProgramStop set mError during the
    ''' pass; clearing the flag then limits its effect to this one completion.
    ''' </summary>
    Private Sub BackgroundWorker1_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs) Handles BackgroundWorker1.RunWorkerCompleted
        Me.ProgressBar1.Visible = False
        If Not mError Then
            TimerAPI.Enabled = True
        End If
        mError = False
    End Sub

    Private Sub TimerAPI_Tick(sender As Object, e As EventArgs) Handles TimerAPI.Tick
        ' A tick during a long pass is skipped rather than queued.
        If Not BackgroundWorker1.IsBusy Then
            BackgroundWorker1.RunWorkerAsync()
        End If
    End Sub

    ''' <summary>
    ''' Serializes each row as an object keyed by column name, in column order, and returns a JSON
    ''' array; an empty table gives []. A row with code "C1" and name "ABC" becomes
    ''' [{"code":"C1","name":"ABC",...}]. JavaScriptSerializer escapes quotes and backslashes
    ''' itself, so this payload does not rely on the backtick replacements to stay valid JSON.
    ''' </summary>
    Private Function CreateJson(ByVal dt As DataTable) As String
        Dim serializer As New JavaScriptSerializer()
        Dim rows As Dictionary(Of String, Object)
        Dim retList As New List(Of Dictionary(Of String, Object))()
        ' The limit is 50,000,000 characters. Serialize throws if the page's JSON is longer.
        serializer.MaxJsonLength = 50000000
        For Each dr As DataRow In dt.Rows
            rows = New Dictionary(Of String, Object)()
            For Each col As DataColumn In dt.Columns
                rows.Add(col.ColumnName, dr(col))
            Next
            retList.Add(rows)
        Next
        Return serializer.Serialize(retList)
    End Function
End Class
