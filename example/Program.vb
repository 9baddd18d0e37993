Imports System.IO
Imports EposComms
Imports EposDatabase

''' <summary>
''' The till program's part: this till's database in the folder given, its terminal row when there
''' is none (till 1, master, 127.0.0.1), the master's TCP job server on 16000 and the UDP server on
''' 11000, their status printed until Enter.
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

        Console.WriteLine("Press Enter to stop.")
        Console.ReadLine()
        objUDP.StopServer()
        objServer.StopServer(True)
    End Sub

End Module
