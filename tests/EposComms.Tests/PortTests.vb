Imports System.IO
Imports System.Text
Imports EposComms.cTCPClient2
Imports EposDatabase.cPrinters

''' <summary>A till prints through a printer port that the master owns: open, print, paper status, close.</summary>
Public Class PortTests

    ''' <summary>
    ''' Connects till 2's client to the master on loopback and fails the test if the connect does
    ''' not succeed.
    ''' </summary>
    Private Shared Function Client(szApp As String, iPort As Integer) As cTCPClient2
        Dim objClient As New cTCPClient2(szApp, Till(2))
        Assert.True(objClient.Connect("127.0.0.1", iPort))
        Return objClient
    End Function

    <Fact>
    Public Sub PrintsThroughAComPortAndReadsThePaperStatus()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim szPort As String = Path.Combine(szApp, "com"), szPrinter As String = Path.Combine(szApp, "printer")
        ' socat links two pseudo-terminals. szPort is the end the master opens as a COM port, and
        ' szPrinter is the end the fake printer thread reads and answers.
        Dim objSocat As Process = Process.Start(New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & szPort & " pty,raw,echo=0,link=" & szPrinter) With {.UseShellExecute = False})
        Dim objServer As cTCPServer2 = Nothing
        Try
            ' socat creates the two link files only after it starts, so the test waits up to 5 s
            ' for both to appear.
            Assert.True(WaitFor(Function() File.Exists(szPort) AndAlso File.Exists(szPrinter), 5))
            ' The printer: paper near its end (DLE EOT 4 answers 1Eh), cover shut (DLE EOT 2 answers 12h) until opened (16h).
            Dim arrPrinted As New List(Of Byte)
            ' bCoverOpen is read by the printer thread without a lock. It is flipped before the
            ' second print, so the later DLE EOT 2 query gets the open-cover answer.
            Dim bCoverOpen As Boolean = False
            ' Separate streams to read and to answer: one Mono FileStream would write its read buffer back.
            Dim fsPrinter As New FileStream(szPrinter, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Dim fsAnswer As New FileStream(szPrinter, FileMode.Open, FileAccess.Write, FileShare.ReadWrite)
            Dim objPrinter As New Threading.Thread(
                Sub()
                    Try
                        Dim iByte As Integer = fsPrinter.ReadByte()
                        Do While iByte >= 0
                            ' The lock guards arrPrinted, which the test thread also reads in
                            ' WaitFor and in the final comparison.
                            SyncLock arrPrinted
                                arrPrinted.Add(CByte(iByte))
                                If arrPrinted.Count >= 3 AndAlso arrPrinted(arrPrinted.Count - 3) = 16 AndAlso arrPrinted(arrPrinted.Count - 2) = 4 Then
                                    ' The answer is chosen by the last byte of a DLE EOT n
                                    ' sequence: n = 4 gets 1Eh, and any other n gets 12h or 16h
                                    ' depending on the cover.
                                    fsAnswer.WriteByte(If(iByte = 4, CByte(&H1E), If(bCoverOpen, CByte(&H16), CByte(&H12))))
                                    fsAnswer.Flush()
                                End If
                            End SyncLock
                            iByte = fsPrinter.ReadByte()
                        Loop
                    Catch ex As Exception
                    End Try
                End Sub) With {.IsBackground = True}
            objPrinter.Start()
            Dim iPort As Integer = FreePort()
            objServer = StartMaster(szApp, iPort)
            Dim objClient As cTCPClient2 = Client(szApp, iPort)

            ' tests/run preloads stubs/modemlines.c, which lets Mono's SerialPort open a pty.
            Dim objOpen As cOpenPortResult = objClient.OpenComPort(szPort, 9600, 4, 1, eHandShake.None, 0, True, False)
            Assert.Equal(eComPortStatus.eOpenOK, objOpen.m_eResult)
            ' The paper status in the open result comes from the 1Eh answer to the DLE EOT 4 query
            ' made while the port opens.
            Assert.Equal(cTCPSession.eNumPrinterPaperStatus.ePaperLow, objOpen.m_ePaperStatus)
            Dim objReply As cTCPDataBuffer2 = objClient.SendAndReply(Encoding.Default.GetBytes("Hello printer" & vbLf), 10)
            ' The reply's third field is "2" while the cover is shut and "4" after it opens, which
            ' follows the 12h and 16h answers.
            Assert.Equal({"1", "", "2"}, objReply.DataArray)
            Dim szPrinted As String = String.Empty
            Assert.True(WaitFor(Function()
                                    SyncLock arrPrinted
                                        szPrinted = Encoding.Default.GetString(arrPrinted.ToArray())
                                    End SyncLock
                                    ' The printed text must be followed by a new DLE EOT 4 query,
                                    ' which shows that a status check runs after each print.
                                    Return szPrinted.Contains("Hello printer" & vbLf & ChrW(16) & ChrW(4) & ChrW(4))
                                End Function, 5), szPrinted)
            bCoverOpen = True
            Assert.Equal({"1", "", "4"}, objClient.SendAndReply(Encoding.Default.GetBytes("Second" & vbLf), 10).DataArray)
            Dim szStatus As String = ChrW(16) & ChrW(4) & ChrW(4) & ChrW(16) & ChrW(4) & ChrW(2)
            SyncLock arrPrinted
                ' The full byte log shows the order: a status pair of DLE EOT 4 and DLE EOT 2 at
                ' open, then after the first print, then after the second.
                Assert.Equal(szStatus & "Hello printer" & vbLf & szStatus & "Second" & vbLf & szStatus, Encoding.Default.GetString(arrPrinted.ToArray()))
            End SyncLock
            Assert.True(objClient.CloseComPort())
            objClient.Disconnect()
        Finally
            If objServer IsNot Nothing Then objServer.StopServer(False)
            ' socat is killed and then waited on so that the pseudo-terminals are gone before the
            ' next test.
            objSocat.Kill()
            objSocat.WaitForExit()
        End Try
    End Sub

    ''' <summary>
    ''' The four port kinds share one check. Each writes its output to a file in the app's Printers
    ''' folder, named as in the second argument.
    ''' </summary>
    <Theory>
    <InlineData(cTCPServer2.IRCJobTypes.OpenUSBPort, "USB3.prn")>
    <InlineData(cTCPServer2.IRCJobTypes.OpenLPTPort, "LPT1.prn")>
    <InlineData(cTCPServer2.IRCJobTypes.OpenOPOSPort, "Receipt.prn")>
    <InlineData(cTCPServer2.IRCJobTypes.OpenWindowsPort, "Kitchen.prn")>
    Public Sub PrintsThroughAUsbLptOposOrWindowsPrinter(eJob As cTCPServer2.IRCJobTypes, szFile As String)
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Try
            Dim objClient As cTCPClient2 = Client(szApp, iPort)
            Dim objOpen As cOpenPortResult
            Dim objClose As Func(Of Boolean)
            ' Each case opens its own port kind and keeps the matching close call for use after
            ' the print.
            Select Case eJob
                Case cTCPServer2.IRCJobTypes.OpenUSBPort
                    objOpen = objClient.OpenUSBPort(3, 4, 1, eHandShake.DSR, 0, True, False)
                    objClose = AddressOf objClient.CloseUSBPort
                Case cTCPServer2.IRCJobTypes.OpenLPTPort
                    objOpen = objClient.OpenLPTPort("LPT1", 4, 1, eHandShake.CTS, 0, True, False)
                    objClose = AddressOf objClient.CloseLPTPort
                Case cTCPServer2.IRCJobTypes.OpenOPOSPort
                    objOpen = objClient.OpenOPOSPort("Receipt", 4, 1, eHandShake.None, 0, True, 850, True, False)
                    objClose = AddressOf objClient.CloseOPOSPort
                Case Else
                    objOpen = objClient.OpenWindowsPort("Kitchen", 4, 1, eHandShake.None, 0, False, 1252, True, 2, False)
                    objClose = AddressOf objClient.CloseWindowsPort
            End Select
            Assert.Equal(eComPortStatus.eOpenOK, objOpen.m_eResult)
            ' Unlike the COM port, these ports give no status answer, and the open result reports
            ' eOK for the paper.
            Assert.Equal(cTCPSession.eNumPrinterPaperStatus.eOK, objOpen.m_ePaperStatus)

            Assert.Equal({"1", "", "1"}, objClient.SendAndReply(Encoding.Default.GetBytes("Table 4: 2 x Soup" & vbLf), 10).DataArray)
            ' The printed file is read only after the close has returned True.
            Assert.True(objClose())
            Dim szPrinted As String = File.ReadAllText(Path.Combine(szApp, "Printers", szFile), Encoding.Default)
            Assert.Contains("Table 4: 2 x Soup" & vbLf, szPrinted)
            objClient.Disconnect()
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

    <Fact>
    Public Sub APortThatCannotBeOpenedGivesNotAvailableAndItsErrorAndPrintsNothing()
        Dim szApp As String = NewAppFolder()
        AddTerminal(New cTerminalConfig, 1, True)
        Dim iPort As Integer = FreePort()
        Dim objServer As cTCPServer2 = StartMaster(szApp, iPort)
        Try
            Dim objClient As cTCPClient2 = Client(szApp, iPort)
            ' The path does not exist, so the open fails with eNotAvailable, a non-empty error
            ' text and an unknown paper status.
            Dim objOpen As cOpenPortResult = objClient.OpenComPort(Path.Combine(szApp, "nosuchtty"), 9600, 0, 1, eHandShake.None, 0, True, False)
            Assert.Equal(eComPortStatus.eNotAvailable, objOpen.m_eResult)
            Assert.NotEqual(String.Empty, objOpen.m_szError)
            Assert.Equal(cTCPSession.eNumPrinterPaperStatus.eUnknown, objOpen.m_ePaperStatus)
            ' Printing after the failed open is still answered, with "0" and the error text in the
            ' reply instead of an exception.
            Assert.Equal({"0", "Cannot Print To Port", "0"}, objClient.SendAndReply("Lost", 10).DataArray)
            objClient.Disconnect()
        Finally
            objServer.StopServer(False)
        End Try
    End Sub

End Class
