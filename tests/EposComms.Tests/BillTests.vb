Imports System.IO

''' <summary>
''' Bills on a running master (till 1) opened, stored and read by client tills over loopback. Its
''' Friend set-up serves BillListTests too.
''' </summary>
Public Class BillTests
    Implements IDisposable

    ''' <summary>
    ''' Friend, with the server, updates and clerk below, so that BillListTests can use the same
    ''' set-up.
    ''' </summary>
    Friend ReadOnly m_szApp As String = NewAppFolder()
    Private ReadOnly m_iPort As Integer = FreePort()
    Friend ReadOnly m_objServer As cTCPServer2
    ''' <summary>
    ''' Each OnTrackUpdated send string is kept here for the Contains checks.
    ''' </summary>
    Friend ReadOnly m_arrUpdates As New List(Of String)
    Friend ReadOnly m_objClerk As New cClerkRec With {.ClerkID = 7}
    Private ReadOnly m_arrTills As New List(Of cTCPClient2)

    Public Sub New()
        ' Only till 1 is configured, and it is configured as the master.
        AddTerminal(New cTerminalConfig, 1, True)
        m_objServer = StartMaster(m_szApp, m_iPort)
        ' Updates may be raised off the test thread, so each entry is added under a lock.
        AddHandler m_objServer.OnTrackUpdated, Sub(sender, e)
                                                   SyncLock m_arrUpdates
                                                       m_arrUpdates.Add(e.TCPSendString)
                                                   End SyncLock
                                               End Sub
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Each till made by Till is disconnected before the master stops.
        m_arrTills.ForEach(Sub(objTill) objTill.Disconnect())
        m_objServer.StopServer(False)
    End Sub

    Friend Function Till(iEcrNo As Integer) As cTCPClient2
        ' TestEnv.Till is named in full because this method has the same name.
        Dim objClient As New cTCPClient2(m_szApp, TestEnv.Till(iEcrNo))
        Assert.True(objClient.Connect("127.0.0.1", m_iPort))
        ' The client is kept in the list so Dispose can disconnect it.
        m_arrTills.Add(objClient)
        Return objClient
    End Function

    ''' <summary>Opens table lOffset for clerk 7 at location 1, creating it with the next bill number.</summary>
    Friend Function Open(objTill As cTCPClient2, lOffset As Long, Optional lBillNo As Long = -1, Optional bCreate As Boolean = True, Optional objPrev As cTransaction = Nothing, Optional bSuspended As Boolean = False) As cTCPClient2.TrackResult
        ' bSuspended and bCreate go into the seventh and tenth arguments; a bill number of -1 asks
        ' for the next number.
        Return objTill.OpenTrack(1, m_objClerk, cTransaction.eTrackType.eTable, lOffset, lBillNo, True, bSuspended, False, False, bCreate, "", "Table " & lOffset, 0, False, objPrev, 0)
    End Function

    Private Function OnEcr(szGUID As String) As Long
        Dim objRow As New cTrackingMaster
        ' Unlike BillListTests.OnEcr, the row must exist here, or the test fails.
        Assert.True(objRow.FindTrackByGUID(szGUID).m_bFound)
        Return objRow.LongValue("OnEcr")
    End Function

    Private Function Bytes(objTrans As cTransaction) As MemoryStream
        Dim ms As New MemoryStream
        ' Serialize must report more than 0 for the stream to be used.
        Assert.True(objTrans.Serialize(ms, String.Empty) > 0)
        Return ms
    End Function

    Friend Function OnMaster(szGUID As String) As cTransaction
        ' Reads the master's file straight from disk, bypassing the client.
        Return cTransaction.Deserialize(Path.Combine(m_szApp, "TrackMaster", szGUID & ".Bin"), False)
    End Function

    Friend Sub StoreAndRelease(objTill As cTCPClient2, objTrans As cTransaction)
        ' With these arguments the bill is stored and let go: StoreAndRelease callers then see
        ' OnEcr 0.
        Assert.Equal(cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK, objTill.StoreTrack(7, 0, 1, objTrans, Bytes(objTrans), False, True, False, 0).m_eErrorCode)
    End Sub

    <Fact>
    Public Sub OpenTrackCreatesABillWithTheNextBillNoAndHoldsItForTheTill()
        Dim objTill As cTCPClient2 = Till(2)
        Dim objResult As cTCPClient2.TrackResult = Open(objTill, 5)
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.TrackOK, objResult.eReturn)
        Assert.True(objResult.bNewTransCreated)
        ' On a fresh master the first bill is 1, and the next table opened gets 2.
        Assert.Equal(1L, objResult.objTrans.BillNo)
        Assert.Equal("Table 5", objResult.objTrans.TrackName)
        ' The result's file name is the bill's GUID.
        Assert.Equal(objResult.szFileName, objResult.objTrans.TransactionGUID)
        Assert.Equal(2L, OnEcr(objResult.szFileName))
        Assert.Equal(2L, Open(objTill, 6).objTrans.BillNo)

        ' Reopening a table the same till already holds gives back that bill rather than a new
        ' one.
        Dim objAgain As cTCPClient2.TrackResult = Open(objTill, 5)
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.TrackOK, objAgain.eReturn)
        Assert.False(objAgain.bNewTransCreated)
        Assert.Equal(objResult.szFileName, objAgain.objTrans.TransactionGUID)
    End Sub

    <Fact>
    Public Sub OpenTrackRefusesAHeldBillGivingBackThePreviousOneAndTellsMissingAndSeveralBills()
        Dim objTill2 As cTCPClient2 = Till(2), objTill3 As cTCPClient2 = Till(3)
        Dim szHeld As String = Open(objTill2, 5).szFileName
        Dim objPrev As cTransaction = Open(objTill3, 9).objTrans
        StoreAndRelease(objTill3, objPrev)
        Assert.Equal(0L, OnEcr(objPrev.TransactionGUID))

        ' Till 3 is refused table 5 because till 2 holds it, and the previous bill it passed in is
        ' taken back by till 3.
        Dim objRefused As cTCPClient2.TrackResult = Open(objTill3, 5, objPrev:=objPrev)
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.CommsError, objRefused.eReturn)
        Assert.Equal(2, objRefused.LockedOnEcr)
        Assert.Equal(szHeld, objRefused.szFileName)
        Assert.Equal(3L, OnEcr(objPrev.TransactionGUID))

        ' With bCreate False, a missing table is reported as not on the master.
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.TrackNotOnMaster, Open(objTill2, 8, bCreate:=False).eReturn)

        ' Giving bill 99 creates a second bill on table 5 even though one exists.
        Dim szSecond As String = Open(objTill2, 5, 99).szFileName
        Assert.Equal("Table 5", OnMaster(szSecond).TrackName)
        Assert.True(OnMaster(Open(objTill2, 6, 98, bSuspended:=True).szFileName).SuspendedSale)
        Dim objSeveral As cTCPClient2.TrackResult = Open(objTill2, 5)
        ' Without a bill number, table 5 now matches several bills.
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.MultiEntrys, objSeveral.eReturn)
        Assert.Contains(szHeld & ASCII.US, objSeveral.szFileName)
        ' The list separates fields with ASCII.US: GUID, type 1, offset 5, bill 99.
        Assert.Contains(szSecond & ASCII.US & "1" & ASCII.US & "5" & ASCII.US & "99" & ASCII.US, objSeveral.szFileName)

        ' Two tills open a free bill at the same moment (the first find waits for a second one): one gets it.
        StoreAndRelease(objTill2, Open(objTill2, 4).objTrans)
        Dim iFinds As Integer, objSecondFind As New Threading.ManualResetEventSlim
        ' The handler holds up the first "Found With" (up to 3000 ms) until a second one arrives,
        ' so both tills have found the free bill before either can take it.
        AddHandler m_objServer.Status, Sub(sender, e)
                                           If Not e.Message.StartsWith("OpenTrackProc Found With") Then Return
                                           If Threading.Interlocked.Increment(iFinds) = 1 Then objSecondFind.Wait(3000) Else objSecondFind.Set()
                                       End Sub
        ' Till 3's open runs on the thread pool while till 2 opens on the test thread; Result
        ' waits for it.
        Dim objOther As Task(Of cTCPClient2.TrackResult) = Task.Run(Function() Open(objTill3, 4))
        Dim arrResults() As cTCPClient2.TrackResult = {Open(objTill2, 4), objOther.Result}
        ' Exactly one of the two opens must succeed.
        Assert.Single(arrResults, Function(r) r.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK)
    End Sub

    <Fact>
    Public Sub StoreTrackKeepsTheNewStateLetsTheBillGoAndRaisesOnTrackUpdated()
        Dim objTill2 As cTCPClient2 = Till(2)
        Dim objTrans As cTransaction = Open(objTill2, 5).objTrans
        objTrans.TrackName = "Window"
        ' The last argument, 3, is expected back as CourseStatus in the row.
        Assert.Equal(cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK, objTill2.StoreTrack(7, 0, 1, objTrans, Bytes(objTrans), False, True, False, 3).m_eErrorCode)

        Dim objRow As New cTrackingMaster
        Assert.True(objRow.FindTrackByGUID(objTrans.TransactionGUID).m_bFound)
        ' The bill is let go (0), course status 3, last stored by till 2.
        Assert.Equal({0L, 3L, 2L}, {objRow.LongValue("OnEcr"), objRow.LongValue("CourseStatus"), objRow.LongValue("LastEcrStored")})
        Assert.Equal("Window", objRow.StringValue("TrackDesc"))
        Assert.Equal("Window", OnMaster(objTrans.TransactionGUID).TrackName)
        ' The update string is till, GUID and code, each ended by ChrW(3).
        Assert.Contains("2" & ChrW(3) & objTrans.TransactionGUID & ChrW(3) & "11" & ChrW(3), m_arrUpdates)

        Dim objHeld As cTransaction = Open(objTill2, 6).objTrans
        ' Till 3 cannot store a bill held by till 2, and the bill stays on till 2.
        Assert.Equal(cTCPClient2.cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore, Till(3).StoreTrack(7, 0, 1, objHeld, Bytes(objHeld), False, True, False, 0).m_eErrorCode)
        Assert.Equal(2L, OnEcr(objHeld.TransactionGUID))
    End Sub

    <Fact>
    Public Sub UpdateTrackInfoStoresTheBillAndLetsItGoOnlyWhenAsked()
        Dim objTill2 As cTCPClient2 = Till(2)
        Dim objTrans As cTransaction = Open(objTill2, 5).objTrans
        Dim szFile As String = m_szApp & "update.Bin"
        objTrans.FirstClerkSoldItem = 8
        Assert.True(objTrans.Serialize(szFile, String.Empty) > 0)
        ' With False as the last argument the new state is stored but till 2 keeps the bill.
        Assert.True(objTill2.UpdateTrackInfo(7, 1, objTrans, cUtilities.OpenFileStream(szFile), False, 2, False))
        Assert.Equal(2L, OnEcr(objTrans.TransactionGUID))
        Assert.Equal(8L, OnMaster(objTrans.TransactionGUID).FirstClerkSoldItem)

        ' With True the bill is let go and an update is raised.
        Assert.True(objTill2.UpdateTrackInfo(7, 1, objTrans, cUtilities.OpenFileStream(szFile), False, 2, True))
        Assert.Equal(0L, OnEcr(objTrans.TransactionGUID))
        Assert.Contains("2" & ChrW(3) & objTrans.TransactionGUID & ChrW(3) & "35" & ChrW(3), m_arrUpdates)
    End Sub

    <Fact>
    Public Sub GetTrackForUpdateHoldsTheBillUntilStoreTrackAfterUpdate()
        Dim objTill2 As cTCPClient2 = Till(2), objTill3 As cTCPClient2 = Till(3)
        Dim szGUID As String = Open(objTill2, 5).szFileName
        ' While till 2 holds the bill, till 3 is refused.
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.CommsError, objTill3.GetTrackForUpdate(szGUID, m_objClerk).eReturn)
        ' Till 2 reopens its own bill and lets it go, which frees it for till 3.
        StoreAndRelease(objTill2, Open(objTill2, 5).objTrans)

        Dim objResult As cTCPClient2.TrackResult = objTill3.GetTrackForUpdate(szGUID, m_objClerk)
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.TrackOK, objResult.eReturn)
        Assert.Equal(szGUID, objResult.objTrans.TransactionGUID)
        ' The update fetch takes the bill: till 3 now holds it, and till 2's attempt reports till
        ' 3 as the holder.
        Assert.Equal(3L, OnEcr(szGUID))
        Assert.Equal(3, objTill2.GetTrackForUpdate(szGUID, m_objClerk).LockedOnEcr)
        Assert.Equal(cTCPClient2.eNumTrackResultReturnCodes.TrackNotOnMaster, objTill3.GetTrackForUpdate("nothing", m_objClerk).eReturn)

        objResult.objTrans.TrackName = "Bar"
        ' Storing after update saves the new name and lets the bill go.
        Assert.True(objTill3.StoreTrackAfterUpdate(m_szApp, objResult.objTrans, m_objClerk, 3))
        Assert.Equal(0L, OnEcr(szGUID))
        Assert.Equal("Bar", OnMaster(szGUID).TrackName)
    End Sub

    <Fact>
    Public Sub MakeTrackNextTableOrTabRefilesTheBillAsTheNextFreeTable()
        Dim objTill2 As cTCPClient2 = Till(2)
        Dim objTrans As cTransaction = Open(objTill2, 1).objTrans
        ' Table 1 is the bill's own table, so the next free table given back is 2.
        Dim objResult As cTCPClient2.cStoreTrackResult = objTill2.MakeTrackNextTableOrTab(7, 1, objTrans, Bytes(objTrans), False, False, cTransaction.eTrackType.eTable)
        Assert.Equal(cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK, objResult.m_eErrorCode)
        Assert.Equal(2L, objResult.m_lLongData)

        Dim objRow As New cTrackingMaster
        Assert.True(objRow.FindTrackByGUID(objTrans.TransactionGUID).m_bFound)
        ' The bill is refiled at offset 2, in both the row and the file, and let go.
        Assert.Equal({2L, 0L}, {objRow.LongValue("Offset"), objRow.LongValue("OnEcr")})
        Assert.Equal(2L, OnMaster(objTrans.TransactionGUID).Offset)
    End Sub

    <Fact>
    Public Sub GetTransactionAndGetKioskTransactionReadACopyWithoutTakingTheBill()
        Dim objTill3 As cTCPClient2 = Till(3)
        Dim szGUID As String = Open(Till(2), 5).szFileName
        Dim szError As String = String.Empty
        Assert.Equal("Table 5", objTill3.GetTransaction(szGUID, szError).TrackName)
        Assert.Equal(szGUID, objTill3.GetKioskTransaction(szGUID).m_objTransaction.TransactionGUID)
        ' Reading a copy leaves the bill held by till 2.
        Assert.Equal(2L, OnEcr(szGUID))

        Assert.Null(objTill3.GetTransaction("nothing", szError))
        ' An unknown GUID gives Nothing, and the error text comes back through szError.
        Assert.Equal("Cannot Open File On Terminal", szError)
        Assert.StartsWith("Failed To Open File: nothing.Bin", objTill3.GetKioskTransaction("nothing").m_szError)
    End Sub

    <Fact>
    Public Sub GetTrackForBillPrintTakesTheBillOnlyWhenLockIsAsked()
        Dim objTill2 As cTCPClient2 = Till(2), objTill3 As cTCPClient2 = Till(3)
        Dim objTrans As cTransaction = Open(objTill2, 5).objTrans
        StoreAndRelease(objTill2, objTrans)

        ' With lock False the bill stays free (0); with True till 3 takes it, and till 2 is then
        ' told till 3 holds it.
        Assert.Equal(objTrans.TransactionGUID, objTill3.GetTrackForBillPrint(objTrans.TransactionGUID, False).m_objTrans.TransactionGUID)
        Assert.Equal(0L, OnEcr(objTrans.TransactionGUID))
        Assert.False(objTill3.GetTrackForBillPrint(objTrans.TransactionGUID, True).m_bError)
        Assert.Equal(3L, OnEcr(objTrans.TransactionGUID))
        Assert.Equal("Track Is Open On Terminal: 3", objTill2.GetTrackForBillPrint(objTrans.TransactionGUID, True).m_szError)
    End Sub

End Class
