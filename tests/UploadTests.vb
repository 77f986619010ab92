''' <summary>
''' The upload jobs: the scheduled run and the two buttons, through both stand-ins.
''' </summary>
Public Class UploadTests
    Private Const Company As String = "insert into company values (1,'Cipla',1)"
    ''' <summary>
    ''' Int1 of the CSquareLastCustSync row is where the next customer upload starts: after
    ''' customers 401 and 402 it holds 402.
    ''' </summary>
    Private Const Mark As String = "select Int1 from ModuleName where mCaption = 'CSquareLastCustSync'"

    <Fact>
    Public Sub ScheduledRunSendsItemsCustomersAndStock()
        UseServer("B01")
        ' Item 102 points at company 9, which has no row, item 103 has a null status and item 104
        ' a null vdt; each of these cases is checked below.
        Seed(Company, "insert into Salt values (1,'Paracetamol'),(2,'Caffeine')",
             "insert into item (code,name,status,VAT,compcode,vdt,sscm1,sscm2,saltcode,saltcode1,Strength,Strength1) values " &
             "(101,'Crocin','*',4,1,'2026-01-02',1,2,1,2,'500mg','30mg'),(102,'Orphan','',0,9,'2026-01-02',0,0,0,0,'','')," &
             "(103,'No status',null,0,1,'2026-01-02',0,0,0,0,'',''),(104,'No date','',0,1,null,0,0,0,0,'','')",
             "insert into FIFO values (101,'B1',10,'08/27',12.5,10),(101,'B1',5,'08/27',12.5,10),(101,'B2',0,'09/27',12.5,10),(103,'B3',4,null,1,1)",
             "insert into acm (code,altercode,name,slcd) values (101,'C101','Shop','CL'),(102,'S102','Supplier','SU')")
        Dim lForm = OpenForm()
        ' With no button given, the form's own timer starts this run.
        RunUpload(lForm)
        ' UseServer writes an interval of 1, so the timer is expected at 1 × 3,600,000 ms, one
        ' hour.
        Assert.Equal(gInterval * 3600000, lForm.TimerAPI.Interval)
        Assert.False(lForm.ProgressBar1.Visible)
        Dim lItems = Received("B01", "item")
        Dim lCrocin = lItems.Single(Function(i) CStr(i("itmCode")) = "101")
        ' The status '*' of item 101 is expected in front of its name.
        Assert.Equal("*Crocin", CStr(lCrocin("itmName")))
        ' The salt codes 1 and 2 give their Salt names, each followed by Strength or Strength1 in
        ' brackets and joined with a plus sign.
        Assert.Equal("Paracetamol [500mg]+Caffeine [30mg]", CStr(lCrocin("contName")))
        ' sscm1 = 1 and sscm2 = 2 are expected as the scheme "1 + 2".
        Assert.Equal("1 + 2", CStr(lCrocin("scheme")))
        Assert.Equal("5.50", CStr(lCrocin("taxRate")))
        ' An item without a company row is never sent.
        Assert.DoesNotContain(lItems, Function(i) CStr(i("itmCode")) = "102")
        ' A null status or creation date stops neither the item nor those after it.
        Assert.Equal("No status", CStr(lItems.Single(Function(i) CStr(i("itmCode")) = "103")("itmName")))
        ' A null vdt is expected as an empty createDate, not as a missing item.
        Assert.Equal("", CStr(lItems.Single(Function(i) CStr(i("itmCode")) = "104")("createDate")))
        ' The form keeps the JSON of the first item page in ErrLog, and Seed removed that folder
        ' beforehand.
        Assert.True(File.Exists(ErrLog("ItemjsonFiles_1.txt")))
        Dim lStock = Received("B01", "stock").Where(Function(s) CStr(s("itmCode")) = "101")
        Assert.Equal("B1", CStr(lStock.Single()("batchNo")))
        ' An expiry of '08/27', month and two-digit year, is expected as the first of that month:
        ' 2027-08-01.
        Assert.Equal("2027-08-01", CStr(lStock.Single()("expDate")))
        ' Two FIFO rows of one batch add their quantities, not their prices.
        Assert.Equal("15", CStr(lStock.Single()("balQty")))
        ' The price 12.5 is expected with two decimals.
        Assert.Equal("12.50", CStr(lStock.Single()("mrp")))
        Assert.Equal("", CStr(Received("B01", "stock").Single(Function(s) CStr(s("itmCode")) = "103")("expDate")))
        Dim lCustomers = Received("B01", "customer")
        Assert.Contains(lCustomers, Function(c) CStr(c("code")) = "C101")
        ' Only the acm row with slcd CL is expected as a customer, and the SU row is left out.
        Assert.DoesNotContain(lCustomers, Function(c) CStr(c("code")) = "S102")
    End Sub

    <Fact>
    Public Sub UploadButtonRunsOnDemand()
        UseServer("B01")
        Seed(Company, "insert into item (code,name,status,compcode,vdt) values (201,'Dolo','',1,'2026-01-02')",
             "insert into acm (code,altercode,name,slcd) values (201,'C201','Shop','CL')")
        Dim lForm = OpenForm()
        ' With the timer stopped, only the button click starts the run below.
        lForm.TimerAPI.Stop()
        RunUpload(lForm, lForm.btnSync)
        Assert.Contains(Received("B01", "item"), Function(i) CStr(i("itmCode")) = "201")
        Assert.Contains(Received("B01", "customer"), Function(c) CStr(c("code")) = "C201")
    End Sub

    <Fact>
    Public Sub FullUploadKeepsTheWaitCursorUntilTheItemsAreSent()
        UseServer("B01")
        Seed(Company, "insert into item (code,name,status,compcode,vdt) values (301,'Zinc','',1,'2026-01-02')")
        Dim lForm = OpenForm()
        lForm.TimerAPI.Stop()
        ' The lDuring check runs right after the click, while the worker is still busy.
        RunUpload(lForm, lForm.btnFullUpload, Sub() Assert.Equal(Cursors.WaitCursor, lForm.btnFullUpload.Cursor))
        Assert.Equal(Cursors.Default, lForm.btnFullUpload.Cursor)
        Assert.Contains(Received("B01", "item"), Function(i) CStr(i("itmCode")) = "301")
    End Sub

    <Fact>
    Public Sub SecondRunSendsOnlyNewCustomers()
        UseServer("B01")
        Seed("insert into acm (code,altercode,name,slcd) values (401,'C401','One','CL'),(402,'C402','Two','CL')")
        Dim lForm = OpenForm()
        lForm.TimerAPI.Stop()
        RunUpload(lForm, lForm.btnSync)
        ' The mark moves to 402, the highest customer code sent.
        Assert.Equal(402, gda.GetRecordsCount(Mark))
        gda.InsertUpdateDeleteRecord("insert into acm (code,altercode,name,slcd) values (403,'C403','Three','CL')", 0)
        RunUpload(lForm, lForm.btnSync)
        ' Only C403 on the second run's first page shows that the run started after the mark.
        Assert.Equal({"C403"}, SentCustomers())
        Assert.Equal(403, gda.GetRecordsCount(Mark))
    End Sub

    <Fact>
    Public Sub CynodexSendsOnlyItsBranchCustomers()
        UseServer("B01")
        ' The trade name and the control row's B01 are what make the form send only customers
        ' whose branchcode is B01.
        Seed("insert into ModuleName (mCaption,mValue) values ('TRADENAME','CYNODEX PHARMA')", "insert into control values ('B01')",
             "insert into acm (code,altercode,name,slcd,branchcode) values (501,'C501','Ours','CL','B01'),(502,'C502','Theirs','CL','B02')")
        Dim lForm = OpenForm()
        lForm.TimerAPI.Stop()
        RunUpload(lForm, lForm.btnSync)
        Assert.Equal({"C501"}, SentCustomers())
    End Sub

    <Fact>
    Public Sub RefusedBranchCodeLeavesErrlogsAndKeepsTheMark()
        UseServer("NOPE")
        Seed(Company, "insert into item (code,name,status,compcode,vdt) values (601,'Iron','',1,'2026-01-02')",
             "insert into FIFO values (601,'B1',5,'01/28',3,2)", "insert into acm (code,altercode,name,slcd) values (601,'C601','Shop','CL')",
             "insert into ModuleName (mCaption,Int1) values ('CSquareLastCustSync',600)")
        Dim lForm = OpenForm()
        lForm.TimerAPI.Stop()
        RunUpload(lForm, lForm.btnSync)
        ' Each file name carries the refused status, 401, for item, customer and stock.
        For Each lFile In {"Errlog_Item_401.txt", "Errlog_Cust_401.txt", "Errlog_Stock_401.txt"}
            Assert.True(File.Exists(ErrLog(lFile)), lFile)
        Next
        ' Customer 601 is above the mark, yet the refused run leaves the mark at 600.
        Assert.Equal(600, gda.GetRecordsCount(Mark))
    End Sub

    ' The customer codes of the last run's first page, as the form kept it.
    Private Function SentCustomers() As String()
        ' ErrLog is emptied by Seed, so this file is the last run's own first customer page.
        Return JObject.Parse(File.ReadAllText(ErrLog("CustjsonFiles_1.txt")))("custList").Select(Function(c) CStr(c("code"))).ToArray()
    End Function
End Class
