Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

''' <summary>The HTTP listener, the simple marker-framed server and client, the socket clients, the remoting ping and the waits.</summary>
Public Class SocketTests

    ''' <summary>A device on loopback: answers each line a client sends with the next reply ("|" parts 300 ms apart), then closes; TLS when given a certificate.</summary>
    Private Shared Function Serve(arrReplies As String(), Optional objCert As X509Certificate2 = Nothing) As Integer
        ' Port 0 lets the system pick a free loopback port; the chosen port is read back once
        ' Start has bound it.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Tasks.Task.Run(Sub()
                           ' Only one client is accepted, and the listener stops right after it,
                           ' so any later connect to this port is refused.
                           Using objClient As TcpClient = objListener.AcceptTcpClient()
                               objListener.Stop()
                               Dim objStream As Stream = objClient.GetStream()
                               If objCert IsNot Nothing Then
                                   Dim objSsl As New SslStream(objStream)
                                   ' TLS 1.2 only, with no client certificate and no revocation
                                   ' check; a TLS client in the theory below must ask for the same
                                   ' version.
                                   objSsl.AuthenticateAsServer(objCert, False, SslProtocols.Tls12, False)
                                   objStream = objSsl
                               End If
                               For Each szReply As String In arrReplies
                                   Dim iByte As Integer
                                   ' Reads until a line feed or end of stream before each reply,
                                   ' so each reply answers one line the client sent.
                                   Do : iByte = objStream.ReadByte() : Loop Until iByte = 10 OrElse iByte = -1
                                   ' Each reply is split on "|" and sent in timed pieces:
                                   ' "PART|1END" writes "PART", waits 300 ms, writes "1END", waits
                                   ' again, so a reader has to join reads until its end marker
                                   ' appears. An empty reply writes nothing and only waits.
                                   For Each szPart As String In szReply.Split("|"c)
                                       Dim arrBytes As Byte() = Encoding.Default.GetBytes(szPart)
                                       If arrBytes.Length > 0 Then objStream.Write(arrBytes, 0, arrBytes.Length) : objStream.Flush()
                                       Thread.Sleep(300)
                                   Next
                               Next
                           End Using
                       End Sub)
        ' The port is returned while the accept is still pending in the task, so the caller can
        ' connect at once.
        Return CType(objListener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>A self-signed certificate with its key, made for the test by openssl (Mono has no CertificateRequest).</summary>
    Private Shared Function TestCertificate() As X509Certificate2
        ' A unique folder per call keeps the key files of different runs apart; the folder is
        ' deleted once the PFX has been loaded.
        Dim szDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "eposcert-" & Guid.NewGuid().ToString("N"))).FullName
        ' The first command makes a 2048-bit RSA key and a self-signed certificate for
        ' CN=localhost that is valid for one day; the second packs both into a PKCS#12 file with
        ' the SHA1/3DES algorithms.
        For Each szArgs As String In {"req -x509 -newkey rsa:2048 -nodes -keyout k.pem -out c.pem -subj /CN=localhost -days 1",
                                      "pkcs12 -export -in c.pem -inkey k.pem -out c.pfx -passout pass:epos -keypbe PBE-SHA1-3DES -certpbe PBE-SHA1-3DES -macalg sha1"}
            Using objProcess As Process = Process.Start(New ProcessStartInfo("openssl", szArgs) With {.WorkingDirectory = szDir, .UseShellExecute = False, .RedirectStandardError = True})
                ' Standard error is read to its end before WaitForExit, so a full error pipe
                ' cannot stall the child process.
                objProcess.StandardError.ReadToEnd()
                objProcess.WaitForExit()
            End Using
        Next
        ' The certificate is loaded from the PFX together with its private key, which
        ' AuthenticateAsServer needs.
        Dim objCert As New X509Certificate2(Path.Combine(szDir, "c.pfx"), "epos")
        Directory.Delete(szDir, True)
        Return objCert
    End Function

    <Fact>
    Public Sub HttpListenerHandsRequestsToTheHostAnswersOptionsAndStops()
        Dim iPort As Integer = FreePort()
        Dim arrSeen As New List(Of String)
        Dim objListener As New cHTTPListener
        ' The handler gets the event args ByRef and records method, URL with query, body and the
        ' Basic credentials; the DataBits, ContentType and StatusCode it sets come back as the
        ' response.
        AddHandler objListener.OnData, Sub(sender As Object, ByRef e As cHTTPListener.HttpListenerEventArgs)
                                           arrSeen.Add(e.Method & " " & e.URL & " " & e.DataString & " " & e.UserName & ":" & e.Password)
                                           e.DataBits = "{""till"":""" & e.DataString & """}"
                                           e.ContentType = "application/json"
                                           e.StatusCode = 201
                                       End Sub
        ' StartServer returns a result object; m_bError False means the listener took the port.
        Assert.False(objListener.StartServer(iPort, "").m_bError)
        Dim szUrl As String = "http://127.0.0.1:" & iPort & "/orders?till=2"
        Using objHttp As New HttpClient
            Dim objPost As New HttpRequestMessage(HttpMethod.Post, szUrl) With {.Content = New StringContent("bill 7")}
            ' The Basic header is the base64 of "user:password"; the listener splits it into
            ' UserName and Password, as arrSeen shows.
            objPost.Headers.Authorization = New Headers.AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes("clerk:s3cret")))
            Dim objReply As HttpResponseMessage = objHttp.SendAsync(objPost).Result
            Assert.Equal(201, CInt(objReply.StatusCode))
            Assert.Equal("application/json", objReply.Content.Headers.ContentType.MediaType)
            Assert.Equal("{""till"":""bill 7""}", objReply.Content.ReadAsStringAsync().Result)
            Assert.Equal({"POST /orders?till=2 bill 7 clerk:s3cret"}, arrSeen.ToArray())

            ' The listener answers the OPTIONS request itself, listing the allowed methods and
            ' echoing the Origin; OnData is not raised, so arrSeen keeps one entry.
            Dim objOptions As New HttpRequestMessage(HttpMethod.Options, szUrl)
            objOptions.Headers.Add("Origin", "http://till.example")
            objReply = objHttp.SendAsync(objOptions).Result
            Assert.Equal("GET,POST,PUT,DELETE,OPTIONS", String.Join(",", objReply.Headers.GetValues("Access-Control-Allow-Methods")))
            Assert.Equal("http://till.example", String.Join(",", objReply.Headers.GetValues("Access-Control-Allow-Origin")))
            Assert.Single(arrSeen)

            ' a second listener that fails on the same port leaves the first one answering, and can start once the port is free
            Dim objSecond As New cHTTPListener
            Assert.Equal("Failed To Start Listener On Port: " & iPort & " Prefix already in use.", objSecond.StartServer(iPort, "").m_szError)
            ' The 201 comes from the first listener's handler, so the failed second start left it
            ' answering.
            Assert.Equal(201, CInt(objHttp.GetAsync(szUrl).Result.StatusCode))

            objListener.StopServer()
            ' Once the only listener has stopped, the request fails and Wait throws the wrapped
            ' exception.
            Assert.ThrowsAny(Of Exception)(Sub() objHttp.GetAsync(szUrl).Wait())
            Assert.False(objSecond.StartServer(iPort, "").m_bError)
            Using objNext As New HttpClient
                ' objSecond has no OnData handler and answers 200; a new HttpClient makes a new
                ' connection to it.
                Assert.Equal(200, CInt(objNext.GetAsync(szUrl).Result.StatusCode))
            End Using
            objSecond.StopServer()
        End Using
    End Sub

    <Fact>
    Public Sub SimpleTCPServerAcksOnePacketThenCloses()
        Dim iPort As Integer = FreePort()
        Dim arrSeen As New List(Of String)
        Dim iDisconnects As Integer = 0
        Dim objServer As New cSimpleTCPServer
        AddHandler objServer.OnPacketsRecieved, Sub(sender, e) arrSeen.Add(e.Message)
        AddHandler objServer.OnDisconnect, Sub(sender, e) Interlocked.Increment(iDisconnects)
        ' A second StartServer call on another port also returns True; the test then talks to the
        ' second port.
        Assert.True(objServer.StartServer(FreePort(), NewAppFolder()))
        Assert.True(objServer.StartServer(iPort, NewAppFolder()))
        Try
            Dim objClient As New cSimpleTCPClient
            Assert.False(objClient.Connect("127.0.0.1", iPort).m_bError)
            ' Nothing has been sent yet, so a one-second read gives eTimeOut instead of data.
            Assert.Equal(cSimpleTCPClient.eErrorCode.eTimeOut, objClient.GetPacket(1, 0, 0).m_eErrorCode)
            objClient.Send("HELLO" & vbLf)
            ' The handler sets no ReplyData, so the server answers the line with the ACK character
            ' Chr(6) and then closes, which raises OnDisconnect once.
            Assert.Equal(Chr(6), objClient.GetPacket(5, 0, 0).Data)
            Assert.Equal({"HELLO"}, arrSeen.ToArray())
            Assert.True(WaitFor(Function() iDisconnects = 1, 5))
            objClient.Close()
        Finally
            objServer.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub SimpleTCPServerLoopsRepliesUntilDisconnectToAListeningClient()
        Dim iPort As Integer = FreePort()
        Dim arrSeen As New List(Of String)
        Dim arrHeard As New List(Of String)
        Dim iDisconnects As Integer = 0
        Dim objServer As New cSimpleTCPServer
        AddHandler objServer.OnPacketsRecieved, Sub(sender, e)
                                                    arrSeen.Add(e.Message)
                                                    e.ReplyData = "ECHO " & e.Message & vbLf & vbLf & Chr(2) & "OK"
                                                End Sub
        AddHandler objServer.OnDisconnect, Sub(sender, e) Interlocked.Increment(iDisconnects)
        ' This call turns on the reply loop: the connection stays open and each packet gets the
        ' handler's ReplyData until a DISCONNECT packet.
        Assert.True(objServer.StartServer(iPort, NewAppFolder(), True, 3, 2))
        Dim objClient As New cSimpleTCPClient
        Try
            AddHandler objClient.OnRecieveData, Sub(sender, e)
                                                    SyncLock arrHeard : arrHeard.Add(e.Message) : End SyncLock
                                                End Sub
            Assert.False(objClient.Connect("127.0.0.1", iPort).m_bError)
            ' The "x" before Chr(2) is not part of the packet; the handler sees "ONE", the text
            ' between Chr(2) and Chr(3).
            objClient.Send("x" & Chr(2) & "ONE" & Chr(3))
            ' No StartMarker is set yet, so GetPacket returns the reply one line at a time: "ECHO
            ' ONE", the empty line, then Chr(2) & "OK".
            For Each szLine As String In {"ECHO ONE", "", Chr(2) & "OK"}
                Assert.Equal(szLine, objClient.GetPacket(5, 0, 0).Data)
            Next
            ' With StartMarker 2, data raised to OnRecieveData is taken from after Chr(2), so each
            ' echo reply is heard as "OK".
            objClient.StartMarker = 2
            Assert.True(objClient.StartListening())
            ' Two framed packets in one send are handled one by one; "junk" has no leading Chr(2),
            ' so the handler sees only TWO and THREE.
            objClient.Send(Chr(2) & "TWO" & Chr(3) & Chr(2) & "THREE" & Chr(3) & "junk" & Chr(3))
            Assert.True(WaitFor(Function() arrHeard.Count = 3, 5))
            ' A DISCONNECT packet ends the server's reply loop and closes the connection.
            objClient.Send(Chr(2) & "DISCONNECT" & Chr(3))
            Assert.True(WaitFor(Function() iDisconnects = 1, 5))
            Assert.Equal({"ONE", "TWO", "THREE"}, arrSeen.ToArray())
            ' The handler was added before the GetPacket reads, so the first entry is the whole
            ' ONE reply with a "Recv: " prefix; the two later entries are the text after Chr(2) in
            ' each reply.
            Assert.Equal({"Recv: ECHO ONE" & vbLf & vbLf & Chr(2) & "OK" & vbLf, "OK", "OK"}, arrHeard.ToArray())
        Finally
            objClient.Close()
            objServer.StopServer()
        End Try
    End Sub

    <Fact>
    Public Sub ClientSocketReadsRepliesUpToTheEndMarkerOrTimesOut()
        ' "PART|1END" reaches END only after two pieces, "THREE|END" has END only in its second
        ' piece, and "HALF" never holds END.
        Dim iPort As Integer = Serve({"PART|1END", "TWOEND", "THREE|END", "HALF"})
        Dim objSocket As New cClientSocket(iPort, "127.0.0.1")
        ' The refused connect at the end of the test must fail in under 2000 ms.
        Assert.True(objSocket.Connect(2))
        Try
            Assert.True(objSocket.SendTCPData("ONE" & vbLf))
            ' GetReply joins both pieces until "END" appears, and the marker stays in ReplyString.
            Dim objReply As cClientSocket.cTCPReply = objSocket.GetReply("END", 5)
            Assert.Equal(cClientSocket.cTCPReply.enumStatusTypes.PACKETOK, objReply.m_eStatus)
            Assert.Equal("PART1END", objReply.ReplyString)
            objSocket.SendTCPData("TWO" & vbLf)
            Assert.Equal("TWOEND", objSocket.GetReply2("END", 2, 5).ReplyString)
            objSocket.SendTCPData("THREE" & vbLf)
            Assert.Equal("THREEEND", objSocket.GetReplyNoDelay("END", 0, 5).ReplyString)
            objSocket.SendTCPData("FOUR" & vbLf)
            ' "HALF" never holds END, so the read times out, and the partial text still comes back
            ' in ReplyString.
            objReply = objSocket.GetReplyNoDelay("END", 0, 5)
            Assert.Equal(cClientSocket.cTCPReply.enumStatusTypes.TIMEOUT, objReply.m_eStatus)
            Assert.Equal("HALF", objReply.ReplyString)
        Finally
            objSocket.Disconnect()
        End Try
        Dim objWatch As Stopwatch = Stopwatch.StartNew()
        ' Nothing listens on a new FreePort, so the connect is refused and returns False quickly.
        Assert.False(New cClientSocket(FreePort(), "127.0.0.1").Connect(2))
        Assert.True(objWatch.ElapsedMilliseconds < 2000)
    End Sub

    <Theory>
    <InlineData(False)>
    <InlineData(True)>
    Public Sub SocketReadsFieldsAndMarkersTimesOutAndSeesTheClose(bTls As Boolean)
        ' The first reply holds two Chr(4)-separated fields, the second starts with Chr(2), and
        ' the third holds three lines in one write; the empty last reply sends nothing before the
        ' server closes, so the last read sees eDisconnected.
        Dim iPort As Integer = Serve({"OK" & Chr(4) & "7" & vbLf, Chr(2) & "A" & Chr(4) & "B" & vbLf, "X" & vbLf & "Y" & vbLf & "Z" & vbLf, ""}, If(bTls, TestCertificate(), Nothing))
        ' IgnoreSSLErrors lets the self-signed certificate pass; the TLS case asks for TLS 1.2 to
        ' match Serve.
        Dim objSocket As New cSocket With {.TimeOutSeconds = 2, .IgnoreSSLErrors = True, .UseSSLVersion = If(bTls, cSocket.eSSL.eSSL12, cSocket.eSSL.eNONE)}
        Assert.True(objSocket.Connect("127.0.0.1", iPort), objSocket.GetLastError)
        Try
            Assert.True(objSocket.Send("ONE" & vbLf))
            ' Chr(4) splits the line into fields, which are 1-based: field 1 is "OK" and field 2
            ' reads as 7.
            Dim objResult As cSocket.cReadResult = objSocket.Read(2, 10, Chr(4))
            Assert.True(objResult.m_bPacketComplete)
            Assert.Equal("OK", objResult.StringValue(1))
            Assert.Equal(7, objResult(2))
            objSocket.Send(Encoding.Default.GetBytes("TWO" & vbLf))
            ' The leading Chr(2) is not kept in the first field, so the fields are A and B.
            objResult = objSocket.Read2(2, 10, Chr(4), 2)
            Assert.Equal({"A", "B"}, objResult.m_arrDataBits)
            objSocket.Send("THREE" & vbLf)
            ' With no separator each read returns one line; all three lines came in one write, so
            ' text after a line feed is kept for the next read.
            Assert.Equal({"X", "Y", "Z"}, {objSocket.Read(2, 10, "").DataString, objSocket.Read(2, 10, "", 0).DataString, objSocket.Read2(2, 10, "", 0).DataString})
            ' The server sends nothing more until it reads the BYE line, so both short reads time
            ' out.
            Assert.Equal(cSocket.eErrorCodes.eTimeOut, objSocket.Read(1, 10, "").m_eErrorCode)
            Assert.Equal(cSocket.eErrorCodes.eTimeOut, objSocket.Read2(1, 10, "", 0).m_eErrorCode)
            objSocket.Send("BYE" & vbLf)
            ' The server answers BYE with nothing and closes the connection, so the read gives
            ' eDisconnected and not eTimeOut.
            Assert.Equal(cSocket.eErrorCodes.eDisconnected, objSocket.Read2(3, 10, "", 0).m_eErrorCode)
        Finally
            objSocket.Close()
        End Try
    End Sub

    <Fact>
    Public Sub RemoteLibAnswersOverATcpChannelAndRaisesLibCalled()
        cGlobal.gblThisEcr = Nothing
        Dim iPort As Integer = FreePort()
        ' The channel is bound to loopback on a free port; its name includes the port because each
        ' registered channel needs its own name.
        Dim objChannel As New TcpChannel(New Hashtable From {{"port", iPort}, {"bindTo", "127.0.0.1"}, {"name", "remotelib" & iPort}}, Nothing, Nothing)
        ChannelServices.RegisterChannel(objChannel, False)
        Dim objLib As New RemoteLib
        Dim arrMessages As New List(Of String)
        AddHandler objLib.LibCalled, Sub(sender, e) arrMessages.Add(e.Message)
        ' Marshal publishes this instance, so calls through the proxy run on objLib and raise its
        ' LibCalled handler.
        RemotingServices.Marshal(objLib, "RemoteLib")
        Try
            Dim objProxy As RemoteLib = CType(Activator.GetObject(GetType(RemoteLib), "tcp://127.0.0.1:" & iPort & "/RemoteLib"), RemoteLib)
            Assert.True(RemotingServices.IsTransparentProxy(objProxy))
            ' With gblThisEcr cleared, HelloWorld returns the text "Nothing".
            Assert.Equal("Nothing", objProxy.HelloWorld())
            cGlobal.gblThisEcr = Till(3)
            Assert.Equal(Till(3).FormattedDescriptionWithIP, objProxy.HelloWorld())
            objProxy.HelloWorldMethod()
            ' Each HelloWorld call raises "Call HelloWorld "; HelloWorldMethod raises the till
            ' description followed by a space.
            Assert.Equal({"Call HelloWorld ", "Call HelloWorld ", Till(3).FormattedDescriptionWithIP & " "}, arrMessages.ToArray())
        Finally
            ' The object and channel are released so later tests can use remoting and the port
            ' again.
            RemotingServices.Disconnect(objLib)
            ChannelServices.UnregisterChannel(objChannel)
            cGlobal.gblThisEcr = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub IncWaitGrowsBy100msFromReset()
        Dim objWait As New cIncWait
        ' Times one Wait call in milliseconds.
        Dim Measure As Func(Of Long) = Function()
                                           Dim objWatch As Stopwatch = Stopwatch.StartNew()
                                           objWait.Wait()
                                           Return objWatch.ElapsedMilliseconds
                                       End Function
        Dim arrWaits As Long() = {Measure(), Measure(), Measure()}
        objWait.Reset()
        Dim lAfterReset As Long = Measure()
        ' The first wait lasts at least 100 ms and each later wait is longer; the wait right after
        ' Reset is shorter than the second one, so Reset starts the growth again.
        Assert.True(arrWaits(0) >= 100 AndAlso arrWaits(0) < arrWaits(1) AndAlso arrWaits(1) < arrWaits(2), String.Join(",", arrWaits))
        Assert.True(lAfterReset < arrWaits(1), lAfterReset & " after reset")
    End Sub

End Class
