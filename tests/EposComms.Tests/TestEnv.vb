Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' The tests share the fixed ports 11000, 12000 and 16000 and the library's Shared state
' (gblThisEcr, the database setting): none runs in parallel with another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>What every test sets up as the till program would: an app folder, its database, terminal rows.</summary>
Public Module TestEnv

    ''' <summary>
    ''' Opens the X display (UDP replies wait in a WinForms dialog) once, before any test starts
    ''' till threads: under Mono a first open while UDP sessions come and go fails now and then,
    ''' and then fails every later dialog of the run.
    ''' </summary>
    Sub New()
        Call New Windows.Forms.Form().Dispose()
    End Sub

    ''' <summary>A new app folder (ending in a separator) with its own database; this till is not loaded yet.</summary>
    Public Function NewAppFolder() As String
        Dim szFolder As String = Path.Combine(Path.GetTempPath(), "eposcomms-" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(szFolder)
        cRecordset.DatabaseFile = Path.Combine(szFolder, "epos.db")
        cGlobal.gblThisEcr = Nothing
        cGlobalFlags.ReCache()
        Return szFolder
    End Function

    ''' <summary>Writes a till row (TerminalConfig or IRC) through the recordset, as the till program does.</summary>
    Public Sub AddTerminal(objTable As cRecordset, iEcrNo As Integer, bIsMaster As Boolean, Optional szIP As String = "127.0.0.1", Optional bOnLine As Boolean = True)
        objTable.AddNew()
        objTable.Fields("EcrNo") = iEcrNo
        objTable.Fields("Description") = "Till " & iEcrNo
        objTable.Fields("IPAddress") = szIP
        objTable.Fields("BroadcastAddress") = "127.255.255.255"
        objTable.Fields("IsMaster") = bIsMaster
        objTable.Fields("OnLine") = bOnLine
        Assert.True(objTable.Update(), objTable.GetLastError().Description)
    End Sub

    ''' <summary>A till record that a client till sends as its own.</summary>
    Public Function Till(iEcrNo As Integer) As cECRRec
        Return New cECRRec With {.EcrNo = iEcrNo, .Description = "Till " & iEcrNo, .IPAddress = "127.0.0.1", .BroadcastAddress = "127.255.255.255", .OnLine = True}
    End Function

    ''' <summary>A TCP port on loopback that nothing listens on now.</summary>
    Public Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim iPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        Return iPort
    End Function

    ''' <summary>Starts the master's server on the port given with this till loaded from its terminal row.</summary>
    Public Function StartMaster(szAppPath As String, iPort As Integer, Optional arrStatus As List(Of String) = Nothing) As cTCPServer2
        Dim objServer As New cTCPServer2
        If arrStatus IsNot Nothing Then
            AddHandler objServer.Status, Sub(sender, e)
                                             SyncLock arrStatus
                                                 arrStatus.Add(e.Message)
                                             End SyncLock
                                         End Sub
        End If
        Assert.True(objServer.StartServer(szAppPath, iPort, cTCPServer2.eNumServerType.eEposServer, True, Threading.ThreadPriority.Normal, False))
        Return objServer
    End Function

    ''' <summary>Waits up to iSeconds for a condition that another thread makes true.</summary>
    Public Function WaitFor(objCondition As Func(Of Boolean), Optional iSeconds As Integer = 10) As Boolean
        Dim dtEnd As Date = Date.Now.AddSeconds(iSeconds)
        Do Until objCondition()
            If Date.Now > dtEnd Then Return False
            Threading.Thread.Sleep(50)
        Loop
        Return True
    End Function

    ''' <summary>Runs objJob with every thread under the regional setting szCulture, as a till set so runs.</summary>
    Public Sub UnderCulture(szCulture As String, objJob As Action)
        Dim objOld As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Globalization.CultureInfo.DefaultThreadCurrentCulture = New Globalization.CultureInfo(szCulture)
        Threading.Thread.CurrentThread.CurrentCulture = Globalization.CultureInfo.DefaultThreadCurrentCulture
        Try
            objJob()
        Finally
            Globalization.CultureInfo.DefaultThreadCurrentCulture = Nothing
            Threading.Thread.CurrentThread.CurrentCulture = objOld
        End Try
    End Sub

End Module
