Imports System.IO
Imports System.Net.Sockets

Public Class ServerStartTests

    <Fact>
    Public Sub InitThisEcrLoadsThisTillAndUpdateSavesIsMaster()
        ' NewAppFolder points the recordset at a new database and clears gblThisEcr, so this first
        ' InitThisEcr finds no terminal row and returns False.
        Dim szApp As String = NewAppFolder()
        ' Starts as "old" so the next assertion shows that a load with no row clears the error
        ' text instead of leaving it.
        Dim szErr As String = "old"
        Assert.False(cGlobal.InitThisEcr(szApp, szErr))
        Assert.Equal(String.Empty, szErr)

        ' One terminal row, till 5, not master; the next InitThisEcr reads it into gblThisEcr.
        AddTerminal(New cTerminalConfig, 5, False)
        Assert.True(cGlobal.InitThisEcr(szApp, szErr))
        Assert.Equal(5, cGlobal.gblThisEcr.EcrNo)
        Assert.False(cGlobal.gblThisEcr.IsMaster)

        ' The flag is changed on the loaded record and cGlobal.Update writes it back; gblThisEcr
        ' is then cleared so the next InitThisEcr must read the row again, which shows the flag
        ' was stored.
        cGlobal.gblThisEcr.IsMaster = True
        Assert.True(cGlobal.Update())
        cGlobal.gblThisEcr = Nothing
        Assert.True(cGlobal.InitThisEcr(szApp, szErr))
        Assert.True(cGlobal.gblThisEcr.IsMaster)
    End Sub

    <Fact>
    Public Sub StartServerLoadsThisTillAcceptsAndStops()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim arrStatus As New List(Of String)
        Dim iPort As Integer = FreePort()
        Dim iConnects As Integer = 0
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort, arrStatus)
        ' The handler is added after StartServer, so only the client below is counted; Interlocked
        ' is used because OnConnect is raised on a server thread.
        AddHandler objServer.OnConnect, Sub(sender, e) Threading.Interlocked.Increment(iConnects)

        Assert.Equal(1, cGlobal.gblThisEcr.EcrNo)
        Assert.True(Directory.Exists(szApp & "TrackMaster"))
        Assert.True(Directory.Exists(szApp & "TrackMasterBackup"))
        Assert.True(Directory.Exists(szApp & "BackupToSend"))
        ' With an empty database, the master track count in the status text ends in "= 0".
        Assert.Contains(arrStatus, Function(s) s.StartsWith("Master Tracks") AndAlso s.EndsWith("= 0"))
        Assert.Contains("Server Started", arrStatus)

        Using objClient As New TcpClient("127.0.0.1", iPort)
            Assert.True(WaitFor(Function() iConnects = 1))
        End Using

        objServer.StopServer(True)
        Assert.Contains("Server Stopped", arrStatus)
        ' After StopServer(True) nothing accepts on the port, so a new connect throws.
        Assert.ThrowsAny(Of SocketException)(Sub() Call New TcpClient("127.0.0.1", iPort).Close())
    End Sub

    <Fact>
    Public Sub InitThisEcrReportsAChangedTerminalRowOnly()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim arrStatus As New List(Of String)
        Dim objServer As cTCPServer2 = StartMaster(szApp, FreePort(), arrStatus)
        Try
            ' Cleared so that only the messages from the refresh below are compared.
            arrStatus.Clear()
            objServer.InitThisEcr()
            Assert.Equal({"Config Refresh - No Change"}, arrStatus.ToArray())

            Dim objConfig As New cTerminalConfig
            ' Find("", False) returns the single row added above; changing its EcrNo to 7 gives
            ' the next refresh a changed row to report.
            Assert.True(objConfig.Find("", False))
            objConfig.Edit()
            objConfig.Fields("EcrNo") = 7
            Assert.True(objConfig.Update())
            arrStatus.Clear()
            objServer.InitThisEcr()
            Assert.Contains(arrStatus, Function(s) s.StartsWith("This Terminal: Ecr No") AndAlso s.EndsWith("= 7"))
            Assert.DoesNotContain("Config Refresh - No Change", arrStatus)
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub StartServerOnAPortInUseFails()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        ' The blocker holds the port on every address, so the server cannot bind it and
        ' StartServer returns False with a "Cannot Start Server: " status.
        Dim objBlocker As New TcpListener(Net.IPAddress.Any, FreePort())
        objBlocker.Start()
        Try
            Dim arrStatus As New List(Of String)
            Dim objServer As New cTCPServer2
            AddHandler objServer.Status, Sub(sender, e) arrStatus.Add(e.Message)
            Assert.False(objServer.StartServer(szApp, CType(objBlocker.LocalEndpoint, Net.IPEndPoint).Port, cTCPServer2.eNumServerType.eEposServer, True, Threading.ThreadPriority.Normal, False))
            Assert.Contains(arrStatus, Function(s) s.StartsWith("Cannot Start Server: "))
        Finally
            objBlocker.Stop()
        End Try
    End Sub

End Class
