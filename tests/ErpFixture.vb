Imports System.IO
Imports Xunit

' The test classes that start the stand-in share its port: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the ERP stand-in (stubs/DPServer) on the App.config port with fresh seed data for one test class.
Public Class ErpFixture
    Implements IDisposable

    Private ReadOnly Server As DPServer.Server

    Public Sub New()
        Server = New DPServer.Server(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DPServerData.json"))
        Server.Start(CInt(DPLib.DPVar("DPPortNumber")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub

    ' Sends one message as the ERP user and answers the reply's fields (0 is the result code).
    Public Shared Function Erp(ByVal Message As String) As String()
        Dim Comm As New DPComm
        Comm.DPConnect("", "", "", "")
        Comm.DPSendMessage("login~username=admin,password=secret")
        Comm.DPSendMessage(Message)
        Dim Reply As String() = Comm.DPGetMessage().Split("~"c)
        Comm.DPDisconnect()
        Return Reply
    End Function
End Class
