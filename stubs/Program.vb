' Starts both stand-ins: the ordering platform on 127.0.0.1:8086 and the ERP's SQL Server on
' 127.0.0.1:1433. Settings come from stubs/start through the environment.
Module Program
    Sub Main()
        Dim lPlatform As New Platform(Environ("PLATFORM_CODES").Split(","c), Environ("PLATFORM_DATA"))
        Dim lThread As New Thread(AddressOf lPlatform.Run) With {.IsBackground = True}
        lThread.Start()
        SqlServer.Run()
    End Sub
End Module
