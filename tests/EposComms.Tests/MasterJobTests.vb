Imports System.Net.Sockets

''' <summary>The master answers jobs: link test, master query, clock, jobs on all tills, fan-out, events.</summary>
Public Class MasterJobTests

    ''' <summary>
    ''' The ping-back job is checked on two paths: through the till client's own connect, and as a
    ''' raw ping whose bytes arrive in two sends.
    ''' </summary>
    <Fact>
    Public Sub PingBackAnsweredWhileTheMasterRuns()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Dim objClient As New cTCPClient2(szApp, Till(2))
        Assert.True(objClient.Connect("127.0.0.1", iPort))
        Assert.True(objClient.ConnectedWithPingBack)

        ' A ping whose header comes in two reads is answered too.
        Using objRaw As New TcpClient("127.0.0.1", iPort)
            ' CreateSendBuff with an empty payload gives a complete PINGBACK packet. The first
            ' four bytes go out alone, and the 500 ms pause lets the master read them before the
            ' rest arrives.
            Dim arrPing() As Byte = cTCPSession.CreateSendBuff({}, cTCPServer2.PacketTypes.PINGBACK)
            objRaw.Client.Send(arrPing, 4, SocketFlags.None)
            Threading.Thread.Sleep(500)
            objRaw.Client.Send(arrPing, 4, arrPing.Length - 4, SocketFlags.None)
            objRaw.Client.ReceiveTimeout = 5000
            Dim arrReply(15) As Byte
            ' The buffer holds 16 bytes, but the master's answer to the split ping must be exactly
            ' 10 bytes long. ReceiveTimeout turns a missing answer into an exception instead of a
            ' hang.
            Assert.Equal(10, objRaw.Client.Receive(arrReply))
        End Using
        objServer.StopServer(False)
        ' AbortSessions is a shared flag on cTCPSession and is set only after the server has
        ' stopped. The wait then gives the client up to WaitFor's limit to notice that its
        ' ping-back link has gone.
        cTCPSession.AbortSessions = True
        Assert.True(WaitFor(Function() Not objClient.ConnectedWithPingBack))
        objClient.Disconnect()
    End Sub

    <Fact>
    Public Sub MasterQueryAndTerminalInit()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Try
            Dim objClient As New cTCPClient2(szApp, Till(2))
            Assert.True(objClient.Connect("127.0.0.1", iPort))
            Assert.True(objClient.IsTrackMaster())
            Assert.False(objClient.InitThisTerminal().m_bError)
            objClient.Disconnect()

            ' Not the master any more, and no terminal row to init from.
            Assert.True(New cTerminalConfig().Execute("DELETE FROM TerminalConfig", False))
            ' Clearing IsMaster on the shared global terminal is what makes the same master answer
            ' IsTrackMaster with False on the second connect.
            cGlobal.gblThisEcr.IsMaster = False
            Assert.True(objClient.Connect("127.0.0.1", iPort))
            Assert.False(objClient.IsTrackMaster())
            Dim objInit = objClient.InitThisTerminal()
            Assert.True(objInit.m_bError)
            Assert.Equal("Cannot Find Terminal Configuration", objInit.m_szError)
            objClient.Disconnect()
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub ClockTakenFromAndPushedToTheOtherTill()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Try
            ' DeviceDateTime.Requests is a shared record of clock changes. It is emptied first so
            ' that index 0 is the client's request and index 1 is the session's.
            DeviceDateTime.Requests.Clear()
            Dim objClient As New cTCPClient2(szApp, Till(2))
            Assert.True(objClient.Connect("127.0.0.1", iPort))
            Assert.True(objClient.SetDateAndTime())
            ' SetDateAndTime on the client takes the master's time and sets it locally, so the
            ' caller is the client class. The time asked for must fall within a few seconds of
            ' now.
            Assert.Equal("cTcpClient.SetDateAndTime", DeviceDateTime.Requests(0).m_szCaller)
            Assert.InRange(DeviceDateTime.Requests(0).m_dtAsked, Date.Now.AddSeconds(-5), Date.Now.AddSeconds(1))

            ' SendDateAndTime goes the other way. The master's session sets its clock from the
            ' client's time, so the second request names cTCPSession as caller.
            Assert.True(objClient.SendDateAndTime())
            Assert.Equal("cTCPSession.SetDateAndTime", DeviceDateTime.Requests(1).m_szCaller)
            Assert.InRange(DeviceDateTime.Requests(1).m_dtAsked, Date.Now.AddSeconds(-5), Date.Now.AddSeconds(2))
            objClient.Disconnect()
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub JobsOnAllTillsAndUnreachableTillTakenOffLine()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        AddTerminal(New cIRCFile, 1, True)
        AddTerminal(New cIRCFile, 2, False)
        Dim arrPackets As New List(Of String)
        ' The master uses the fixed port 16000 instead of FreePort. RunJobAllTerminals and
        ' cMultiClient are given no port, so the tills are reached on this one.
        Dim objServer As cTCPServer2 = StartMaster(szApp, 16000)
        objServer.EnableOnPacketEvent = True
        ' The packet event is raised only after EnableOnPacketEvent is set. Each packet is
        ' recorded as job code, a colon, then the job data of its first buffer.
        AddHandler objServer.OnPacketsRecieved, Sub(sender, e) arrPackets.Add(e.JobCode & ":" & CType(e.DataBuffer(0), cTCPDataBuffer2).JobData)
        Try
            DeviceDateTime.Requests.Clear()
            Dim objClient As New cTCPClient2(szApp, Till(2))
            objClient.RunJobAllTerminals(False, cTCPServer2.IRCJobTypes.SetDateAndTime, String.Empty)
            ' Two tills are listed in the IRC file, yet only one clock request is recorded.
            Assert.Equal(1, DeviceDateTime.Requests.Count)
            objClient.RunJobAllTerminals(False, cTCPServer2.IRCJobTypes.SetTableEnabledDisabled, "12,1")
            ' The table job reaches the master as code 116 with its data "12,1" passed through
            ' unchanged.
            Assert.Equal({"116:12,1"}, arrPackets.ToArray())
        Finally
            objServer.StopServer(False)
        End Try

        ' Till 1 no longer answers: it goes off line, this till stays on line.
        Call New cTCPClient2(szApp, Till(2)).RunJobAllTerminals(False, cTCPServer2.IRCJobTypes.SetDateAndTime, String.Empty)
        ' After the master has stopped, the same job cannot reach till 1. GetAllIRCCache, keyed by
        ' till number, then shows till 1 off line and till 2 still on line.
        Dim hshAll As Hashtable = New cIRCFile().GetAllIRCCache(True)
        Assert.False(CType(hshAll(1), cECRRec).OnLine)
        Assert.True(CType(hshAll(2), cECRRec).OnLine)
    End Sub

    <Fact>
    Public Sub FanOutSendsTheJobToEachTill()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim objServer As cTCPServer2 = StartMaster(szApp, 16000)
        Try
            ' The fan-out runs the IsMasterTerminal job against each address with a limit of 5.
            ' Its events report the start and end of each session and, once, the overall outcome.
            Dim objMulti As New cMultiClient(szApp, Till(2), cTCPServer2.IRCJobTypes.IsMasterTerminal, String.Empty, 5)
            Dim arrStarted As New List(Of String), arrDone As New List(Of cMultiClient.cMultiClientSession)
            Dim bAllComplete As Boolean
            AddHandler objMulti.OnScanStart, Sub(sender, e) arrStarted.Add("x")
            AddHandler objMulti.OnScanComplete, Sub(sender, e) arrDone.Add(e.m_objClient)
            AddHandler objMulti.AllComplete, Sub(sender, bError, szError) bAllComplete = Not bError
            ' The list names the same address twice, yet only one scan starts. The master answers
            ' "1" to the IsMasterTerminal job.
            objMulti.Run(New ArrayList({"127.0.0.1", "127.0.0.1"}), 10, "127.0.0.1")
            Assert.True(bAllComplete)
            Assert.Single(arrStarted)
            Assert.Single(arrDone)
            Assert.Equal("1", arrDone(0).Result.DataString)

            ' No list: the /24 of the till address is scanned when this machine has an address there.
            Dim bLoopbackHost As Boolean = Array.Exists(Net.Dns.GetHostEntry(Net.Dns.GetHostName()).AddressList, Function(a) a.ToString().StartsWith("127.0.0."))
            arrStarted.Clear()
            objMulti = New cMultiClient(szApp, Till(2), cTCPServer2.IRCJobTypes.IsMasterTerminal, String.Empty, 5)
            AddHandler objMulti.OnScanStart, Sub(sender, e) arrStarted.Add(e.m_objClient.IPAddress)
            objMulti.Run(Nothing, 15, "127.0.0.1")
            ' 254 is the host addresses .1 to .254 of the /24. With no loopback address on this
            ' machine, nothing is scanned and HasError is set.
            Assert.Equal(If(bLoopbackHost, 254, 0), arrStarted.Count)
            Assert.Equal(Not bLoopbackHost, objMulti.HasError)
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub UnhandledJobAndDroppedClientEndOnlyTheirSession()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        Dim iDisconnects As Integer
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        ' OnDisconnect is raised on server threads, so the count is bumped with Interlocked.
        AddHandler objServer.OnDisconnect, Sub(sender, e) Threading.Interlocked.Increment(iDisconnects)
        Try
            Dim objClient As New cTCPClient2(szApp, Till(2))
            Assert.True(objClient.Connect("127.0.0.1", iPort))
            ' ConnTest sent as an InitJob with a 3 second wait does not come back PACKETOK. That
            ' session alone then disconnects.
            Assert.NotEqual(cTCPDataBuffer2.enumStatusTypes.PACKETOK, objClient.InitJob(cTCPServer2.IRCJobTypes.ConnTest, String.Empty, 3).Status)
            Assert.True(WaitFor(Function() iDisconnects = 1))

            ' A client that drops mid-packet: its session ends when the first-packet wait (20 s) runs out.
            Using objRaw As New TcpClient("127.0.0.1", iPort)
                objRaw.Client.Send({1, 100, 0, 0, 0, 0, 0, 0, 0, 65})
            End Using
            ' The wait allows 25 s so that the master's 20 s first-packet wait can run out before
            ' it gives up.
            Assert.True(WaitFor(Function() iDisconnects = 2, 25))

            ' A ping and a disconnect in one read: more bytes than the ping declares end the session at once.
            Using objRaw As New TcpClient("127.0.0.1", iPort)
                ' Both packets are sent in one call, so the master receives them in a single read.
                objRaw.Client.Send(cTCPSession.CreateSendBuff({}, cTCPServer2.PacketTypes.PINGBACK).Concat(cTCPSession.CreateSendBuff({}, cTCPServer2.PacketTypes.DISCONNECT)).ToArray())
                Assert.True(WaitFor(Function() iDisconnects = 3))
            End Using

            ' A fresh till can still connect and get an answer after three sessions have ended, so
            ' the listener itself keeps running.
            Dim objOther As New cTCPClient2(szApp, Till(3))
            Assert.True(objOther.Connect("127.0.0.1", iPort))
            Assert.True(objOther.IsTrackMaster())
            objOther.Disconnect()
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

End Class
