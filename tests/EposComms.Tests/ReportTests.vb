Imports System.Globalization
Imports System.IO

''' <summary>Reports, sales data, receipts, PLU stock and wastage: till 2's client asks the master (till 1).</summary>
Public Class ReportTests

    ''' <summary>
    ''' One fixed business date is shared by the rows the tests write and the date-named paths and
    ''' headings they expect.
    ''' </summary>
    Private Shared ReadOnly m_dtBus As New Date(2024, 3, 7)
    ''' <summary>
    ''' Separator placed between fields in the report, stock and wastage lines the tests compare.
    ''' </summary>
    Private Shared ReadOnly US As String = ASCII.US

    ''' <summary>Starts the master (till 1) with its status messages and connects till 2's client to it.</summary>
    Private Shared Function Connect(szApp As String, ByRef objServer As cTCPServer2, Optional arrStatus As List(Of String) = Nothing) As cTCPClient2
        ' Till 1 is registered as master before the server starts, so every test using this helper
        ' talks to a master.
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        objServer = StartMaster(szApp, iPort, arrStatus)
        Dim objClient As New cTCPClient2(szApp, Till(2))
        Assert.True(objClient.Connect("127.0.0.1", iPort))
        Return objClient
    End Function

    ''' <summary>
    ''' Disconnects the client before the server stops, so the session ends from the client side.
    ''' </summary>
    Private Shared Sub Close(objClient As cTCPClient2, objServer As cTCPServer2)
        objClient.Disconnect()
        objServer.StopServer(False)
    End Sub

    ''' <summary>Adds a row as the till program does, from name/value pairs.</summary>
    Private Shared Sub AddRow(objTable As cRecordset, ParamArray arrPairs() As Object)
        objTable.AddNew()
        ' The arguments are read as name, value pairs. An odd count would fail on arrPairs(i + 1).
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            objTable.Fields(arrPairs(i)) = arrPairs(i + 1)
        Next
        ' The table's last error text becomes the assertion message, so a failed insert shows its
        ' cause.
        Assert.True(objTable.Update(), objTable.GetLastError().Description)
    End Sub

    <Fact>
    Public Sub GetReportFileBringsEachReportAndCompleteReportIsRecorded()
        Dim szApp As String = NewAppFolder()
        AddRow(New cReportTotals, "ReportNo", 1, "BusDate", m_dtBus, "Description", "Food", "Quantity", 3, "Value", 12.5)
        ' This row is dated one day before the business date and must not appear in the file.
        AddRow(New cReportTotals, "ReportNo", 1, "BusDate", m_dtBus.AddDays(-1), "Description", "Old", "Quantity", 1, "Value", 1)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            ' The report names are each ended by ChrW(3). The 4 reappears in the temp file name
            ' BatchReport-4.tmp.
            Dim objResult As cTCPClient2.cGetReportFileResult = objClient.GetReportFile(1, 4, "R01" & ChrW(3) & "R02" & ChrW(3), m_dtBus)
            Assert.True(objResult.m_bOK, objResult.m_szError)
            ' szApp is joined to the file name without a separator, so this expects the app folder
            ' path to end in one.
            Assert.Equal(szApp & "BatchReport-4.tmp", objResult.m_szFileName)
            ' Each report starts with a heading of its name, "Till 1" and the business date. R02
            ' has no rows, so only its heading is written.
            Assert.Equal("R01 Till 1 07/03/2024" & vbLf & "Food" & US & "3" & US & "12.5" & vbLf & "R02 Till 1 07/03/2024" & vbLf, File.ReadAllText(objResult.m_szFileName))

            ' CompleteReport is recorded as "till,report" in cReportEngine.Completed. No Report-*
            ' files may be left in the app folder afterwards.
            Assert.True(objClient.CompleteReport(1, "R01"))
            Assert.Equal("1,R01", cReportEngine.Completed.Last())
            Assert.Empty(Directory.GetFiles(szApp, "Report-*"))
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub BackOfficeReportFetchesTheSalesAndItsClearIsJournalledAndRecached()
        Dim szApp As String = NewAppFolder()
        ' Report 12 holds the back office sales. Report 1 is a separate total that the clear must
        ' leave untouched.
        AddRow(New cReportTotals, "ReportNo", 12, "BusDate", m_dtBus, "Description", "Beer", "Quantity", 2, "Value", 7)
        AddRow(New cReportTotals, "ReportNo", 1, "BusDate", m_dtBus, "Description", "Cash", "Quantity", 1, "Value", 7)
        Dim arrStatus As New List(Of String)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer, arrStatus)
        ' The UDP server on port 11000 catches the recache broadcast that follows the clear, and
        ' its payload names the table to reload.
        Dim objUDP As New cUDPServer(Nothing)
        Dim szRecache As String = Nothing
        AddHandler objUDP.DataRecieved, Sub(sender, e) szRecache = e.Packet.DataString
        Try
            Assert.True(objUDP.StartServer(szApp, 11000, cGlobal.gblThisEcr, False))
            Dim objResult As cTCPClient2.Return_Result = objClient.GetBackOfficeReport(Till(2), 1, m_dtBus, "R12")
            Assert.Equal(cTCPDataBuffer2.enumStatusTypes.PACKETOK, objResult.eStatus)
            Assert.Equal(Path.Combine(szApp & "StockLinkReports", "07030102.R12"), objResult.szFileName)
            ' Only report 12's row is written, as description, quantity and value joined by the
            ' separator.
            Assert.Equal("Beer" & US & "2" & US & "7" & vbLf, File.ReadAllText(objResult.szFileName))

            Assert.Equal(cTCPDataBuffer2.enumStatusTypes.PACKETOK, objClient.ClearBackOfficeReport("R12").eStatus)
            ' After ClearBackOfficeReport, report 12 totals 0 while report 1 still totals 7.
            Assert.Equal(0.0, New cReportTotals().ReportTotal(12))
            Assert.Equal(7.0, New cReportTotals().ReportTotal(1))
            objClient.Disconnect()
            ' The status list filled by the master must show the recache message after the
            ' disconnect.
            Assert.True(WaitFor(Function() arrStatus.Contains("UDP RECACHE Message OK")))
            Assert.Equal("ReportTotals", szRecache)
            ' The journal file is named by today's date, not the business date. Its last line must
            ' end with the supervisor logout entry for the clear.
            Assert.EndsWith(",1,SupervisorLogout,StockLink Z Clear" & Environment.NewLine, File.ReadAllText(Path.Combine(szApp, "Journal", Date.Now.ToString("yyyyMMdd") & ".jnl")))
        Finally
            objUDP.StopServer()
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub CashDecIsRequiredOnceThereAreSalesAndNoDeclaration()
        Dim szApp As String = NewAppFolder()
        ' A report 1 cash sale of 20.5 with no report 2 row makes a cash declaration required, and
        ' the sales total comes back as 20.5.
        AddRow(New cReportTotals, "ReportNo", 1, "BusDate", m_dtBus, "Description", "Cash", "Quantity", 1, "Value", 20.5)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            Dim objResult As cTCPClient2.cCashDecRequiredResult = objClient.CashDecRequired(Till(1))
            Assert.Equal(cTCPDataBuffer2.enumStatusTypes.PACKETOK, objResult.m_eCommsStatus)
            Assert.True(objResult.m_bCashDecRequired)
            Assert.Equal(20.5, objResult.m_dSalesTotal)

            ' Adding a report 2 row of 20 means a declaration exists, so none is required and the
            ' declared total reads 20.
            AddRow(New cReportTotals, "ReportNo", 2, "BusDate", m_dtBus, "Description", "Cash", "Quantity", 1, "Value", 20)
            objResult = objClient.CashDecRequired(Till(1))
            Assert.False(objResult.m_bCashDecRequired)
            Assert.Equal(20.0, objResult.m_dCashDecTotal)
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub RecordEndOfSessionAddsTheMarker()
        Dim szApp As String = NewAppFolder()
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            ' The arguments map to the marker row: session 3, till 2, new session 4, True stored
            ' as Selected 1 and False as SessionsFromTill 0.
            Assert.True(objClient.RecordEndOfSession(m_dtBus, "guid-1", "Bar", 3, 2, 4, True, False))
            Dim objMarker As New cEndOfSession
            Assert.True(objMarker.Open("SELECT * FROM EndOfSession", True))
            Assert.Equal(1, objMarker.RecordCount)
            Assert.Equal({"guid-1", "Bar"}, {objMarker.StringValue("SessionGUID"), objMarker.StringValue("Location")})
            Assert.Equal(m_dtBus, objMarker.DateValue("BusDate"))
            Assert.Equal({3L, 2L, 4L, 1L, 0L}, {"SessionNo", "TillNo", "NewSessionNo", "Selected", "SessionsFromTill"}.Select(Function(s) objMarker.LongValue(s)).ToArray())
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub HandHeldSalesFilesWaitAndAreCounted()
        Dim szApp As String = NewAppFolder()
        Dim szSales As String = Path.Combine(szApp, "sales1.txt")
        Dim szEmpty As String = Path.Combine(szApp, "sales2.txt")
        File.WriteAllText(szSales, "PLU 1 x2")
        File.WriteAllText(szEmpty, String.Empty)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            ' No sales files are waiting at first, so the count for till 1 starts at 0.
            Assert.Equal(0L, objClient.PendingSalesFilesCount(1))
            ' With True, the file is copied under HandHeldSales, the business date folder and
            ' BackOffice. With False, it goes straight into the date folder.
            Assert.True(objClient.WriteHandHeldSales(szSales, m_dtBus, True))
            Assert.Equal("PLU 1 x2", File.ReadAllText(Path.Combine(szApp, "HandHeldSales", "20240307", "BackOffice", "sales1.txt")))
            Assert.True(objClient.WriteHandHeldSales(szEmpty, m_dtBus, False))
            Assert.True(File.Exists(Path.Combine(szApp, "HandHeldSales", "20240307", "sales2.txt")))
            ' Both files count as pending, including the empty one.
            Assert.Equal(2L, objClient.PendingSalesFilesCount(1))
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub SaveReceiptFilesItAndGetReceiptsListFindsItByItsFields()
        Dim szApp As String = NewAppFolder()
        Dim szReceipt As String = Path.Combine(szApp, "receipt.txt")
        File.WriteAllText(szReceipt, "RECEIPT 101")
        Dim dtSale As New Date(2024, 3, 7, 14, 5, 0)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            ' The saved receipt is the one the list search below must find: clerk 5, transaction
            ' 101, position 2, track 12, total 25.5 and media 3.
            Dim objSave As cTCPClient2.cSaveReceiptResult = objClient.SaveReceipt(File.OpenRead(szReceipt), 5, dtSale, 101, 2, cTransaction.eTrackType.eTable, 12, 25.5, "Table 12", "guid-r", 3, 0)
            Assert.True(objSave.m_bSent, objSave.m_szError)
            Using fsEmpty As FileStream = File.Create(Path.Combine(szApp, "empty.txt"))
                objSave = objClient.SaveReceipt(fsEmpty, 5, dtSale, 102, 1, cTransaction.eTrackType.eTable, 12, 1, "Table 12", "guid-e", 3, 0)
            End Using
            ' An empty stream is refused before sending, with the error "No File Length".
            Assert.False(objSave.m_bSent)
            Assert.Equal("No File Length", objSave.m_szError)
            ' A track name containing a character outside the receipt format is refused with an
            ' error starting "Bad Receipt Data". Only guid-r is ever stored.
            objSave = objClient.SaveReceipt(File.OpenRead(szReceipt), 5, dtSale, 103, 1, cTransaction.eTrackType.eTable, 12, 1, "Table ● 12", "guid-b", 3, 0)
            Assert.StartsWith("Bad Receipt Data", objSave.m_szError)

            Dim objList As cTCPClient2.cGetReceiptsListResult = Nothing
            ' The date range and the 14:00 to 14:10 window both cover the 14:05 sale. The other
            ' filters match the saved receipt's fields.
            objClient.GetReceiptsList("2024-03-07", "2024-03-07", "14:00", "14:10", 2, 5, 1, 12, 3, False, objList, 1)
            Assert.False(objList.m_bError, objList.m_szError)
            Dim objRec As cReceiptHistoryRec = Assert.Single(objList.m_arrResults.Cast(Of cReceiptHistoryRec)())
            Assert.Equal({"guid-r", "Table 12"}, {objRec.m_szTransGUID, objRec.m_szTrackName})
            Assert.Equal({2L, 5L, 101L, 2L, 12L, 3L}, {objRec.m_iTerminalNo, objRec.m_lClerkID, objRec.m_lTransNo, objRec.m_lTransPos, objRec.m_lTrackOffset, objRec.m_lMainMediaNo})
            Assert.Equal(25.5, objRec.m_dSaleTotal)
            Assert.Equal(dtSale, objRec.m_dtDate)
            ' m_iGotFromTerminal is 1, the master that answered the list request.
            Assert.Equal(1, objRec.m_iGotFromTerminal)
            ' The receipt body is stored in the Receipts folder under the file name the list
            ' returns.
            Assert.Equal("RECEIPT 101", File.ReadAllText(Path.Combine(szApp, "Receipts", objRec.m_szFileName)))

            objList = Nothing
            ' Empty filters with the True flag return an empty result list rather than an error.
            objClient.GetReceiptsList("", "", "", "", 0, 0, 0, 0, 0, True, objList, 1)
            Assert.Empty(objList.m_arrResults)
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub GetPluStockDownloadsTheStockFile()
        Dim szApp As String = NewAppFolder()
        Dim szFile As String = Path.Combine(szApp, "stock.txt")
        Dim szError As String = String.Empty
        Dim dtUpdated As New Date(2024, 3, 7, 9, 30, 0)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            Assert.True(objClient.GetPluStock(szFile, szError), szError)
            ' With no stock rows the download still succeeds, and it writes an empty file.
            Assert.Equal(String.Empty, File.ReadAllText(szFile))

            AddRow(New cPluStockRec, "PluOffset", 101, "EnableCountDown", True, "ProhibitBelowZero", False, "CountDownQty", 7.5, "CountDownType", 0, "LastUpdated", dtUpdated)
            Assert.True(objClient.GetPluStock(szFile, szError), szError)
            ' Each stock row becomes one line. The booleans are written as 1 and 0, and the date
            ' is written in invariant culture.
            Assert.Equal(String.Join(US, "101", "1", "0", "7.5", "0", dtUpdated.ToString(CultureInfo.InvariantCulture)) & vbLf, File.ReadAllText(szFile))
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

    <Fact>
    Public Sub GetWastageBookReadsItAndResetWastageRemovesTheEntriesNamed()
        Dim szApp As String = NewAppFolder()
        Dim dtWaste As New Date(2024, 3, 7, 22, 0, 0)
        ' The two wastage heads share one date and differ in clerk, description, count and value.
        AddRow(New cWastageBookHead, "WasteDate", dtWaste, "ClerkID", 5, "Description", "Dropped", "ItemCount", 2, "TotalValue", 4.5)
        AddRow(New cWastageBookHead, "WasteDate", dtWaste, "ClerkID", 6, "Description", "Expired", "ItemCount", 1, "TotalValue", 3)
        Dim objServer As cTCPServer2 = Nothing
        Dim objClient As cTCPClient2 = Connect(szApp, objServer)
        Try
            Dim objBook As cTCPClient2.cWasteageTillRec = Nothing
            ' GetWastageBook fills its ByRef argument with the records in insertion order.
            objClient.GetWastageBook(objBook)
            Assert.Equal({"Dropped", "Expired"}, objBook.m_arrRecords.Select(Function(r) r.m_szDescription).ToArray())
            With objBook.m_arrRecords(0)
                Assert.Equal({5L, 2L}, {.m_lClerkID, .m_lItemCount})
                Assert.Equal(4.5, .m_dTotalValue)
                Assert.Equal(dtWaste, .m_dtWasteDate)
            End With

            ' ResetWastage takes the record ID as a string and removes only the entry named, so
            ' only "Expired" remains.
            Assert.False(objClient.ResetWastage(CStr(objBook.m_arrRecords(0).m_lID)).m_bError)
            objBook = Nothing
            objClient.GetWastageBook(objBook)
            Assert.Equal("Expired", Assert.Single(objBook.m_arrRecords).m_szDescription)
        Finally
            Close(objClient, objServer)
        End Try
    End Sub

End Class
