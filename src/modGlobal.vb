''' <summary>
''' Program-wide settings and the ERP database connection. Connect reads them from
''' ServerDetail.txt, which the ServerDetails dialog writes on the first start.
''' </summary>
Public Module modGlobal
    Public db As New SqlConnection
    Public gda As New clsDataAccess
    ' An open SqlConnection forgets its password, so gda reopens and copies db with this string.
    Public gConnectionString As String
    Public gAppName As String
    Public gInterval As Integer
    Public gBranchCode As String
    ' The ordering platform, and the page whose opening proves the internet connection.
    Public gApiUrl As String = If(Environ("CSQUARE_URL") = "", "https://connect.liveconnect.in", Environ("CSQUARE_URL"))
    Public gCheckUrl As String = If(Environ("CSQUARE_CHECK_URL") = "", "http://www.google.com", Environ("CSQUARE_CHECK_URL"))

    Public Sub Main()
        Application.Run(New frmExportData)
    End Sub

    ''' <summary>
    ''' Reads ServerDetail.txt, one value a line: server, database, user ID, password, upload
    ''' interval in hours and branch code. Opens db with the first four. Any failure returns False.
    ''' </summary>
    Public Function Connect() As Boolean
        Try
            Dim lDetails As String() = File.ReadAllLines(Application.StartupPath & "\ServerDetail.txt")
            gInterval = lDetails(4)
            gBranchCode = lDetails(5)
            gConnectionString = "Data Source=" & lDetails(0) & ";Initial Catalog=" & lDetails(1) & ";User ID=" & lDetails(2) & ";Password=" & lDetails(3)
            db = New SqlConnection(gConnectionString)
            db.Open()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
