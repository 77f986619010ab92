' Starts the stand-in for the ERP's SQL Server on 127.0.0.1:1433.
Module Program
    Sub Main()
        SqlServer.Run()
    End Sub
End Module
