Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports J = EposComms.cUDPSender.eIRCJobTypes

''' <summary>
''' UDP between tills in one process: the other till's cUDPServer listens on 11000, this till's
''' cUDPSender sends from 12000 (where the other till's sessions answer).
''' </summary>
Public Class UdpTests

    ''' <summary>A till record on loopback whose broadcasts go to 127.0.0.1.</summary>
    Private Shared Function Rec(iEcrNo As Integer, Optional szIP As String = "127.0.0.1", Optional iVLan As Integer = 0) As cECRRec
        Dim objEcr As cECRRec = Till(iEcrNo)
        objEcr.IPAddress = szIP
        objEcr.BroadcastAddress = "127.0.0.1"
        objEcr.VLan = iVLan
        Return objEcr
    End Function

    ''' <summary>Starts the other till's UDP server; every packet raised to its till program lands in arrGot.</summary>
    Private Shared Function StartTill(szApp As String, objEcr As cECRRec, arrGot As List(Of cUDPDataBuffer2), Optional bPumpQue As Boolean = False) As cUDPServer
        Dim objServer As New cUDPServer(Nothing)
        AddHandler objServer.DataRecieved, Sub(sender, e)
                                               SyncLock arrGot
                                                   arrGot.Add(e.Packet)
                                               End SyncLock
                                           End Sub
        ' Port 11000 is fixed, so each test stops this server in Finally to free it for the next.
        ' With bPumpQue True, packets are held in a queue read by GetNextPumpQueItem instead of
        ' being raised to DataRecieved.
        Assert.True(objServer.StartServer(szApp, 11000, objEcr, bPumpQue))
        Return objServer
    End Function

    Private Shared Function Sender(szApp As String, eJob As J, szData As String, objThisEcr As cECRRec) As cUDPSender
        ' MultiReplyTimeOut 1 keeps the wait for broadcast replies short.
        Return New cUDPSender(szApp, eJob, szData, objThisEcr, False) With {.MultiReplyTimeOut = 1}
    End Function

    Private Shared Function Decode(objPacket As Object) As cECRRec
        Dim objEcr As New cECRRec
        ' The packet is cast to cUDPDataBuffer2, and DecodePacket rebuilds the till record from
        ' its data fields.
        objEcr.DecodePacket(CType(objPacket, cUDPDataBuffer2).DataArray)
        Return objEcr
    End Function

    <Fact>
    Public Sub FindTerminalGetsTheOtherTillAndConnectLooksUpAnEmptyIP()
        Dim szApp As String = NewAppFolder()
        Dim objTill2 As cUDPServer = StartTill(szApp, Rec(2), New List(Of cUDPDataBuffer2))
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        Try
            ' Till 1 asks for till 2; the running server of till 2 answers, and its record comes
            ' back with number, name and IP.
            Dim objFound As cECRRec = cGlobal.FindTerminal(szApp, 2, Rec(1))
            Assert.Equal("2 - Till 2 (127.0.0.1)", objFound.FormattedDescriptionWithIP)
            ' No till 9 answers, so FindTerminal returns Nothing.
            Assert.Null(cGlobal.FindTerminal(szApp, 9, Rec(1)))
            ' Stopped and started again, till 2 still answers.
            objTill2.StopServer()
            ' Restarting on the same port must work, so StopServer has to free port 11000.
            Assert.True(objTill2.StartServer(szApp, 11000, Rec(2), False))
            Assert.NotNull(cGlobal.FindTerminal(szApp, 2, Rec(1)))
            ' Two senders of this till at once: each gets its own answer.
            Dim arrSenders() As cUDPSender = {Sender(szApp, J.eFindTerminal, "2", Rec(1)), Sender(szApp, J.eFindTerminal, "2", Rec(1))}
            Assert.Equal({True, True}, arrSenders.Select(Function(o) o.RunJob(Rec(2))).ToArray())
            Array.ForEach(arrSenders, Sub(o) o.CloseSocket())

            objListener.Start()
            Dim objClient As New cTCPClient2(szApp, Rec(1))
            Assert.True(objClient.Connect(New cECRRec With {.EcrNo = 2}, CType(objListener.LocalEndpoint, IPEndPoint).Port))
            objClient.Disconnect()
        Finally
            objListener.Stop()
            objTill2.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub DiscoveryRepliesDecodeIntoTillRecordsAndShowDuplicates()
        Dim szApp As String = NewAppFolder()
        ' Two tracking rows, the local one stored an hour later; the reply further down carries
        ' the time of the non-local row.
        Dim dtStored As Date = #5/1/2024 10:20:30 AM#
        For Each bLocal As Boolean In {False, True}
            Dim objTrack As New cTrackingMaster
            objTrack.AddNew()
            objTrack.Fields("TimeLastStored") = dtStored.AddHours(If(bLocal, 1, 0))
            objTrack.Fields("LocalTrack") = bLocal
            Assert.True(objTrack.Update())
        Next
        ' This IRC table row for till 2 is what RunJobForTerminals sends to further down.
        AddTerminal(New cIRCFile, 2, False)
        Dim objRec2 As cECRRec = Rec(2)
        objRec2.LicenceNo = 77
        Dim arrGot As New List(Of cUDPDataBuffer2)
        Dim objTill2 As cUDPServer = StartTill(szApp, objRec2, arrGot)
        Try
            ' IRC init by broadcast: till 2 answers with its record and its last stored table time,
            ' and its till program gets this till's record.
            Dim objInit As cUDPSender = Sender(szApp, J.eIRCInit, "", Till(1))
            ' RunJob(Nothing) broadcasts instead of sending to one till.
            Assert.True(objInit.RunJob(Nothing))
            objInit.CloseSocket()
            ' ReplyData holds each reply packet, with the address it came from.
            Assert.Equal("127.0.0.1", CType(objInit.ReplyData(0), cUDPDataBuffer2).IPAddress)
            Dim objEcr As cECRRec = Decode(objInit.ReplyData(0))
            Assert.Equal({2L, 77L}, {objEcr.EcrNo, objEcr.LicenceNo})
            Assert.Equal(dtStored, objEcr.LastTableStoredTime)
            ' Only till 2 answered, so no number or licence clash is counted.
            Assert.Equal(0, objInit.SameTerminalOnNetwork + objInit.SameLicenceOnNetwork)
            ' Till 2's server also raises the init packet to its till program, carrying till 1's
            ' record.
            Assert.True(WaitFor(Function() arrGot.Count = 1))
            Assert.Equal(J.eIRCInit, arrGot(0).JobCode)
            Assert.Equal("1 - Till 1 (127.0.0.1)", Decode(arrGot(0)).FormattedDescriptionWithIP)

            ' A second till answering with the same number, then one with the same licence (its own
            ' session plays it; its record has no IP, as clashes count only between different IPs).
            For Each objTwin As cECRRec In {New cECRRec With {.EcrNo = 2}, New cECRRec With {.EcrNo = 3, .LicenceNo = 77}}
                Dim objSender As cUDPSender = Sender(szApp, J.eIRCInit, "", Rec(1))
                ' The session aims at port 12000 and sends its reply before the sender runs, so it
                ' is waiting when the broadcast collects answers: with till 2's server that makes
                ' two answers.
                Dim objTwinSession As New cUDPSession(szApp, New IPEndPoint(IPAddress.Loopback, 12000), objTwin)
                objTwinSession.SendReply(J.eIRCInit, objTwin.TCPSendString())
                objTwinSession.Close()
                Assert.True(objSender.RunJob(Nothing))
                objSender.CloseSocket()
                ' Each case raises only its own kind of clash, and the other count stays 0.
                Assert.Equal(If(objTwin.EcrNo = 2, {2, 0}, {0, 77}), {objSender.SameTerminalOnNetwork, objSender.SameLicenceOnNetwork})
            Next
            ' In TCP mode the read from each till of the IRC table after the broadcast keeps the clash.
            Dim objTCPInit As New cUDPSender(szApp, J.eIRCInit, "", Rec(1, ""), True) With {.MultiReplyTimeOut = 1}
            Dim objTwin2 As New cUDPSession(szApp, New IPEndPoint(IPAddress.Loopback, 12000), New cECRRec With {.EcrNo = 2})
            objTwin2.SendReply(J.eIRCInit, New cECRRec With {.EcrNo = 2}.TCPSendString())
            objTwin2.Close()
            ' The result of RunJob is not checked here, only that the clash survives the TCP read.
            objTCPInit.RunJob(Nothing)
            objTCPInit.CloseSocket()
            Assert.Equal(2, objTCPInit.SameTerminalOnNetwork)

            ' Config change to each till of the IRC table (this till's own IP left empty).
            Dim objCfg As cUDPSender = Sender(szApp, J.eBroadCastConfigChange, "", Rec(1, ""))
            Assert.True(objCfg.RunJobForTerminals(False, cLog.eLogType.SCOT, False))
            ' Till 2 is the only row in the IRC table, so the first reply decodes as till 2.
            Assert.Equal(2, Decode(objCfg.ReplyData(0)).EcrNo)

            ' VLan list: till 2 moves to VLan 5; its answer is dropped unless VLans are ignored.
            objTill2.ThisEcr = Rec(2, , 5)
            Dim objVLans As cUDPSender = Sender(szApp, J.eGetVLans, "", Rec(1))
            ' The sender's record is on VLan 0, so till 2's answer from VLan 5 is dropped and
            ' RunJob returns False.
            Assert.False(objVLans.RunJob(Nothing))
            objVLans.IgnoreVlan = True
            Assert.True(objVLans.RunJob(Nothing))
            objVLans.CloseSocket()
            ' The reply data is till 2's VLan number.
            Assert.Equal("5", CType(objVLans.ReplyData(0), cUDPDataBuffer2).DataString)
        Finally
            objTill2.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub NoticesReachTheTillProgramAndAnsweredOnesComeBackTrue()
        Dim szApp As String = NewAppFolder()
        ' Jobs that till 2's server both answers and hands to its till program, so each RunJob
        ' returns True and each shows up in arrGot.
        Dim arrJobs() As J = {J.eHelpCall, J.eHelpCallAcknoledged, J.eHelpCallCancel, J.eIRCSetItemEnabledDisabled,
            J.eIRCBackupHasBacomeMaster, J.eIRCBroadcastNextNo, J.eIRCSetExchRate, J.eIRCSetClerkDevice, J.eLocalRecache,
            J.eRemoteLogoffClerk, J.eReadBioTemplates, J.eSetFoodWaitingTime, J.eRefreshAfterFile, J.eReadBackgroundImages,
            J.eIRCSetClerkSettings, J.eStartCheckStockNetUpdates, J.eSetTALogonStatus, J.eSetKVCompleteItem,
            J.eIRCBroadcastTableTabSeqNo, J.eDisableTimedEvent, J.eBroadCastMasterChange, J.eSendMessage, J.eRemovePosFromIRC,
            J.eSetTableEnabledDisabled, J.eSetSessionNo, J.eSimulateTrans, J.eTrackUpdated, J.eKioskOrderUpdated}
        Dim arrGot As New List(Of cUDPDataBuffer2)
        Dim objTill2 As cUDPServer = StartTill(szApp, Rec(2), arrGot)
        Try
            For Each eJob As J In arrJobs
                ' The second data line carries the job's code, so each raised packet can be
                ' matched with its job.
                Dim objSender As cUDPSender = Sender(szApp, eJob, "data" & vbLf & CInt(eJob), Rec(1))
                Assert.True(objSender.RunJob(Rec(2)), eJob.ToString())
                objSender.CloseSocket()
            Next
            Assert.True(WaitFor(Function() arrGot.Count = arrJobs.Length))
            ' Each raised packet holds the job code, the code sent in data field 1, and FromEcr 1,
            ' in the order sent.
            Assert.Equal(arrJobs.Select(Function(e) e & ":" & CInt(e) & ":1"), arrGot.Select(Function(p) p.JobCode & ":" & p(1) & ":" & p.FromEcr))
        Finally
            objTill2.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub PumpQueueHoldsNoticesOfItsVLanAndTheHostAnswersEndOfDay()
        Dim szApp As String = NewAppFolder()
        Dim arrGot As New List(Of cUDPDataBuffer2)
        ' Till 2 is on VLan 5 and holds what it receives in its pump queue.
        Dim objTill2 As cUDPServer = StartTill(szApp, Rec(2, , 5), arrGot, True)
        Try
            ' Help calls tagged VLan 3 and VLan 5; both are answered, but the queue ends up with
            ' one packet, the VLan 5 one.
            For Each iVLan As Integer In {3, 5}
                Dim objHelp As cUDPSender = Sender(szApp, J.eHelpCall, "table 4", Rec(1))
                Assert.True(objHelp.RunJob(Rec(2), iVLan))
                objHelp.CloseSocket()
            Next
            Assert.True(WaitFor(Function() objTill2.PumpQueLength = 1))
            Dim objPacket As cUDPDataBuffer2 = objTill2.GetNextPumpQueItem().m_objUDPSession.m_DataRecieved
            Assert.Equal({"eHelpCall", "5", "table 4"}, {objPacket.JobCode.ToString(), CStr(objPacket.VLan), objPacket.DataString})

            ' The task takes the queued EOD packet and answers "Z 12" through that packet's
            ' session, while this thread waits in RunJob.
            Dim objHost As Task = Task.Run(Sub()
                                               WaitFor(Function() objTill2.PumpQueLength = 1)
                                               objTill2.GetNextPumpQueItem().m_objUDPSession.SendReply(J.eEOD, "Z 12")
                                           End Sub)
            Dim objEod As cUDPSender = Sender(szApp, J.eEOD, "", Rec(1))
            Assert.True(objEod.RunJob(Rec(2)))
            objEod.CloseSocket()
            Assert.Equal("Z 12", objEod.JobResponse.DataString)
            objHost.Wait()
            ' Queued packets are never raised through DataRecieved, so arrGot stays empty.
            Assert.Empty(arrGot)

            ' A session made without a till record answers as till 0.
            Dim objRecache As cUDPSender = Sender(szApp, J.eLocalRecache, "", Rec(1))
            ' The session replies to port 12000, the sender's port, so objRecache.GetReply(2)
            ' reads it.
            Dim objBare As New cUDPSession(szApp, New IPEndPoint(IPAddress.Loopback, 12000), Nothing)
            Assert.True(objBare.SendReply(J.eLocalRecache, "OK"))
            objBare.Close()
            Dim objReply As cUDPDataBuffer2 = objRecache.GetReply(2)
            Assert.Equal({"OK", "0"}, {objReply.DataString, CStr(objReply.FromEcr)})
            ' A till numbered above 255 answers as 255.
            Dim objHigh As New cUDPSession(szApp, New IPEndPoint(IPAddress.Loopback, 12000), Rec(300))
            Assert.True(objHigh.SendReply(J.eLocalRecache, "OK"))
            objHigh.Close()
            ' FromEcr is capped, not wrapped: till 300 is read back as 255 and not as 44 (300 -
            ' 256).
            Assert.Equal(255, CInt(objRecache.GetReply(2).FromEcr))
            objRecache.CloseSocket()
        Finally
            objTill2.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub TCPFallbackSendsToEachTillAndQueuesWhatFails()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cIRCFile, 2, False)
        Dim objThis As cECRRec = Rec(1, "")
        Dim szData As String = cUDPSender.FormatSetPLUStockData(1, 42, 2.5, True, False, 10, cPluStockRec.eNumCountDownType.None, 1, 5, 2024, 10, 20, 30, False)
        ' Jobs that fail for till 2 are filed under FailedTCP/002.
        Dim szQueue As String = Path.Combine(szApp, "FailedTCP", "002")
        ' Each call builds a new sender and sends the PLU stock job over TCP to each till in the
        ' IRC table, here only till 2.
        Dim RunTCP = Sub() Call New cUDPSender(szApp, J.eIRCSetPluStock, szData, objThis, False).RunJobTCP(False, cLog.eLogType.SCOT, False)
        ' The listener takes the place of till 2's TCP port 11000 on loopback.
        Dim objListener As New TcpListener(IPAddress.Loopback, 11000)
        ' Reads one frame as the till program's TCP 11000 listener does.
        Dim ReadFrame = Function() As cUDPDataBuffer2
                            Dim objBuff As New cUDPDataBuffer2
                            Using objClient As TcpClient = objListener.AcceptTcpClient()
                                objClient.ReceiveTimeout = 5000
                                Dim arrRead(1023) As Byte
                                ' Reads until the buffer holds a whole frame or the peer closes,
                                ' with a 5 s receive timeout.
                                Do Until objBuff.PacketComplete
                                    Dim iRead As Integer = objClient.GetStream().Read(arrRead, 0, arrRead.Length)
                                    If iRead = 0 Then Exit Do
                                    objBuff.AddData(arrRead.Take(iRead).ToArray())
                                Loop
                            End Using
                            Return objBuff
                        End Function
        objListener.Start()
        Try
            RunTCP()
            Dim objFrame As cUDPDataBuffer2 = ReadFrame()
            ' The frame carries the job code and this till's number, 1.
            Assert.Equal({CInt(J.eIRCSetPluStock), 1}, {CInt(objFrame.JobCode), objFrame.FromEcr})
            Assert.Equal(szData, objFrame.DataString)

            ' Till 2 not listening: the job is queued, and later jobs queue behind it.
            objListener.Stop()
            ' With nothing listening the connect fails, and the job is written as a file in the
            ' queue folder.
            RunTCP()
            objListener.Start()
            ' The listener is back, but the new job still queues behind the older one without
            ' being sent, so no connection is pending.
            RunTCP()
            Assert.False(objListener.Pending())
            ' Queued files are named starting with "9-"; there are two, one for each stock job.
            Assert.Equal(2, Directory.GetFiles(szQueue, "9-*.txt").Length)
            Assert.Equal(szData, File.ReadAllText(Directory.GetFiles(szQueue)(0)))
            Threading.Thread.Sleep(50) ' a later file time than the files before (file times are coarse)
            ' The exchange rate job also queues, behind the two stock jobs.
            Call New cUDPSender(szApp, J.eIRCSetExchRate, "1.25", objThis, False).RunJobTCP(False, cLog.eLogType.SCOT, False)

            ' Resent in the order queued.
            cUDPSender.SendFailedFiles(szApp, objThis)
            ' Three frames arrive in queue order.
            Assert.Equal(szData & "|" & szData & "|1.25", ReadFrame().DataString & "|" & ReadFrame().DataString & "|" & ReadFrame().DataString)
            Assert.Empty(Directory.GetFiles(szQueue))

            objListener.Stop()
            RunTCP()
            Assert.Single(Directory.GetFiles(szQueue))
            ' ClearFailedFiles removes queued files without sending them.
            cUDPSender.ClearFailedFiles(szApp)
            Assert.Empty(Directory.GetFiles(szQueue))

            ' Till 2 busy (its one waiting connection not yet taken): the first try times out, the
            ' second gets through, and the job is not queued as well.
            objListener.Start(0)
            Using objWaiting As New TcpClient("127.0.0.1", 11000)
                Dim objRun As Task = Task.Run(RunTCP)
                ' After 6.5 s the first try has timed out; accepting and closing objWaiting's
                ' connection frees the slot, so the retry connects.
                Threading.Thread.Sleep(6500)
                objListener.AcceptTcpClient().Close()
                objRun.Wait()
                ' The job reaches the listener, and the queue stays empty.
                Assert.Equal(szData, ReadFrame().DataString)
                Assert.Empty(Directory.GetFiles(szQueue))
            End Using
        Finally
            objListener.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub SendSalesBroadcastsASaleLineOrSendsItToEachOtherTillOnLine()
        Dim szApp As String = NewAppFolder()
        Dim arrGot As New List(Of cUDPDataBuffer2)
        Dim objTill2 As cUDPServer = StartTill(szApp, Rec(2), arrGot)
        Dim objLine As New cTransItem With {.PluNo = 101, .Description = "Cola", .Qty = 2, .Value = 3.5D}
        Try
            Dim objSender As cUDPSender = Sender(szApp, J.eIRCNoJobSpecified, "", Rec(1))
            ' Without TCP mode SendSales broadcasts the line; till 2's server raises it as the
            ' fields 0, PLU, description, quantity and value.
            Assert.True(objSender.SendSales(objLine))
            objSender.CloseSocket()
            Assert.True(WaitFor(Function() arrGot.Count = 1))
            SyncLock arrGot
                Assert.Equal({"0", "101", "Cola", "2", "3.5"}, arrGot(0).DataArray)
            End SyncLock
        Finally
            objTill2.StopServer()
        End Try

        ' Per till: tills 2 and 3 get the line, this till (1) and till 4, off line, do not.
        AddTerminal(New cIRCFile, 1, True, "127.0.0.11")
        AddTerminal(New cIRCFile, 2, False, "127.0.0.2")
        AddTerminal(New cIRCFile, 3, False, "127.0.0.3")
        AddTerminal(New cIRCFile, 4, False, "127.0.0.4", False)
        ' A UdpClient bound to each till's address on port 11000 shows whether a datagram was sent
        ' there; every 127.x.x.x address is loopback, so each can be bound.
        Dim arrTills() As UdpClient = {"127.0.0.2", "127.0.0.3", "127.0.0.11", "127.0.0.4"}.Select(Function(sz) New UdpClient(New IPEndPoint(IPAddress.Parse(sz), 11000))).ToArray()
        Try
            ' In TCP mode SendSales sends to each on-line till row of the IRC table except this
            ' one, till 1.
            Dim objPerTill As New cUDPSender(szApp, J.eIRCNoJobSpecified, "", Rec(1), True)
            Assert.True(objPerTill.SendSales(objLine))
            objPerTill.CloseSocket()
            ' Gives the datagrams time to arrive before Available is checked.
            Threading.Thread.Sleep(300)
            Assert.Equal({True, True, False, False}, arrTills.Select(Function(o) o.Available > 0).ToArray())
        Finally
            Array.ForEach(arrTills, Sub(o) o.Close())
        End Try
    End Sub

End Class
