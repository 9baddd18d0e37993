Option Strict On
Option Explicit On
Imports EposDatabase.EposCommon

Public Class cSimpleTCPSession

    ''' <summary>
    ''' Shared across every session: DoWork, DoWork2 and GetClientPacket all poll it, so setting it
    ''' through AbortSessions winds down all sessions at once rather than one.
    ''' </summary>
    Private Shared m_bEndSessions As Boolean
    Private m_objClient As cSimpleTCPClient = Nothing
    Private m_objDoWorkThread As System.Threading.Thread
    ''' <summary>
    ''' Managed ID of the worker thread, recorded at the start of DoWork or DoWork2 and carried in
    ''' every event's args. It stays 0 for any event raised before the worker thread runs.
    ''' </summary>
    Private m_lThreadID As Integer
    ''' <summary>
    ''' Picks the worker in Start. True keeps the session open for many packets (DoWork2); False
    ''' handles one packet and then closes (DoWork).
    ''' </summary>
    Private m_bLoopUntilDisconnect As Boolean
    Private Const FIELD_SEP As Char = Chr(4)
    'Events
    Public Event Status(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    ''' <summary>
    ''' Like Status, these events are raised from the session's worker thread, so handlers run there
    ''' and not on the thread that called Start.
    ''' </summary>
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event OnPacketsRecieved(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)


    Private m_iEndMarker As Byte = CByte(&HA)       'End Of Packet Marker ie &HA = Newline, &H1 = CTRL A, etc
    ''' <summary>
    ''' A start marker of 0 means there is none, and PacketComplete then takes the packet from byte
    ''' 0.
    ''' </summary>
    Private m_iStartMarker As Byte = CByte(&H0)      'Start Of Packet Marker ie &HA = Newline, &H1 = CTRL A, etc

    ''' <summary>
    ''' SendReply reads this when it waits for an ACK. GetClientPacket copies the current value at
    ''' each call, so a change takes effect from the next packet.
    ''' </summary>
    Public Property EndMarker() As Byte
        Get
            EndMarker = m_iEndMarker
        End Get
        Set(ByVal Value As Byte)
            m_iEndMarker = Value
        End Set
    End Property

    Public Property StartMarker() As Byte
        Get
            StartMarker = m_iStartMarker
        End Get
        Set(ByVal Value As Byte)
            m_iStartMarker = Value
        End Set
    End Property


    ''' <summary>
    ''' The markers passed here overwrite the EndMarker and StartMarker properties. The result is
    ''' False only if Thread.Start throws; in that case the worker never runs and no events are
    ''' raised.
    ''' </summary>
    Public Function Start(ByVal bLoopUntilDisconnect As Boolean, ByVal bEndMarker As Byte, ByVal bStartMarker As Byte) As Boolean

        m_bLoopUntilDisconnect = bLoopUntilDisconnect
        m_iEndMarker = bEndMarker
        m_iStartMarker = bStartMarker

        If (m_bLoopUntilDisconnect = True) Then
            m_objDoWorkThread = New Threading.Thread(AddressOf DoWork2)
        Else
            m_objDoWorkThread = New Threading.Thread(AddressOf DoWork)
        End If
        m_objDoWorkThread.Name = "TCPSession Start"

        Try
            m_objDoWorkThread.Start()
        Catch ex As Exception
            m_objDoWorkThread = Nothing
        End Try
        If (m_objDoWorkThread Is Nothing = False) Then
            Start = True
        Else
            Start = False
        End If

    End Function

    Public ReadOnly Property ClientIP() As String
        Get
            ClientIP = "0.0.0.0"
            If (m_objClient Is Nothing = False) Then
                Try
                    ClientIP = m_objClient.IPAddress
                Catch ex As Exception

                End Try
            End If
        End Get
    End Property

    ''' <summary>
    ''' Single-packet mode: waits in 60-second rounds for one complete packet, raises
    ''' OnPacketsRecieved, acknowledges with Chr(6) and closes. A round that ends without a packet
    ''' while the client is still connected just starts another round, so an idle client is held
    ''' until it disconnects or AbortSessions is set.
    ''' </summary>
    Private Sub DoWork()
        m_lThreadID = Threading.Thread.CurrentThread.ManagedThreadId
        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " & ClientIP, False, Nothing))
        Dim objPacketRes As cGetClientPacketResult
        Do Until m_bEndSessions = True
            objPacketRes = GetClientPacket(60)
            If (objPacketRes.PacketComplete = True) Then
                RaiseEvent OnPacketsRecieved(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, objPacketRes.DataString, False, objPacketRes.m_arrBytes))
                ' SendReply appends a line feed, so the client receives the bytes 6 and 10. The
                ' ACK goes out only after the event handlers return, and any ReplyData they set is
                ' not sent in this mode.
                SendReply(Chr(6), False)    'ACK
                Exit Do
            ElseIf (objPacketRes.m_bConnected = False) Then
                Exit Do
            End If
        Loop
        CloseConnection()

    End Sub

    ''' <summary>
    ''' Multi-packet mode: each complete packet goes to OnPacketsRecieved, and any ReplyData a
    ''' handler set is sent back. The loop ends on a "DISCONNECT" packet, a client disconnect or
    ''' AbortSessions, and always finishes in CloseConnection.
    ''' </summary>
    Private Sub DoWork2()
        m_lThreadID = Threading.Thread.CurrentThread.ManagedThreadId
        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " & ClientIP, False, Nothing))
        Dim objPacketRes As cGetClientPacketResult
        Dim bExit As Boolean = False
        Do While bExit = False
            objPacketRes = GetClientPacket(60)
            If (objPacketRes.PacketComplete = True) Then
                Dim objSvrArgs As New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, objPacketRes.DataString, False, objPacketRes.m_arrBytes)
                ' The whole packet text, with markers already stripped, must equal DISCONNECT.
                ' Such a packet ends the session without raising OnPacketsRecieved.
                If (objPacketRes.DataString = "DISCONNECT") Then
                    bExit = True
                Else
                    RaiseEvent OnPacketsRecieved(Me, objSvrArgs)
                    ' An empty ReplyData means nothing is sent back for this packet.
                    If (objSvrArgs.ReplyData.Length > 0) Then
                        SendReply(objSvrArgs.ReplyData, False)
                    End If
                End If
            End If
            ' These checks run after every GetClientPacket return, complete or not, so a round
            ' that timed out with the client still live simply loops.
            If (m_bEndSessions = True) Then bExit = True
            If (objPacketRes.m_bConnected = False) Then bExit = True
            If (bExit = True) Then Exit Do
        Loop
        CloseConnection()

    End Sub


    Private Sub CloseConnection()
        ' Raised before the client is closed so handlers still see the real ClientIP. After this,
        ' m_objClient is Nothing.
        RaiseEvent OnDisconnect(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Disconnect: " & ClientIP, False, Nothing))
        If (m_objClient Is Nothing = False) Then
            m_objClient.Close()
            m_objClient = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Appends a line feed whatever EndMarker is, and counts the send as good only when Send
    ''' reports exactly the string length. For example, "OK" becomes "OK" &amp; vbLf, so Send must
    ''' report 3. With bWaitForACK the method then reads one packet with a 60-second timeout and the
    ''' current markers, and returns True only if its Data is exactly Chr(6).
    ''' </summary>
    Public Function SendReply(ByVal szData As String, ByVal bWaitForACK As Boolean) As Boolean

        Dim lSent As Integer
        szData = szData & vbLf
        lSent = m_objClient.Send(szData)
        If (lSent = szData.Length) Then
            If (bWaitForACK = True) Then
                If (m_objClient.GetPacket(60, StartMarker, EndMarker).Data = Chr(6)) Then   'ACK
                    SendReply = True
                Else
                    SendReply = False
                End If
            Else
                SendReply = True
            End If
        Else
            ' szData.Length here already includes the appended line feed.
            RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "FAILED TO SEND " & szData.Length & " Bytes", True, Nothing))
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns zero once the client has been released.
    ''' </summary>
    Private ReadOnly Property BytesAvailable() As Integer
        Get
            BytesAvailable = 0
            If (m_objClient Is Nothing = False) Then
                BytesAvailable = m_objClient.Available
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any exception from the poll, including one raised because the client was released, reads as
    ''' not connected.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            IsConnected = False
            Try
                IsConnected = m_objClient.ConnectedWithPoll()
            Catch ex As Exception
                IsConnected = False
            Finally

            End Try

        End Get
    End Property

    ''' <summary>
    ''' Reads chunks from the client until the accumulated bytes form a complete packet according to
    ''' the markers. It returns early, with PacketComplete False, on disconnect, AbortSessions,
    ''' timeout or a Receive exception (which also sets m_bError). Exit Function still returns the
    ''' partly filled result because the function name holds it. The timer is re-armed on every
    ''' pass, so iTimeOutSecs limits the wait for each chunk, not for the whole packet.
    ''' </summary>
    Private Function GetClientPacket(ByVal iTimeOutSecs As Integer) As cGetClientPacketResult
        GetClientPacket = New cGetClientPacketResult
        GetClientPacket.EndMarker = m_iEndMarker
        GetClientPacket.StartMarker = m_iStartMarker
        Dim lBytes As Integer
        Dim objTimeOutTimer As New cWaitTimer(0)
        Dim lBytesTotal As Long = 0


        ' VB upper bound 1024, so the buffer holds 1025 bytes.
        Dim btIn(1024) As Byte
        GetClientPacket.DataString = String.Empty
        GetClientPacket.m_szError = String.Empty
        Do
            GetClientPacket.m_bConnected = IsConnected
            If (GetClientPacket.m_bConnected = False) Then
                RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (1)", True, Nothing))
                Exit Function
            End If
            objTimeOutTimer.TimeOutSeconds = iTimeOutSecs
            m_objClient.ReceiveTimeOut = 10
            lBytes = -1
            btIn.Initialize()
            ' Polls Available every 10 ms instead of blocking, so a disconnect or AbortSessions is
            ' noticed within about one sleep.
            Do While lBytes < 1 AndAlso objTimeOutTimer.TimerNowDue = False
                lBytes = m_objClient.Available
                If (lBytes >= 1) Then Exit Do

                GetClientPacket.m_bConnected = m_objClient.Connected
                If (GetClientPacket.m_bConnected = False) Then
                    RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (2)", True, Nothing))
                    Exit Function
                End If
                System.Threading.Thread.Sleep(10)
                If (m_bEndSessions = True) Then
                    RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Any Bytes - End Sessions", True, Nothing))
                    Exit Function
                End If
            Loop
            ' Still having no bytes here means the timer expired. lBytesTotal in the message shows
            ' how much of a partial packet had already arrived.
            If (lBytes < 1) Then
                RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & lBytesTotal, True, Nothing))
                Exit Function
            End If

            btIn.Initialize()
            Try
                lBytes = m_objClient.Receive(btIn)
            Catch ex As Exception
                lBytes = -1
                GetClientPacket.m_bError = True
                Exit Do
            End Try


            If (lBytes <> -1) Then
                lBytesTotal = lBytesTotal + lBytes
                ' Only the lBytes actually received are appended; the rest of btIn may still hold
                ' bytes from an earlier read.
                GetClientPacket.AddData(btIn, lBytes)

                If (GetClientPacket.PacketComplete = True) Then
                    ' Bytes past the end marker go back to the client as unread so they can start
                    ' the next packet. With no end marker m_arrRest is Nothing, and Nothing is
                    ' what gets stored.
                    m_objClient.m_arrUnread = GetClientPacket.m_arrRest
                    Exit Do
                End If
            End If
        Loop
        Return GetClientPacket
    End Function


    ''' <summary>
    ''' Accumulates one packet's bytes across Receive calls and decides through PacketComplete when
    ''' the markers enclose a whole packet. GetClientPacket makes a new instance per call, so marker
    ''' positions never carry over between packets.
    ''' </summary>
    Private Class cGetClientPacketResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_bConnected As Boolean

        Private m_szData As String
        Public m_arrBytes() As Byte
        Friend m_arrRest() As Byte  ' the bytes after the end marker, which belong to the next packet
        Public m_dValue As Double
        Public m_eTransType As eTransType
        Public m_bPromptForCashBack As Boolean
        Public m_bPromptForGratuity As Boolean
        Public m_dCashBackValue As Double
        Public m_bCustomerNotPresent As Boolean


        Public Enum eJobCode
            eNone = 0
            eSendTransaction = 1
            eGetReport
            eCancelTrans
            eDISCONNECT
        End Enum

        Public Enum eGetReportType
            eBanking
            eEod
            eXbal
            eZbal
        End Enum

        Public Enum eTransType


            Sale = 0
            refund = 1
            Void = 2
            Duplicate = 3
            CashAdvance = 4
            PWCB = 5
            PreAuth = 6
            Completion = 7
            VerifyCardHolder = 8
            VerifyAccount = 9
            Reversal = 10
            CancelCurrentTransaction = 11
        End Enum

        Public Enum eTerminalType
            Ingenico_CA_005 = 1
            Ingenico_CA_005_RemoteSettle = 2
            Ingenico_TLV_16 = 0
            Spire_EFT_16_1 = 3
        End Enum

        Private m_bPrintEnabled As Boolean = True
        Private m_bPacketComplete As Boolean
        Private m_szCurrencyCode As String = "826"
        Private m_dPwcbValue As Double
        Private m_szTemrminalID As String
        Private m_eTerminalType As eTerminalType
        Private m_szPortName As String
        Private m_eGetReportType As eGetReportType
        Private m_iEndMarker As Byte = CByte(&HA)       'End Of Packet Marker ie &HA = Newline, &H1 = CTRL A, etc
        Private m_iStartMarker As Byte = CByte(&H0)      'Start Of Packet Marker ie &HA = Newline, &H1 = CTRL A, etc
        ''' <summary>
        ''' -1 means not found yet. Positions are cached so that later PacketComplete calls do not
        ''' rescan for a marker already found.
        ''' </summary>
        Private m_iStartMarkerPos As Integer = -1
        Private m_iEndMarkerPos As Integer = -1

        Public Property EndMarker() As Byte
            Get
                EndMarker = m_iEndMarker
            End Get
            Set(ByVal Value As Byte)
                m_iEndMarker = Value
            End Set
        End Property

        Public Property StartMarker() As Byte
            Get
                StartMarker = m_iStartMarker
            End Get
            Set(ByVal Value As Byte)
                m_iStartMarker = Value
            End Set
        End Property

        Public Property DataString() As String
            Get
                If (m_szData Is Nothing) Then
                    Return String.Empty
                End If
                Return m_szData
            End Get
            Set(ByVal Value As String)
                m_szData = Value
            End Set
        End Property

        Public Property PrintEnabled() As Boolean
            Get
                PrintEnabled = m_bPrintEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_bPrintEnabled = Value
            End Set
        End Property

        Public Property PortName() As String
            Get
                If (m_szPortName Is Nothing) Then
                    Return String.Empty
                End If
                Return m_szPortName
            End Get
            Set(ByVal Value As String)
                m_szPortName = Value
            End Set
        End Property

        Public Property GetReportType() As eGetReportType
            Get
                GetReportType = m_eGetReportType
            End Get
            Set(ByVal Value As eGetReportType)
                m_eGetReportType = Value
            End Set
        End Property


        Public Property TemrminalID() As String
            Get
                If (m_szTemrminalID Is Nothing) Then
                    Return String.Empty
                End If
                Return m_szTemrminalID
            End Get
            Set(ByVal Value As String)
                m_szTemrminalID = Value
            End Set
        End Property


        Public Property TerminalType() As eTerminalType
            Get
                TerminalType = m_eTerminalType
            End Get
            Set(ByVal Value As eTerminalType)
                m_eTerminalType = Value
            End Set
        End Property

        Public Property PwcbValue() As Double
            Get
                PwcbValue = m_dPwcbValue
            End Get
            Set(ByVal Value As Double)
                m_dPwcbValue = Value
            End Set
        End Property

        Public Property CurrencyCode() As String
            Get
                If (m_szCurrencyCode Is Nothing) Then
                    Return String.Empty
                End If
                Return m_szCurrencyCode
            End Get
            Set(ByVal Value As String)
                m_szCurrencyCode = Value
            End Set
        End Property


        ''' <summary>
        ''' Only the first lBytesToAdd bytes of arrBytes are appended to the accumulated data.
        ''' </summary>
        Public Sub AddData(ByVal arrBytes As Byte(), ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
        End Sub

        ''' <summary>
        ''' This getter has side effects: it clears DataString, caches marker positions, and on
        ''' success fills DataString and m_arrRest. DataString therefore means something only after
        ''' this has returned True, and when a start marker is set but not yet seen, the end-marker
        ''' search is skipped and the result is False.
        ''' </summary>
        Public ReadOnly Property PacketComplete() As Boolean
            Get
                Dim i As Integer
                m_szData = String.Empty
                If (m_arrBytes Is Nothing) = False AndAlso (m_arrBytes.Length > 0) Then
                    If (m_iStartMarker > 0) Then
                        If (m_iStartMarkerPos = -1) Then
                            For i = 0 To m_arrBytes.Length - 1
                                If (m_arrBytes(i) = m_iStartMarker) Then
                                    m_iStartMarkerPos = i
                                    Exit For
                                End If
                            Next i
                        End If
                    Else
                        m_iStartMarkerPos = -1  ' no start marker: the packet starts at byte 0
                    End If

                    If (m_iEndMarker > 0) Then
                        ' A start marker must be found first; the end marker is searched for past it.
                        If (m_iEndMarkerPos = -1) AndAlso (m_iStartMarker = 0 OrElse m_iStartMarkerPos <> -1) Then
                            ' With no start marker the position is -1, so the scan starts at byte
                            ' 0.
                            For i = m_iStartMarkerPos + 1 To m_arrBytes.Length - 1
                                If (m_arrBytes(i) = m_iEndMarker) Then
                                    m_iEndMarkerPos = i
                                    Exit For
                                End If
                            Next i
                        End If
                    Else
                        ' When the end marker is 0 this position is only a placeholder; the branch
                        ' below does not use it.
                        m_iEndMarkerPos = 0
                    End If

                    If (m_iEndMarker > 0) Then
                        'Getting EOF to complete the packet
                        If (m_iEndMarkerPos < 0) Then
                            Return False
                        Else
                            'We have an EndOfpacket marker
                            Dim lPacketLen As Integer = m_iEndMarkerPos - 1 - (m_iStartMarkerPos + 1) 'Allow space for Start and End MarkerChar
                            ' With no start marker and bytes "A","B",10,"C": start is -1 and end
                            ' is 2, so the value is 2-1-0=1 and a 2-byte array receives "AB". With
                            ' start marker 2 and bytes 2,"A","B",10 it is 3-1-1=1, giving the same
                            ' "AB". An end marker straight after the start gives -1, an empty
                            ' array and an empty DataString.
                            Dim arrBytes(lPacketLen) As Byte
                            System.Array.Copy(m_arrBytes, m_iStartMarkerPos + 1, arrBytes, 0, lPacketLen + 1)
                            m_szData = ConvertByteArrayToString(arrBytes)
                            m_arrRest = cSimpleTCPClient.BytesAfter(m_arrBytes, m_iEndMarkerPos)
                            Return True
                        End If
                    Else
                        'No end marker: whatever has arrived is the packet
                        m_szData = ConvertByteArrayToString(m_arrBytes)
                        Return True
                    End If
                End If
                PacketComplete = False
            End Get
        End Property

        Private Function ConvertByteArrayToString(ByVal b() As Byte) As String
            If (b Is Nothing) = False Then
                ' Code page 858 is single-byte, so each byte becomes one character and the string
                ' length equals the byte count.
                Return System.Text.Encoding.GetEncoding(858).GetString(b, 0, b.Length)
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Grows arrMain in place (it is ByRef) with ReDim Preserve and copies the new bytes after
        ''' the old ones. For example, 3 existing bytes plus 5 gives upper bound 7, with the copy
        ''' starting at index 3. When arrMain is Nothing, lOrigLen stays 0 and a fresh array of
        ''' exactly lBytesToAdd bytes is made.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
            Dim lOrigLen As Long
            If (arrMain Is Nothing) = False Then
                lOrigLen = arrMain.Length
                ReDim Preserve arrMain(CInt(lOrigLen + lBytesToAdd - 1))
            Else
                ReDim arrMain(CInt(lBytesToAdd - 1))
            End If
            System.Array.Copy(arrToAdd, 0, arrMain, lOrigLen, lBytesToAdd)
        End Sub

    End Class

    ' Properties.
    Public Shared Property AbortSessions() As Boolean
        Get
            ' Shared: True stops every running session at its next check. Sessions started later
            ' also end at once, until this is set back to False.
            AbortSessions = m_bEndSessions
        End Get
        Set(ByVal Value As Boolean)
            m_bEndSessions = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the client. Nothing is read from it until Start launches the worker thread.
    ''' </summary>
    Public Sub New(ByVal objClient As cSimpleTCPClient)
        m_objClient = objClient
    End Sub


End Class
