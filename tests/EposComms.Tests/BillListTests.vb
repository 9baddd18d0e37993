Imports System.IO

''' <summary>Bill lists, removal, moves and lock upkeep on the running master that a BillTests set-up starts.</summary>
Public Class BillListTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so every test gets a new BillTests: a
    ''' new folder, a new free port and a new master.
    ''' </summary>
    Private ReadOnly m_objBills As New BillTests
    Private Const eTable As cTransaction.eTrackType = cTransaction.eTrackType.eTable
    Private Const eOK As cTCPClient2.cStoreTrackResult.eNumErrorCodes = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK

    ''' <summary>
    ''' Hands the teardown to BillTests, which disconnects each till it made and stops the master.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        m_objBills.Dispose()
    End Sub

    ''' <summary>The till holding the bill; -1 when neither its row nor its file is on the master.</summary>
    Private Function OnEcr(szGUID As String) As Long
        Dim objRow As New cTrackingMaster
        ' Row found: the till number in its OnEcr field.
        If objRow.FindTrackByGUID(szGUID).m_bFound Then Return objRow.LongValue("OnEcr")
        ' No row: 0 if the bill file is still in TrackMaster, -1 when both row and file are gone,
        ' which is what the removal tests expect.
        Return If(File.Exists(Path.Combine(m_objBills.m_szApp, "TrackMaster", szGUID & ".Bin")), 0, -1)
    End Function

    ''' <summary>The final value recorded for an EFT reference.</summary>
    Private Function EFTFinalValue(szRef As String) As Decimal
        Dim objEFT As New cEFTTransactionsComplete
        ' The Open call must succeed, and the first row's FinalValue is returned as a Decimal.
        Assert.True(objEFT.Open("SELECT * FROM EFTTransactionsComplete WHERE EFTRef='" & szRef & "'", True))
        Return Convert.ToDecimal(objEFT.Fields("FinalValue"))
    End Function

    <Fact>
    Public Sub ListJobsDecodeTheBillsOnTheMasterAndAnEmptyMasterGivesEmptyLists()
        Dim objTill As cTCPClient2 = m_objBills.Till(2)
        ' On an empty master every list is empty, and the backup list comes back as Nothing rather
        ' than as an empty collection.
        Assert.Equal(0, objTill.GetTracksList(1, eTable, False, False, False, 0).Count)
        Assert.Equal(0, objTill.GetTrackInfoList(5, eTable, False, False, 1, False).Count)
        Assert.Null(objTill.GetBackupTracks(1).m_CollTracks)
        Assert.Equal(0L, objTill.TrackCount(False, False))
        Assert.False(objTill.AnySuspendedTracks(1, 7, "", False, False))

        ' Table 5 stays held by till 2, while table 6 is stored and let go.
        Dim szTable5 As String = m_objBills.Open(objTill, 5).szFileName
        m_objBills.StoreAndRelease(objTill, m_objBills.Open(objTill, 6).objTrans)
        ' A clerk bill at offset 7 is opened with the suspended argument set to True.
        Dim szSuspended As String = objTill.OpenTrack(1, m_objBills.m_objClerk, cTransaction.eTrackType.eClerk, 7, -1, True, True, False, False, True, "", "Clerk 7", 0, False, Nothing, 0).szFileName
        Assert.True(m_objBills.OnMaster(szSuspended).SuspendedSale)
        Dim objBackup As New cTrackingMaster
        ' A backup row is written directly at location 1, with no bill file.
        objBackup.AddNew()
        objBackup.Fields("TrackFileName") = "backup"
        objBackup.Fields("IsBackup") = True
        objBackup.Fields("Location") = 1
        Assert.True(objBackup.Update())

        ' Only tables 5 and 6 are listed; the clerk bill and the backup row are left out.
        Dim arrTables As Collection = objTill.GetTracksList(1, eTable, False, False, True, 0)
        Assert.Equal(2, arrTables.Count)
        Dim objRec As cTrackMasterRec = arrTables(1)
        Assert.Equal({szTable5, "Table 5"}, {objRec.m_szFileName, objRec.m_szTrackDesc})
        ' Type 1 (table), offset 5, bill 1, location 1, held by till 2, master till 1.
        Assert.Equal({1L, 5L, 1L, 1L, 2L, 1L}, {CLng(objRec.m_eTrackType), objRec.m_lOffset, objRec.m_lBillNo, objRec.m_lLocation, objRec.m_iOnEcr, objRec.m_iMasterEcr})
        ' With 6 as the last argument, only one of the two tables is listed.
        Assert.Equal(1, objTill.GetTracksList(1, eTable, False, False, False, 6).Count)
        Assert.Equal(0, objTill.GetTracksList(2, eTable, False, False, True, 0).Count)
        ' Given 5 and 1, which match table 5's offset and bill number, the list finds table 5;
        ' with 99 it finds nothing.
        Assert.Equal(szTable5, CType(objTill.GetTracksList(1, eTable, 5, 1, False)(1), cTrackMasterRec).m_szFileName)
        Assert.Equal(0, objTill.GetTracksList(1, eTable, 5, 99, False).Count)

        objRec = objTill.GetTrackInfoList(5, eTable, False, False, 1, True)(1)
        Assert.Equal({szTable5, "Table 5"}, {objRec.m_szFileName, objRec.m_szTrackDesc})
        ' The info list also carries clerk 7 as the clerk who last used the bill.
        Assert.Equal(7L, objRec.m_lClerkLastUsed)
        ' Card "7" finds the suspended clerk bill at location 1; at location 2 nothing is found.
        objRec = objTill.GetTrackListFromTrackCard("7", False, False, 1, True, True, True)(1)
        Assert.Equal(szSuspended, objRec.m_szFileName)
        Assert.True(objRec.m_bSuspended)
        Assert.Equal(0, objTill.GetTrackListFromTrackCard("7", False, False, 2, True, False, False).Count)
        Assert.Equal("backup", CType(objTill.GetBackupTracks(1).m_CollTracks(1), cTrackMasterRec).m_szFileName)
        ' Three live bills (tables 5 and 6 and clerk 7) and one backup row.
        Assert.Equal({3L, 1L}, {objTill.TrackCount(False, False), objTill.TrackCount(False, True)})
        Assert.True(objTill.AnySuspendedTracks(1, 7, "", False, False))
        ' Passing the suspended bill's own GUID leaves no other suspended bill, so the answer is
        ' False.
        Assert.False(objTill.AnySuspendedTracks(1, 7, szSuspended, False, False))
    End Sub

    <Fact>
    Public Sub RemoveSubTrackDeleteAndClearTakeTheRowAndTheFileAndRaiseOnTrackUpdated()
        Dim objTill2 As cTCPClient2 = m_objBills.Till(2), objTill3 As cTCPClient2 = m_objBills.Till(3)
        Dim szHeld As String = m_objBills.Open(objTill2, 5).szFileName
        ' Till 3 cannot remove a bill held by till 2; the refusal leaves it on till 2.
        Assert.Equal(cTCPClient2.cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore, objTill3.RemoveTrackFromMaster(szHeld, False, False, 10D, "", True, eTable, 5).m_eErrorCode)
        Assert.Equal(2L, OnEcr(szHeld))
        ' Clerk 7 is set as signed on at till 2, so the removal below can be seen to clear it to
        ' 0.
        Assert.True(objTill2.SetClerkStatus(1, 7, True))
        ' The holding till's removal drops the row and the file and records the EFT final value of
        ' 10.
        Assert.Equal(eOK, objTill2.RemoveTrackFromMaster(szHeld, True, False, 10D, "EFT5", True, eTable, 5).m_eErrorCode)
        Assert.Equal(-1L, OnEcr(szHeld))
        Assert.Equal(10D, EFTFinalValue("EFT5"))
        Assert.Equal(0L, cTCPServer2.GetClerkStatus()(2).Clerk)
        ' The update string is the till number, the GUID and a code, each ended by ChrW(3).
        Assert.Contains("2" & ChrW(3) & szHeld & ChrW(3) & "12" & ChrW(3), m_objBills.m_arrUpdates)

        Dim szByName As String = m_objBills.Open(objTill2, 6).szFileName
        Assert.True(objTill2.RemoveTrackByName(szByName))
        Dim szSub As String = m_objBills.Open(objTill2, 7).szFileName
        Assert.Equal(eOK, objTill2.SubTrackFinalized(szSub, False, 5D, "EFT7", True, eTable, 7, 1).m_eErrorCode)
        Assert.Equal(5D, EFTFinalValue("EFT7"))
        ' A till whose regional setting writes a decimal comma.
        Dim szComma As String = m_objBills.Open(objTill2, 11).szFileName
        ' The master must still record 5.5 from a till whose regional setting writes a decimal
        ' comma.
        UnderCulture("de-DE", Sub() Assert.Equal(eOK, objTill2.SubTrackFinalized(szComma, False, 5.5D, "EFT11", True, eTable, 11, 1).m_eErrorCode))
        Assert.Equal(5.5D, EFTFinalValue("EFT11"))
        Dim szDeleted As String = m_objBills.Open(objTill2, 8).szFileName
        ' Unlike RemoveTrackFromMaster above, deleting from till 3 succeeds even though till 2
        ' holds the bill.
        Assert.Equal(eOK, objTill3.DeleteTrackFromMaster(szDeleted).m_eErrorCode)
        Assert.Equal({-1L, -1L, -1L}, {OnEcr(szByName), OnEcr(szSub), OnEcr(szDeleted)})

        m_objBills.Open(objTill2, 9)
        m_objBills.Open(objTill3, 10)
        ' Bills held by either till are cleared: no rows remain and the TrackMaster folder is
        ' empty.
        Assert.True(objTill3.ClearAllTracks())
        Assert.Equal(0L, objTill3.TrackCount(False, False))
        Assert.Empty(Directory.GetFiles(Path.Combine(m_objBills.m_szApp, "TrackMaster")))
    End Sub

    <Fact>
    Public Sub MoveTrackChangeTransactionGUIDAndSetTrackOwnerReKeyAndReOwnTheBill()
        Dim objTill2 As cTCPClient2 = m_objBills.Till(2), objTill3 As cTCPClient2 = m_objBills.Till(3)
        Dim objTrans As cTransaction = m_objBills.Open(objTill2, 5).objTrans
        ' A bill held by till 2 cannot be moved by till 3.
        Assert.Equal("Track Is Locked", objTill3.MoveTrack(objTrans.TransactionGUID, 8, m_objBills.m_objClerk).szError)
        m_objBills.StoreAndRelease(objTill2, objTrans)
        ' Table 9 is opened and given an ItemCount of 2, so that it counts as a destination with
        ' items.
        Assert.True(objTill2.EditTrackMasterField(m_objBills.Open(objTill2, 9).szFileName, "ItemCount", "2", m_objBills.m_objClerk))
        Assert.Equal("Destination Table Has Items", objTill3.MoveTrack(objTrans.TransactionGUID, 9, m_objBills.m_objClerk).szError)
        ' An unknown GUID is refused even with no clerk given.
        Assert.Equal("Track Not Found", objTill3.MoveTrack("nothing", 8, Nothing).szError)

        ' The move re-keys the bill: it gets a new GUID, and both the copy returned and the
        ' master's file carry offset 8.
        Dim objMoved As cTCPClient2.TrackResult = objTill3.MoveTrack(objTrans.TransactionGUID, 8, m_objBills.m_objClerk)
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.TrackOK, objMoved.eReturn)
        Assert.NotEqual(objTrans.TransactionGUID, objMoved.szFileName)
        Assert.Equal(objMoved.szFileName, objMoved.objTrans.TransactionGUID)
        Assert.Equal({8L, 8L}, {objMoved.objTrans.Offset, m_objBills.OnMaster(objMoved.szFileName).Offset})
        ' The old GUID is gone completely (-1), and the new bill is held by till 3, the till that
        ' moved it.
        Assert.Equal({-1L, 3L}, {OnEcr(objTrans.TransactionGUID), OnEcr(objMoved.szFileName)})

        Dim objNew As cTransaction = objMoved.objTrans
        objNew.TransactionGUID = Guid.NewGuid().ToString()
        ' Only the holding till, 3, may change the GUID; till 2 is told which terminal holds it.
        Assert.Equal("Track Is Open On Terminal: 3", objTill2.ChangeTransactionGUID(objMoved.szFileName, objNew).m_szError)
        Assert.False(objTill3.ChangeTransactionGUID(objMoved.szFileName, objNew).m_bError)
        ' After the change, the old key has no row and no file, and the new key is held by till 3.
        Assert.Equal({-1L, 3L}, {OnEcr(objMoved.szFileName), OnEcr(objNew.TransactionGUID)})
        Assert.Equal(objNew.TransactionGUID, m_objBills.OnMaster(objNew.TransactionGUID).TransactionGUID)

        ' SetTrackOwner works from till 2 even though till 3 holds the bill, and it sets OnEcr to
        ' 4.
        Assert.True(objTill2.SetTrackOwner(New cTrackMasterRec With {.m_szFileName = objNew.TransactionGUID}, 4).m_bOK)
        Assert.Equal(4L, OnEcr(objNew.TransactionGUID))
        Assert.Equal("Track nothing Does Not Exist", objTill2.SetTrackOwner(New cTrackMasterRec With {.m_szFileName = "nothing"}, 4).m_szError)
    End Sub

    <Fact>
    Public Sub LockUpkeepLetsBillsGoEditsLocksAndFieldsAndHandsTheMasterClockOn()
        Dim objTill2 As cTCPClient2 = m_objBills.Till(2), objTill3 As cTCPClient2 = m_objBills.Till(3)
        Dim sz5 As String = m_objBills.Open(objTill2, 5).szFileName, sz6 As String = m_objBills.Open(objTill3, 6).szFileName
        ' Called with False by till 3, the reset lets go only till 3's bill (6) and leaves bill 5
        ' on till 2.
        Assert.True(objTill3.ResetAllTrackLocks(False, m_objBills.m_objClerk))
        Assert.Equal({2L, 0L}, {OnEcr(sz5), OnEcr(sz6)})
        ' The reset is expected to have asked DeviceDateTime for the time, naming itself as the
        ' caller, within the last 5 seconds.
        Dim objAsked As DeviceDateTime.cTimeRequest = DeviceDateTime.Requests.Last()
        Assert.Equal("cTCPClient2.ResetAllTrackLocks", objAsked.m_szCaller)
        Assert.InRange(objAsked.m_dtAsked, Date.Now.AddSeconds(-5), Date.Now)
        ' Resetting for till 2 lets bill 5 go.
        Assert.True(objTill3.ResetTrackLocksForTill(2, m_objBills.m_objClerk))
        Assert.Equal(0L, OnEcr(sz5))

        m_objBills.Open(objTill2, 5)
        m_objBills.Open(objTill3, 6)
        ' Bill 5 is locked to clerk 9 before the single-bill reset below.
        Assert.True(objTill3.EditClerkLock(sz5, 9))
        Assert.True(objTill3.SetClerkStatus(1, 7, True))
        ' Clerk 7 is signed on at till 3, and then bill 5 is reset for till 2 and clerk 7.
        Assert.True(objTill3.ResetTrackLocksForTrack(2, sz5, 7, True))
        Dim objRow As New cTrackingMaster
        Assert.True(objRow.FindTrackByGUID(sz5).m_bFound)
        ' Bill 5's till and its clerk lock (set to 9 above) are both cleared, while bill 6 stays
        ' on till 3 and till 3's clerk status stays 7.
        Assert.Equal({0L, 0L, 3L, 7L}, {objRow.LongValue("OnEcr"), objRow.LongValue("LockedToClerk"), OnEcr(sz6), CLng(cTCPServer2.GetClerkStatus()(3).Clerk)})
        Assert.Contains("3" & ChrW(3) & sz5 & ChrW(3) & "108" & ChrW(3), m_objBills.m_arrUpdates)
        Assert.True(objTill3.SetClerkStatus(1, 7, False))
        ' Once clerk 7 is signed off, the reset called with True and no clerk lets bill 6 go too.
        Assert.True(objTill3.ResetAllTrackLocks(True, Nothing))
        Assert.Equal(0L, OnEcr(sz6))
        Assert.Contains("3" & ChrW(3) & sz6 & ChrW(3) & "13" & ChrW(3), m_objBills.m_arrUpdates)

        ' Bill 5 is locked to clerk 9 again, so the edits below can be tested against that lock.
        Assert.True(objTill2.EditClerkLock(sz5, 9))
        Dim objClerk9 As New cClerkRec With {.ClerkID = 9}
        ' Clerk 7 cannot edit a bill locked to clerk 9.
        Assert.False(objTill2.EditTrackMasterField(sz5, "Covers", "4", m_objBills.m_objClerk))
        ' A field name that carries "=" and a second field is refused even for clerk 9.
        Assert.False(objTill2.EditTrackMasterField(sz5, "Covers=0,OnEcr", "4", objClerk9))
        Assert.True(objTill2.EditTrackMasterField(sz5, "Covers", "4", objClerk9))
        objRow = New cTrackingMaster
        Assert.True(objRow.FindTrackByGUID(sz5).m_bFound)
        ' Only Covers changed: the lock to clerk 9 stands, and OnEcr, named in the refused edit,
        ' is still 0.
        Assert.Equal({9L, 4L, 0L}, {objRow.LongValue("LockedToClerk"), objRow.LongValue("Covers"), objRow.LongValue("OnEcr")})
    End Sub

    <Fact>
    Public Sub HandleEFTRefCompleteRecordsTheFinalValueAndReportsToTheServerStatus()
        Dim arrStatus As New List(Of String)
        ' Packet events must be switched on for OnPacketsRecieved to fire.
        m_objBills.m_objServer.EnableOnPacketEvent = True
        AddHandler m_objBills.m_objServer.Status, Sub(sender, e)
                                             SyncLock arrStatus
                                                 arrStatus.Add(e.Message)
                                             End SyncLock
                                         End Sub
        ' The till program answers a packet event on the session that raised it.
        AddHandler m_objBills.m_objServer.OnPacketsRecieved, Sub(sender, e) CType(sender, cTCPSession).HandleEFTRefComplete("EFT1", 12.5D)
        ' This call is just a packet from till 4 that fires the handler above, which records EFT1
        ' at 12.5.
        Assert.True(m_objBills.Till(4).RemoteSetWebOrderStatus(4, 1, 2, 3))
        ' The server's Status messages must show the outgoing HandleEFTRefComplete for EFT1 with a
        ' True result.
        Assert.Contains(arrStatus, Function(sz) sz.StartsWith("Out HandleEFTRefComplete Ref: EFT1") AndAlso sz.EndsWith("Result: True"))
        Assert.Equal(12.5D, EFTFinalValue("EFT1"))
    End Sub

End Class
