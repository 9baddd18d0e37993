Imports System.IO
Imports EposComms
Imports EposDatabase

''' <summary>
''' The till program's part: this till's database in the folder given, its terminal row when there
''' is none (till 1, master, 127.0.0.1), the master's TCP job server on 16000 and the UDP server on
''' 11000, their status printed until Enter; meanwhile a second till opens a bill on the master and
''' stores it back.
''' </summary>
Module Program

    Sub Main(arrArgs As String())
        Dim szApp As String = Path.GetFullPath(If(arrArgs.Length > 0, arrArgs(0), ".")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(szApp)
        cRecordset.DatabaseFile = Path.Combine(szApp, "epos.db")

        Dim objConfig As New cTerminalConfig
        If Not objConfig.Find("", False) Then
            objConfig.AddNew()
            objConfig.Fields("EcrNo") = 1
            objConfig.Fields("Description") = "Master Till"
            objConfig.Fields("IPAddress") = "127.0.0.1"
            objConfig.Fields("BroadcastAddress") = "127.255.255.255"
            objConfig.Fields("IsMaster") = True
            objConfig.Fields("OnLine") = True
            objConfig.Update()
        End If
        objConfig.Close()

        Dim objServer As New cTCPServer2
        AddHandler objServer.Status, Sub(sender, e) Console.WriteLine("TCP: " & e.Message)
        Dim bTCP As Boolean = objServer.StartServer(szApp, 16000, cTCPServer2.eNumServerType.eEposServer, True, Threading.ThreadPriority.Normal, False)

        Dim objUDP As New cUDPServer(Nothing)
        AddHandler objUDP.DataRecieved, Sub(sender, e) Console.WriteLine("UDP: job " & e.Packet.JobCode & " from " & e.RemoteEndPoint.ToString())
        Dim bUDP As Boolean = objUDP.StartServer(szApp, 11000, cGlobal.gblThisEcr, False)
        Console.WriteLine("TCP server on 16000: " & bTCP & ", UDP server on 11000: " & bUDP)

        ' A second till (its own terminal record, 127.0.0.1) opens table 1 on the master, stores it
        ' back letting it go, and the bills the master holds are shown.
        Dim objTill As New cTCPClient2(szApp, New cECRRec With {.EcrNo = 2, .Description = "Till 2", .IPAddress = "127.0.0.1", .BroadcastAddress = "127.255.255.255", .OnLine = True})
        If objTill.Connect("127.0.0.1", 16000) Then
            Dim objBill As cTCPClient2.TrackResult = objTill.OpenTrack(1, New cClerkRec With {.ClerkID = 1}, cTransaction.eTrackType.eTable, 1, -1, True, False, False, False, True, "", "Table 1", 0, False, Nothing, 0)
            Console.WriteLine("Till 2 opened table 1: " & objBill.eReturn.ToString() & " " & objBill.szError)
            If objBill.objTrans IsNot Nothing Then
                Dim ms As New MemoryStream
                objBill.objTrans.Serialize(ms, String.Empty)
                Console.WriteLine("Till 2 stored it back: " & objTill.StoreTrack(1, 0, 1, objBill.objTrans, ms, False, True, False, 0).m_eErrorCode.ToString())
            End If
            objTill.Disconnect()
        End If
        Dim objBills As New cTrackingMaster
        objBills.Open("SELECT * FROM TrackingMaster", True)
        Do While Not objBills.EOF
            Console.WriteLine("Master holds: " & objBills.StringValue("TrackDesc") & ", bill " & objBills.LongValue("BillNo") & ", file " & objBills.StringValue("TrackFileName") & ", open on till " & objBills.LongValue("OnEcr"))
            objBills.MoveNext()
        Loop

        Console.WriteLine("Press Enter to stop.")
        Console.ReadLine()
        objUDP.StopServer()
        objServer.StopServer(True)
    End Sub

End Module
