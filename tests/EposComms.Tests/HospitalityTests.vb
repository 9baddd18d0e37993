''' <summary>Hotel rooms, reservations, waiting list, kiosk, PlayLink and Steltronic orders, web orders, kitchen video.</summary>
Public Class HospitalityTests
    Implements IDisposable

    ''' <summary>
    ''' The server and client are kept in fields so that Dispose can close them after each test.
    ''' </summary>
    Private m_objServer As cTCPServer2
    Private m_objClient As cTCPClient2
    Private m_iPort As Integer
    ''' <summary>What the till program got through OnPacketsRecieved: "job KVjob JobData" per packet.</summary>
    Private ReadOnly m_arrPackets As New List(Of String)

    ''' <summary>A master on its own database, and a client till 2 connected to it.</summary>
    Private Function Client() As cTCPClient2
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        m_iPort = FreePort()
        m_objServer = StartMaster(szApp, m_iPort)
        ' The event is turned on before any client connects, so the handler below sees every
        ' packet the tests send.
        m_objServer.EnableOnPacketEvent = True
        AddHandler m_objServer.OnPacketsRecieved, Sub(sender, e)
                                                      SyncLock m_arrPackets
                                                          For Each objBuffer As cTCPDataBuffer2 In e.DataBuffer
                                                              ' Each record holds the packet's job code, the
                                                              ' buffer's KV job code and the job data, separated
                                                              ' by spaces.
                                                              m_arrPackets.Add(CInt(e.JobCode) & " " & CInt(objBuffer.KVJobCode) & " " & objBuffer.JobData)
                                                          Next
                                                      End SyncLock
                                                  End Sub
        m_objClient = New cTCPClient2(szApp, Till(2))
        Assert.True(m_objClient.Connect("127.0.0.1", m_iPort))
        Return m_objClient
    End Function

    ''' <summary>
    ''' arrPairs alternates field name and value. An odd count would index past the end on the last
    ''' pass.
    ''' </summary>
    Private Shared Sub AddRow(objTable As cRecordset, ParamArray arrPairs() As Object)
        objTable.AddNew()
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            objTable.Fields(arrPairs(i)) = arrPairs(i + 1)
        Next
        ' If the update fails, the recordset's last error becomes the assert message.
        Assert.True(objTable.Update(), objTable.GetLastError().Description)
    End Sub

    ''' <summary>
    ''' xUnit builds a new instance for each test and disposes it afterwards. The null checks cover
    ''' a test that failed before Client() ran.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_objClient IsNot Nothing Then m_objClient.Disconnect()
        If m_objServer IsNot Nothing Then m_objServer.StopServer(False)
    End Sub

    <Fact>
    Public Sub WebOrderStatusAndKitchenVideoJobsReachTheTillProgram()
        Dim objClient As cTCPClient2 = Client()
        ' The four values reach the till program as job data, separated by EOT characters.
        Assert.True(objClient.RemoteSetWebOrderStatus(2, 3, 77, 1234))
        Assert.True(WaitFor(Function() m_arrPackets.Count = 1, 3))
        ' #3/4/2024# is a VB month/day/year literal, so the job data arrives as "4,3,2024": day,
        ' month, year.
        Assert.True(objClient.ResetKVMonitor(#3/4/2024#))
        ' The test waits for this packet only after disconnecting. It then reconnects on the same
        ' port for the next send.
        objClient.Disconnect()
        Assert.True(WaitFor(Function() m_arrPackets.Count = 2, 3))
        Assert.True(objClient.Connect("127.0.0.1", m_iPort))
        Assert.True(objClient.SendTransItemsToKV("ITEMS"))
        objClient.Disconnect()
        Assert.True(WaitFor(Function() m_arrPackets.Count = 3, 3))
        ' Packets are expected in send order. Only the last one carries a nonzero KV job code.
        Assert.Equal({"110 0 2" & ASCII.EOT & "3" & ASCII.EOT & "77" & ASCII.EOT & "1234", "72 0 4,3,2024", "58 1 ITEMS"}, m_arrPackets)
    End Sub

    <Fact>
    Public Sub RoomInfoAndPostToRoomAskTheHotelSystem()
        Dim objClient As cTCPClient2 = Client()
        Dim objGuests As New cExternalDeviceRoomComms
        ' Two guests share room 101 and booking 42, so the room lookup has two guests to return.
        AddRow(objGuests, "RoomNo", "101", "BookingNo", 42, "GuestNo", 10, "Name", "EVANS")
        AddRow(objGuests, "RoomNo", "101", "BookingNo", 42, "GuestNo", 11, "Name", "FOX")
        Dim objRooms As New cRoomsInterface With {.UserName = "user", .Password = "secret"}

        ' Found rooms give the booking number and the guests in row order.
        Dim objRoom As cTCPClient2.cRoomInfoResult = objClient.GetRoomInfo("Bar", "1", "2", objRooms, "101", "ROOM", New cClerkRec, Till(2), 0, "", 10)
        Assert.False(objRoom.m_bError)
        Assert.Equal(42L, objRoom.m_lBookingNo)
        Assert.Equal({"10 EVANS", "11 FOX"}, objRoom.m_arrGuestInfo.Select(Function(g) g.m_iGuestNo & " " & g.m_szName))
        ' An unknown room sets the error flag with the ROOM_NOT_FOUND text and returns no guests.
        objRoom = objClient.GetRoomInfo("Bar", "1", "2", objRooms, "999", "ROOM", New cClerkRec, Till(2), 0, "", 10)
        Assert.True(objRoom.m_bError)
        Assert.Equal(cExternalDeviceRoomComms.ROOM_NOT_FOUND, objRoom.m_szErrorDesc)
        Assert.Equal(0, objRoom.GuestCount)

        ' Without a guest the hotel asks which folio; the charge then goes to the one chosen.
        Dim objCharge As New cPostToRoomData With {.m_szRoomNo = "101", .m_dAmount = 12.5D}
        Dim objPost As cTCPClient2.cPostToRoomResult = objClient.PostToRoom(objCharge, objRooms)
        Assert.True(objPost.m_bError)
        Dim arrFolios = objPost.GetFolios()
        Assert.Equal({"EVANS", "FOX"}, arrFolios.Select(Function(f) f.m_szDesc))
        ' Choosing folio index 1 picks guest 11, so the posting below is recorded against that
        ' guest.
        objCharge.m_iGuestNo = arrFolios(1).m_iGuestNo
        objPost = objClient.PostToRoom(objCharge, objRooms)
        Assert.False(objPost.m_bError, objPost.m_szErrorDesc)
        ' The same recordset object is reopened on the postings table.
        Assert.True(objGuests.Open("SELECT * FROM RoomPostings", True))
        Assert.Equal(1, objGuests.RecordCount)
        ' The posting's ID equals the reference returned to the till. The amount is formatted with
        ' the invariant culture, so it reads "12.5" whatever the machine's culture is.
        Assert.Equal({objPost.m_szReference, "101", "11", "12.5"}, {objGuests.StringValue("ID"), objGuests.StringValue("RoomNo"), objGuests.StringValue("GuestNo"), CDec(objGuests.Fields("Amount")).ToString(Globalization.CultureInfo.InvariantCulture)})
    End Sub

    <Fact>
    Public Sub ReservationsAreListedUpdatedAndRemoved()
        Dim objClient As cTCPClient2 = Client()
        ' Table 5 gets two bookings with different statuses, and table 6 gets one.
        AddRow(New cReservations, "TableNo", 5, "Status", 1, "Name", "SMITH", "Covers", 4, "BookingTime", #3/4/2024 7:30:00 PM#)
        AddRow(New cReservations, "TableNo", 5, "Status", 2, "Name", "JONES", "Covers", 2, "BookingTime", #3/4/2024 8:00:00 PM#)
        AddRow(New cReservations, "TableNo", 6, "Status", 1, "Name", "BROWN", "Covers", 3, "BookingTime", #3/4/2024 9:00:00 PM#)
        ' Names builds a comma list of each name with its covers appended, in the order the list
        ' returns them.
        Dim Names = Function(colList As Collection) String.Join(",", colList.Cast(Of cReservationRec).Select(Function(r) r.m_szName & r.m_iCovers))

        ' None does not filter by status, so both table-5 bookings are listed, in insertion order.
        Dim colTable5 As Collection = objClient.GetReservationList(5, cReservationRec.eStatus.None)
        Assert.Equal("SMITH4,JONES2", Names(colTable5))
        Dim objSmith As cReservationRec = colTable5(1)
        Assert.Equal(#3/4/2024 7:30:00 PM#, objSmith.m_dtBookingTime)
        objSmith.m_iCovers = 6
        objSmith.m_eStatus = cReservationRec.eStatus.Seated
        ' False saves the changed covers and status in place.
        Assert.True(objClient.UpdateReservationByID(objSmith, False))
        ' After the update, both table-5 rows pass the Seated filter.
        Assert.Equal("SMITH6,JONES2", Names(objClient.GetReservationList(5, cReservationRec.eStatus.Seated)))

        Assert.True(objClient.UpdateReservationByID(colTable5(2), True))
        ' True deletes the booking, so a second delete of the same ID finds nothing and returns
        ' False.
        Assert.False(objClient.UpdateReservationByID(colTable5(2), True))
        Assert.True(objClient.RemoveReservationType(5, cReservationRec.eStatus.Seated))
        ' All Seated rows of table 5 are gone after the first call, so the repeat removes nothing.
        Assert.False(objClient.RemoveReservationType(5, cReservationRec.eStatus.Seated))
        ' Table 0 together with None lists every remaining booking, which leaves only table 6's
        ' row.
        Assert.Equal("BROWN3", Names(objClient.GetReservationList(0, cReservationRec.eStatus.None)))
    End Sub

    <Fact>
    Public Sub WaitingListEntriesAreAddedCalledAndRemoved()
        Dim objClient As cTCPClient2 = Client()
        Dim objEntry As New cWaitingList.cWaitingListRec With {.m_szGUID = "G1", .m_iAreaNo = 3, .m_szName = "SMITH", .m_iCovers = 2, .m_szPhoneNo = "0123", .m_dtTimeAdded = #3/4/2024 7:00:00 PM#}
        Dim objResult As cTCPClient2.cRemoveWaitingListResult = Nothing
        ' The result is filled in through the ByRef argument, so it is reset to Nothing before
        ' each call to avoid reading a stale result.
        objClient.UpdateWaitingList(objEntry, objResult)
        Assert.True(objResult.m_bDeleted)
        objResult = Nothing
        objClient.UpdateSMSStatus("G1", cWaitingList.cWaitingListRec.eSMSStatus.Sent, objResult)
        Assert.True(objResult.m_bDeleted)

        Dim objList As cTCPClient2.cWaitingListTillRec = Nothing
        objClient.GetWaitingList(objList, 3)
        ' The local record is given the SMS status set above, so its TrackInfoReply should match
        ' the stored entry.
        objEntry.m_eSMSStatus = cWaitingList.cWaitingListRec.eSMSStatus.Sent
        Assert.Equal({objEntry.TrackInfoReply}, objList.m_arrRecords.Select(Function(r) r.TrackInfoReply))
        objList = Nothing
        objClient.GetWaitingList(objList, 4)
        ' An area with no entries returns Nothing rather than an empty array.
        Assert.Null(objList.m_arrRecords)

        objResult = Nothing
        objClient.RemoveWaitingList("G1", objResult)
        Assert.True(objResult.m_bDeleted)
        objResult = Nothing
        objClient.RemoveWaitingList("G1", objResult)
        ' The entry was already removed, so the second removal reports nothing deleted.
        Assert.False(objResult.m_bDeleted)
    End Sub

    <Fact>
    Public Sub KioskOrderUpdateIsSavedAndRaisedOnTheServer()
        Dim objClient As cTCPClient2 = Client()
        AddRow(New cKioskOrders, "KioskOrderRef", "K1", "KioskID", "KIOSK1", "Status", 0, "OrderTime", #3/4/2024 12:00:00 PM#)
        Dim arrUpdates As New List(Of String)
        ' The handler is attached after Client() has started the server. It records the text the
        ' server raises for each kiosk update.
        AddHandler m_objServer.OnKioskOrderUpdated, Sub(sender, e) arrUpdates.Add(e.TCPSendString)

        Dim objList As cTCPClient2.cKioskOrdersTillRec = Nothing
        objClient.GetKioskOrders(objList)
        Dim objOrder As cKioskOrders.cKioskOrdersRec = objList.m_arrRecords.Single()
        Assert.Equal({"K1", "KIOSK1", "0"}, {objOrder.m_szKioskOrderRef, objOrder.m_szKioskID, CStr(objOrder.m_iStatus)})
        Assert.Equal(#3/4/2024 12:00:00 PM#, objOrder.m_dtOrderTime)
        objOrder.m_iStatus = 2
        Dim objResult As cTCPClient2.cUpdateKioskOrderResult = Nothing
        objClient.UpdateKioskOrder(objOrder, objResult)
        Assert.False(objResult.m_bError)
        Assert.True(WaitFor(Function() arrUpdates.Count = 1, 3))
        ' The raised text is built from the order's fields, each followed by ChrW(3).
        Assert.Equal("2" & ChrW(3) & "K1" & ChrW(3) & "KIOSK1" & ChrW(3) & "2" & ChrW(3), arrUpdates(0))
        objList = Nothing
        objClient.GetKioskOrders(objList)
        ' A fresh read from the master matches the locally changed order.
        Assert.Equal(objOrder.TrackInfoReply, objList.m_arrRecords.Single().TrackInfoReply)
    End Sub

    <Fact>
    Public Sub PlayLinkCheckinsAreListedByStatusAndUpdated()
        Dim objClient As cTCPClient2 = Client()
        AddRow(New cPlayLinkBookingsHead, "BookingRef", "B1", "Name", "SMITH", "Guests", 3, "Status", 1, "CheckInTime", #3/4/2024 10:00:00 AM#)
        AddRow(New cPlayLinkBookingsHead, "BookingRef", "B2", "Name", "JONES", "Guests", 2, "Status", 2, "CheckInTime", #3/4/2024 11:00:00 AM#)

        Dim objCheckins As New cTCPClient2.cPlayLinkCheckinRec With {.m_eStatus = cPlayLinkBookingsHead.eStatus.Booked}
        objClient.GetPlayLinkCheckins(objCheckins, Till(2))
        Dim objBooking As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec = objCheckins.m_arrRecords.Single()
        ' Only the booking with the requested status is returned, and it is marked as on the
        ' asking till.
        Assert.Equal({"B1", "SMITH", "3", "2"}, {objBooking.m_szBookingRef, objBooking.m_szName, CStr(objBooking.m_iGuests), CStr(objBooking.m_objOnEcr.EcrNo)})

        objBooking.m_eStatus = cPlayLinkBookingsHead.eStatus.CheckedIn
        Dim objRet As New cTCPClient2.cUpdatePlayLinkRecordResult
        objClient.UpdatePlayLinkRecord(objBooking, objRet)
        Assert.False(objRet.m_bError, objRet.m_szError)
        objBooking.m_szBookingRef = "B9"
        ' objRet is reused, so the error text comes from this call. No booking has this reference.
        objClient.UpdatePlayLinkRecord(objBooking, objRet)
        Assert.Equal("Record Not Found", objRet.m_szError)

        objCheckins = New cTCPClient2.cPlayLinkCheckinRec With {.m_eStatus = cPlayLinkBookingsHead.eStatus.CheckedIn}
        objClient.GetPlayLinkCheckins(objCheckins, Till(2))
        ' After the update both bookings are CheckedIn, and they are listed in insertion order.
        Assert.Equal({"B1", "B2"}, objCheckins.m_arrRecords.Select(Function(r) r.m_szBookingRef))
    End Sub

    <Fact>
    Public Sub SteltronicOrdersAreFilteredByLaneLineTypeAndStatus()
        Dim objClient As cTCPClient2 = Client()
        AddRow(New cSteltronicOrdersHead, "OrderNo", "S1", "Offset", 7, "StatusCode", 1, "OrderTime", #3/4/2024 6:00:00 PM#)
        AddRow(New cSteltronicOrdersHead, "OrderNo", "S2", "Offset", 8, "StatusCode", 1, "OrderTime", #3/4/2024 6:30:00 PM#)
        ' Only S2 has a detail line, and it is a Game line.
        AddRow(New cSteltronicOrdersDet, "OrderNo", "S2", "LineType", cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.Game)
        Dim Orders = Function(lOffset As Long, eLineType As cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType, eStatus As cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode)
                         Dim objOrders As cTCPClient2.cSteltronicOrdersTillRec = Nothing
                         objClient.GetSteltronicOrders(objOrders, lOffset, eLineType, eStatus, "")
                         ' A filter that matches nothing gives m_arrRecords as Nothing, which is
                         ' turned into "". Each match becomes order@offset:minute.
                         Return If(objOrders.m_arrRecords Is Nothing, "", String.Join(",", objOrders.m_arrRecords.Select(Function(r) r.m_szOrderNo & "@" & r.m_lOffset & ":" & r.m_dtOrderTime.Minute)))
                     End Function
        ' Zero offset, line type and status apply no filter, so both orders come back.
        Assert.Equal("S1@7:0,S2@8:30", Orders(0, 0, 0))
        ' Requiring a Game line drops S1, which has no detail lines.
        Assert.Equal("S2@8:30", Orders(0, cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.Game, cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.Open))
        ' A nonzero offset selects only the order stored with that offset.
        Assert.Equal("S1@7:0", Orders(7, 0, 0))
        ' No order has the Paid status, so the result is empty.
        Assert.Equal("", Orders(0, 0, cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.Paid))
    End Sub

End Class
