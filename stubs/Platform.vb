' Stand-in for the ordering platform, which no machine here reaches: an HttpListener on
' 127.0.0.1:8086 that answers the connectivity check, getldate and upload as the form expects.
' It keeps the rows it accepts, writes them to <data folder>/<c2code>_<type>.json and prints a line
' a request.
Public Class Platform
    ' Each type's list in the upload body, and the fields that make a row's key.
    Private Shared ReadOnly Lists As New Dictionary(Of String, String()) From {
        {"item", {"itmList", "itmCode"}}, {"customer", {"custList", "code"}}, {"stock", {"stkList", "itmCode", "batchNo"}}}
    Private ReadOnly mCodes As String()
    Private ReadOnly mData As String
    Private ReadOnly mRows As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly mLastUpload As New Dictionary(Of String, String)

    Public Sub New(lCodes As String(), lData As String)
        mCodes = lCodes
        mData = lData
        Directory.CreateDirectory(mData)
    End Sub

    Public Sub Run()
        Dim lListener As New HttpListener
        lListener.Prefixes.Add("http://127.0.0.1:8086/")
        lListener.Start()
        Do
            Answer(lListener.GetContext())
        Loop
    End Sub

    Private Sub Answer(lContext As HttpListenerContext)
        Dim lRequest = lContext.Request, lPath = lRequest.Url.AbsolutePath
        Dim lCode = lRequest.QueryString("c2code"), lType = lRequest.QueryString("type")
        Dim lKey = lCode & "_" & lType, lStatus = 200, lCount = 0, lBody = "OK"
        If Not lPath.StartsWith("/backend/") Then
            ' The connectivity check.
        ElseIf lPath = "/backend/web/lclo/getldate" Then
            lBody = "{""response"":{""result"":{""lDate"":" & If(mLastUpload.ContainsKey(lKey), """" & mLastUpload(lKey) & """", "null") & "}}}"
        ElseIf lPath <> "/backend/web/lclo/upload" OrElse lRequest.HttpMethod <> "POST" Then
            lStatus = 404
            lBody = Failure("not found")
        ElseIf Not mCodes.Contains(lCode) Then
            lStatus = 401
            lBody = Failure("unknown c2code")
        Else
            Dim lList As JsonArray = Nothing
            Try
                lList = JsonNode.Parse(New StreamReader(lRequest.InputStream).ReadToEnd())(Lists(lType)(0)).AsArray()
            Catch ex As Exception
            End Try
            If lList Is Nothing OrElse lList.Any(Function(n) TypeOf n IsNot JsonObject) Then
                lStatus = 400
                lBody = Failure("malformed JSON or wrong list")
            Else
                If Not mRows.ContainsKey(lKey) Then mRows(lKey) = New Dictionary(Of String, String)
                ' A newer row replaces an older one of the same key.
                For Each lRow In lList
                    mRows(lKey)(String.Join("|", Lists(lType).Skip(1).Select(Function(f) lRow(f)?.ToString()))) = lRow.ToJsonString()
                Next
                lCount = lList.Count
                File.WriteAllText(Path.Combine(mData, lKey & ".json"), "[" & String.Join("," & vbLf, mRows(lKey).Values) & "]")
                mLastUpload(lKey) = Now.ToString("yyyy-MM-dd HH:mm:ss")
                lBody = "{""response"":{""status"":""success"",""result"":{""count"":" & lCount & "}}}"
            End If
        End If
        Console.WriteLine(lRequest.HttpMethod & " " & lType & " " & lCode & " " & lCount & " " & lStatus)
        Dim lBytes = Encoding.UTF8.GetBytes(lBody)
        lContext.Response.StatusCode = lStatus
        lContext.Response.ContentType = "application/json"
        lContext.Response.OutputStream.Write(lBytes, 0, lBytes.Length)
        lContext.Response.Close()
    End Sub

    Private Function Failure(lMessage As String) As String
        Return "{""response"":{""status"":""error"",""message"":""" & lMessage & """}}"
    End Function
End Class
