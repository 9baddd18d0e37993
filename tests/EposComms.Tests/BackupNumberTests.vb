Imports System.IO

''' <summary>Backup bills on the other till, bill and sequence numbers and random codes from the master.</summary>
Public Class BackupNumberTests

    ''' <summary>
    ''' Master till 1 and till 2 (IRC rows on 127.0.0.1) in this process: the server on 16000 answers
    ''' as till 2 in the same database, where its backup rows (IsBackup=1) stand beside the master's bills.
    ''' </summary>
    Private Sub WithTills(objJob As Action(Of String, cTCPClient2))
        ' Each call gets its own app folder from NewAppFolder, and both the master and the client
        ' below are handed that same folder, so their files and rows sit side by side.
        Dim szApp As String = NewAppFolder()
        ' Till 1 goes into the terminal config and the IRC rows with True as the last argument,
        ' and till 2 only into the IRC rows with False; only till 1 is the master.
        AddTerminal(New cTerminalConfig, 1, True)
        AddTerminal(New cIRCFile, 1, True)
        AddTerminal(New cIRCFile, 2, False)
        ' The port here is the fixed 16000 named in the summary, whereas WithMaster takes a port
        ' from FreePort.
        Dim objServer As cTCPServer2 = StartMaster(szApp, 16000)
        ' The client is built on the master's app folder, so the backup folders and TrackingMaster
        ' rows the tests check are the ones the master writes.
        Dim objTill As New cTCPClient2(szApp, Till(2))
        Try
            ' The connect must succeed before the job runs; if it or any assert in the job fails,
            ' the Finally block still disconnects the client and stops the server.
            Assert.True(objTill.Connect("127.0.0.1", 16000))
            objJob(szApp, objTill)
        Finally
            ' The client is disconnected before the server is stopped.
            objTill.Disconnect()
            objServer.StopServer(False)
        End Try
    End Sub

    ''' <summary>Opens (creates) table lOffset on the master; its GUID.</summary>
    Private Function Open(objTill As cTCPClient2, lOffset As Long) As String
        ' Arguments in the same order as BillTests.Open: location 1, clerk 7, table type, bill
        ' number -1 (the next one), not suspended, created when missing, named "Table n". Only the
        ' result's file name, which is the bill's GUID, is kept.
        Return objTill.OpenTrack(1, New cClerkRec With {.ClerkID = 7}, cTransaction.eTrackType.eTable, lOffset, -1, True, False, False, False, True, "", "Table " & lOffset, 0, False, Nothing, 0).szFileName
    End Function

    ''' <summary>The bill files in szApp's TrackMasterBackup, sorted, and the number of backup rows.</summary>
    Private Function Backups(szApp As String, ParamArray arrExpected() As String) As Boolean
        Dim arrFiles As List(Of String) = Directory.GetFiles(Path.Combine(szApp, "TrackMasterBackup"), "*.Bin").Select(Function(s) Path.GetFileNameWithoutExtension(s)).ToList()
        ' Both lists are sorted before comparing, so order does not matter; the count of rows that
        ' TrackCount(False, True) gives (the backup rows) must also equal the number expected.
        ' Called with nothing expected, it is True only when the folder holds no .Bin file and no
        ' backup row is left.
        Return arrFiles.OrderBy(Function(s) s).SequenceEqual(arrExpected.OrderBy(Function(s) s)) AndAlso New cTrackingMaster().TrackCount(False, True) = arrExpected.Length
    End Function

    <Fact>
    Public Sub ABillIsBackedUpOnTheOtherTillAndRemovedThere()
        WithTills(Sub(szApp, objTill)
                      ' The bill is opened through the client, and it stays held by till 2.
                      Dim szGUID As String = Open(objTill, 5)
                      ' The send only starts here, so the result is waited for below rather than
                      ' checked at once.
                      Call New cSendRemoveBackupTrack(szApp, szGUID, 0).StartSendBackupTrack()
                      ' Waits (limit 5) until exactly this GUID's file and one backup row exist
                      ' and the BackupToSend folder has been emptied.
                      Assert.True(WaitFor(Function() Backups(szApp, szGUID) AndAlso Directory.GetFiles(Path.Combine(szApp, "BackupToSend")).Length = 0, 5))
                      ' The backup file must deserialize to the same bill, named "Table 5".
                      Assert.Equal("Table 5", cTransaction.Deserialize(Path.Combine(szApp, "TrackMasterBackup", szGUID & ".Bin"), False).TrackName)
                      Dim objRows As New cTrackingMaster
                      Assert.True(objRows.Open("SELECT * FROM TrackingMaster WHERE IsBackup=1", True))
                      ' A fresh database gives this first bill number 1; TrackType 1 is the table
                      ' type, the same value BillListTests reads back for a table.
                      Assert.Equal({szGUID, "1", "5", "1"}, {objRows.StringValue("TrackFileName"), objRows.StringValue("TrackType"), objRows.StringValue("Offset"), objRows.StringValue("BillNo")})

                      ' Removal also only starts here, so it too is waited for.
                      Call New cSendRemoveBackupTrack(szApp, szGUID, 0).StartRemoveBackupTrack()
                      ' No file and no backup row must remain.
                      Assert.True(WaitFor(Function() Backups(szApp), 5))
                      ' The master's own live bill is untouched: TrackCount(False, False) still
                      ' counts the one table.
                      Assert.Equal(1L, objRows.TrackCount(False, False))
                  End Sub)
    End Sub

    <Fact>
    Public Sub ResyncSendsTheBillsAfreshAndATillThatIsNotMasterFetchesThem()
        WithTills(Sub(szApp, objTill)
                      ' Two live tables, 5 and 6, give two bills for the resync to send.
                      Dim arrGUIDs() As String = {Open(objTill, 5), Open(objTill, 6)}
                      Dim szOld As String = Path.Combine(szApp, "TrackMasterBackup", "old.Bin")
                      ' A stale backup named "old" is planted: a copy of table 5's file plus its
                      ' own backup row, so the resync has something to clear.
                      File.Copy(Path.Combine(szApp, "TrackMaster", arrGUIDs(0) & ".Bin"), szOld)
                      Call New cTrackingMaster().AddBackupTrack(szOld)
                      Assert.True(Backups(szApp, "old"))
                      ' A resync takes no GUID; afterwards the backups must be exactly the two
                      ' live bills, with "old" gone.
                      Call New cSendRemoveBackupTrack(szApp, String.Empty, 0).StartResync()
                      Assert.True(WaitFor(Function() Backups(szApp, arrGUIDs), 5))

                      ' Till 2 (its own folder, not master) clears its backups and fetches the master's bills.
                      Dim szTill2 As String = Path.Combine(szApp, "till2") & Path.DirectorySeparatorChar
                      ' Till 2 gets its own folder with its own stale "old" backup, separate from
                      ' the master's folder.
                      Directory.CreateDirectory(szTill2 & "TrackMasterBackup")
                      File.Copy(Path.Combine(szApp, "TrackMaster", arrGUIDs(0) & ".Bin"), szTill2 & "TrackMasterBackup" & Path.DirectorySeparatorChar & "old.Bin")
                      Dim objConfig As New cTerminalConfig
                      ' The terminal config row in the shared database is rewritten to till 2 and
                      ' not master, so the resync that follows runs as a till that is not master.
                      Assert.True(objConfig.Find("", False))
                      objConfig.Fields("EcrNo") = 2
                      objConfig.Fields("IsMaster") = False
                      Assert.True(objConfig.Update())
                      ' Started from till 2's folder, the resync fetches the master's bills into
                      ' that folder.
                      Call New cSendRemoveBackupTrack(szTill2, String.Empty, 0).StartResync()
                      ' Till 2's backup folder must then hold both GUIDs and no "old".
                      Assert.True(WaitFor(Function() Backups(szTill2, arrGUIDs), 5))
                      ' This client is made for till 2's folder but is never connected, and the
                      ' fetch through it must return False.
                      Assert.False(New cTCPClient2(szTill2, Till(2)).GetMasterTrackFile(arrGUIDs(0), szTill2 & "copy.Bin"))
                  End Sub)
    End Sub

    ''' <summary>A master (till 1) on a free port with till 2 connected, and a UDP server on 11000 keeping "job:data" of each notice.</summary>
    Private Sub WithMaster(objJob As Action(Of cTCPClient2, List(Of String)))
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        ' A free port lets WithMaster runs use their own master port; the UDP port 11000 stays
        ' fixed.
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Dim arrNotices As New List(Of String)
        Dim objUDP As New cUDPServer(Nothing)
        ' The handler may run off the test thread, so each "job:data" entry is added under a lock.
        AddHandler objUDP.DataRecieved, Sub(sender, e)
                                            SyncLock arrNotices
                                                arrNotices.Add(e.Packet.JobCode & ":" & e.Packet.DataString)
                                            End SyncLock
                                        End Sub
        Dim objTill As New cTCPClient2(szApp, Till(2))
        Try
            ' The UDP server is started as till 2 on the master's folder before the client
            ' connects, so it is already listening when the job's first call is made.
            Assert.True(objUDP.StartServer(szApp, 11000, Till(2), False))
            Assert.True(objTill.Connect("127.0.0.1", iPort))
            objJob(objTill, arrNotices)
        Finally
            ' Teardown runs even when an assert fails: client, then UDP server, then master.
            objTill.Disconnect()
            objUDP.StopServer()
            objServer.StopServer(False)
        End Try
    End Sub

    ''' <summary>A live bill row on the master.</summary>
    Private Sub AddBill(eType As cTransaction.eTrackType, lOffset As Long, lBillNo As Long)
        ' The row is written straight to TrackingMaster with no bill file, only to mark a number
        ' as in use for the number jobs.
        Dim objRow As New cTrackingMaster
        objRow.AddNew()
        objRow.Fields("TrackType") = eType
        objRow.Fields("Offset") = lOffset
        objRow.Fields("BillNo") = lBillNo
        Assert.True(objRow.Update())
    End Sub

    ''' <summary>Waits for the notices expected, in any order.</summary>
    Private Sub AssertNotices(arrNotices As List(Of String), ParamArray arrExpected() As String)
        ' Waits (limit 5) until at least as many notices as expected have arrived.
        Assert.True(WaitFor(Function() arrNotices.Count >= arrExpected.Length, 5))
        ' The 200 ms pause lets any surplus notice arrive, so the equality below also fails on
        ' extra notices and not only on missing ones.
        Threading.Thread.Sleep(200)
        ' Both lists are sorted before comparing, because notices can arrive in any order.
        Assert.Equal(arrExpected.OrderBy(Function(s) s), arrNotices.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub NextOrderNoSkipsNumbersInUseAndTellsTheTills()
        WithMaster(Sub(objTill, arrNotices)
                       ' A table row with bill 1 and a TrackingNo row at offset 1 are put in place
                       ' before any number is asked for.
                       AddBill(cTransaction.eTrackType.eTable, 4, 1)
                       AddBill(cTransaction.eTrackType.TrackingNo, 1, 0)
                       ' Three eBill requests in a row are expected to give 1, then 2, then 1
                       ' again.
                       Assert.Equal({1L, 2L, 1L}, {objTill.NextOrderNo(cControl.ControlTypes.eBill, 2), objTill.NextOrderNo(cControl.ControlTypes.eBill, 2), objTill.NextOrderNo(cControl.ControlTypes.eBill, 2)})
                       Assert.Equal(2L, objTill.NextOrderNo(cControl.ControlTypes.DirectOrderNo, 0))
                       ' Offset 1 is taken by the TrackingNo row, so the next tracking number
                       ' expected is 2.
                       Assert.Equal(2L, objTill.NextOrderNo(cControl.ControlTypes.TrackingNo, 0))
                       ' Five number requests are expected to give exactly five notices, all with
                       ' job code 11.
                       AssertNotices(arrNotices, "11:1,1", "11:2,1", "11:1,1", "11:2,2", "11:2,6")
                   End Sub)
    End Sub

    <Fact>
    Public Sub NextTableTabSeqNoSkipsTablesInUseAndTellsTheTills()
        WithMaster(Sub(objTill, arrNotices)
                       ' Table 1 is in use, so the next table expected is 2, while tabs have no
                       ' row and start at 1.
                       AddBill(cTransaction.eTrackType.eTable, 1, 1)
                       Assert.Equal(2L, objTill.NextTableTabSeqNo(cTransaction.eTrackType.eTable))
                       Assert.Equal(1L, objTill.NextTableTabSeqNo(cTransaction.eTrackType.eTab))
                       ' The clerk type is expected to give 0, and only the table and tab requests
                       ' give notices, which makes two notices for three calls.
                       Assert.Equal(0L, objTill.NextTableTabSeqNo(cTransaction.eTrackType.eClerk))
                       AssertNotices(arrNotices, "29:1,2", "29:2,1")
                   End Sub)
    End Sub

    <Fact>
    Public Sub ResetBillAndTicketNumbersStartThemAgainAndTellTheTills()
        WithMaster(Sub(objTill, arrNotices)
                       ' Bill number and ticket (direct order) number each start at 1.
                       objTill.NextOrderNo(cControl.ControlTypes.eBill, 0)
                       objTill.NextOrderNo(cControl.ControlTypes.DirectOrderNo, 0)
                       ' Resetting bill numbers restarts only the bill count (1 again); the ticket
                       ' count goes on to 2.
                       Assert.True(objTill.ResetBillNumbers())
                       Assert.Equal(1L, objTill.NextOrderNo(cControl.ControlTypes.eBill, 0))
                       Assert.Equal(2L, objTill.NextOrderNo(cControl.ControlTypes.DirectOrderNo, 0))
                       ' Resetting ticket numbers restarts only tickets (1 again); bills go on to
                       ' 2.
                       Assert.True(objTill.ResetTicketNumbers())
                       Assert.Equal(1L, objTill.NextOrderNo(cControl.ControlTypes.DirectOrderNo, 0))
                       Assert.Equal(2L, objTill.NextOrderNo(cControl.ControlTypes.eBill, 0))
                       ' Six number requests and two resets are expected to give eight notices,
                       ' all with job code 11.
                       AssertNotices(arrNotices, "11:1,1", "11:1,2", "11:0,1", "11:1,1", "11:2,2", "11:0,2", "11:1,2", "11:2,1")
                   End Sub)
    End Sub

    <Fact>
    Public Sub RandomCodesAreHandedOutOnceUntilReset()
        WithMaster(Sub(objTill, arrNotices)
                       ' Six and then four "Voucher" codes from the range 1 to 10 must together be
                       ' every number from 1 to 10, each once.
                       Dim arrFirst() As String = objTill.GetRandomCodes(6, 1, 10, "Voucher").m_arrCodes
                       Dim arrRest() As String = objTill.GetRandomCodes(4, 1, 10, "Voucher").m_arrCodes
                       Assert.Equal(Enumerable.Range(1, 10).Select(Function(i) i.ToString()), arrFirst.Concat(arrRest).OrderBy(Function(s) CInt(s)))
                       ' An eleventh "Voucher" code cannot be given: the result is an error with
                       ' no code array.
                       Dim objNone As cTCPClient2.cGetRandomCodesResult = objTill.GetRandomCodes(1, 1, 10, "Voucher")
                       Assert.True(objNone.m_bError)
                       Assert.Null(objNone.m_arrCodes)
                       ' "Gift" draws from its own set, so three codes still come out after
                       ' "Voucher" is used up.
                       Assert.Equal(3, objTill.GetRandomCodes(3, 1, 10, "Gift").m_arrCodes.Length)

                       Assert.False(objTill.ResetRandomCodes("Voucher").m_bError)
                       ' After the reset, all ten "Voucher" codes are handed out again, all
                       ' distinct.
                       Assert.Equal(10, objTill.GetRandomCodes(10, 1, 10, "Voucher").m_arrCodes.Distinct().Count())
                       ' The "Voucher" reset left "Gift" alone: with three of its ten codes taken,
                       ' eight more are refused.
                       Assert.True(objTill.GetRandomCodes(8, 1, 10, "Gift").m_bError)
                   End Sub)
    End Sub

End Class
