''' <summary>
''' Runs the program's SQL on the ERP database: statements on db, readers on a connection of
''' their own.
''' </summary>
Public Class clsDataAccess
    ''' <summary>
    ''' Runs a statement. lTimeout is the command timeout in seconds, 0 for none. Errors reach the
    ''' caller.
    ''' </summary>
    Public Sub InsertUpdateDeleteRecord(ByVal lSql As String, ByVal lTimeout As Integer)
        Using cmd As New SqlCommand(lSql, OpenDb())
            cmd.CommandTimeout = lTimeout
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first column of the first row.
    ''' </summary>
    Public Function GetRecordsCount(ByVal lSql As String) As Integer
        Using cmd As New SqlCommand(lSql, OpenDb())
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>
    ''' The reader keeps a connection of its own that closes with it, so statements can run on db
    ''' while it is open.
    ''' </summary>
    Public Function GetRecords(ByVal lSql As String) As SqlDataReader
        Dim lCon As New SqlConnection(gConnectionString)
        lCon.Open()
        Return New SqlCommand(lSql, lCon).ExecuteReader(CommandBehavior.CloseConnection)
    End Function

    ' Each upload run closes db at its end; the next statement opens it again.
    Private Function OpenDb() As SqlConnection
        If db.State = ConnectionState.Closed Then
            db.ConnectionString = gConnectionString
            db.Open()
        End If
        Return db
    End Function
End Class
