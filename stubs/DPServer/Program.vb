' Stand-in for the ERP server that DPComm talks to; not the real server.
' Usage: mono DPServer.exe [port] [data file]; listens on 127.0.0.1 only.
Imports System.IO

Module Program
    Sub Main(ByVal Args As String())
        Dim Port As Integer = If(Args.Length > 0, CInt(Args(0)), 6100)
        Dim DataPath As String = If(Args.Length > 1, Args(1), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DPServerData.json"))
        Dim ErpServer As New Server(DataPath)
        ErpServer.Start(Port)
        Console.WriteLine("ERP stand-in listening on 127.0.0.1:" & Port & " with " & DataPath)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
