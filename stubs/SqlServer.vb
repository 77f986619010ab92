' Stand-in for the ERP's Microsoft SQL Server, which no machine here has: a TDS 7.4 listener on
' 127.0.0.1:1433. It logs in to PostgreSQL on 127.0.0.1 with the client's own user, password and
' database, runs each statement there after a small T-SQL translation and sends the result back
' as TDS: only what Mono's SqlClient needs for this program.
Public Module SqlServer
    Public Sub Run()
        Dim lListener As New TcpListener(IPAddress.Loopback, 1433)
        lListener.Start()
        Do
            Dim lClient = lListener.AcceptTcpClient()
            Dim lThread As New Thread(Sub() Serve(lClient)) With {.IsBackground = True}
            lThread.Start()
        Loop
    End Sub

    ' One thread and one PostgreSQL connection for each client connection.
    Private Sub Serve(lClient As TcpClient)
        Dim lStream = lClient.GetStream()
        Dim lPg As NpgsqlConnection = Nothing
        Try
            Do
                Dim lType As Byte
                Dim lMsg = ReadMessage(lStream, lType)
                If lMsg Is Nothing Then Exit Do
                ' Any other message type, such as an RPC request or an attention, gets no answer
                ' here, while SQL Server answers each of them.
                Select Case lType
                    Case &H12 ' PRELOGIN: version 15, no encryption, no MARS
                        Send(lStream, New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 0, 4, 0, 34, 0, 1, &HFF, 15, 0, 0, 0, 0, 0, 2, 0, 0})
                    Case &H10 ' LOGIN7
                        lPg = Login(lMsg, lStream)
                        If lPg Is Nothing Then Exit Do
                    Case &H1 ' SQLBatch
                        Send(lStream, RunBatch(lPg, lMsg))
                End Select
            Loop
        Catch ex As IOException
        Finally
            If lPg IsNot Nothing Then lPg.Dispose()
            lClient.Close()
        End Try
    End Sub

    ' A message may span packets; the last has bit 0 of the status set.
    Private Function ReadMessage(lStream As Stream, ByRef lType As Byte) As Byte()
        Dim lBody As New MemoryStream
        Dim lHeader(7) As Byte
        Do
            If Not ReadFull(lStream, lHeader) Then Return Nothing
            lType = lHeader(0)
            Dim lPart(lHeader(2) * 256 + lHeader(3) - 9) As Byte
            If Not ReadFull(lStream, lPart) Then Return Nothing
            lBody.Write(lPart, 0, lPart.Length)
        Loop Until (lHeader(1) And 1) = 1
        Return lBody.ToArray()
    End Function

    Private Function ReadFull(lStream As Stream, lBuffer As Byte()) As Boolean
        Dim lRead = 0
        While lRead < lBuffer.Length
            Dim n = lStream.Read(lBuffer, lRead, lBuffer.Length - lRead)
            If n = 0 Then Return False
            lRead += n
        End While
        Return True
    End Function

    ' Answers as tabular result packets of at most 4096 bytes.
    Private Sub Send(lStream As Stream, lPayload As Byte())
        Dim lPos = 0, lId = 1
        Do
            Dim n = Math.Min(4088, lPayload.Length - lPos)
            Dim lLast = lPos + n = lPayload.Length
            ' Packets are always cut at 4096 bytes, whatever packet size the client asked for in
            ' LOGIN7, while SQL Server uses the size it agreed at login.
            lStream.Write(New Byte() {4, If(lLast, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, lId And 255, 0}, 0, 8)
            lStream.Write(lPayload, lPos, n)
            lPos += n
            lId += 1
            If lLast Then Exit Do
        Loop
    End Sub

    Private Function Login(lMsg As Byte(), lStream As Stream) As NpgsqlConnection
        ' From byte 36 on: (offset, length in characters) of HostName, UserName, Password, AppName,
        ' ServerName, Extension, CltIntName, Language, Database.
        Dim lField = Function(i As Integer) Encoding.Unicode.GetString(lMsg, BitConverter.ToUInt16(lMsg, 36 + i * 4), BitConverter.ToUInt16(lMsg, 38 + i * 4) * 2)
        Dim lBytes(BitConverter.ToUInt16(lMsg, 46) * 2 - 1) As Byte
        Array.Copy(lMsg, BitConverter.ToUInt16(lMsg, 44), lBytes, 0, lBytes.Length)
        For i = 0 To lBytes.Length - 1
            ' Each byte is stored nibble-swapped and XORed with 0xA5.
            Dim b As Integer = lBytes(i) Xor &HA5
            lBytes(i) = ((b << 4) Or (b >> 4)) And &HFF
        Next
        Dim lUser = lField(1), lDatabase = lField(8)
        Dim lBuilder As New NpgsqlConnectionStringBuilder With {.Host = "127.0.0.1", .Username = lUser, .Password = Encoding.Unicode.GetString(lBytes), .Database = lDatabase}
        Dim lPg As New NpgsqlConnection(lBuilder.ConnectionString)
        Dim lOut As New MemoryStream, w As New BinaryWriter(lOut)
        Try
            lPg.Open()
        Catch ex As Exception
            lPg.Dispose()
            ' Any failure to open the PostgreSQL connection, a missing database included, comes
            ' back as login failure 18456, while SQL Server reports some of those causes under
            ' other error numbers.
            WriteError(w, 18456, "Login failed for user '" & lUser & "'.")
            Send(lStream, lOut.ToArray())
            Return Nothing
        End Try
        Token(w, &HE3, Bytes(Sub(b)
                                  b.Write(CByte(1))
                                  BVarChar(b, lDatabase)
                                  BVarChar(b, "master")
                              End Sub))
        Token(w, &HE3, New Byte() {7, 5, 9, 4, &HD0, 0, &H34, 0})
        Token(w, &HAD, Bytes(Sub(b)
                                  b.Write(New Byte() {1, &H74, 0, 0, 4})
                                  BVarChar(b, "Microsoft SQL Server")
                                  b.Write(New Byte() {15, 0, 0, 0})
                              End Sub))
        WriteDone(w, 0, 0)
        Send(lStream, lOut.ToArray())
        Return lPg
    End Function

    Private Function RunBatch(lPg As NpgsqlConnection, lMsg As Byte()) As Byte()
        ' ALL_HEADERS comes first; its first 4 bytes are its whole length.
        Dim lSkip = BitConverter.ToInt32(lMsg, 0)
        Dim lSql = Translate(Encoding.Unicode.GetString(lMsg, lSkip, lMsg.Length - lSkip))
        Dim lOut As New MemoryStream, w As New BinaryWriter(lOut)
        Dim lNames As New List(Of String), lTypes As New List(Of Type), lRows As New List(Of Object())
        Dim lAffected As Integer
        Try
            Using lCmd As New NpgsqlCommand(lSql, lPg), r = lCmd.ExecuteReader()
                For i = 0 To r.FieldCount - 1
                    lNames.Add(r.GetName(i))
                    lTypes.Add(r.GetFieldType(i))
                Next
                While r.Read()
                    Dim lValues(r.FieldCount - 1) As Object
                    r.GetValues(lValues)
                    lRows.Add(lValues)
                End While
                lAffected = r.RecordsAffected
            End Using
        Catch ex As Exception
            ' Every failing statement is reported with number 50000 and the PostgreSQL message,
            ' while SQL Server gives each error its own number and text.
            WriteError(w, 50000, If(TryCast(ex, PostgresException)?.MessageText, ex.Message))
            Return lOut.ToArray()
        End Try
        If lNames.Count = 0 Then
            WriteDone(w, If(lAffected >= 0, &H10, 0), Math.Max(lAffected, 0))
            Return lOut.ToArray()
        End If
        ' COLMETADATA: user type, flags (nullable), TYPE_INFO and name of each column.
        Dim lScales(lNames.Count - 1) As Byte
        w.Write(CByte(&H81))
        w.Write(CUShort(lNames.Count))
        For i = 0 To lNames.Count - 1
            w.Write(0)
            w.Write(CUShort(1))
            Select Case lTypes(i)
                Case GetType(Short), GetType(Integer) : w.Write(New Byte() {&H26, 4})
                Case GetType(Long) : w.Write(New Byte() {&H26, 8})
                Case GetType(Single), GetType(Double) : w.Write(New Byte() {&H6D, 8})
                Case GetType(DateTime) : w.Write(New Byte() {&H6F, 8})
                Case GetType(Decimal)
                    ' The scale of the column is the largest among its values.
                    For Each lRow In lRows
                        If Not IsDBNull(lRow(i)) Then lScales(i) = Math.Max(lScales(i), (Decimal.GetBits(lRow(i))(3) >> 16) And &HFF)
                    Next
                    w.Write(New Byte() {&H6C, 17, 38, lScales(i)})
                ' Any other column type, boolean included, is described as an nvarchar of up to
                ' 4000 characters and sent as its ToString text, while SQL Server describes each
                ' column by its own type.
                Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End Select
            BVarChar(w, lNames(i))
        Next
        For Each lRow In lRows
            w.Write(CByte(&HD1))
            For i = 0 To lNames.Count - 1
                WriteValue(w, lTypes(i), lScales(i), lRow(i))
            Next
        Next
        WriteDone(w, &H10, lRows.Count)
        Return lOut.ToArray()
    End Function

    Private Sub WriteValue(w As BinaryWriter, lType As Type, lScale As Byte, lValue As Object)
        Dim lNull = IsDBNull(lValue)
        Select Case lType
            Case GetType(Short), GetType(Integer)
                w.Write(CByte(If(lNull, 0, 4)))
                If Not lNull Then w.Write(CInt(lValue))
            Case GetType(Long)
                w.Write(CByte(If(lNull, 0, 8)))
                If Not lNull Then w.Write(CLng(lValue))
            Case GetType(Single), GetType(Double)
                w.Write(CByte(If(lNull, 0, 8)))
                If Not lNull Then w.Write(CDbl(lValue))
            Case GetType(DateTime)
                w.Write(CByte(If(lNull, 0, 8)))
                If lNull Then Return
                ' Days since 1900-01-01, then 1/300 seconds since midnight.
                Dim d As DateTime = lValue
                w.Write((d.Date - New DateTime(1900, 1, 1)).Days)
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case GetType(Decimal)
                w.Write(CByte(If(lNull, 0, 17)))
                If lNull Then Return
                ' Sign, then the unscaled value as a 16-byte little-endian integer.
                Dim lUnscaled = New BigInteger(CDec(lValue) * CDec(10 ^ lScale))
                Dim lMagnitude = BigInteger.Abs(lUnscaled).ToByteArray(), lDigits(15) As Byte
                Array.Copy(lMagnitude, lDigits, Math.Min(16, lMagnitude.Length))
                w.Write(CByte(If(lUnscaled.Sign < 0, 0, 1)))
                w.Write(lDigits)
            Case Else
                If lNull Then
                    w.Write(CUShort(&HFFFF))
                Else
                    Dim lText = Encoding.Unicode.GetBytes(lValue.ToString())
                    w.Write(CUShort(lText.Length))
                    w.Write(lText)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The T-SQL that the program sends, rewritten for PostgreSQL: with (nolock) dropped,
    ''' select Top N as limit N, select ... into T as create table T as select, integer identity as
    ''' serial and convert(type, expr) as cast(expr as type).
    ''' </summary>
    Public Function Translate(lSql As String) As String
        lSql = Regex.Replace(lSql, "\s*with\s*\(\s*nolock\s*\)", "", RegexOptions.IgnoreCase)
        lSql = Regex.Replace(lSql, "\binteger\s+identity\b", "serial", RegexOptions.IgnoreCase)
        lSql = Regex.Replace(lSql, "^\s*select\s+(.*?)\s+into\s+(\w+)\s+from\s", "create table $2 as select $1 from ", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim m = Regex.Match(lSql, "^(\s*select\s+)top\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If m.Success Then lSql = m.Groups(1).Value & lSql.Substring(m.Length) & " limit " & m.Groups(2).Value
        m = Regex.Match(lSql, "\bconvert\s*\(", RegexOptions.IgnoreCase)
        While m.Success
            ' The type ends at the first comma outside brackets and quotes, the expression at the
            ' bracket that closes convert(.
            Dim lStart = m.Index + m.Length, lPos = lStart, lComma = -1, lDepth = 0, lQuoted = False
            Do
                Dim c = lSql(lPos)
                If c = "'"c Then lQuoted = Not lQuoted
                If Not lQuoted Then
                    If c = "("c Then lDepth += 1
                    If c = ")"c Then
                        If lDepth = 0 Then Exit Do
                        lDepth -= 1
                    End If
                    If c = ","c AndAlso lDepth = 0 AndAlso lComma < 0 Then lComma = lPos
                End If
                lPos += 1
            Loop
            lSql = lSql.Substring(0, m.Index) & "cast(" & lSql.Substring(lComma + 1, lPos - lComma - 1).Trim() & " as " & lSql.Substring(lStart, lComma - lStart).Trim() & ")" & lSql.Substring(lPos + 1)
            m = Regex.Match(lSql, "\bconvert\s*\(", RegexOptions.IgnoreCase)
        End While
        Return lSql
    End Function

    ' ERROR with class 16, then DONE with the error bit: SqlClient raises it as an SqlException.
    Private Sub WriteError(w As BinaryWriter, lNumber As Integer, lMessage As String)
        Token(w, &HAA, Bytes(Sub(b)
                                  b.Write(lNumber)
                                  b.Write(New Byte() {1, 16})
                                  b.Write(CUShort(lMessage.Length))
                                  b.Write(Encoding.Unicode.GetBytes(lMessage))
                                  BVarChar(b, "")
                                  BVarChar(b, "")
                                  b.Write(0)
                              End Sub))
        WriteDone(w, 2, 0)
    End Sub

    Private Sub WriteDone(w As BinaryWriter, lStatus As Integer, lCount As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(lStatus))
        w.Write(CUShort(0))
        w.Write(lCount)
    End Sub

    Private Sub Token(w As BinaryWriter, lToken As Byte, lBody As Byte())
        w.Write(lToken)
        w.Write(CUShort(lBody.Length))
        w.Write(lBody)
    End Sub

    Private Function Bytes(lWrite As Action(Of BinaryWriter)) As Byte()
        Dim lOut As New MemoryStream
        lWrite(New BinaryWriter(lOut))
        Return lOut.ToArray()
    End Function

    Private Sub BVarChar(w As BinaryWriter, lText As String)
        w.Write(CByte(lText.Length))
        w.Write(Encoding.Unicode.GetBytes(lText))
    End Sub
End Module
