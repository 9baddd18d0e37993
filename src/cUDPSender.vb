' Sends numbered job frames from this till to the other tills and collects their answers. It sends
' by UDP, either as one broadcast or as one datagram per terminal in the cache, and it can also
' fan a job out over TCP with one thread per terminal. A caller builds one instance for one job
' code and payload, and the constructor opens and binds the UDP socket. A RunJob or SendData
' variant then picks the targets, DoRunJob sends according to the job type, and GetReply or
' GetMultiReply read the answers into JobResponse, ReplyData and the clash counters. Every
' outgoing frame comes from CreateSendBuff. TCP sends that fail are queued as text files per till
' under FailedTCP, and SendFailedFiles replays them before new data goes to that till.
Imports EposDatabase
Imports System.Net
Imports System.Net.sockets
Imports System.IO

Public Class cUDPSender

    ''' <summary>
    ''' Sets the socket send and receive buffer sizes in InitSocket, which adds ten bytes of room
    ''' over this figure.
    ''' </summary>
    Public Const FILEDATABUFF As Integer = 65000
    ''' <summary>
    ''' Default wait for GetReply and for the single-reply jobs in DoRunJob. eEOD waits 30 seconds
    ''' and eFindTerminal 2 instead.
    ''' </summary>
    Public Const TIMEOUT_SECONDS = 6

    ''' <summary>
    ''' Shared by every instance. DoProcessTCP holds it for its whole run, so TCP fan-outs started
    ''' from different senders run one after another.
    ''' </summary>
    Private Shared m_objLock As New Object

    ''' <summary>
    ''' The constructor opens it through InitSocket and CloseSocket sets it to Nothing. Nothing
    ''' reopens it, so after CloseSocket every UDP send on this instance returns False and Available
    ''' reads 0.
    ''' </summary>
    Private m_objSocket As Socket = Nothing

    ''' <summary>
    ''' Written as the last byte of every frame. It is also the cap for the till and VLAN header
    ''' bytes, so any number above 255 goes out as 255.
    ''' </summary>
    Public Const ENDMARKER As Integer = &HFF
    Public Const SEPERATOR As Integer = &HA  '/n

    Public Event RunJobComplete(ByVal sender As Object, ByVal e As RunJobEventArgs)
    ''' <summary>
    ''' Used as the destination port for every UDP send; the constructor's default is 11000.
    ''' </summary>
    Private m_iPort As Integer         'The port number to open
    ''' <summary>
    ''' Local port the socket binds to for replies; 0 or less leaves the socket unbound.
    ''' </summary>
    Private m_iBindPort As Integer
    ''' <summary>
    ''' The job code used by DoRunJob, TransmitSales, DoProcessTCP and the endpoint SendData
    ''' overload. Only the string-IP SendData takes its own code.
    ''' </summary>
    Private m_eJobCode As eIRCJobTypes    'Data 1st Byte Job Code
    ''' <summary>
    ''' Overwritten by each send to a string IP and by each receive, so after a read it names the
    ''' last sender. DataRecieved hands it out with each packet.
    ''' </summary>
    Private m_objRemoteEndPoint As IPEndPoint
    Private m_szData As String
    Private m_objThisEcr As cECRRec
    ''' <summary>
    ''' Set only by RunJob(cECRRec, Integer). While it is set, the string-IP DataTransmit takes its
    ''' header till and VLAN from this copy instead of from m_objThisEcr.
    ''' </summary>
    Private m_objVLanEcr As cECRRec = Nothing
    ''' <summary>
    ''' Reply total for the reply-collecting jobs. eIRCInit and eBroadCastConfigChange reset it on
    ''' each send, while the other reply jobs add to it.
    ''' </summary>
    Private m_lReplys As Long
    ''' <summary>
    ''' When True, jobs go to each cached terminal one by one; when False, they go once to this
    ''' till's broadcast address.
    ''' </summary>
    Private m_bDontBroadcastUDP As Boolean
    Private m_szAppPath As String = String.Empty
    Private m_eLogType As cLog.eLogType = cLog.eLogType.SCOT

    Private m_bLocationOnly As Boolean
    ''' <summary>
    ''' Holds the till number that DetectSameTerminal found claimed from two IPs. 0 means no clash
    ''' since the last ClearReplys.
    ''' </summary>
    Private m_iSameTerminalOnNetwork As Integer = 0
    Private m_iSameLicenceOnNetwork As Integer = 0
    Private m_objJobResponse As cUDPDataBuffer2 = Nothing
    Private m_objFoundTerminal As cECRRec = Nothing
    ''' <summary>
    ''' Holds replies across every GetMultiReply call until ClearReplys runs. This is what lets a
    ''' repeat from the same till and VLAN be skipped across the several sends one RunJob makes.
    ''' </summary>
    Private m_arrReplys As ArrayList = New ArrayList
    ''' <summary>
    ''' Seconds RunJob waits for replies to its own sends and broadcasts; its per-terminal sends use
    ''' 2 instead.
    ''' </summary>
    Private m_iMultiReplyTimeOut As Integer = 5

    Private m_bIgnoreVlan As Boolean = False
    ''' <summary>
    ''' Poll interval in milliseconds while GetMultiReply waits for bytes.
    ''' </summary>
    Private Const NOBYTES_DELAY_TIME As Integer = 100

#Region "TCPClient"
    ''' <summary>
    ''' Sends one byte buffer over TCP on a thread of its own. Start stores the settings, creates a
    ''' fresh client and an unsignalled wait handle, and launches DoProc, then returns at once.
    ''' WaitForComplete blocks until DoProc has set the handle and then reports m_bSent. DoProc
    ''' closes both the client and the handle when it finishes.
    ''' </summary>
    Public Class cTCPClientJobs

        Public m_objTCPClient As cSocket = New cSocket
        Public m_szTOIP As String = String.Empty
        Public m_szAppPath As String = String.Empty
        Private m_eLogType As cLog.eLogType
        Private m_iTillNo As Integer
        ''' <summary>
        ''' Tries per Start; Start raises any value below 1 to 1.
        ''' </summary>
        Private m_iRetrys As Integer = 1
        Public m_iPort As Integer            'The port number to open
        Public m_arrData() As Byte      'Byte buffer
        ''' <summary>
        ''' Written only by DoProc; this is the value WaitForComplete returns.
        ''' </summary>
        Public m_bSent As Boolean = False
        Private m_iTimeOut As Integer
        ''' <summary>
        ''' Created unsignalled by each Start. DoProc sets it after its last try and then closes it.
        ''' </summary>
        Private m_objWaitHandle As System.Threading.AutoResetEvent

        Public Property TillNo() As Integer
            Get
                Return m_iTillNo
            End Get
            Set(ByVal Value As Integer)
                m_iTillNo = Value
            End Set
        End Property

        Public Sub Start(ByVal szAppPath As String, _
                          ByVal szToIP As String, _
                          ByVal iPortNo As Integer, _
                          ByVal arrData() As Byte, _
                          ByVal iTimeOut As Integer, _
                          ByVal iTillNo As Integer, _
                          ByVal iRetrys As Integer, _
                          ByVal eLogType As cLog.eLogType)

            m_iTimeOut = iTimeOut
            m_iTillNo = iTillNo
            m_iRetrys = iRetrys
            If m_iRetrys < 1 Then
                m_iRetrys = 1
            End If
            ' A new cSocket for each Start, carrying the timeout in seconds that DoProc's tries
            ' use.
            m_objTCPClient = New cSocket
            m_objTCPClient.TimeOutSeconds = iTimeOut
            m_szTOIP = szToIP
            m_iPort = iPortNo
            m_szAppPath = szAppPath
            m_eLogType = eLogType
            m_arrData = arrData
            ' Created before the thread starts, so DoProc always has a handle to set.
            m_objWaitHandle = New System.Threading.AutoResetEvent(False)
            cLog.Log(m_szAppPath, m_eLogType, "Im TCPClientJOB For: " & m_szTOIP)
            ' A new thread is a foreground thread by default, so an unfinished send keeps the
            ' process alive until its tries end.
            Dim objThread As Threading.Thread = New Threading.Thread(AddressOf DoProc)
            objThread.Start()

        End Sub

        ''' <summary>
        ''' Waits until the worker thread has made its last try, each bounded by the timeout passed to
        ''' Start, so the result is whether the buffer was sent.
        ''' </summary>
        Public Function WaitForComplete() As Boolean

            ' If DoProc has already finished, it has set the client to Nothing, so the wait is
            ' skipped and m_bSent is read directly. Any exception from WaitOne is also ignored and
            ' m_bSent is returned.
            If m_objTCPClient IsNot Nothing Then
                If m_objWaitHandle IsNot Nothing Then
                    Try
                        m_objWaitHandle.WaitOne()
                    Catch ex As Exception

                    End Try

                End If
            End If

            Return m_bSent

        End Function

        Private Sub DoProc()

            cLog.Log(m_szAppPath, m_eLogType, "Im TCPClientJOB.DoProc For: " & m_szTOIP & " timeOut: " & m_objTCPClient.TimeOutSeconds)

            ' Each pass connects and sends, and the first send that reports success ends the loop.
            ' Example: with 2 tries and a refused first connect, the second pass runs, and its
            ' outcome is the result.
            For I As Integer = 1 To m_iRetrys
                If m_objTCPClient.Connect(m_szTOIP, m_iPort) Then

                    cLog.Log(m_szAppPath, m_eLogType, "Im TCPClientJOB.DoProc Connected: " & m_szTOIP)
                    m_bSent = m_objTCPClient.Send(m_arrData)

                Else
                    ' Cleared so that the result always reflects the last pass.
                    m_bSent = False
                    cLog.Log(m_szAppPath, m_eLogType, "Im TCPClientJOB.DoProc NOT Connected: " & m_szTOIP)
                End If
                If m_bSent Then
                    cLog.Log(m_szAppPath, m_eLogType, "Im TCPClientJOB.DoProc SENT: " & m_szTOIP)
                    Exit For
                Else
                    cLog.Log(m_szAppPath, m_eLogType, "Failed To Connect to: " & m_szTOIP & " Port: " & m_iPort & " To Send PLU Stocks Try: " & I)
                End If
            Next
            ' The client is closed and cleared before the handle is set, so a waiter that wakes
            ' reads the final m_bSent.
            m_objTCPClient.Close()
            m_objTCPClient = Nothing

            If m_objWaitHandle IsNot Nothing Then
                Try
                    m_objWaitHandle.Set()
                Catch ex As Exception

                End Try

            End If

            If m_objWaitHandle IsNot Nothing Then
                Try
                    m_objWaitHandle.Close()
                Catch ex As Exception

                End Try

            End If


        End Sub


    End Class
#End Region

#Region "TCPCLient Process"
    ''' <summary>
    ''' Sends the data to m_iPort in a CreateSendBuff frame with this instance's job code, as a cUDPServer reads it.
    ''' </summary>
    Private Function TransmitSales(ByVal szData As String, szIP As String) As Boolean

        Dim lWrittenBufferSize As Integer
        Dim lIndex As Integer = 0
        Dim arrBuff() As Byte
        ' Nothing becomes an empty payload, which gives a 12-byte frame of header and end marker
        ' only.
        If szData Is Nothing Then szData = String.Empty

        Try
            ' An IP that cannot be parsed returns False before any frame is built.
            m_objRemoteEndPoint = New IPEndPoint(IPAddress.Parse(szIP), m_iPort)
        Catch ex As Exception
            Return False
        End Try

        arrBuff = CreateSendBuff(m_objThisEcr, cTCPServer2.ConvertStringToByteArray(szData), m_eJobCode)

        ' Each SendTo writes the whole frame from offset 0 as one datagram, so a successful call
        ' ends the loop in one pass. Zero bytes written, or an exception, ends the loop with
        ' False.
        While lIndex < arrBuff.Length

            Try
                lWrittenBufferSize = m_objSocket.SendTo(arrBuff, 0, arrBuff.Length, System.Net.Sockets.SocketFlags.None, m_objRemoteEndPoint)
            Catch ex As Exception
                lWrittenBufferSize = 0
            End Try
            If lWrittenBufferSize < 1 Then Exit While
            lIndex = lIndex + lWrittenBufferSize
        End While

        If lIndex >= arrBuff.Length Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Sends the item's sales string with this instance's job code, either to each online terminal
    ''' or to the broadcast address, depending on m_bDontBroadcastUDP.
    ''' </summary>
    Public Function SendSales(ByVal objTransItem As cTransItem) As Boolean

        Dim szSalesData As String = String.Empty

        If objTransItem IsNot Nothing Then
            szSalesData = objTransItem.SalesString()
        End If

        ' A missing item or an empty sales string returns False without sending anything.
        If szSalesData.Length > 0 Then
            If m_bDontBroadcastUDP Then
                ' In unicast mode one datagram goes to each online terminal in the cache, except
                ' this till. Here this till is matched by till number only.
                Dim hshEcrs As Hashtable = New cIRCFile().GetCache(True)
                If hshEcrs IsNot Nothing Then
                    Dim objEcr As cECRRec
                    Dim bSend As Boolean
                    Dim bSent As Boolean = False, bFailed As Boolean = False
                    For Each entry As DictionaryEntry In hshEcrs
                        objEcr = entry.Value
                        bSend = False
                        If objEcr IsNot Nothing Then
                            If objEcr.OnLine Then
                                bSend = True
                            End If
                            If objEcr.EcrNo = m_objThisEcr.EcrNo Then
                                bSend = False
                            End If
                        End If
                        If bSend Then
                            If TransmitSales(szSalesData, objEcr.IPAddress) Then bSent = True Else bFailed = True
                        End If
                    Next
                    ' True only when at least one send succeeded and none failed. Example: three
                    ' targets with one failure give False, and having no eligible target also
                    ' gives False.
                    Return bSent AndAlso Not bFailed
                End If
            Else
                ' In broadcast mode the result is that of the single send.
                Return TransmitSales(szSalesData, m_objThisEcr.BroadcastAddress)
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Fans the job out over TCP through DoProcessTCP. On a thread, True means only that the thread
    ''' started; if Start throws, the function falls through to the default False. Run inline, the
    ''' result is always True, whatever the sends did.
    ''' </summary>
    Public Function RunJobTCP(ByVal bOnThread As Boolean, _
                        ByVal eLogType As cLog.eLogType, _
                        ByVal bLocationOnly As Boolean) As Boolean

        m_eLogType = eLogType
        m_bLocationOnly = bLocationOnly

        If bOnThread Then
            Dim objThread As Threading.Thread = New Threading.Thread(AddressOf DoProcessTCP) With {.Name = "cUDPSender.RunJobTCP", .Priority = Threading.ThreadPriority.Lowest}
            Try
                objThread.Start()
                Return True
            Catch ex As Exception

            End Try
        Else
            DoProcessTCP()
            Return True
        End If

    End Function

    Private Sub DoProcessTCP()

        ' Held for the whole run, including the waits on every client.
        SyncLock m_objLock

            Dim objECRList As cIRCFile
            Dim hshEcrs As Hashtable
            Dim objEcr As cECRRec
            Dim arrData() As Byte
            Dim arrSendBuff() As Byte
            Dim arrTCP As ArrayList
            Dim objTCPClient As cTCPClientJobs
            Dim bCheckOk As Boolean

            objECRList = New cIRCFile
            hshEcrs = objECRList.GetAllIRCCache(True)
            ' The frame is built once and goes to every target, so all tills get the same header
            ' and payload.
            arrData = cTCPServer2.ConvertStringToByteArray(m_szData)

            arrSendBuff = CreateSendBuff(m_objThisEcr, arrData, m_eJobCode)
            arrTCP = New ArrayList
            cLog.Log(m_szAppPath, m_eLogType, "Im DoProcessTCP JOB: " & m_eJobCode)
            If hshEcrs IsNot Nothing Then

                For Each entry As DictionaryEntry In hshEcrs

                    objEcr = entry.Value
                    If objEcr IsNot Nothing Then
                        cLog.Log(m_szAppPath, m_eLogType, "Im DoProcessTCP Check ECR: " & objEcr.FormattedDescriptionWithIP)

                        If objEcr.OnLine Then

                            'No need to send to none location ECRs
                            If m_bLocationOnly Then
                                ' With bLocationOnly set, a terminal whose EcrLocation differs
                                ' from this till's is skipped and logged as Not OK.
                                If objEcr.EcrLocation <> m_objThisEcr.EcrLocation Then
                                    bCheckOk = False
                                Else
                                    bCheckOk = True
                                End If
                            Else
                                bCheckOk = True
                            End If

                            If bCheckOk Then

                                cLog.Log(m_szAppPath, m_eLogType, "Im DoProcessTCP OK True")
                                Dim bIsThisTerminal As Boolean = True

                                ' A terminal counts as this till if either its number or its IP
                                ' matches. Only a terminal that differs in both is sent to.
                                If objEcr.EcrNo <> m_objThisEcr.EcrNo AndAlso objEcr.IPAddress <> m_objThisEcr.IPAddress Then bIsThisTerminal = False

                                If Not bIsThisTerminal Then
                                    cLog.Log(m_szAppPath, m_eLogType, "Im DoProcessTCP Processing For: " & objEcr.FormattedDescriptionWithIP)
                                    ' The folder name is the till number padded to three digits;
                                    ' for example, till 7 uses folder 007 under FailedTCP. A till
                                    ' above 999 gets four digits, and SendFailedFiles and
                                    ' ClearFailedFiles skip such folders.
                                    Dim arrFiles As ArrayList = cUtilities.GetFiles(m_szAppPath & "FailedTCP" & IO.Path.DirectorySeparatorChar & objEcr.EcrNo.ToString.PadLeft(3, "0"), "*.txt", clsCompareFileInfo.eSortOrder.DateCreated)
                                    If arrFiles.Count > 0 Then
                                        'we have failed files so dont send this file the filed files will be sent 1'st
                                        LogForResend(objEcr.EcrNo)

                                    Else
                                        ' Each client starts its thread at once, so all targets
                                        ' are tried in parallel. The port here is fixed at 11000
                                        ' rather than m_iPort, with a 5-second timeout and 2
                                        ' tries.
                                        objTCPClient = New cTCPClientJobs
                                        objTCPClient.Start(m_szAppPath, objEcr.IPAddress, 11000, arrSendBuff, 5, objEcr.EcrNo, 2, m_eLogType) 'give is 2 trys as we dont stop the caller
                                        arrTCP.Add(objTCPClient)
                                    End If

                                End If
                            Else
                                cLog.Log(m_szAppPath, m_eLogType, "Im DoProcessTCP Not OK For: " & objEcr.FormattedDescriptionWithIP)
                            End If
                        Else
                            cLog.Log(m_szAppPath, m_eLogType, "ECR : " & objEcr.EcrNo & " OFFLine")
                        End If
                    Else
                        cLog.Log(m_szAppPath, m_eLogType, "ECR NULL")
                    End If
                Next
            End If

            objECRList.Close()
            objECRList = Nothing

            If arrTCP.Count > 0 Then
                For Each entry In arrTCP
                    objTCPClient = entry
                    ' Each client is waited on in turn until its tries are over. Any client that
                    ' has not reported success is queued to disk.
                    If Not objTCPClient.WaitForComplete Then
                        ' The log shows the raw data, which is what LogForResend stores, not the
                        ' frame.
                        cLog.Log(m_szAppPath, m_eLogType, "Client Did not Complete For: " & objTCPClient.m_szTOIP & " Data: " & m_szData)
                        LogForResend(objTCPClient.TillNo)
                    End If
                Next
                arrTCP.Clear()
            End If

            ' This also closes the instance's UDP socket, so no UDP job can follow a TCP run on
            ' this instance.
            CloseSocket()

        End SyncLock

    End Sub

    ''' <summary>
    ''' Queues m_szData for one till in a file named from the numeric job code and a new GUID; for
    ''' example, eIRCSetPluStock gives a name starting with 9 and a dash. Only the payload is
    ''' stored. SendFailedFiles builds a new header when it resends.
    ''' </summary>
    Private Sub LogForResend(ByVal iTillNo As Integer)

        cLog.Log(m_szAppPath, m_eLogType, "LogForResend For Ecr: " & iTillNo & " Data: " & m_szData)

        Dim szFolder As String = m_szAppPath & "FailedTCP" & IO.Path.DirectorySeparatorChar & iTillNo.ToString.PadLeft(3, "0")
        Dim szFile As String = m_eJobCode & "-" & Guid.NewGuid.ToString
        cUtilities.CreateFolder(szFolder)
        ' The file is written under a .{d} name and renamed to .txt only after the writer is
        ' closed, so the *.txt scans in DoProcessTCP and SendFailedFiles never pick up a
        ' half-written file.
        Dim objSW As StreamWriter = cUtilities.OpenStreamWriter(szFolder & IO.Path.DirectorySeparatorChar & szFile & ".{d}", False, False)
        ' If the writer cannot be opened, nothing is queued for that till.
        If objSW IsNot Nothing Then
            objSW.Write(m_szData)
            cUtilities.CloseStreamWriter(objSW)
            cUtilities.MoveFileEx(szFolder & IO.Path.DirectorySeparatorChar & szFile & ".{d}", szFolder & IO.Path.DirectorySeparatorChar & szFile & ".txt")
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Forces per-terminal sending for this instance, which also applies to any later call, then
    ''' runs RunJob(Nothing) and closes the socket. On a thread, the result says whether the thread
    ''' started; inline, it is RunJob's result.
    ''' </summary>
    Public Function RunJobForTerminals(ByVal bOnThread As Boolean, _
                        ByVal eLogType As cLog.eLogType, _
                        ByVal bLocationOnly As Boolean) As Boolean

        m_eLogType = eLogType
        m_bLocationOnly = bLocationOnly
        m_bDontBroadcastUDP = True

        If bOnThread Then
            Try
                Dim objThread As Threading.Thread = New Threading.Thread(AddressOf RunJobForTerminalsProc)
                objThread.Start()
                Return True
            Catch ex As Exception
                Return False
            End Try
        Else
            RunJobForTerminals = RunJob(Nothing)
            CloseSocket()
        End If
    End Function

    Private Sub RunJobForTerminalsProc()
        RunJob(Nothing)
        CloseSocket()
    End Sub


    ''' <summary>
    ''' Goes through the string-IP DataTransmit, so a VLAN copy set by RunJob(cECRRec, Integer)
    ''' supplies the header.
    ''' </summary>
    Public Function SendData(ByVal eJobCode As eIRCJobTypes, _
                                 ByVal szData As String, _
                                 ByVal szIP As String) As Boolean

        Return DataTransmit(eJobCode, szData, szIP)

    End Function

    ''' <summary>
    ''' Always uses m_eJobCode and m_objThisEcr for the header, ignoring any VLAN copy, and leaves
    ''' m_objRemoteEndPoint unchanged.
    ''' </summary>
    Public Function SendData(ByVal szData As String, ByVal objRemoteIPEndPoint As IPEndPoint) As Boolean
        Return DataTransmit(m_eJobCode, szData, objRemoteIPEndPoint)
    End Function

    ''' <summary>
    ''' Parses szIP with m_iPort into m_objRemoteEndPoint, frames the data with the given job code,
    ''' sends it, and logs the outcome together with the payload.
    ''' </summary>
    Private Function DataTransmit(ByVal eJobCode As eIRCJobTypes, _
                                  ByVal szData As String, _
                                  ByVal szIP As String) As Boolean

        Dim iBufferSize As Integer = 0
        Dim iByteOffset As Integer = 0
        Dim arrData() As Byte
        Dim arrSendBuff() As Byte
        If szData Is Nothing Then szData = String.Empty

        Try
            m_objRemoteEndPoint = New IPEndPoint(IPAddress.Parse(szIP), m_iPort)
        Catch ex As Exception
            Return False
        End Try

        arrData = cTCPServer2.ConvertStringToByteArray(szData)
        ' Header example: till 3 on VLAN 0, with a VLAN copy set to 2, sends the bytes job code,
        ' 3, 2.
        If m_objVLanEcr IsNot Nothing Then
            arrSendBuff = CreateSendBuff(m_objVLanEcr, arrData, eJobCode)
        Else
            arrSendBuff = CreateSendBuff(m_objThisEcr, arrData, eJobCode)
        End If

        While iByteOffset < arrSendBuff.Length

            Try
                iBufferSize = m_objSocket.SendTo(arrSendBuff, 0, arrSendBuff.Length, System.Net.Sockets.SocketFlags.None, m_objRemoteEndPoint)
            Catch ex As Exception
                iBufferSize = 0
            End Try
            If iBufferSize < 1 Then Exit While
            iByteOffset = iByteOffset + iBufferSize
        End While

        If iByteOffset >= arrSendBuff.Length Then
            cLog.Log(m_szAppPath, m_eLogType, "DataTransmit To: " & szIP & " DATA: " & szData & " JOB: " & eJobCode & " OK")
            Return True
        Else
            cLog.Log(m_szAppPath, m_eLogType, "DataTransmit To: " & szIP & " DATA: " & szData & " JOB: " & eJobCode & " FAIL")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Sends to a ready-made endpoint without logging and without updating m_objRemoteEndPoint.
    ''' </summary>
    Private Function DataTransmit(ByVal eJobCode As eIRCJobTypes, _
                                  ByVal szData As String, _
                                  ByVal objEndPoint As IPEndPoint) As Boolean

        Dim iBufferSize As Integer = 0
        Dim iByteOffset As Integer = 0
        If szData Is Nothing Then szData = String.Empty

        Dim arrData() As Byte = cTCPServer2.ConvertStringToByteArray(szData)
        Dim arrSendBuff() As Byte = CreateSendBuff(m_objThisEcr, arrData, eJobCode)

        While iByteOffset < arrSendBuff.Length

            Try
                iBufferSize = m_objSocket.SendTo(arrSendBuff, 0, arrSendBuff.Length, System.Net.Sockets.SocketFlags.None, objEndPoint)
            Catch ex As Exception
                iBufferSize = 0
            End Try
            If iBufferSize < 1 Then Exit While
            iByteOffset = iByteOffset + iBufferSize
        End While

        If iByteOffset >= arrSendBuff.Length Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Starts a job's reply bookkeeping afresh; m_lReplys is not changed here.
    ''' </summary>
    Private Sub ClearReplys()
        m_arrReplys.Clear()
        m_iSameTerminalOnNetwork = 0
        m_iSameLicenceOnNetwork = 0
    End Sub

    ''' <summary>
    ''' Sends to the given IP, and the given record decides how replies are read. Nothing waits out
    ''' the full timeout for any number of replies, while a record stops after the first new one.
    ''' Unlike RunJob(cECRRec), this raises no RunJobComplete.
    ''' </summary>
    Public Function RunJob(ByVal szIP As String, ByVal objECRRec As cECRRec) As Boolean
        ClearReplys()
        Return DoRunJob(szIP, objECRRec, MultiReplyTimeOut)
    End Function

    Private m_bSendToAllTerminals As Boolean

    ''' <summary>
    ''' Read only by RunJob(Nothing) in per-terminal mode. When True, this till's own cache entry is
    ''' sent to as well.
    ''' </summary>
    Public Property SendToAllTerminals() As Boolean
        Get
            Return m_bSendToAllTerminals
        End Get
        Set(ByVal value As Boolean)
            m_bSendToAllTerminals = value
        End Set
    End Property

    ''' <summary>
    ''' Works on copies, so the caller's records keep their VLAN. The copy of this terminal is kept
    ''' in m_objVLanEcr and supplies the header for every later DataTransmit by this instance.
    ''' </summary>
    Public Function RunJob(ByVal ECRRec As cECRRec, ByVal iVlan As Integer) As Boolean

        'Create a temp ECR to send to other terms
        Dim objTempTermialInfo As cECRRec = Nothing
        Dim objThisVLanEcr As cECRRec = Nothing
        ' A Nothing record stays Nothing, so RunJob then takes its broadcast or fan-out path.
        If ECRRec IsNot Nothing Then
            objTempTermialInfo = ECRRec.CreateCopy()
            objTempTermialInfo.VLan = iVlan
        End If
        If m_objThisEcr IsNot Nothing Then
            objThisVLanEcr = m_objThisEcr.CreateCopy()
            objThisVLanEcr.VLan = iVlan
            m_objVLanEcr = objThisVLanEcr
        End If
        Return RunJob(objTempTermialInfo)

    End Function

    ''' <summary>
    ''' With a record, this makes one DoRunJob call to the record's IP. Without one, the targets
    ''' depend on m_bDontBroadcastUDP, and init jobs get an extra send. RunJobComplete is raised on
    ''' every path before the method returns.
    ''' </summary>
    Public Function RunJob(ByVal ECRRec As cECRRec) As Boolean

        ClearReplys()

        Dim bRes As Boolean = False

        If ECRRec IsNot Nothing Then
            'This terminal needs to send a udp
            bRes = DoRunJob(ECRRec.IPAddress, ECRRec, MultiReplyTimeOut)
        Else

            ' True only for eIRCInit and eIRCInitNoReply. It gates the extra broadcast in
            ' per-terminal mode and the extra unicasts in broadcast mode.
            Dim bAllowTCP As Boolean = False
            Select Case m_eJobCode
                Case eIRCJobTypes.eIRCInit : bAllowTCP = True
                Case eIRCJobTypes.eIRCInitNoReply : bAllowTCP = True
            End Select

            If m_bDontBroadcastUDP Then

                'This terminal needs to send to all other terminals over TCP
                Dim iSentTo As Integer = 0
                Dim hshEcrs As Hashtable = New cIRCFile().GetAllIRCCache(True)
                If bAllowTCP Then
                    ' ECRRec is Nothing here, so for eIRCInit DoRunJob collects replies for the
                    ' full MultiReplyTimeOut. Those replies fill ReplyData and the clash checks
                    ' before the per-terminal sends start.
                    If m_objThisEcr IsNot Nothing Then
                        'Send a broad cast so we can get the reply on INIT term set up etc
                        Me.DoRunJob(m_objThisEcr.BroadcastAddress, ECRRec, MultiReplyTimeOut)
                    End If
                End If

                If hshEcrs IsNot Nothing AndAlso hshEcrs.Count > 0 Then

                    For Each entry As DictionaryEntry In hshEcrs
                        Dim objEcr As cECRRec = entry.Value
                        If objEcr IsNot Nothing Then

                            Dim bSendToTerminal As Boolean = False

                            ' Example: with SendToAllTerminals False, a cache of tills 1, 2 and 3
                            ' sent from till 1 reaches 2 and 3. An entry sharing till 1's IP is
                            ' skipped even if its number differs.
                            If Me.SendToAllTerminals Then
                                bSendToTerminal = True
                            ElseIf objEcr.EcrNo <> m_objThisEcr.EcrNo AndAlso objEcr.IPAddress <> m_objThisEcr.IPAddress Then
                                bSendToTerminal = True
                            End If

                            If bSendToTerminal Then

                                Dim bDoIt As Boolean
                                If m_bLocationOnly Then
                                    If objEcr.EcrLocation <> m_objThisEcr.EcrLocation Then
                                        bDoIt = False
                                    Else
                                        bDoIt = True
                                    End If
                                Else
                                    bDoIt = True
                                End If
                                If bDoIt Then
                                    ' Per-terminal sends wait 2 seconds. Because a record is
                                    ' passed, the reply jobs stop after one new reply.
                                    If DoRunJob(objEcr.IPAddress, objEcr, 2) Then
                                        iSentTo += 1
                                    End If
                                End If
                            End If
                        End If

                    Next

                    'Return true even if not all terminals need to get the UDP
                    'A non burst operation may have just been done
                    If iSentTo > 0 Then bRes = True

                End If
            Else

                'this terminal is in universal mode so
                'jus send to broadcast address
                If m_objThisEcr IsNot Nothing Then
                    If bAllowTCP Then
                        ' Init jobs first go by unicast to every other cached till with a 0
                        ' timeout, so eIRCInit reads no reply there and those results are dropped.
                        ' Only the broadcast that follows sets bRes, and a Nothing m_objThisEcr
                        ' leaves bRes False with nothing sent.
                        Dim hshEcrs As Hashtable = New cIRCFile().GetAllIRCCache(True)
                        If hshEcrs IsNot Nothing AndAlso hshEcrs.Count > 0 Then
                            For Each entry As DictionaryEntry In hshEcrs
                                Dim objEcr As cECRRec = entry.Value
                                If objEcr IsNot Nothing Then
                                    If objEcr.EcrNo <> m_objThisEcr.EcrNo AndAlso objEcr.IPAddress <> m_objThisEcr.IPAddress Then
                                        'dont get replys or send past the vlan
                                        DoRunJob(objEcr.IPAddress, objEcr, 0)
                                    End If
                                End If
                            Next
                        End If
                    End If
                    bRes = DoRunJob(m_objThisEcr.BroadcastAddress, ECRRec, MultiReplyTimeOut)
                End If

            End If

        End If

        ' Raised even when nothing was sent. The args carry no data, so handlers read the results
        ' from Replys, ReplyData and the clash properties.
        RaiseEvent RunJobComplete(Me, New RunJobEventArgs)

        Return bRes

    End Function

    ''' <summary>
    ''' Set only by a successful eFindTerminal; each eFindTerminal clears it first.
    ''' </summary>
    Public ReadOnly Property FoundTerminal() As cECRRec
        Get
            Return m_objFoundTerminal
        End Get
    End Property

    ''' <summary>
    ''' When True, GetMultiReply accepts replies from any VLAN. GetReply never checks the VLAN.
    ''' </summary>
    Public Property IgnoreVlan() As Boolean
        Get
            Return m_bIgnoreVlan
        End Get
        Set(ByVal value As Boolean)
            m_bIgnoreVlan = value
        End Set
    End Property

    Public ReadOnly Property Replys() As Long
        Get
            Return m_lReplys
        End Get
    End Property

    ''' <summary>
    ''' Sends one job to szIP and, for job types that expect answers, reads them. ECRRec only
    ''' switches the multi-reply jobs: Nothing keeps reading until the timeout, and a record stops
    ''' after the first new reply. A job code with no case here returns False without sending.
    ''' </summary>
    Private Function DoRunJob(ByVal szIP As String, ByVal ECRRec As cECRRec, ByVal iTimeOutSeconds As Integer) As Boolean

        Dim szSendData As String

        ' Cleared so that JobResponse never shows an earlier job's reply.
        m_objJobResponse = Nothing

        Select Case m_eJobCode

            ' m_szData must hold the wanted till number; text that is not a number, or 0, sends
            ' nothing. Example: data 12 succeeds only if the decoded reply record has till 12, and
            ' a reply from any other till returns False.
            Case eIRCJobTypes.eFindTerminal

                m_objFoundTerminal = Nothing
                Dim lTillNo As Long = 0
                Try
                    lTillNo = CLng(m_szData)
                Catch ex As Exception

                End Try

                If lTillNo > 0 AndAlso SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(2)
                    If m_objJobResponse IsNot Nothing Then
                        If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                            Dim objEcr As cECRRec = New cECRRec
                            objEcr.DecodePacket(m_objJobResponse.DataArray)
                            If objEcr.EcrNo = lTillNo Then
                                m_objFoundTerminal = objEcr
                                Return True
                            End If
                        End If
                    End If
                End If
                Return False

            Case eIRCJobTypes.eHelpCall
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSimulateTrans
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eHelpCallAcknoledged
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eHelpCallCancel
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCInit
                Dim objTracking As New cTrackingMaster
                ' The tracking time is refreshed just before the record is serialised, so
                ' TCPSendString carries the current value. The payload is this till's record, not
                ' m_szData.
                m_objThisEcr.LastTableStoredTime = objTracking.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
                szSendData = m_objThisEcr.TCPSendString
                If SendData(m_eJobCode, szSendData, szIP) Then
                    System.Threading.Thread.Sleep(200)
                    ' Reset here, so both the count and the True result cover this send only.
                    m_lReplys = 0
                    If ECRRec Is Nothing Then
                        m_lReplys += GetMultiReply(0, iTimeOutSeconds)
                    Else
                        ' With a record and a 0 timeout, no reply is read and the case falls
                        ' through to False, as happens for RunJob's broadcast-mode unicasts.
                        If iTimeOutSeconds > 0 Then
                            m_lReplys += GetMultiReply(1, iTimeOutSeconds)
                        End If
                    End If
                    If m_lReplys > 0 Then
                        Return True
                    End If
                Else
                    Return False
                End If

            Case eIRCJobTypes.eBroadCastConfigChange
                Dim objTracking As New cTrackingMaster
                m_objThisEcr.LastTableStoredTime = objTracking.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
                szSendData = m_objThisEcr.TCPSendString

                ' Works like eIRCInit but has no pause and no 0-timeout guard, so replies are
                ' always read.
                If SendData(m_eJobCode, szSendData, szIP) Then
                    m_lReplys = 0
                    If ECRRec Is Nothing Then
                        m_lReplys += GetMultiReply(0, iTimeOutSeconds)
                    Else
                        m_lReplys += GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If m_lReplys > 0 Then
                        Return True
                    End If
                Else
                    Return False
                End If

            Case eIRCJobTypes.eGetTerminals
                ' m_lReplys is not reset here, so replies add to the running count, and True can
                ' come from a total left by an earlier call.
                szSendData = m_objThisEcr.TCPSendString
                If SendData(m_eJobCode, szSendData, szIP) Then
                    If ECRRec Is Nothing Then
                        m_lReplys += GetMultiReply(0, iTimeOutSeconds)
                    Else
                        m_lReplys += GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If m_lReplys > 0 Then
                        Return True
                    End If
                Else
                    Return False
                End If

            Case eIRCJobTypes.eGetVLans
                ' The payload is this till's VLAN number as text, not m_szData.
                szSendData = m_objThisEcr.VLan
                If SendData(m_eJobCode, szSendData, szIP) Then
                    If ECRRec Is Nothing Then
                        m_lReplys += GetMultiReply(0, iTimeOutSeconds)
                    Else
                        m_lReplys += GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If m_lReplys > 0 Then
                        Return True
                    End If
                Else
                    Return False
                End If

            Case eIRCJobTypes.eStartCheckStockNetUpdates
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCBackupHasBacomeMaster
                ' The reply count adds to m_lReplys, as it does for eGetTerminals.
                If SendData(m_eJobCode, m_szData, szIP) Then
                    'Master should reply but no point waited for reply
                    If ECRRec Is Nothing Then
                        m_lReplys += GetMultiReply(0, iTimeOutSeconds)
                    Else
                        m_lReplys += GetMultiReply(1, iTimeOutSeconds)
                    End If
                    If m_lReplys > 0 Then
                        Return True
                    End If
                Else
                    Return False
                End If


            Case eIRCJobTypes.eIRCBroadcastNextNo
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCBroadcastTableTabSeqNo
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eDisableTimedEvent
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eBroadCastMasterChange
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eRemovePosFromIRC
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eEOD
                If SendData(m_eJobCode, m_szData, szIP) Then
                    ' Waits up to 30 seconds for one complete packet. GetReply always returns a
                    ' buffer, marked TIMEOUT when nothing arrived, so the status check decides the
                    ' result.
                    m_objJobResponse = GetReply(30)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eIRCInitNoReply
                Dim objTracking As New cTrackingMaster
                ' Sends the same payload as eIRCInit but reads no reply.
                m_objThisEcr.LastTableStoredTime = objTracking.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
                szSendData = m_objThisEcr.TCPSendString
                Return SendData(m_eJobCode, szSendData, szIP)

            Case eIRCJobTypes.eIRCSetItemEnabledDisabled
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetPluStock
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSetFoodWaitingTime
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eRefreshAfterFile
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetExchRate
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetClerkDevice
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eIRCSetClerkSettings
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSetTableEnabledDisabled
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eLocalRecache
                If SendData(m_eJobCode, m_szData, szIP) Then
                    ' Each of these jobs waits up to TIMEOUT_SECONDS for a single complete reply.
                    ' Any complete packet, from any sender, counts as the answer.
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eSetSessionNo
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eSendMessage
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eReadBioTemplates
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eReadBackgroundImages
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eRemoteLogoffClerk
                If SendData(m_eJobCode, m_szData, szIP) Then
                    m_objJobResponse = GetReply(TIMEOUT_SECONDS)
                    If m_objJobResponse.Status = cUDPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Return True
                    End If
                End If
                Return False

            Case eIRCJobTypes.eSetTALogonStatus
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eSetKVCompleteItem
                Return SendData(m_eJobCode, m_szData, szIP)

            Case eIRCJobTypes.eTrackUpdated
                If SendData(m_eJobCode, m_szData, szIP) Then
                    Return True
                End If
                Return False

            Case eIRCJobTypes.eKioskOrderUpdated
                If SendData(m_eJobCode, m_szData, szIP) Then
                    Return True
                End If
                Return False

        End Select

        Return False
    End Function

    ''' <summary>
    ''' Till number that two replies both claimed from different IPs; see DetectSameTerminal.
    ''' </summary>
    Public ReadOnly Property SameTerminalOnNetwork() As Integer
        Get
            Return m_iSameTerminalOnNetwork
        End Get
    End Property

    Public ReadOnly Property SameLicenceOnNetwork() As Integer
        Get
            Return m_iSameLicenceOnNetwork
        End Get
    End Property

    Public ReadOnly Property JobResponse() As cUDPDataBuffer2
        Get
            Return m_objJobResponse
        End Get
    End Property
    Public Property ThisEcr() As cECRRec
        Get
            Return m_objThisEcr
        End Get
        Set(ByVal Value As cECRRec)
            m_objThisEcr = Value
        End Set
    End Property

    Public ReadOnly Property ReplyData() As ArrayList
        Get
            Return m_arrReplys
        End Get
    End Property

    Public Property MultiReplyTimeOut() As Integer
        Get
            Return m_iMultiReplyTimeOut
        End Get
        Set(ByVal Value As Integer)
            m_iMultiReplyTimeOut = Value
        End Set
    End Property

    ''' <summary>
    ''' Opens the IPv4 UDP socket that every send and receive of this instance uses; only the
    ''' constructor calls this.
    ''' </summary>
    Private Sub InitSocket()

        m_objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)

        Try
            ' Send and receive timeouts of 10000 ms for blocking calls; a failure setting them is
            ' ignored.
            m_objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 10000)
            m_objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 10000)
        Catch ex As Exception

        End Try


        'try binding to a port
        If (m_iBindPort > 0) Then
            ' If the bind fails, the socket stays unbound, and sends still go out from a port the
            ' system picks.
            Try
                ' Not shared, so a second sender of this till gets a port of its own.
                m_objSocket.ExclusiveAddressUse = True
                m_objSocket.Bind(New IPEndPoint(IPAddress.Any, m_iBindPort))
            Catch ex As Exception
                'means we cant litten to ircsetup when another terminal is running??
            End Try
        End If

        ' Broadcast must be enabled for sends to a BroadcastAddress to succeed.
        m_objSocket.EnableBroadcast = True
        m_objSocket.SendBufferSize = FILEDATABUFF + 10
        m_objSocket.ReceiveBufferSize = FILEDATABUFF + 10

        'We must request permission to access the internal network 
        Dim InternetPermission As New SocketPermission(System.Security.Permissions.PermissionState.Unrestricted)
        ' If the permission is denied, Demand throws out of the constructor.
        InternetPermission.Demand()

    End Sub

    ''' <summary>
    ''' Errors from Shutdown and Close are ignored, so the field is always cleared, and a second
    ''' call does nothing.
    ''' </summary>
    Public Sub CloseSocket()

        If m_objSocket IsNot Nothing Then

            Try
                m_objSocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception

            End Try
            Try
                m_objSocket.Close()
            Catch ex As Exception

            End Try
            m_objSocket = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Reads reply datagrams until the timeout passes with nothing queued. When lMaxReplys is above
    ''' 0, it also stops once that many new replies are in and no more bytes wait. It returns the
    ''' count of new replies, meaning replies from a till and VLAN not already in ReplyData.
    ''' Example: with lMaxReplys 1 and a first datagram from till 5, the count becomes 1, and if
    ''' nothing else is queued the loop ends.
    ''' </summary>
    Public Function GetMultiReply(ByVal lMaxReplys As Long, ByVal iTimeOutSeconds As Integer) As Long

        Dim arrRead() As Byte
        Dim iBytesRead As Integer
        Dim lReplyCount As Long = 0
        Dim objEcr As cECRRec
        Dim arrTerminalsReplied As ArrayList = New ArrayList

        Dim objTimer As cTimer = New cTimer(0)

        Do

            ' Waits in 100 ms steps until bytes are queued or the timer is due. When lMaxReplys is
            ' 0, the only way out is the empty-socket return below.
            objTimer.TimeOutSeconds = iTimeOutSeconds
            While Me.Available < 1 AndAlso Not objTimer.TimerNowDue
                System.Threading.Thread.Sleep(NOBYTES_DELAY_TIME)
            End While

            'non blocking receive
            Dim iBytesAvailable As Integer = Me.Available
            If iBytesAvailable < 1 Then
                ' DetectSameTerminal runs on both exits, so a clash in this read is counted even
                ' when it ends on a timeout.
                DetectSameTerminal(arrTerminalsReplied)
                Return lReplyCount
            End If

            ' Sized from Available, which can cover more than one queued datagram. ReceiveFrom
            ' takes only one, and the array is then trimmed to what was read.
            ReDim arrRead(iBytesAvailable - 1)
            Dim objFrom As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Try
                iBytesRead = m_objSocket.ReceiveFrom(arrRead, System.Net.Sockets.SocketFlags.None, objFrom)
                m_objRemoteEndPoint = objFrom
            Catch ex As Net.Sockets.SocketException
                'we can get a <>0 on available  but if we call receive before all
                'the bytes come in we could possible get an exception thrown
                iBytesRead = 0
            End Try

            If iBytesRead > 0 Then

                ReDim Preserve arrRead(iBytesRead - 1)
                ' Each datagram goes into a fresh buffer, so a reply must arrive whole in one
                ' datagram to count; an incomplete one is dropped.
                Dim objDataBuff As cUDPDataBuffer2 = New cUDPDataBuffer2
                objDataBuff.Reset()
                objDataBuff.AddData(arrRead)
                objDataBuff.IPAddress = m_objRemoteEndPoint.Address.ToString

                If objDataBuff.PacketComplete Then
                    Dim bIsSameVlan As Boolean = False
                    ' Compared with m_objThisEcr's VLAN, not with the VLAN copy that
                    ' RunJob(cECRRec, Integer) may have set.
                    If objDataBuff.VLan = m_objThisEcr.VLan Then bIsSameVlan = True
                    If Me.IgnoreVlan Then bIsSameVlan = True
                    If bIsSameVlan Then

                        'For an init/Set /terminal broadcast
                        'detect if there is an ecr with the same id no or serial key
                        If objDataBuff.JobCode = eIRCJobTypes.eIRCInit Then
                            Try
                                objEcr = New cECRRec
                                objEcr.DecodePacket(objDataBuff.DataArray)
                                'Note no need to check vlan
                                arrTerminalsReplied.Add(objEcr)
                            Catch ex As Exception

                            End Try
                        End If

                        If objDataBuff.JobCode = eIRCJobTypes.eBroadCastConfigChange Then
                            Try
                                objEcr = New cECRRec
                                objEcr.DecodePacket(objDataBuff.DataArray)
                                'Note no need to check vlan
                                arrTerminalsReplied.Add(objEcr)
                            Catch ex As Exception

                            End Try
                        End If


                        'add this reply if we have not got
                        'data from this ecr before
                        Dim bIsRepeat As Boolean = False
                        ' A till that has already replied in this job on the same VLAN is not
                        ' counted again, even across several sends.
                        For Each objEcrBuff As cUDPDataBuffer2 In m_arrReplys
                            If objDataBuff.FromEcr = objEcrBuff.FromEcr AndAlso objDataBuff.VLan = objEcrBuff.VLan Then
                                bIsRepeat = True
                            End If
                        Next
                        If Not bIsRepeat Then
                            lReplyCount = lReplyCount + 1
                            m_arrReplys.Add(objDataBuff)
                        End If

                        ' Raised for every accepted packet, repeats included, before the loop
                        ' checks whether to stop.
                        RaiseEvent DataRecieved(Me, New UDPSenderEventArgs(m_objRemoteEndPoint, objDataBuff))

                    End If

                End If

            End If

        Loop Until lMaxReplys > 0 AndAlso (lReplyCount >= lMaxReplys And Me.Available < 1)

        DetectSameTerminal(arrTerminalsReplied)

        Return lReplyCount
    End Function

    Private Sub DetectSameTerminal(ByVal arrRecs As ArrayList)

        ' ClearReplys zeroes the counters for each RunJob; a clash an earlier read found stands.
        If m_iSameTerminalOnNetwork <> 0 OrElse m_iSameLicenceOnNetwork <> 0 Then Return

        ' Compares every pair of decoded replies. The same till number from two IPs sets
        ' SameTerminalOnNetwork; failing that, the same licence number from two IPs sets
        ' SameLicenceOnNetwork. The first match ends the search. Example: replies from till 4 at
        ' two different IPs give 4.
        If arrRecs IsNot Nothing Then

            For Each m_objBaseEcr As cECRRec In arrRecs

                If m_objBaseEcr IsNot Nothing Then
                    If m_objBaseEcr.EcrNo > 0 Then
                        For Each objTerminal As cECRRec In arrRecs
                            If objTerminal IsNot Nothing Then
                                If objTerminal.EcrNo > 0 AndAlso objTerminal.IPAddress.Length > 0 AndAlso objTerminal.EcrNo = m_objBaseEcr.EcrNo AndAlso objTerminal.IPAddress.Length > 0 AndAlso objTerminal.IPAddress <> m_objBaseEcr.IPAddress Then
                                    m_iSameTerminalOnNetwork = objTerminal.EcrNo
                                    Return
                                ElseIf objTerminal.LicenceNo > 0 AndAlso objTerminal.IPAddress.Length > 0 AndAlso objTerminal.LicenceNo = m_objBaseEcr.LicenceNo AndAlso objTerminal.IPAddress.Length > 0 AndAlso objTerminal.IPAddress <> m_objBaseEcr.IPAddress Then
                                    m_iSameLicenceOnNetwork = CInt(objTerminal.LicenceNo)
                                    Return
                                End If
                            End If
                        Next
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Bytes queued on the socket. It reads 0 when the socket is closed or the query throws, which
    ''' ends both receive loops.
    ''' </summary>
    Private ReadOnly Property Available() As Integer
        Get
            If m_objSocket IsNot Nothing Then
                Try
                    Available = m_objSocket.Available
                Catch ex As Exception
                    Return 0
                End Try
            Else
                Return 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Collects datagrams into one buffer until it holds a complete packet, so, unlike
    ''' GetMultiReply, a reply may span several datagrams. When nothing is queued, cWaitBytes is
    ''' given the socket and the timeout. If still nothing is queued after that, the buffer comes
    ''' back marked TIMEOUT. Sender and VLAN are not checked, so the first bytes from anyone become
    ''' the answer.
    ''' </summary>
    Public Function GetReply(Optional ByVal iTimeOut As Integer = TIMEOUT_SECONDS) As cUDPDataBuffer2

        Dim arrRead() As Byte
        Dim iBytesRead As Integer

        Dim objDataBuff As cUDPDataBuffer2 = New cUDPDataBuffer2

        Do

            If Me.Available < 1 Then
                ' Logged as SCOT whatever m_eLogType holds.
                cLog.Log(m_szAppPath, cLog.eLogType.SCOT, "In cUDPSender.GetReply cWaitBytes Timeout: " & iTimeOut)
                Dim objWaitBytes As cWaitBytes = New cWaitBytes(m_szAppPath)
                objWaitBytes.Start(m_objSocket, iTimeOut)
                Try
                    objWaitBytes.Dispose()
                Catch ex As Exception

                End Try
                objWaitBytes = Nothing
                cLog.Log(m_szAppPath, cLog.eLogType.SCOT, "Out cUDPSender.GetReply cWaitBytes")
            End If

            If Me.Available < 1 Then
                objDataBuff.Status = cUDPDataBuffer2.enumStatusTypes.TIMEOUT
                Exit Do
            Else
                ReDim arrRead(Me.Available - 1)
                Dim objFrom As EndPoint = New IPEndPoint(IPAddress.Any, 0)
                Try
                    iBytesRead = m_objSocket.ReceiveFrom(arrRead, 0, arrRead.Length, SocketFlags.None, objFrom)
                    m_objRemoteEndPoint = objFrom
                Catch ex As SocketException
                    iBytesRead = 0
                End Try

                If iBytesRead > 0 Then
                    ReDim Preserve arrRead(iBytesRead - 1)
                    objDataBuff.IPAddress = m_objRemoteEndPoint.Address.ToString
                    objDataBuff.AddData(arrRead)
                End If
            End If
        Loop Until objDataBuff.PacketComplete

        Return objDataBuff
    End Function

    ''' <summary>
    ''' Sends an already framed buffer unchanged. An empty or unparsable IP returns False and clears
    ''' m_objRemoteEndPoint.
    ''' </summary>
    Public Function DataTransmit(ByVal sBuff() As Byte, ByVal szIP As String) As Boolean

        Dim iBufferSize As Integer
        Dim iByteOffset As Integer = 0

        If szIP Is Nothing Then szIP = String.Empty
        If szIP.Length = 0 Then Return False

        Try
            m_objRemoteEndPoint = New IPEndPoint(IPAddress.Parse(szIP), m_iPort)
        Catch ex As Exception
            m_objRemoteEndPoint = Nothing
            Return False
        End Try

        ' sBuff must already be a frame, for example from CreateSendBuff; it is sent as one
        ' datagram without any header added.
        While iByteOffset < sBuff.Length

            Try
                iBufferSize = m_objSocket.SendTo(sBuff, 0, sBuff.Length, System.Net.Sockets.SocketFlags.None, m_objRemoteEndPoint)
            Catch ex As Exception
                iBufferSize = 0
            End Try
            If iBufferSize < 1 Then Exit While
            iByteOffset = iByteOffset + iBufferSize
        End While

        If iByteOffset >= sBuff.Length Then
            cLog.Log(m_szAppPath, cLog.eLogType.SCOT, "DataTransmit To: " & szIP & " OK")
            Return True
        Else
            cLog.Log(m_szAppPath, cLog.eLogType.SCOT, "DataTransmit To: " & szIP & " FAIL")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Builds the frame as follows: byte 0 is the job code, byte 1 the till, byte 2 the VLAN, and
    ''' bytes 3 to 10 the total length as a Long in the machine's byte order. The data follows, then
    ''' the end marker. Example: 5 data bytes give 3 + 8 + 5 + 1 = 17, with the data at 11 to 15 and
    ''' the marker at 16. A Nothing record gives till 0 and VLAN 0.
    ''' </summary>
    Public Shared Function CreateSendBuff(ByVal objThisEcr As cECRRec, _
                                             ByVal arrDataBuff() As Byte, _
                                             ByVal eJobCode As eIRCJobTypes) As Byte()

        Dim iTillNo As Integer = 0
        Dim iVLan As Integer = 0
        If objThisEcr IsNot Nothing Then
            iTillNo = objThisEcr.EcrNo
            iVLan = objThisEcr.VLan
        End If
        ' Clamped so that each value fits in one byte; for example, till 300 is written as 255.
        If iTillNo > ENDMARKER Then iTillNo = ENDMARKER
        If iVLan > ENDMARKER Then iVLan = ENDMARKER

        Dim lDataStartPos As Long
        Dim lBufferSize As Long = arrDataBuff.Length
        Dim lLengthSize As Long = 8
        Dim lOffSet As Long = 3
        Dim arrLength(lLengthSize - 1) As Byte
        Dim arrTotal() As Byte
        Dim lTotalSize As Long

        lTotalSize = lOffSet + lLengthSize + lBufferSize + 1

        ' The length counts the whole frame, including the three leading bytes and the end marker,
        ' not just the data. GetBytes of a Long always gives 8 bytes, which matches lLengthSize.
        arrLength = BitConverter.GetBytes(lTotalSize)

        ReDim arrTotal(lTotalSize - 1)

        arrTotal(0) = eJobCode
        arrTotal(1) = iTillNo
        Try
            arrTotal(2) = iVLan

        Catch ex As Exception

            arrTotal(2) = 0 'debug only
        End Try
        Array.Copy(arrLength, 0, arrTotal, lOffSet, arrLength.Length)

        lDataStartPos = lLengthSize + lOffSet

        Array.Copy(arrDataBuff, 0, arrTotal, lDataStartPos, lBufferSize)

        arrTotal(lTotalSize - 1) = ENDMARKER

        Return arrTotal

    End Function

    ''' <summary>
    ''' Resends queued jobs for each terminal folder. A folder name must be three digits giving a
    ''' till number above 0. A folder for a till no longer in the cache is deleted along with its
    ''' contents. Files are sent in the order they were queued, with one TCP attempt each, and a file
    ''' is deleted only after it was sent.
    ''' </summary>
    Public Shared Sub SendFailedFiles(ByVal szAppPath As String, ByVal objThisEcr As cECRRec)

        Dim arrFolders As ArrayList = cUtilities.GetFolders(szAppPath & "FailedTCP")
        Dim objECRList As cIRCFile = New cIRCFile
        If arrFolders IsNot Nothing Then

            For Each entry In arrFolders
                Dim szFolderName As String = entry
                ' The last path segment is the folder name; for example, 007 for till 7.
                Dim szNo As String = Path.GetFileNameWithoutExtension(szFolderName)
                If szNo.Length = 3 Then
                    Dim iNo As Integer = cUtilities.StringToInt(szNo)
                    If iNo > 0 Then
                        Dim objEcr As cECRRec = objECRList.FindCache(iNo)
                        If objEcr IsNot Nothing Then
                            Dim arrTxtFiles As ArrayList = cUtilities.GetFiles(szFolderName, "*.txt", clsCompareFileInfo.eSortOrder.DateCreated)
                            If arrTxtFiles IsNot Nothing AndAlso arrTxtFiles.Count > 0 Then

                                For Each FileName As String In arrTxtFiles

                                    Dim szParts() As String = Path.GetFileNameWithoutExtension(FileName).Split("-")
                                    Dim eJob As eIRCJobTypes
                                    Try
                                        ' The job code is the file name up to the first dash. A
                                        ' value that is 0, or that does not fit in a byte, becomes
                                        ' eIRCNoJobSpecified, and the file is deleted without
                                        ' being sent.
                                        eJob = CByte(cUtilities.StringToInt(szParts(0)))
                                    Catch ex As Exception
                                        eJob = eIRCJobTypes.eIRCNoJobSpecified
                                    End Try

                                    If eJob <> eIRCJobTypes.eIRCNoJobSpecified Then

                                        Dim arrBytes() As Byte = cUtilities.ReadBytesFromFile(FileName)
                                        ' An empty file is neither sent nor deleted, so it stays
                                        ' for the next run.
                                        If arrBytes IsNot Nothing AndAlso arrBytes.Length > 0 AndAlso objEcr IsNot Nothing Then
                                            cLog.Log(szAppPath, cLog.eLogType.SCOT, "Resend Failed Data To: " & objEcr.EcrNo & " File: " & FileName & " IP: " & objEcr.IPAddress)

                                            Dim arrSendBuff() As Byte = cUDPSender.CreateSendBuff(objThisEcr, arrBytes, eJob)
                                            Dim objTCPClient As cTCPClientJobs = New cTCPClientJobs
                                            ' Uses port 11000, 5 seconds and one try, and the wait
                                            ' below blocks this caller until that try ends.
                                            objTCPClient.Start(szAppPath, objEcr.IPAddress, 11000, arrSendBuff, 5, objEcr.EcrNo, 1, cLog.eLogType.SCOT)
                                            ' After a failure, the rest of this till's files are
                                            ' left in their order for a later run, and the next
                                            ' folder is tried.
                                            If objTCPClient.WaitForComplete Then
                                                'Ok we sent so delete file
                                                cUtilities.DeleteFile(FileName)
                                                cLog.Log(szAppPath, cLog.eLogType.SCOT, "Resend OK")
                                            Else
                                                cLog.Log(szAppPath, cLog.eLogType.SCOT, "Resend Failed")
                                                'Failed so leave
                                                Exit For
                                            End If

                                        End If

                                    Else
                                        cUtilities.DeleteFile(FileName)
                                    End If


                                Next

                            End If
                        Else
                            cUtilities.DeleteFolder(szFolderName, False)
                        End If
                    End If
                End If

            Next
        End If

    End Sub

    ''' <summary>
    ''' Deletes every queued .txt file in the three-digit till folders above 0, whether or not the
    ''' till is still in the cache. The folders themselves and any .{d} files remain.
    ''' </summary>
    Public Shared Sub ClearFailedFiles(ByVal szAppPath As String)

        Dim arrFolders As ArrayList = cUtilities.GetFolders(szAppPath & "FailedTCP")
        If arrFolders IsNot Nothing Then

            For Each entry In arrFolders
                Dim szFolderName As String = entry
                Dim szNo As String = Path.GetFileNameWithoutExtension(szFolderName)
                If szNo.Length = 3 Then
                    Dim iNo As Integer = cUtilities.StringToInt(szNo)
                    If iNo > 0 Then
                        Dim arrTxtFiles As ArrayList = cUtilities.GetFiles(szFolderName, "*.txt", clsCompareFileInfo.eSortOrder.Name)
                        If arrTxtFiles IsNot Nothing AndAlso arrTxtFiles.Count > 0 Then
                            For Each FileName As String In arrTxtFiles
                                cUtilities.DeleteFile(FileName)
                            Next
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' The byte values are the frame's first byte and the prefix of queued file names, so
    ''' renumbering a member changes both what goes on the wire and how existing queued files are
    ''' read.
    ''' </summary>
    Public Enum eIRCJobTypes As Byte
        ''' <summary>
        ''' 0 also marks a queued file whose name gives no usable job, and SendFailedFiles deletes
        ''' such files.
        ''' </summary>
        eIRCNoJobSpecified = 0
        eIRCInit = 1
        eHelpCall = 2
        eIRCInitNoReply = 3
        eHelpCallAcknoledged = 4
        eHelpCallCancel = 5
        eGetTerminals = 7
        eIRCSetItemEnabledDisabled = 8
        eIRCSetPluStock = 9
        eIRCBackupHasBacomeMaster = 10
        eIRCBroadcastNextNo = 11
        eIRCSetExchRate = 12
        eIRCSetClerkDevice = 13
        eLocalRecache = 16
        eRemoteLogoffClerk = 17
        eReadBioTemplates = 18
        eSetFoodWaitingTime = 19
        eRefreshAfterFile = 20
        eReadBackgroundImages = 21
        eIRCSetClerkSettings = 23
        eFindTerminal = 24
        eBroadCastConfigChange = 25
        eStartCheckStockNetUpdates = 26
        eSetTALogonStatus = 27
        eSetKVCompleteItem = 28
        eIRCBroadcastTableTabSeqNo = 29
        eDisableTimedEvent = 30
        eEOD = 31
        eBroadCastMasterChange = 32
        eSendMessage = 33
        eRemovePosFromIRC = 34
        eGetVLans = 35
        eSetTableEnabledDisabled = 36
        eSetSessionNo = 37
        eSimulateTrans = 38
        eTrackUpdated = 39
        eKioskOrderUpdated = 40

    End Enum
    ''' <summary>
    ''' Carries no data; handlers read the results from the sender.
    ''' </summary>
    Public Class RunJobEventArgs
        Inherits EventArgs

    End Class

    ''' <summary>
    ''' Hands one accepted reply, together with its sender, to DataRecieved handlers.
    ''' </summary>
    Public Class UDPSenderEventArgs
        Inherits EventArgs

        Private m_objRemoteIpEndPoint As IPEndPoint
        Private m_objPacket As cUDPDataBuffer2

        Public ReadOnly Property RemoteEndPoint As IPEndPoint
            Get
                Return m_objRemoteIpEndPoint
            End Get
        End Property

        Public ReadOnly Property Packet As cUDPDataBuffer2
            Get
                Return m_objPacket
            End Get
        End Property

        Public Sub New(ByVal objRemoteIpEndPoint As IPEndPoint, ByVal objPacket As cUDPDataBuffer2)
            m_objRemoteIpEndPoint = objRemoteIpEndPoint
            m_objPacket = objPacket
        End Sub
    End Class

    ''' <summary>
    ''' Raised on whatever thread runs GetMultiReply, so when RunJobForTerminals runs on a thread,
    ''' handlers run on that worker.
    ''' </summary>
    Public Event DataRecieved(ByVal sender As Object, ByVal e As UDPSenderEventArgs)

    ''' <summary>
    ''' Opens and binds the UDP socket before the job fields are set, so every instance holds the
    ''' listen port until CloseSocket. By default it sends to port 11000 and listens on 12000.
    ''' </summary>
    Public Sub New(ByVal szAppPath As String, _
                        ByVal eIRCJob As eIRCJobTypes, _
                        ByVal szData As String, _
                        ByVal objThisEcr As cECRRec, _
                        ByVal bDontBroadcastUDP As Boolean, _
                        Optional ByVal lSendPort As Integer = 11000, _
                        Optional ByVal lListenPort As Integer = 12000)

        MyBase.New()

        m_objThisEcr = objThisEcr
        m_iPort = lSendPort
        m_iBindPort = lListenPort

        InitSocket()

        m_eJobCode = eIRCJob
        m_szData = szData
        m_lReplys = 0
        m_bDontBroadcastUDP = bDontBroadcastUDP
        m_szAppPath = szAppPath

    End Sub

    ''' <summary>
    ''' Joins the six fields with the character of code 2 between them and no trailing separator.
    ''' szData must not contain that character, or the field count seen by the reader shifts.
    ''' </summary>
    Public Shared Function FormatIRCSetClerkDeviceData(ByVal lClerk As Long, ByVal iMethod As Integer, _
                                                        szData As String, iTerminalRestriction As Integer, _
                                                        lLocationRestriction As Long, iPaymentRestrict As Integer) As String
        Return String.Empty & lClerk.ToString & ChrW(2) & _
        iMethod.ToString & ChrW(2) & _
        szData & ChrW(2) & _
        iTerminalRestriction.ToString & ChrW(2) & _
        lLocationRestriction.ToString & ChrW(2) & _
        iPaymentRestrict.ToString
    End Function

    ''' <summary>
    ''' Joins five fields the same way as FormatIRCSetClerkDeviceData.
    ''' </summary>
    Public Shared Function FormatSetClerkSettings(ByVal lSelectedClerk As Long, _
                                                    ByVal iOnlyAllowedOnEcr As Integer, _
                                                    ByVal iCashDrawer As Integer, _
                                                    ByVal lOnlyAllowedOnPosLocation As Long, _
                                                    ByVal iPaymentOnlyOnECR As Integer) As String
        Return String.Empty & lSelectedClerk & ChrW(2) & _
        iOnlyAllowedOnEcr & ChrW(2) & _
        iCashDrawer & ChrW(2) & _
        lOnlyAllowedOnPosLocation & ChrW(2) & _
        iPaymentOnlyOnECR
    End Function

    ''' <summary>
    ''' Builds fourteen fields, each ended by a line feed except the last. The two flags become 1 or
    ''' 0, but bResetDatabase is written as True or False. The Doubles use ToString, so their
    ''' decimal separator follows the current culture.
    ''' </summary>
    Public Shared Function FormatSetPLUStockData(ByVal eMode As Integer, ByVal lOffset As Long, ByVal dQtyToDeduct As Double, _
                                                    ByVal bEnablePluCountdown As Boolean, ByVal bPhohibitSaleBelowZero As Boolean, _
                                                    ByVal dPluCountDownQty As Double, _
                                                    ByVal eType As cPluStockRec.eNumCountDownType, _
                                                    ByVal iLastUpdatedDate_Day As Integer, _
                                                    ByVal iLastUpdatedDate_Month As Integer, _
                                                    ByVal iLastUpdatedDate_Year As Integer, _
                                                    ByVal iLastUpdatedDate_Hour As Integer, _
                                                    ByVal iLastUpdatedDate_Min As Integer, _
                                                    ByVal iLastUpdatedDate_Sec As Integer, _
                                                    ByVal bResetDatabase As Boolean) As String

        Dim szData As String = String.Empty

        ' The countdown type is sent as its integer value.
        Dim iType As Integer = CInt(eType)
        szData &= eMode & vbLf
        szData &= lOffset.ToString & vbLf
        szData &= dQtyToDeduct.ToString & vbLf
        If bEnablePluCountdown Then
            szData &= "1" & vbLf
        Else
            szData &= "0" & vbLf
        End If

        If bPhohibitSaleBelowZero Then
            szData &= "1" & vbLf
        Else
            szData &= "0" & vbLf
        End If


        szData &= dPluCountDownQty.ToString & vbLf      'Double, Because this qty also gets entered in as counting up
        szData &= iType & vbLf
        szData &= iLastUpdatedDate_Day & vbLf
        szData &= iLastUpdatedDate_Month & vbLf
        szData &= iLastUpdatedDate_Year & vbLf
        szData &= iLastUpdatedDate_Hour & vbLf
        szData &= iLastUpdatedDate_Min & vbLf
        szData &= iLastUpdatedDate_Sec & vbLf
        szData &= bResetDatabase

        Return szData

    End Function

    ''' <summary>
    ''' Payload for most job types and the text that LogForResend queues. The init, config-change,
    ''' terminal and VLAN jobs send this till's record or VLAN instead.
    ''' </summary>
    Public Property Data() As String
        Get
            Return m_szData
        End Get
        Set(ByVal Value As String)
            m_szData = Value
        End Set
    End Property

End Class
