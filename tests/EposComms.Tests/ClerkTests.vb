Imports System.IO

''' <summary>
''' Tests of clerk status, time attendance and clerk message jobs. Each job goes from client till 2
''' to a master on loopback, and the master's shared state or files are then checked.
''' </summary>
Public Class ClerkTests

    ''' <summary>Runs a job from till 2 against a master (till 1) started on loopback in a new app folder.</summary>
    Private Sub WithMaster(objJob As Action(Of String, cTCPClient2))
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        ' A new port for each run keeps this master apart from any other test's server that is
        ' still listening.
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Dim objClient As New cTCPClient2(szApp, Till(2))
        Try
            ' The connect assert sits inside Try, so if the connection fails the Finally still
            ' disconnects and stops the server, and no listener is left behind for later tests.
            Assert.True(objClient.Connect("127.0.0.1", iPort))
            objJob(szApp, objClient)
        Finally
            ' The client disconnects before the server stops, which is the reverse of the order
            ' they were started in.
            objClient.Disconnect()
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub SetClerkStatusRecordsWhereTheClerkIsLoggedOn()
        WithMaster(Sub(szApp, objClient)
                       ' The asserts below show that the first argument is stored as Location and
                       ' the second as Clerk. The True flag logs the clerk on.
                       Assert.True(objClient.SetClerkStatus(4, 7, True))
                       ' GetClerkStatus is a shared table indexed by till number, so entry 2
                       ' belongs to the calling till.
                       Dim objStatus As cTCPServer2.cClerkStatus = cTCPServer2.GetClerkStatus()(2)
                       Assert.Equal({2L, 7L, 4L}, {objStatus.Ecr, objStatus.Clerk, objStatus.Location})
                       Assert.True(objClient.SetClerkStatus(4, 7, False))
                       ' objStatus is not fetched again, so the logoff is seen through the same
                       ' record object. Clerk and Location are both cleared to 0.
                       Assert.Equal({0L, 0L}, {objStatus.Clerk, objStatus.Location})
                   End Sub)
    End Sub

    <Fact>
    Public Sub TimeAttendanceLogsClerksOnAndOffAndListsTheRecords()
        WithMaster(Sub(szApp, objClient)
                       Dim dtStart As Date = Date.Today.AddDays(-1).AddHours(9)
                       ' A LogOff with no open logon returns only an error text. Neither the
                       ' comms-error flag nor the logged-on flag is set.
                       Dim objRec As cTimeAttendanceRec = objClient.TaLogonLogoff(7, cTCPClient2.eTALogonType.LogOff, 12, 3, dtStart)
                       Assert.Equal("Clerk Not Logged On", objRec.m_szError)
                       Assert.False(objRec.m_bCommsError Or objRec.m_bLoggedOn)

                       ' Auto toggles the clerk's state. Here the clerk is off, so Auto logs on
                       ' and records job 3 and the given time.
                       objRec = objClient.TaLogonLogoff(7, cTCPClient2.eTALogonType.Auto, 12, 3, dtStart)
                       Assert.True(objRec.m_bLoggedOn)
                       Assert.Equal({7L, 3L}, {objRec.m_lClerkID, objRec.m_lJobNo})
                       Assert.Equal(dtStart, objRec.m_dtLogon)
                       Dim lFirstID As Long = objRec.m_lID
                       ' An explicit LogOn while the clerk is already on is refused with a
                       ' message. It does not open a second record.
                       Assert.Equal("Clerk Already Logged On", objClient.TaLogonLogoff(7, cTCPClient2.eTALogonType.LogOn, 12, 3, dtStart.AddHours(1)).m_szError)
                       ' A second Auto, eight hours later, closes the same record. The ID stays
                       ' the same and the logoff time is set.
                       objRec = objClient.TaLogonLogoff(7, cTCPClient2.eTALogonType.Auto, 12, 3, dtStart.AddHours(8))
                       Assert.False(objRec.m_bLoggedOn)
                       Assert.Equal({lFirstID, dtStart.AddHours(8).Ticks}, {objRec.m_lID, objRec.m_dtLogoff.Ticks})

                       ' A logon older than the hours tolerance counts as logged off and is closed by its ID.
                       Dim lOpenID As Long = objClient.TaLogonLogoff(7, cTCPClient2.eTALogonType.LogOn, 12, 4, dtStart.AddHours(9)).m_lID
                       ' The logon is at yesterday 18:00, which is at least 6 and at most 30 hours
                       ' before now. A 1-hour tolerance therefore treats it as logged off. The
                       ' record comes back with its ID and an unset logoff time (Date.MinValue).
                       objRec = objClient.TaStatus(7, 1)
                       Assert.False(objRec.m_bLoggedOn)
                       Assert.Equal({lOpenID, Date.MinValue.Ticks}, {objRec.m_lID, objRec.m_dtLogoff.Ticks})
                       ' A 48-hour tolerance covers that same logon, so the clerk is still
                       ' reported as logged on.
                       Assert.True(objClient.TaStatus(7, 48).m_bLoggedOn)
                       Dim dtClose As Date = dtStart.AddHours(10)
                       ' The close time is passed as day, month, year, hour and minute. Here that
                       ' is yesterday at 19:00:00, which equals dtClose because dtStart has no
                       ' minutes or seconds.
                       objRec = objClient.TaLogoffByID(lOpenID, dtClose.Day, dtClose.Month, dtClose.Year, dtClose.Hour, 0, "")
                       Assert.Equal(String.Empty, objRec.m_szError)
                       Assert.Equal(dtClose, objRec.m_dtLogoff)
                       Dim szError As String = String.Empty
                       ' The record is already closed, so a second close by the same ID fails. The
                       ' error comes back through the szError argument, so the date given here
                       ' does not matter.
                       objClient.TaLogoffByID(lOpenID, 1, 1, 2020, 1, 0, szError)
                       Assert.Equal("Clerk Not Logged On", szError)

                       ' The list is a 1-based Collection holding both records in logon order. Its
                       ' items are read late-bound.
                       Dim collList As Collection = objClient.GetTAList()
                       Assert.Equal(2, collList.Count)
                       Assert.Equal({lFirstID, 3L}, {collList(1).m_lID, collList(1).m_lJobNo})
                       Assert.Equal({lOpenID, dtClose.Ticks}, {collList(2).m_lID, collList(2).m_dtLogoff.Ticks})

                       ' A till whose regional setting writes a decimal comma.
                       UnderCulture("de-DE", Sub() Assert.True(objClient.TaLogonLogoff(8, cTCPClient2.eTALogonType.Auto, 1.5, 3, dtStart).m_bLoggedOn))
                   End Sub)
    End Sub

    <Fact>
    Public Sub ClerkStatusIsKeptAndToldToTheOtherOnlineTills()
        ' Three tills are set up: 1 is the master and the sender, 2 is online, and 3 is marked
        ' offline.
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cIRCFile, 1, True)
        AddTerminal(New cIRCFile, 2, False)
        AddTerminal(New cIRCFile, 3, False, bOnLine:=False)
        Dim arrPackets As New List(Of String)
        Dim objUDP As New cUDPServer(Nothing)
        ' The handler may run on the UDP receive thread, so each packet is added under a lock as
        ' "job:data".
        AddHandler objUDP.DataRecieved, Sub(sender, e)
                                            SyncLock arrPackets
                                                arrPackets.Add(e.Packet.JobCode & ":" & e.Packet.DataString)
                                            End SyncLock
                                        End Sub
        Assert.True(objUDP.StartServer(szApp, 11000, Till(2), False))
        Try
            ' With False this call should tell no other till. The only packet expected below
            ' carries the data from the second call, which passes True.
            cTAClerkStatus.SetClerkStatus(szApp, 7, cTAClerkStatus.cTAClerkStatusRec.eStatus.eLoggedOn, False, Till(1))
            Assert.Equal(cTAClerkStatus.cTAClerkStatusRec.eStatus.eLoggedOn, cTAClerkStatus.GetClerkStatus(7).Status)
            ' A status that has just been set does not need checking.
            Assert.False(cTAClerkStatus.GetClerkStatus(7).CheckLogon)
            ' GetClerkStatus hands back the kept record, so backdating LastSet by a day changes
            ' the stored entry and makes CheckLogon true.
            cTAClerkStatus.GetClerkStatus(7).LastSet = Date.Now.AddDays(-1)
            Assert.True(cTAClerkStatus.GetClerkStatus(7).CheckLogon)
            cTAClerkStatus.SetClerkStatus(szApp, 7, cTAClerkStatus.cTAClerkStatusRec.eStatus.eLoggedOff, True, Till(1))
            Assert.Equal(cTAClerkStatus.cTAClerkStatusRec.eStatus.eLoggedOff, cTAClerkStatus.GetClerkStatus(7).Status)
            ' Till 2 only: not this till (1), not the till off line (3), all on 127.0.0.1:11000.
            Assert.True(WaitFor(Function() arrPackets.Count > 0, 5))
            ' The extra half second gives any unexpected second packet, such as one to till 3,
            ' time to arrive before the exact-list assert.
            Threading.Thread.Sleep(500)
            ' The packet data is the clerk number and the new status, separated by a line feed.
            Assert.Equal({cUDPSender.eIRCJobTypes.eSetTALogonStatus & ":7" & vbLf & "0"}, arrPackets.ToArray())
        Finally
            objUDP.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ClerkMessageFilesAreKeptForTheClerkAndDeleted()
        WithMaster(Sub(szApp, objClient)
                       Dim szSource As String = Path.Combine(szApp, "note.txt")
                       ' The message is expected to be kept under the named folder of the master's
                       ' app folder, keeping the source file's name.
                       Dim szKept As String = Path.Combine(szApp, "ClerkMsgs", "note.txt")
                       File.WriteAllText(szSource, "Hello clerk")
                       Assert.True(objClient.SendClerkMessageFile(szSource, Nothing, "ClerkMsgs", True, 7, False, False))
                       Assert.Equal("Hello clerk", File.ReadAllText(szKept))
                       ' Only a missing file is taken: "2" counts as sent and the kept file stays.
                       File.WriteAllText(szSource, "Changed")
                       Assert.True(objClient.SendClerkMessageFile(szSource, Nothing, "ClerkMsgs", True, 7, False, False))
                       Assert.Equal("Hello clerk", File.ReadAllText(szKept))

                       ' Messages are deleted by clerk number and file name. The asserts below
                       ' show that this removes both the kept file and the clerk's table row.
                       Assert.True(objClient.DeleteClerkMessages(New ArrayList({New cClerkMsgRec With {.m_lClerkNo = 7, .m_szFileName = "note.txt"}})))
                       Assert.False(File.Exists(szKept))
                       Dim objTable As New cClerkMessages
                       ' The table is reopened on the master's database, and it should now have no
                       ' rows.
                       Assert.True(objTable.Open("SELECT * FROM ClerkMessages", True))
                       Assert.Equal(0, objTable.RecordCount)
                   End Sub)
    End Sub

End Class
