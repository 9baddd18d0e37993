' Runs one accepted TCP connection from a till: Start puts DoWork on its own thread, and DoWork
' reads packets through GetClientPacket. Job-start packets go to DoJob or DoKVJob, and later data
' packets go to DoDataPacket. Handlers answer through SendReply, mostly "1" or "0" with an
' optional reason after a line feed, and file jobs use ReplyWithFile and ReceiveJobFile to move
' raw bytes after that header exchange. State that one job sets is used up at teardown: collected
' kitchen-video packets, back-office clears with their table names, and the bio-template and
' background-image flags all become events or notices in CloseConnection. m_iJobPacketNo and
' m_bCommsErrorTimeout carry across packets, so the first-packet timeout applies once and a
' timeout makes every later read fail at once.
Imports System.IO
Imports System.IO.Ports
Imports System.Net.Sockets
Imports System.Threading
Imports EposDatabase

Partial Public Class cTCPSession

    ' And Will Be Re-Set By Socket Accept

    Private Sub CloseLPTPort()

        ' Releases the LPT printer port if one is held. The name and the open state are each read
        ' in their own Try, so a port object that throws on either still gets ClosePort and the
        ' field cleared; the Status event reports the close only when the port said it was open.
        If Not m_objLPTPort Is Nothing Then

            Dim bOpen As Boolean = False
            Dim szPort As String

            ' The port name is used only in the status text; if reading it throws, the text just
            ' ends without a name.
            Try
                szPort = m_objLPTPort.PortName
            Catch ex As Exception
                szPort = String.Empty
            End Try

            Try
                bOpen = m_objLPTPort.IsOpen
            Catch ex As Exception
                bOpen = False
            End Try

            If bOpen Then
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Closing LPT Port: " & szPort))
            End If

            ' ClosePort runs whether or not IsOpen was true, and an exception here is only
            ' reported, so ClosePortsAndStreams still goes on to the next port.
            Try
                m_objLPTPort.ClosePort()
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseLPTPort Exception: " & ex.Message))
            End Try

            ' Clearing the field makes a second call do nothing, so teardown can run this more
            ' than once.
            m_objLPTPort = Nothing

        End If
    End Sub ' CloseLPTPort

    ''' <summary>
    ''' Releases the OPOS port the same way as CloseLPTPort: name and open state read under their
    ''' own Try, ClosePort always attempted, errors only reported, field cleared.
    ''' </summary>
    Private Sub CloseOPOSPort()
        If Not m_objOPOSPort Is Nothing Then

            Dim bOpen As Boolean = False
            Dim szPort As String

            Try
                szPort = m_objOPOSPort.PortName
            Catch ex As Exception
                szPort = String.Empty
            End Try

            Try
                bOpen = m_objOPOSPort.ISOpen
            Catch ex As Exception
                bOpen = False
            End Try

            If bOpen Then
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Closing OPOS Port: " & szPort))
            End If

            Try
                m_objOPOSPort.ClosePort()
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseOPOSPort Exception: " & ex.Message))
            End Try

            m_objOPOSPort = Nothing
        End If
    End Sub ' CloseOPOSPort

    ''' <summary>
    ''' Releases the Windows printer port the same way as CloseLPTPort: name and state read
    ''' defensively, ClosePort always attempted, errors only reported, field cleared.
    ''' </summary>
    Private Sub CloseWindowsPort()
        If Not m_objWindowsPort Is Nothing Then

            Dim bOpen As Boolean = False
            Dim szPort As String

            Try
                szPort = m_objWindowsPort.PortName
            Catch ex As Exception
                szPort = String.Empty
            End Try

            Try
                bOpen = m_objWindowsPort.ISOpen
            Catch ex As Exception
                bOpen = False
            End Try

            If bOpen Then
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Closing Windows Port: " & szPort))
            End If

            Try
                m_objWindowsPort.ClosePort()
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseWindowsPort Exception: " & ex.Message))
            End Try

            m_objWindowsPort = Nothing
        End If
    End Sub ' CloseWindowsPort

    ''' <summary>
    ''' Tears down the TCP client in four guarded steps so that a failure in one step never stops
    ''' the later ones; each failure is reported with its own numbered status text.
    ''' </summary>
    Private Sub CloseClient()

        If Not m_Client Is Nothing Then
            Dim bConnected As Boolean = False
            Try
                bConnected = m_Client.Client.Connected
            Catch ex As Exception
                bConnected = False
            End Try

            ' Shutdown and Disconnect(False) are tried only on a socket that still reports
            ' Connected; the socket and then the TcpClient are closed in every case.
            If bConnected Then
                Try
                    m_Client.Client.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseClient Exception1: " & ex.Message))
                End Try
                Try
                    m_Client.Client.Disconnect(False)
                Catch ex As Exception
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseClient Exception2: " & ex.Message))
                End Try
            End If
            Try
                m_Client.Client.Close()
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseClient Exception3: " & ex.Message))
            End Try
            Try
                m_Client.Close()
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseClient Exception4: " & ex.Message))
            End Try

            ' With m_Client cleared, GetClientPacket reports NOTCONNECTED at once and
            ' BytesAvailable returns 0.
            m_Client = Nothing
        End If
    End Sub ' CloseClient

    ''' <summary>
    ''' Closes the file stream of a download in progress first, then the printer ports, then the
    ''' client, then the Windows port; CloseConnection calls this before it sends any notice.
    ''' </summary>
    Private Sub ClosePortsAndStreams()
        cUtilities.CloseFileStream(m_fs)
        CloseSerialPort()
        CloseUSBPort()
        CloseLPTPort()
        CloseOPOSPort()
        CloseClient()
        CloseWindowsPort()
    End Sub

    ''' <summary>
    ''' The session's teardown: releases every resource, passes collected kitchen-video packets on,
    ''' sends the notices that this session's jobs left pending, then raises OnDisconnect.
    ''' </summary>
    Private Sub CloseConnection(ByVal bWasTimeOut As Boolean)

        Dim iCtr As Integer

        ClosePortsAndStreams()

        ' After a timeout the collected kitchen-video packets are not passed on; only a normal end
        ' hands them over.
        If Not bWasTimeOut Then
            Select Case m_eCurrentJob
                Case cTCPServer2.IRCJobTypes.ResetKVMonitor, cTCPServer2.IRCJobTypes.PosLinkKV
                    ' All collected packets go out in one OnPacketsRecieved event, and only when
                    ' that event is enabled. The list is cleared afterwards either way, so packets
                    ' are never delivered twice.
                    If m_arrEposKVPackets Is Nothing = False Then
                        If m_arrEposKVPackets.Count > 0 Then
                            If m_bEnableOnPacketEvent Then
                                RaiseEvent OnPacketsRecieved(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, String.Empty, Me, m_arrEposKVPackets, m_szClientIP, m_eCurrentJob, False, Me.SessionGUID, m_Client))
                            End If
                        End If
                        m_arrEposKVPackets.Clear()
                    End If
            End Select
        End If

        ' One result flag serves all three notice blocks; each block sets it back to False before
        ' trying.
        Dim bMsgsOK As Boolean = False

        ' A back-office clear this session re-caches the global flags and writes one "StockLink Z
        ' Clear" journal entry, however many reports were cleared. The list is then dropped so
        ' that the next session starts empty.
        If m_arrBackOfficeClearData Is Nothing = False Then
            cGlobalFlags.ReCache()
            cJournalFile.AddJournalEntry(m_szAppPath, "StockLink Z Clear", cTransaction.eManualJournalTypes.SupervisorLogout, m_objThisEcr, Nothing, Nothing, True, 0, 0, Nothing, 0, 0)
            If m_arrBackOfficeClearData Is Nothing = False Then
                m_arrBackOfficeClearData.Clear()
                m_arrBackOfficeClearData = Nothing
            End If
        End If

        ' BACK OFFICE PROGRAMS
        If m_arrBackOfficePrograms Is Nothing = False Then

            ' Joins the table names to re-cache with commas and no trailing comma: a list of "A"
            ' and "B" gives "A,B", and the TCP fallback then sends "RECACHE,A,B".
            Dim szProgFile As String = String.Empty
            For iCtr = 0 To m_arrBackOfficePrograms.Count - 1
                szProgFile = szProgFile & m_arrBackOfficePrograms(iCtr)
                If iCtr <> m_arrBackOfficePrograms.Count - 1 Then
                    szProgFile = szProgFile & ","
                End If
            Next

            ' An empty list gives an empty string, and then only the "No RECACHE" status is
            ' raised.
            If szProgFile.Length > 0 Then ' Then get the message sent
                bMsgsOK = False

                ' *** Audit trail and local message 
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sending RECACHE Message To Pos"))
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sending UDP RECACHE Message To Pos"))
                ' The notice first goes by UDP through cUDPSender, and only when this till's
                ' record is loaded; without it the UDP step is skipped and the TCP fallback below
                ' is used.
                If Not cGlobal.gblThisEcr Is Nothing Then
                    Dim obj As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eLocalRecache, szProgFile, cGlobal.gblThisEcr, False, 11000, 12000)
                    bMsgsOK = obj.RunJob(cGlobal.gblThisEcr)
                    ' The UDP socket is closed straight after RunJob, whether the job worked or
                    ' not.
                    obj.CloseSocket()
                    If m_bWantStatusEvents Then
                        If bMsgsOK Then
                            RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "UDP RECACHE Message OK"))
                        Else
                            RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "UDP RECACHE Message FAIL"))
                        End If
                    End If
                Else
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "NO Global.GblThisEcr"))
                End If

                ' The TCP fallback through cSendMessage runs only when the UDP step failed or was
                ' skipped. It counts as success only when the message went out and its result is
                ' above 0, so a result of 0 logs "Sent OK" but still leaves the flag False.
                If bMsgsOK = False Then 'Try the TCP version
                    Dim objSQLResult As cSendMessage.SENDMESSAGE_RESULT

                    objSQLResult = New cSendMessage().SendMessage(cSendMessage.eApplication.Sysazo, "RECACHE," & szProgFile)
                    If objSQLResult.bCommOK Then
                        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "RECACHE Message Sent OK With Result: " & objSQLResult.iResult))
                        If objSQLResult.iResult > 0 Then
                            bMsgsOK = True
                        End If

                    Else
                        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "RECACHE Message Did Not Send"))
                    End If
                End If

            Else
                ' no exe found change return message
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "No RECACHE Message To Send"))
            End If

            ' The program list is dropped whatever the outcome, so a failed notice is not tried
            ' again in a later session.
            If m_arrBackOfficePrograms Is Nothing = False Then
                m_arrBackOfficePrograms.Clear()
                m_arrBackOfficePrograms = Nothing
            End If
        End If

        ' READ BIOENROLL TEMPLATES
        If m_bReadBioTemplates = True Then
            ' Same two steps as the RECACHE notice: a UDP eReadBioTemplates job with no data, then
            ' the "READBIOTEMPLATES" TCP message if UDP failed or was skipped.
            bMsgsOK = False

            ' *** Audit trail and local message 
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sending READBIOTEMPLATES Message To Pos"))

            If Not cGlobal.gblThisEcr Is Nothing Then
                Dim obj As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eReadBioTemplates, String.Empty, cGlobal.gblThisEcr, False, 11000, 12000)
                bMsgsOK = obj.RunJob(cGlobal.gblThisEcr)
                obj.CloseSocket()

                If m_bWantStatusEvents Then
                    If bMsgsOK Then
                        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "UDP READBIOTEMPLATES Message OK"))
                    Else
                        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "UDP READBIOTEMPLATES Message FAIL"))
                    End If
                End If
            Else
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "NO Global.GblThisEcr"))
            End If

            If bMsgsOK = False Then 'Try the TCP version
                Dim objSQLResult As cSendMessage.SENDMESSAGE_RESULT

                objSQLResult = New cSendMessage().SendMessage(cSendMessage.eApplication.Sysazo, "READBIOTEMPLATES")
                If objSQLResult.bCommOK Then
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "READBIOTEMPLATES Message Sent OK With Result: " & objSQLResult.iResult))
                    If objSQLResult.iResult > 0 Then
                        bMsgsOK = True
                    End If
                Else
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "READBIOTEMPLATES Message Did Not Send"))
                End If
            End If
            ' The flag is cleared even when both steps failed.
            m_bReadBioTemplates = False

        End If

        ' READ SIGNPAD BACKGROUND IMAGES
        If m_bReadBackgroundImages = True Then
            ' Same two steps for sign-pad background images: a UDP eReadBackgroundImages job, then
            ' the "READBACKGROUNDIMAGES" TCP message as the fallback.
            bMsgsOK = False

            ' *** Audit trail and local message 
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sending READBACKGROUNDIMAGES Message To Pos"))

            If Not cGlobal.gblThisEcr Is Nothing Then
                Dim obj As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eReadBackgroundImages, String.Empty, cGlobal.gblThisEcr, False, 11000, 12000)
                bMsgsOK = obj.RunJob(cGlobal.gblThisEcr)
                obj.CloseSocket()

                If m_bWantStatusEvents Then
                    If bMsgsOK Then
                        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "UDP READBACKGROUNDIMAGES Message OK"))
                    Else
                        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "UDP READBACKGROUNDIMAGES Message FAIL"))
                    End If
                End If
            Else
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "NO Global.GblThisEcr"))
            End If

            If bMsgsOK = False Then 'Try the TCP version
                Dim objSQLResult As cSendMessage.SENDMESSAGE_RESULT

                objSQLResult = New cSendMessage().SendMessage(cSendMessage.eApplication.Sysazo, "READBACKGROUNDIMAGES")
                If objSQLResult.bCommOK Then
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "READBACKGROUNDIMAGES Message Sent OK With Result: " & objSQLResult.iResult))
                    If objSQLResult.iResult > 0 Then
                        bMsgsOK = True
                    End If
                Else
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "READBACKGROUNDIMAGES Message Did Not Send"))
                End If
            End If
            ' The flag is cleared even when both steps failed.
            m_bReadBackgroundImages = False

        End If

        ' The status text names the last job and the type of the last packet read, which shows
        ' where the session stopped.
        If m_bWantStatusEvents Then
            If bWasTimeOut Then
                RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Client Disconnected - TimeOut Occured " & m_eCurrentJob.ToString & " PktType: " & m_eCurrentPktType.ToString))
            Else
                RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Client Disconnected - " & m_eCurrentJob.ToString & " PktType: " & m_eCurrentPktType.ToString))
            End If
        End If
        ' OnDisconnect is raised last, after all the notices, and it is raised even when status
        ' events are turned off.
        RaiseEvent OnDisconnect(Me, New cTCPServer2.TCPServerEventArgs(Me, m_lThreadID, bWasTimeOut, m_szClientIP, Me.SessionGUID))
    End Sub

    ''' <summary>
    ''' Stores the file-comms flag and starts DoWork on a new named thread. It returns False only
    ''' when Thread.Start throws; True means only that the worker thread started.
    ''' </summary>
    Public Function Start(bFileComms As Boolean) As Boolean
        m_bFileComms = bFileComms
        m_objDoWorkThread = New Thread(AddressOf DoWork)
        m_objDoWorkThread.Name = "TCPSession Start"
        Try
            m_objDoWorkThread.Start()
        Catch ex As Exception
            m_objDoWorkThread = Nothing
        End Try

        If m_objDoWorkThread Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Bytes waiting on the socket. It gives 0 when the client or its socket is missing or
    ''' Available throws, so a waiting caller treats that as "nothing yet"; disconnects are found
    ''' separately through Connected.
    ''' </summary>
    Private ReadOnly Property BytesAvailable() As Integer
        Get
            Dim bytes As Integer = 0
            If m_Client IsNot Nothing Then
                If m_Client.Client IsNot Nothing Then
                    Try
                        bytes = m_Client.Client.Available
                    Catch ex As Exception
                        bytes = 0
                    End Try
                End If
            End If

            Return bytes
        End Get
    End Property

    ''' <summary>
    ''' Raises OnTrackUpdated for the host with the till number, track file name and job.
    ''' </summary>
    Private Sub OnTrackUpdate(iEcrNo As Integer, szFileName As String, eJob As cTCPServer2.IRCJobTypes)
        RaiseEvent OnTrackUpdated(Me, New cTCPServer2.TrackUpdatedEventArgs(iEcrNo, szFileName, eJob))
    End Sub

    ''' <summary>
    ''' Raises OnKioskOrderUpdated for the host with the till, order reference, kiosk ID and status.
    ''' </summary>
    Private Sub OnKioskOrderUpdate(iEcrNo As Integer, szKioskOrderRef As String, szKioskID As String, iStatus As Integer)
        RaiseEvent OnKioskOrderUpdated(Me, New cTCPServer2.KioskOrderUpdatedEventArgs(iEcrNo, szKioskOrderRef, szKioskID, iStatus))
    End Sub

    ''' <summary>
    ''' The session's worker. Reads packets until the client disconnects: a PINGBACK is answered, an
    ''' INITJOB or INKVJOB packet sets who is asking and runs its job. A job the session does not
    ''' handle, a timeout or a lost client ends the session. Always ends in CloseConnection.
    ''' </summary>
    Private Sub DoWork()
        Dim bWasTimeOut As Boolean = False
        ' The thread ID and client IP are taken on the worker thread, so every Status event from
        ' this session carries them.
        m_lThreadID = Thread.CurrentThread.ManagedThreadId
        m_szClientIP = ClientIP
        ' The first packet is number 1: it gets the first-packet timeout.
        m_iJobPacketNo = 1
        Try
            Do
                ' A new buffer for each packet; a Nothing stream and a size of -1 keep the packet
                ' in memory, unlike the file buffer built in ReceiveJobFile.
                Dim objBuffer As New cTCPDataBuffer2(Nothing, -1)
                ' GetClientPacket moves m_iJobPacketNo on by one after each whole packet, so only
                ' packet 1 gets the first-packet timeout.
                GetClientPacket(objBuffer, m_iJobPacketNo)
                If objBuffer.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    ' Only a TIMEOUT status counts as a timeout. NOTCONNECTED, SESSIONTERMINATED,
                    ' EXCEPTION and PACKETOVERLOAD end the session as a normal disconnect, which
                    ' is the case in which CloseConnection passes on kitchen-video packets.
                    bWasTimeOut = (objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT)
                    Exit Do
                End If
                m_eCurrentPktType = objBuffer.PacketType
                If m_eCurrentPktType = cTCPDataBuffer2.ePacketType.eDisconnect Then Exit Do
                If m_eCurrentPktType = cTCPDataBuffer2.ePacketType.ePingBack Then
                    ' A ping gets an empty reply and the session keeps reading.
                    SendReply(String.Empty)
                ElseIf m_eCurrentPktType = cTCPDataBuffer2.ePacketType.eInitPacket Then
                    ' Each init packet sets the till's number, name and VLAN again. One session
                    ' can run several jobs in turn, and the newest packet fills in later Status
                    ' events.
                    m_iEcrNo = objBuffer.FromEcr
                    m_szEcrName = objBuffer.EcrName
                    m_lVlan = objBuffer.VLan
                    Dim bHandled As Boolean
                    ' A kitchen-video init packet carries its own job code, read by DoKVJob. The
                    ' session's job is fixed as PosLinkKV so that CloseConnection hands the
                    ' collected packets on.
                    If objBuffer.isKVInitPacket Then
                        m_eCurrentJob = cTCPServer2.IRCJobTypes.PosLinkKV
                        bHandled = DoKVJob(objBuffer)
                    Else
                        m_eCurrentJob = objBuffer.JobCode
                        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Job: " & m_eCurrentJob.ToString & " From: " & m_szEcrName))
                        bHandled = DoJob(objBuffer)
                    End If
                    ' A job that is not handled ends the session rather than waiting for more
                    ' packets.
                    If Not bHandled Then
                        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Job Not Handled: " & objBuffer.JobCode))
                        Exit Do
                    End If
                Else
                    ' Any other packet is data for the current job; DoDataPacket decides whether
                    ' the session stays open.
                    If Not DoDataPacket(objBuffer) Then Exit Do
                End If
            Loop
        Catch ex As Exception
            ' An exception from any handler ends the loop and is only reported. CloseConnection
            ' still runs, and a session that threw is never counted as a timeout.
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "DoWork Exception: " & ex.Message))
        End Try
        CloseConnection(bWasTimeOut)
    End Sub

    ''' <summary>
    ''' Runs the job that an INITJOB packet names. False when this session does not handle it.
    ''' </summary>
    Private Function DoJob(ByVal objBuffer As cTCPDataBuffer2) As Boolean
        ' Dispatches on the job that DoWork has just set. Each branch answers through SendReply or
        ' through a handler that does its own replies; returning True keeps the session reading
        ' packets.
        Select Case m_eCurrentJob
            ' Terminal, clock and jobs on all tills
            Case cTCPServer2.IRCJobTypes.IsMasterTerminal
                ' "1" only when this till's record is loaded and marks it as master.
                SendReply(If(m_objThisEcr IsNot Nothing AndAlso m_objThisEcr.IsMaster, "1", "0"))
            Case cTCPServer2.IRCJobTypes.InitThisTerminal
                Dim szErr As String = String.Empty
                If cGlobal.InitThisEcr(m_szAppPath, szErr) Then
                    SendReply("1")
                Else
                    ' A failed init with no error text gets a fixed "Cannot Find Terminal
                    ' Configuration" reason after the line feed.
                    SendReply("0" & vbLf & If(szErr = String.Empty, "Cannot Find Terminal Configuration", szErr))
                End If
            Case cTCPServer2.IRCJobTypes.GetDateAndTime
                SendReply(ClockReply())
            Case cTCPServer2.IRCJobTypes.SetDateAndTime
                SendReply(If(SetDateAndTime(objBuffer.JobData), "1", "0"))
            Case cTCPServer2.IRCJobTypes.SetTableEnabledDisabled
                ' The packet goes to the host as a one-item list when packet events are on. The
                ' reply is "1" either way.
                If m_bEnableOnPacketEvent Then
                    RaiseEvent OnPacketsRecieved(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, String.Empty, Me, New ArrayList({objBuffer}), m_szClientIP, m_eCurrentJob, False, Me.SessionGUID, m_Client))
                End If
                SendReply("1")
            ' Bills
            Case cTCPServer2.IRCJobTypes.OpenTrack
                OpenTrackJob(objBuffer)
            Case cTCPServer2.IRCJobTypes.GetTrackForUpdate
                GetTrackForUpdateProc(objBuffer)
            Case cTCPServer2.IRCJobTypes.SendTrackToMaster, cTCPServer2.IRCJobTypes.UpdateTrackInfo, cTCPServer2.IRCJobTypes.StoreTrackAfterUpdate, cTCPServer2.IRCJobTypes.MakeTrackNextTableOrTab
                StoreTrackProc(objBuffer)
            Case cTCPServer2.IRCJobTypes.GetTrackFile, cTCPServer2.IRCJobTypes.GetTrackFileForBillPrint, cTCPServer2.IRCJobTypes.GetKioskTrackFile
                SendTrackCopy(objBuffer)
            ' Bill lists, removal and locks
            Case cTCPServer2.IRCJobTypes.TracksList, cTCPServer2.IRCJobTypes.OpenTracksList, cTCPServer2.IRCJobTypes.GetTrackInfo, cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard,
                 cTCPServer2.IRCJobTypes.GetBackupTracks, cTCPServer2.IRCJobTypes.AnySuspendedSales, cTCPServer2.IRCJobTypes.TrackCount
                SendReply(TrackQueryReply(objBuffer.JobData))
            Case cTCPServer2.IRCJobTypes.RemoveTrack, cTCPServer2.IRCJobTypes.SubTrackFinalized
                RemoveTrackJob(objBuffer.JobData)
            Case cTCPServer2.IRCJobTypes.DeleteTrack
                SendReply(RemoveTrack(objBuffer.JobData, True))
            Case cTCPServer2.IRCJobTypes.ClearAllTracks
                ' TrueForAll stops at the first removal that does not return "1". With three bills
                ' where the second fails, the third is not tried and the reply is "0".
                SendReply(If(TrackGUIDs("IsBackup=0").TrueForAll(Function(szGUID) RemoveTrack(szGUID, True) = "1"), "1", "0"))
            Case cTCPServer2.IRCJobTypes.MoveTrack
                ' Move job fields are separated by "●", not commas.
                MoveTrackProc(objBuffer.JobData.Split("●"c))
            Case cTCPServer2.IRCJobTypes.ChangeTransactionGUID
                ChangeTransactionGUIDProc(objBuffer)
            Case cTCPServer2.IRCJobTypes.SetTrackOwner, cTCPServer2.IRCJobTypes.EditClerkLock, cTCPServer2.IRCJobTypes.EditTrackingRecord
                SendReply(EditTrackJob(objBuffer))
            Case cTCPServer2.IRCJobTypes.ResetAllTrackLocks, cTCPServer2.IRCJobTypes.ResetAllTrackLocksForTill
                ResetTrackLocks(objBuffer.JobData.Split(","c))
            Case cTCPServer2.IRCJobTypes.ResetTrackLocksForTrack
                ResetTrackLocksForTrackJob(objBuffer.JobData.Split(","c))
            ' Backup bills and numbers
            Case cTCPServer2.IRCJobTypes.SendTrackToBackup
                ReceiveBackupTrack(objBuffer.JobData.Split(","c))
            Case cTCPServer2.IRCJobTypes.RemoveBackupTrack
                SendReply(If(New cTrackingMaster().DeleteBackupTrack(m_szAppPath, objBuffer.JobData), "1", "0"))
            Case cTCPServer2.IRCJobTypes.RemoveAllBackupTracks
                ' The result of deleting the backup bills is not checked; the reply is always "1".
                Call New cTrackingMaster().DeleteBackupTracks(m_szAppPath)
                SendReply("1")
            Case cTCPServer2.IRCJobTypes.GetMasterTracksList
                SendMasterTracksList()
            Case cTCPServer2.IRCJobTypes.GetMasterTrackFile
                SendTrackCopy(objBuffer)
            Case cTCPServer2.IRCJobTypes.NextOrderNo
                Dim arrOrder() As String = objBuffer.JobData.Split(","c)
                ' Job data is "control type,current value", turned into numbers by StringToInt and
                ' StringToLong. With fewer than two fields the index throws, and DoWork's catch
                ' ends the session without a reply.
                SendReply(NextOrderNo(CType(cUtilities.StringToInt(arrOrder(0)), cControl.ControlTypes), True, cUtilities.StringToLong(arrOrder(1))).ToString())
            Case cTCPServer2.IRCJobTypes.NextTabTableSequence
                SendReply(NextTabTableSequenceNo(CType(cUtilities.StringToInt(objBuffer.JobData), cTransaction.eTrackType)).ToString())
            Case cTCPServer2.IRCJobTypes.ResetBillNumbers
                SendReply(If(ResetNextNo(cControl.ControlTypes.eBill, True), "1", "0"))
            Case cTCPServer2.IRCJobTypes.ResetTicketNumbers
                SendReply(If(ResetNextNo(cControl.ControlTypes.DirectOrderNo, True), "1", "0"))
            Case cTCPServer2.IRCJobTypes.GetRandomCodes, cTCPServer2.IRCJobTypes.ResetRandomCodes
                SendReply(RandomCodesReply(objBuffer.JobData.Split(MSG_FLD_DELIM)))
            ' Clerks
            Case cTCPServer2.IRCJobTypes.SetClerkStatus
                SetClerkStatus(objBuffer.JobData)
            Case cTCPServer2.IRCJobTypes.TALogonLogoff, cTCPServer2.IRCJobTypes.TAStatus, cTCPServer2.IRCJobTypes.TaLogoffByID, cTCPServer2.IRCJobTypes.TAList
                SendReply(TimeAttendanceReply(objBuffer.JobData))
            Case cTCPServer2.IRCJobTypes.SendClerkMsgFile
                ReceiveClerkMessageFile(objBuffer.JobData)
            Case cTCPServer2.IRCJobTypes.DeleteClerkMessages
                DeleteClerkMessages(objBuffer)
            ' Reports, receipts and sales data
            Case cTCPServer2.IRCJobTypes.GetReport
                SendReportFile(objBuffer.JobData)
            Case cTCPServer2.IRCJobTypes.CompleteReportData
                ' The split keeps at most two parts, so the report data may itself contain EOT:
                ' "5<EOT>a<EOT>b" gives report 5 and "a<EOT>b". With no EOT there is one part and
                ' the reply is "0".
                Dim arrReport() As String = objBuffer.JobData.Split(New Char() {ASCII.EOT}, 2)
                SendReply(If(arrReport.Length = 2 AndAlso cReportEngine.CompleteReport(CInt(Val(arrReport(0))), arrReport(1)), "1", "0"))
            Case cTCPServer2.IRCJobTypes.BackOfficeGetSalesData
                SendBackOfficeSalesData(objBuffer.JobData.Split(","c))
            Case cTCPServer2.IRCJobTypes.BackOfficeClearSalesData
                ' Val reads the leading number and gives 0 for text that is not numeric; the value
                ' is then used as the report enum.
                ClearBackOfficeSalesData(CInt(Val(objBuffer.JobData)))
            Case cTCPServer2.IRCJobTypes.CashDecRequired
                SendCashDecRequired()
            Case cTCPServer2.IRCJobTypes.EndOfSessionMarker
                ' End-of-session fields are separated by ASCII US.
                SendReply(If(RecordEndOfSession(objBuffer.JobData.Split(ASCII.US)), "1", "0"))
            Case cTCPServer2.IRCJobTypes.HandheldWriteSales
                ' Handheld sales fields are separated by character 2.
                WriteHandHeldSales(objBuffer.JobData.Split(ChrW(2)))
            Case cTCPServer2.IRCJobTypes.PendingSalesFilesCount
                Dim szSales As String = IO.Path.Combine(m_szAppPath, "HandHeldSales")
                ' Counts every file in HandHeldSales and its date and BackOffice subfolders, which
                ' is where WriteHandHeldSales puts them; the count is 0 when the folder does not
                ' exist.
                SendReply(If(IO.Directory.Exists(szSales), IO.Directory.GetFiles(szSales, "*", IO.SearchOption.AllDirectories).Length, 0).ToString())
            Case cTCPServer2.IRCJobTypes.SaveReceipt
                SaveReceipt(objBuffer.JobData.Split("●"c))
            Case cTCPServer2.IRCJobTypes.GetReceiptsList
                SendReply(New cReceiptHistory().FindReceipts(objBuffer.JobData.Split(","c)))
            Case cTCPServer2.IRCJobTypes.GetPluStock
                SendPluStock()
            Case cTCPServer2.IRCJobTypes.GetWastageBook
                SendReply(New cWastageBookHead().BookReply())
            Case cTCPServer2.IRCJobTypes.ResetWastage
                SendReply(If(New cWastageBookHead().Reset(objBuffer.JobData), "1", "0"))
            ' Printer ports
            Case cTCPServer2.IRCJobTypes.OpenComPort, cTCPServer2.IRCJobTypes.OpenUSBPort, cTCPServer2.IRCJobTypes.OpenLPTPort, cTCPServer2.IRCJobTypes.OpenOPOSPort, cTCPServer2.IRCJobTypes.OpenWindowsPort
                ' The open-port job stays as the session's job, so the data packets that follow go
                ' to DoDataPacket's printing branch.
                OpenPrinterPort(objBuffer.JobData)
            Case cTCPServer2.IRCJobTypes.CloseComPort, cTCPServer2.IRCJobTypes.CloseUSBPort, cTCPServer2.IRCJobTypes.CloseLPTPort, cTCPServer2.IRCJobTypes.CloseOPOSPort, cTCPServer2.IRCJobTypes.CloseWindowsPort
                ClosePrinterPort()
            ' Files, images and program data
            Case cTCPServer2.IRCJobTypes.SendFile, cTCPServer2.IRCJobTypes.GetFile, cTCPServer2.IRCJobTypes.ListFiles, cTCPServer2.IRCJobTypes.DeleteFile,
                 cTCPServer2.IRCJobTypes.SendProgram, cTCPServer2.IRCJobTypes.GetProgramData, cTCPServer2.IRCJobTypes.DoPosUpgrade, cTCPServer2.IRCJobTypes.SendImage,
                 cTCPServer2.IRCJobTypes.GetImagesList, cTCPServer2.IRCJobTypes.GetImage, cTCPServer2.IRCJobTypes.DeleteALLImages, cTCPServer2.IRCJobTypes.SendTheme
                ' All file, program, image and theme jobs share DoFileJob, which reads the job
                ' from the session's current job.
                DoFileJob(objBuffer.JobData)
            ' Hospitality and kitchen video
            Case cTCPServer2.IRCJobTypes.ResetKVMonitor
                ' CloseConnection hands the list on to the till program.
                m_arrEposKVPackets.Add(objBuffer)
                ' The "1" confirms only that the packet is queued; the host gets it at
                ' CloseConnection, and not at all after a timeout.
                SendReply("1")
            Case cTCPServer2.IRCJobTypes.RemoteSetWebOrderStatus
                If m_bEnableOnPacketEvent Then
                    RaiseEvent OnPacketsRecieved(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, String.Empty, Me, New ArrayList({objBuffer}), m_szClientIP, m_eCurrentJob, False, Me.SessionGUID, m_Client))
                End If
                ' Like SetTableEnabledDisabled: raised at once as a one-item list when packet
                ' events are on, with "1" either way.
                SendReply("1")
            Case cTCPServer2.IRCJobTypes.GetRoomInfo
                SendReply(GetRoomInfo(objBuffer.JobData))
            Case cTCPServer2.IRCJobTypes.PostRoomInfo
                SendReply(PostToRoom(objBuffer.JobData))
            Case cTCPServer2.IRCJobTypes.GetReservations
                Dim arrFilter() As String = objBuffer.JobData.Split(","c)
                SendReply(New cReservations().GetList(cUtilities.StringToLong(arrFilter(0)), cUtilities.StringToLong(arrFilter(1))))
            Case cTCPServer2.IRCJobTypes.UpdateReservationByID
                SendReply(If(New cReservations().SaveLine(objBuffer.JobData, False), "1", "0"))
            Case cTCPServer2.IRCJobTypes.DeleteReservationByID
                SendReply(If(New cReservations().Delete(cUtilities.StringToLong(objBuffer.JobData)), "1", "0"))
            Case cTCPServer2.IRCJobTypes.RemoveReservationType
                ' The second value is read through the buffer's default indexer with 6.
                SendReply(If(New cReservations().RemoveType(cUtilities.StringToLong(objBuffer.JobData), cUtilities.StringToLong(objBuffer(6))), "1", "0"))
            Case cTCPServer2.IRCJobTypes.GetWaitingList
                SendReply(New cWaitingList().GetList(cUtilities.StringToInt(objBuffer.JobData)))
            Case cTCPServer2.IRCJobTypes.UpdateWaitingList
                SendReply(If(New cWaitingList().SaveLine(objBuffer.JobData, True), "1", "0"))
            Case cTCPServer2.IRCJobTypes.RemoveWaitingList
                SendReply(If(New cWaitingList().Remove(objBuffer.JobData), "1", "0"))
            Case cTCPServer2.IRCJobTypes.UpdateSMSStatus
                Dim arrSMS() As String = objBuffer.JobData.Split(MSG_FLD_DELIM)
                ' Job data is "reference<delimiter>status" split on MSG_FLD_DELIM.
                SendReply(If(New cWaitingList().SetSMSStatus(arrSMS(0), cUtilities.StringToLong(arrSMS(1))), "1", "0"))
            Case cTCPServer2.IRCJobTypes.GetKioskOrders
                SendReply(New cKioskOrders().GetList())
            Case cTCPServer2.IRCJobTypes.UpdateKioskOrder
                SendReply(UpdateKioskOrder(objBuffer.JobData))
            Case cTCPServer2.IRCJobTypes.GetPlayLinkCheckins
                SendReply(New cPlayLinkBookingsHead().GetList(cUtilities.StringToLong(objBuffer.JobData)))
            Case cTCPServer2.IRCJobTypes.UpdatePlayLinkRecord
                Dim objBookings As New cPlayLinkBookingsHead
                ' A failed save sends "0" with the description of the bookings object's last error
                ' after a line feed.
                SendReply(If(objBookings.SaveLine(objBuffer.JobData, False), "1", "0" & vbLf & objBookings.GetLastError().Description))
            Case cTCPServer2.IRCJobTypes.GetSteltronicOrders
                Dim arrOrder() As String = objBuffer.JobData.Split(MSG_FLD_DELIM)
                ' Four fields split on MSG_FLD_DELIM: three numbers and a text filter.
                SendReply(New cSteltronicOrdersHead().GetList(cUtilities.StringToLong(arrOrder(0)), cUtilities.StringToLong(arrOrder(1)), cUtilities.StringToLong(arrOrder(2)), arrOrder(3)))
            Case Else
                ' False makes DoWork report "Job Not Handled" and end the session.
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Runs the kitchen-video job that an INKVJOB packet names. False when this session does not handle it.
    ''' </summary>
    Private Function DoKVJob(ByVal objBuffer As cTCPDataBuffer2) As Boolean
        ' Only SendTransItemsToKV is handled; any other kitchen-video job code returns False and
        ' ends the session.
        Select Case objBuffer.KVJobCode
            Case cTCPServer2.IRCKV2JobTypes.SendTransItemsToKV
                ' CloseConnection hands the list on to the till program.
                m_arrEposKVPackets.Add(objBuffer)
                ' As with ResetKVMonitor, "1" confirms only the queuing.
                SendReply("1")
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A data packet outside a job start: only a job that keeps the session open takes one. False
    ''' ends the session.
    ''' </summary>
    Private Function DoDataPacket(ByVal objBuffer As cTCPDataBuffer2) As Boolean
        ' Data is accepted only while the current job is an open-port job, and then the print
        ' result decides whether the session continues. A data packet after GetReport, for
        ' example, returns False and ends the session.
        Select Case m_eCurrentJob
            ' Printer ports: bytes for the port that the last job opened
            Case cTCPServer2.IRCJobTypes.OpenComPort, cTCPServer2.IRCJobTypes.OpenUSBPort, cTCPServer2.IRCJobTypes.OpenLPTPort, cTCPServer2.IRCJobTypes.OpenOPOSPort, cTCPServer2.IRCJobTypes.OpenWindowsPort
                Return PrintPortData(objBuffer.DataBytes)
        End Select
        Return False
    End Function

    ''' <summary>
    ''' This till's clock as "day,month,year,hour,minute,second,millisecond", as
    ''' cTCPClient2.SetDateAndTime and ResetAllTrackLocks read it.
    ''' </summary>
    Private Shared Function ClockReply() As String
        ' Date.Now is read once so that all seven fields come from the same moment. The fields are
        ' not zero-padded, so minute 7 goes as "7", not "07".
        Dim dtNow As Date = Date.Now
        Return dtNow.Day & "," & dtNow.Month & "," & dtNow.Year & "," & dtNow.Hour & "," & dtNow.Minute & "," & dtNow.Second & "," & dtNow.Millisecond
    End Function

    ''' <summary>
    ''' Sets this till's clock from "hour,minute,second,day,month,year" through DeviceDateTime.
    ''' </summary>
    Private Function SetDateAndTime(ByVal szDateTime As String) As Boolean
        ' The field order differs from ClockReply: time first, then day, month, year. Exactly six
        ' fields are needed.
        Dim arrParts() As String = szDateTime.Split(","c)
        If arrParts.Length <> 6 Then Return False
        ' A field that is not a number, or a date that cannot exist such as month 13, throws
        ' inside the Try and gives False without touching the clock.
        Try
            Dim dtNew As New Date(CInt(arrParts(5)), CInt(arrParts(4)), CInt(arrParts(3)), CInt(arrParts(0)), CInt(arrParts(1)), CInt(arrParts(2)))
            Return New DeviceDateTime().SetDeviceTime(m_szAppPath, dtNew, "cTCPSession.SetDateAndTime")
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills objBuffer with one whole packet and reports the outcome only through objBuffer.Status;
    ''' the packet counter is moved on only when a packet completes.
    ''' </summary>
    Private Sub GetClientPacket(ByRef objBuffer As cTCPDataBuffer2, ByRef iPacketNo As Integer, Optional iTimeOutSecs As Integer = 0)
        ' Sleeps 100 between byte checks
        Dim iSleepMS As Integer = 100
        Dim bConnected As Boolean
        If m_Client Is Nothing Then
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Client Disconnected Client NULL"))
            objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
            Return
        End If

        ' After one timeout every later call fails at once with TIMEOUT, so a session with a comms
        ' error does not keep waiting on each read.
        If m_bCommsErrorTimeout Then
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "GetClientPacket Comms Error Timeout"))
            objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
            Return
        End If

        Dim bytesRead As Int32

        Dim iTotalBytesRead As Long = 0
        Dim bytesToRead As Integer = 0
        Try
            ' The client's receive buffer size sets the chunk size; 0, or a size that cannot be
            ' read, is treated as a dead connection.
            bytesToRead = m_Client.ReceiveBufferSize
        Catch ex As Exception
            bytesToRead = 0
        End Try

        If bytesToRead < 1 Then
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Client Disconnected BufferLen = 0"))
            objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
            Return
        End If

        ' A VB array bound is inclusive, so a size of 100 gives 101 bytes; each Receive asks for
        ' the full length.
        Dim bytes(bytesToRead) As Byte
        Dim oTmr As New cTimer(0)

        Dim bGettingBytes As Boolean = True

        objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK

        ' Any timeout below 5 seconds, including the default 0, is replaced: packet 1 gets
        ' FIRST_PACKET_TIMEOUT_SECONDS and later packets get TIMEOUT_SECONDS. A caller passing 3
        ' gets the default; a caller passing 10 keeps 10.
        If iTimeOutSecs < 5 Then
            If iPacketNo = 1 Then
                iTimeOutSecs = FIRST_PACKET_TIMEOUT_SECONDS
            Else
                iTimeOutSecs = TIMEOUT_SECONDS
            End If
        End If
        ' One turn per chunk: check the connection, wait for bytes, read what is there, add it to
        ' the buffer, and stop once the buffer holds a whole packet.
        Do

            ' *** Test For Disconnect ***
            Try
                bConnected = m_Client.Client.Connected
            Catch ex As Exception
                bConnected = False
            End Try

            If bConnected Then
                Try
                    ' Reading Available is only a probe: a socket that has been torn down throws
                    ' here and is treated as disconnected, and the value itself is not used.
                    Dim iAvailable As Integer = m_Client.Client.Available
                Catch ex As Exception
                    bConnected = False
                End Try
            End If

            If bConnected = False Then
                objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Client Disconnected In GetClientPacket (1)"))
                Return
            End If

            ' The timer is given the timeout before each wait for a chunk, not once per packet.
            oTmr.TimeOutSeconds = iTimeOutSecs

            ' Polls every 100 ms until bytes arrive, the timer is due, the client drops or the
            ' server asks sessions to end.
            Do While BytesAvailable < 1 AndAlso oTmr.TimerNowDue = False

                ' *** Test For Disconnect ***
                If BytesAvailable > 0 Then
                    Exit Do
                Else

                    Try
                        bConnected = m_Client.Client.Connected
                    Catch ex As Exception
                        bConnected = False
                    End Try

                    If bConnected = False Then
                        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Client Disconnected In GetClientPacket (2)"))
                        objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                        Return
                    End If
                End If

                Thread.Sleep(iSleepMS)
                ' The end-sessions flag is checked after each sleep, so a waiting session stops
                ' within about one poll.
                If m_bEndSessions Then
                    objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.SESSIONTERMINATED
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Failed To Get Any Bytes - End Sessions"))
                    Return
                End If

            Loop
            bytesRead = -1
            ' No bytes after the wait means the timer ran out. The error beep sounds only once a
            ' job has been named, so a connection that never sends its first packet does not beep.
            If BytesAvailable < 1 Then

                If m_eCurrentJob <> cTCPServer2.IRCJobTypes.NoJobSpecified Then
                    ErrorBeep()
                End If
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & iTotalBytesRead))
                objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT

                m_bCommsErrorTimeout = True ' Set it so supervisor has to close session

                Return

            Else
                bytes.Initialize()

                Try
                    ' A read that throws ends the call with EXCEPTION status and leaves the
                    ' comms-error flag unset.
                    bytesRead = m_Client.Client.Receive(bytes, 0, bytes.Length, SocketFlags.None)
                Catch ex As Exception
                    bytesRead = -1
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Failed To Get Any Bytes - Read Exception In GetClientPacket " & ex.Message))
                    objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.EXCEPTION

                    Return
                End Try

                If bytesRead <> -1 Then
                    iTotalBytesRead = iTotalBytesRead + bytesRead
                    ' Only the bytes received this time are added, not the whole array.
                    objBuffer.AddData(bytes, bytesRead)
                    ' Reading stops when the buffer reports a whole packet or more bytes than its
                    ' header declared; partial data loops back to wait for more.
                    If objBuffer.PacketComplete Then
                        Exit Do
                    ElseIf objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOVERLOAD Then
                        Return
                    End If
                End If
            End If
        Loop


        ' The counter wraps before it can overflow: at Integer.MaxValue it becomes 0 and then 1,
        ' so that packet gets the first-packet timeout again.
        If iPacketNo = Integer.MaxValue Then
            iPacketNo = 0
        End If
        iPacketNo = iPacketNo + 1

        ' The status is set back to PACKETOK because AddData may have changed it while the packet
        ' was still partial.
        objBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK

        ' Yields the rest of the time slice after a packet written to a file stream.
        If objBuffer.IsFileStream Then
            Thread.Sleep(0)
        End If

    End Sub ' GetClientPacket

#Region "EVENTS"
#End Region

    ''' <summary>
    ''' A download job's file: answers "1", the file name and its size, waits for the client's
    ''' go-ahead and sends the file raw (SendFileReply); "0" and the reason when szFileName is "" or
    ''' cannot be opened.
    ''' </summary>
    Private Sub ReplyWithFile(ByVal szFileName As String, ByVal bDeleteAfterSend As Boolean)
        ' The stream is kept in m_fs rather than a local, so ClosePortsAndStreams closes it if the
        ' session ends during the transfer.
        If szFileName.Length > 0 Then m_fs = cUtilities.OpenFileStream(szFileName)
        If m_fs Is Nothing Then
            SendReply("0" & vbLf & "Cannot Open File: " & IO.Path.GetFileName(szFileName))
        ElseIf SendReply("1" & vbLf & IO.Path.GetFileName(szFileName) & vbLf & m_fs.Length) Then
            Dim objGoAhead As New cTCPDataBuffer2(Nothing, -1)
            ' The go-ahead packet's content is not examined; any whole packet counts.
            GetClientPacket(objGoAhead, m_iJobPacketNo)
            If objGoAhead.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                ' On this path SendFileReply gets the delete flag and does the cleanup, so the
                ' code below is skipped.
                SendFileReply(bDeleteAfterSend)
                Return
            End If
        End If
        ' Not sent: the stream is closed and a temporary file dropped here.
        cUtilities.CloseFileStream(m_fs)
        If bDeleteAfterSend Then cUtilities.DeleteFile(szFileName)
    End Sub

    ''' <summary>
    ''' An upload job's file: answers "1" and writes the lSize raw bytes that follow into szFileName;
    ''' "0" and the reason when szFileName is "" or cannot be made, or the file is not received whole
    ''' (then it is deleted).
    ''' </summary>
    Private Function ReceiveJobFile(ByVal szFileName As String, ByVal lSize As Long) As Boolean
        Dim fs As FileStream = Nothing
        ' The folder is created before the stream; an empty name or a folder that cannot be made
        ' leaves the stream as Nothing.
        If szFileName.Length > 0 AndAlso cUtilities.CreateFolder(IO.Path.GetDirectoryName(szFileName)) Then fs = cUtilities.CreateFileStream(szFileName)
        If fs Is Nothing Then
            SendReply("0" & vbLf & "Cannot Create File: " & IO.Path.GetFileName(szFileName))
            Return False
        End If
        ' "1" tells the client to start sending the raw bytes.
        Dim bOK As Boolean = SendReply("1")
        ' A size of 0 reads nothing and leaves an empty file, which counts as received if the "1"
        ' went out.
        If bOK AndAlso lSize > 0 Then
            ' A buffer built with a stream and a size writes the incoming bytes into the file
            ' instead of keeping them as a packet.
            Dim objFile As New cTCPDataBuffer2(fs, lSize)
            GetClientPacket(objFile, m_iJobPacketNo)
            bOK = (objFile.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK)
        End If
        ' The stream is closed before any delete, so the file is not held open.
        cUtilities.CloseFileStream(fs)
        If Not bOK Then
            cUtilities.DeleteFile(szFileName)
            ' The client can get "1" first and then this "0" when the bytes do not arrive whole;
            ' the "0" is also sent when the "1" itself could not be sent.
            SendReply("0" & vbLf & "File Not Received")
        End If
        Return bOK
    End Function

    ''' <summary>The business date sent as day, month and year fields from arrFields(iDay) on.</summary>
    Private Shared Function BusDate(ByVal arrFields() As String, ByVal iDay As Integer) As Date
        ' With iDay 1, the day comes from field 1, the month from field 2 and the year from field
        ' 3. A field that is not a number, or a date that cannot exist, throws.
        Return New Date(CInt(arrFields(iDay + 2)), CInt(arrFields(iDay + 1)), CInt(arrFields(iDay)))
    End Function

    ''' <summary>GetReport "till EOT day EOT month EOT year EOT reports": the report engine's file, sent whole.</summary>
    Private Sub SendReportFile(ByVal szData As String)
        ' At most five parts, so the last field, the report list, may itself contain EOT. The
        ' temporary name uses the session GUID, so two sessions making reports at once do not
        ' share a file.
        Dim arrFields() As String = szData.Split(New Char() {ASCII.EOT}, 5)
        Dim szFileName As String = IO.Path.Combine(m_szAppPath, "Report-" & m_szGUID & ".tmp")
        If arrFields.Length = 5 AndAlso cReportEngine.MakeReportFile(szFileName, CInt(Val(arrFields(0))), BusDate(arrFields, 1), arrFields(4)) Then
            ' True deletes the temporary report file whether or not it is sent.
            ReplyWithFile(szFileName, True)
        Else
            SendReply("0")
        End If
    End Sub

    ''' <summary>BackOfficeGetSalesData "report,day,month,year": the report's lines of that date, sent as a file.</summary>
    Private Sub SendBackOfficeSalesData(ByVal arrFields() As String)
        Dim szFileName As String = IO.Path.Combine(m_szAppPath, "StockLink-" & m_szGUID & ".tmp")
        ' The lock covers only building and writing the file; the send happens outside it.
        SyncLock m_objBackOfficeGetSalesDataLock
            Try
                ' Any bad field or failed write is caught here; the file is then missing and
                ' ReplyWithFile answers "0" with "Cannot Open File".
                IO.File.WriteAllText(szFileName, New cReportTotals().ReportLines(CInt(Val(arrFields(0))), BusDate(arrFields, 1)), System.Text.Encoding.Default)
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Back Office Sales Data Exception: " & ex.Message))
            End Try
        End SyncLock
        ReplyWithFile(szFileName, True)
    End Sub

    ''' <summary>
    ''' BackOfficeClearSalesData: clears the report's totals and lists the clear and the totals to
    ''' re-cache for CloseConnection, which journals it and sends the RECACHE notice.
    ''' </summary>
    Private Sub ClearBackOfficeSalesData(ByVal eReport As cReportTotals.eNumReports)
        ' Clears the totals now but leaves the journal entry and RECACHE notice to
        ' CloseConnection. Clearing the same report twice in one session adds two entries to the
        ' clear list but only one table name, so one RECACHE is sent.
        Dim objTotals As New cReportTotals
        If Not objTotals.ClearReport(eReport) Then
            SendReply("0")
            Return
        End If
        If m_arrBackOfficeClearData Is Nothing Then m_arrBackOfficeClearData = New ArrayList
        m_arrBackOfficeClearData.Add(eReport)
        If m_arrBackOfficePrograms Is Nothing Then m_arrBackOfficePrograms = New ArrayList
        If Not m_arrBackOfficePrograms.Contains(objTotals.TableName) Then m_arrBackOfficePrograms.Add(objTotals.TableName)
        SendReply("1")
    End Sub

    ''' <summary>
    ''' CashDecRequired: "required,sales,declared". A declaration is required once this till has
    ''' sales (the financial report) and no cash has been declared against them.
    ''' </summary>
    Private Sub SendCashDecRequired()
        Dim objTotals As New cReportTotals
        Dim dSales As Double = objTotals.ReportTotal(cReportTotals.eNumReports.Financial)
        Dim dDeclared As Double = objTotals.ReportTotal(cReportTotals.eNumReports.CashDeclaration)
        ' Invariant culture keeps the decimal point as ".". Sales of 120.5 with nothing declared
        ' give "1,120.5,0"; sales of 0 give "0", and so do any sales with some amount declared.
        SendReply(If(dSales <> 0 AndAlso dDeclared = 0, "1", "0") & "," & dSales.ToString(Globalization.CultureInfo.InvariantCulture) & "," & dDeclared.ToString(Globalization.CultureInfo.InvariantCulture))
    End Sub

    ''' <summary>EndOfSessionMarker: the marker's ten fields as a row of EndOfSession.</summary>
    Private Function RecordEndOfSession(ByVal arrFields() As String) As Boolean
        ' Exactly ten fields: GUID, location, day, month, year, session number, till, new session
        ' number and two flags. A number field that cannot be converted throws to DoWork, which
        ' ends the session without a reply.
        If arrFields.Length <> 10 Then Return False
        Dim objMarker As New cEndOfSession
        objMarker.AddNew()
        objMarker.Fields("SessionGUID") = arrFields(0)
        objMarker.Fields("Location") = arrFields(1)
        objMarker.Fields("BusDate") = BusDate(arrFields, 2)
        objMarker.Fields("SessionNo") = CInt(arrFields(5))
        objMarker.Fields("TillNo") = CInt(arrFields(6))
        objMarker.Fields("NewSessionNo") = CInt(arrFields(7))
        objMarker.Fields("Selected") = cUtilities.StringToBool(arrFields(8))
        objMarker.Fields("SessionsFromTill") = cUtilities.StringToBool(arrFields(9))
        objMarker.Fields("TimeRecorded") = Date.Now
        Return objMarker.Update()
    End Function

    ''' <summary>
    ''' HandheldWriteSales "name, size, day, month, year, to back office": the sales file waits in
    ''' HandHeldSales/yyyyMMdd (its BackOffice folder when it also goes to the back office) until the
    ''' till program takes it.
    ''' </summary>
    Private Sub WriteHandHeldSales(ByVal arrFields() As String)
        ' The date folder name comes from fields 2 to 4 as yyyyMMdd, and field 5 chooses the
        ' BackOffice subfolder.
        Dim szFolder As String = IO.Path.Combine(m_szAppPath, "HandHeldSales", BusDate(arrFields, 2).ToString("yyyyMMdd"))
        If cUtilities.StringToBool(arrFields(5)) Then szFolder = IO.Path.Combine(szFolder, "BackOffice")
        ' GetFileName strips any path from the name that was sent, so the file always lands in
        ' that folder. On success the client gets a second "1" after the one ReceiveJobFile sent;
        ' on failure ReceiveJobFile has already sent "0".
        If ReceiveJobFile(IO.Path.Combine(szFolder, IO.Path.GetFileName(arrFields(0))), CLng(arrFields(1))) Then SendReply("1")
    End Sub

    ''' <summary>
    ''' SaveReceipt: the receipt's "●" fields, then its file, which goes to Receipts/GUID-position.rcp
    ''' with its ReceiptHistory row. "0" and the reason when it is not saved.
    ''' </summary>
    Private Sub SaveReceipt(ByVal arrFields() As String)
        Dim objHistory As New cReceiptHistory
        ' The file is first received under a temporary name made from the session GUID and is
        ' renamed only after the row fields are filled in.
        Dim szFileName As String = IO.Path.Combine(m_szAppPath, "Receipts", "Receipt-" & m_szGUID & ".tmp")
        Dim lSize As Long
        Try
            ' Field 13 is the file size. Fields 0 to 4 are numbers, and fields 6 to 10 are day,
            ' month, year, hour and minute, with seconds set to 0.
            lSize = CLng(arrFields(13))
            objHistory.AddNew()
            Dim arrNames() As String = {"ClerkID", "TransNo", "TransPos", "TrackType", "TrackOffset"}
            For i As Integer = 0 To 4
                objHistory.Fields(arrNames(i)) = CLng(arrFields(i))
            Next
            objHistory.Fields("SaleTotal") = CDbl(arrFields(5))
            objHistory.Fields("ReceiptDate") = New Date(CInt(arrFields(8)), CInt(arrFields(7)), CInt(arrFields(6)), CInt(arrFields(9)), CInt(arrFields(10)), 0)
            objHistory.Fields("TrackName") = arrFields(11)
            objHistory.Fields("TransGUID") = arrFields(12)
            objHistory.Fields("MainMediaNo") = CLng(arrFields(14))
            objHistory.Fields("Discount") = CDbl(arrFields(15))
            objHistory.Fields("TerminalNo") = m_iEcrNo
            ' The final name is TransGUID-TransPos.rcp: fields "abc" and "3" give "abc-3.rcp".
            ' GetFileName drops any path in the GUID.
            objHistory.Fields("FileName") = IO.Path.GetFileName(arrFields(12) & "-" & arrFields(2) & ".rcp")
        Catch ex As Exception
            ' Any bad field ends the job here, before "1" is sent or any bytes are asked for.
            SendReply("0" & vbLf & "Bad Receipt Data: " & ex.Message)
            Return
        End Try
        ' ReceiveJobFile has already answered "0" and deleted the file when it fails.
        If Not ReceiveJobFile(szFileName, lSize) Then Return
        SyncLock m_ReceiptUpdateLock
            ' The lock serialises the rename and the row insert between sessions; the row is
            ' written only after the rename works.
            If cUtilities.MoveFileEx(szFileName, IO.Path.Combine(m_szAppPath, "Receipts", objHistory.Fields("FileName"))) AndAlso objHistory.Update() Then
                SendReply("1")
            Else
                SendReply("0" & vbLf & "Cannot Save Receipt")
            End If
        End SyncLock
    End Sub

    ''' <summary>GetPluStock: the stock file, or "2" when no PLU keeps stock.</summary>
    Private Sub SendPluStock()
        Dim szFileName As String = IO.Path.Combine(m_szAppPath, "PluStock-" & m_szGUID & ".tmp")
        ' The writer's result picks the reply: 0 gives "2", a positive value sends the file, which
        ' is then deleted, and a negative value gives "0".
        Select Case New cPluStockRec().WriteStockFile(szFileName)
            Case 0
                SendReply("2")
            Case Is > 0
                ReplyWithFile(szFileName, True)
            Case Else
                SendReply("0")
        End Select
    End Sub

End Class
