' Wraps a TcpClient with a timed connect, marker-framed packet reading and an optional background
' listener that raises events. Connect starts BeginConnect and blocks on an AutoResetEvent that
' the completion callback sets, giving up after m_iConnectTimeoutSeconds. GetPacket polls
' Available, pulls chunks through Receive into a cGetPacketResult, and asks its PacketComplete
' after every chunk whether a framed packet is present. Bytes read past a packet's end marker go
' to m_arrUnread, which Available counts and Receive hands out before the socket, so the next
' GetPacket sees them first. StartListening runs DoWork on its own thread, calling GetPacket in a
' loop and raising OnRecieveData per packet until Close clears m_bListening.
Imports System.Text
Imports System.Threading
Imports System.Net.Sockets

''' <summary>
''' Holds one TcpClient at a time; Connect swaps in a new one when the current one's Client socket
''' is Nothing, as after Close, so a closed instance can be connected again.
''' </summary>
Public Class cSimpleTCPClient

    Private m_objTCPClient As System.Net.Sockets.TcpClient

    ''' <summary>
    ''' True from StartListening until Close; DoWork loops on it, and while it is set Receive raises
    ''' no per-chunk OnRecieveData, leaving DoWork to raise one per packet.
    ''' </summary>
    Private m_bListening As Boolean

    ' Bytes read past the end marker of the last packet; Receive hands them out before the socket's.
    Friend m_arrUnread() As Byte

    ''' <summary>
    ''' RaiseEvent runs the handlers on the thread that raised it, so packets read by the listener
    ''' are reported on the DoWork thread, not the thread that called StartListening.
    ''' </summary>
    Public Event OnSendData(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)

    Public Event OnRecieveData(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)

    Public Event OnDisconnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)

    Public Event OnConnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)

    ''' <summary>
    ''' Milliseconds when pushed to TcpClient.ReceiveTimeout, but DoWork also passes this value to
    ''' GetPacket as its timeout; GetPacket sets the property to 10, so DoWork's first call passes
    ''' 30 and later calls pass 10.
    ''' </summary>
    Private m_iReceiveTimeout As Integer = 30

    ''' <summary>
    ''' Set by Connect when its wait gives up, so a late connect callback does not Set the wait
    ''' handle; cleared at the start of each Connect.
    ''' </summary>
    Private m_bTimeout As Boolean

    ''' <summary>
    ''' Stored before the connect attempt, so it holds the port of the last call whether or not
    ''' connecting succeeded.
    ''' </summary>
    Private m_lPortNo As Long = 0

    ''' <summary>
    ''' When True, GetPacket also checks ConnectedWithPoll before each read, catching a peer close
    ''' that Socket.Connected does not yet show.
    ''' </summary>
    Private m_bCheckConnectedWithPoll As Boolean

    Public Property CheckConnectedWithPoll As Boolean
        Get
            Return m_bCheckConnectedWithPoll
        End Get
        Set(ByVal value As Boolean)
            m_bCheckConnectedWithPoll = value
        End Set
    End Property

    ''' <summary>
    ''' Wraps a client created elsewhere and applies the 30 ms receive timeout to it.
    ''' </summary>
    Public Sub New(ByVal objClient As System.Net.Sockets.TcpClient)
        MyBase.new()
        m_objTCPClient = objClient
        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
    End Sub

    ''' <summary>
    ''' Starts with an unconnected TcpClient; Connect must succeed before Send or Receive can use
    ''' its socket.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        m_objTCPClient = New System.Net.Sockets.TcpClient
        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
    End Sub

    Public ReadOnly Property IPAddress() As String
        Get
            Dim szIP As String

            szIP = "0.0.0.0"
            If m_objTCPClient IsNot Nothing Then
                If m_objTCPClient.Client IsNot Nothing Then
                    Try
                        szIP = m_objTCPClient.Client.RemoteEndPoint.ToString()
                    Catch ex As Exception
                    End Try
                End If
            End If

            Return szIP
        End Get
    End Property

    ''' <summary>
    ''' m_szError can be filled while m_bError stays False, when only closing the wait handle
    ''' failed, so success must be judged by m_bError.
    ''' </summary>
    Public Class ConnectResult
        Public m_bError As Boolean
        Public m_szError As String
        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Multiplied by 1000 for WaitOne's milliseconds, so the default 5 gives a 5000 ms limit.
    ''' </summary>
    Private m_iConnectTimeoutSeconds As Integer = 5
    ''' <summary>
    ''' Created per Connect call and closed and cleared before Connect returns; the completion
    ''' callback Sets it to release the waiting Connect.
    ''' </summary>
    Private m_objWaitHandle As Threading.AutoResetEvent

    ''' <summary>
    ''' Blocks the caller until the connect finishes or the limit passes. Success raises OnConnect;
    ''' every error path ends in Close, which raises OnDisconnect.
    ''' </summary>
    Public Function Connect(ByVal szIPAddress As String, ByVal iPort As Integer) As ConnectResult

        Dim objSocketAsyncConnectResult As IAsyncResult = Nothing
        Dim objIPEnd As System.Net.IPEndPoint = Nothing
        Dim objResult As New ConnectResult

        ' Cleared before BeginConnect, so the callback of this attempt is allowed to Set the
        ' handle.
        m_bTimeout = False

        m_lPortNo = iPort

        If m_objWaitHandle Is Nothing Then
            m_objWaitHandle = New Threading.AutoResetEvent(False)
        End If

        ' A client whose socket is Nothing cannot connect again, so a fresh TcpClient with the
        ' same receive timeout replaces it.
        If m_objTCPClient.Client Is Nothing Then
            'Possible timeout object corrupting itself
            m_objTCPClient.Close()
            m_objTCPClient = Nothing

            m_objTCPClient = New System.Net.Sockets.TcpClient
            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
        End If

        If m_objTCPClient.Client IsNot Nothing Then
            Try
                ' IPAddress.Parse takes only numeric addresses, so a host name fails here and no
                ' connect is attempted.
                objIPEnd = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(szIPAddress), iPort)
            Catch ex As Exception
                objIPEnd = Nothing
                objResult.m_bError = True
                objResult.m_szError = "Failed To Parse IP: " & ex.Message
            End Try

            If objIPEnd IsNot Nothing Then
                Try
                    ' The socket itself is passed as the async state so the callback can call
                    ' EndConnect on it.
                    objSocketAsyncConnectResult = m_objTCPClient.Client.BeginConnect(objIPEnd, AddressOf ConnectCompletedWithTimeout, m_objTCPClient.Client)
                Catch ex As Exception
                    objResult.m_bError = True
                    objResult.m_szError = "BeginConnect Error: " & ex.Message
                End Try

                If objSocketAsyncConnectResult IsNot Nothing Then
                    Try
                        ' WaitOne returns False if the callback has not Set the handle within 5000
                        ' ms; that False becomes the error flag.
                        objResult.m_bError = Not m_objWaitHandle.WaitOne(m_iConnectTimeoutSeconds * 1000, False)
                    Catch ex As Exception
                        objResult.m_bError = True
                        objResult.m_szError = "WaitOne Error: " & ex.Message

                    End Try

                    If Not objResult.m_bError Then
                        Thread.Sleep(20)
                    Else
                        objResult.m_szError = "TimeOut Waiting For Connecton"
                        ' Marks the attempt as timed out so a callback arriving later skips Set.
                        m_bTimeout = True
                    End If
                End If
            End If
        End If

        ' The handle is closed on every path and set to Nothing, so the next Connect builds a new
        ' one.
        If m_objWaitHandle IsNot Nothing Then
            Try
                m_objWaitHandle.Close()
            Catch ex As Exception
                objResult.m_szError = "CloseHandle Error: " & ex.Message
            End Try
            m_objWaitHandle = Nothing
        End If

        ' A signalled wait only means the attempt ended; the callback swallows EndConnect errors,
        ' so Socket.Connected decides between OnConnect and a failure message.
        If Not objResult.m_bError Then
            If m_objTCPClient IsNot Nothing AndAlso m_objTCPClient.Client IsNot Nothing Then
                If m_objTCPClient.Client.Connected Then
                    RaiseEvent OnConnect(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, szIPAddress, "Connected", False, Nothing))
                Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Connect To " & szIPAddress & ":" & iPort
                End If
            End If
        Else
            ' Close also raises OnDisconnect here, even though no connection was made.
            Me.Close()
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Runs on another thread when BeginConnect finishes, whether it succeeded or failed; its only
    ''' effect on Connect is releasing the wait, and Connect reads the outcome itself.
    ''' </summary>
    Protected Sub ConnectCompletedWithTimeout(ByVal objAsyncResult As IAsyncResult)
        Dim bConn As Boolean = False

        Try
            Dim objSocket As Socket = CType(objAsyncResult.AsyncState, Socket)
            If objSocket IsNot Nothing Then
                'I HAVE NO IDEA WHY BUT WE NEED THIS EMPTY TRY CATCH OR IT CAUSES 
                'THE SOCKET TO BLOCK IN ANOTHER THREAD****

                Try
                    ' Complete the BeginConnect() request
                    objSocket.EndConnect(objAsyncResult)
                Catch excp As Exception
                End Try

                Try
                    bConn = objSocket.Connected
                Catch excp As Exception

                End Try
            End If

        Catch ex As Exception
            'Already timedout - the socket might be closed soon
        End Try

        'Release the blocking Connect() call
        If Not m_bTimeout Then
            ' Skipped once Connect has timed out; the Try also absorbs a handle that Connect has
            ' already closed or cleared.
            Try
                m_objWaitHandle.Set()
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Port from the last Connect call, set even when that call failed.
    ''' </summary>
    Public ReadOnly Property PortNo() As Long
        Get
            Return m_lPortNo
        End Get
    End Property

    ''' <summary>
    ''' eNone means a complete packet was found; eTimeOut covers both no data in time and an
    ''' exception thrown by Receive.
    ''' </summary>
    Public Enum eErrorCode
        eNone
        eTimeOut
        eDisconnected
    End Enum

    ''' <summary>
    ''' Accumulates raw bytes for one GetPacket call and finds the framed packet in them. Marker
    ''' positions persist between PacketComplete calls, so one instance serves one packet only.
    ''' </summary>
    Public Class cGetPacketResult

        Public m_eErrorCode As eErrorCode

        ''' <summary>
        ''' Packet text once PacketComplete succeeds; PacketComplete resets it on every call, and
        ''' DataNoCR may trim it in place.
        ''' </summary>
        Public m_szData As String = String.Empty

        Public ReadOnly Property ErrorMessage() As String
            Get
                Select Case m_eErrorCode
                    Case eErrorCode.eDisconnected : Return "Disconnected"
                    Case eErrorCode.eTimeOut : Return "TimeOut"
                    Case eErrorCode.eNone : Return ""
                    Case Else
                        Return "Unknown Error"
                End Select
            End Get

        End Property

        ''' <summary>
        ''' Byte 10 (line feed) by default; 0 means no end marker, and then PacketComplete never
        ''' reports a complete packet.
        ''' </summary>
        Private m_iEndMarker As Byte = 10

        Public Property EndMarker() As Byte
            Get
                Return m_iEndMarker
            End Get
            Set(ByVal value As Byte)
                m_iEndMarker = value
            End Set
        End Property

        ''' <summary>
        ''' 0 means no start marker, and the packet then starts at index 0 of the buffer.
        ''' </summary>
        Private m_iStartMarker As Byte = 0

        Public Property StartMarker() As Byte
            Get
                Return m_iStartMarker
            End Get
            Set(ByVal value As Byte)
                m_iStartMarker = value
            End Set
        End Property

        ''' <summary>
        ''' Positions index the whole accumulated buffer, not the latest chunk.
        ''' </summary>
        Private m_iStartMarkerPos As Integer = -1
        Private m_iEndMarkerPos As Integer = -1

        ''' <summary>
        ''' Fields are split on character code 4 and numbered from 1. Example: Data "A" &amp; Chr(4)
        ''' &amp; "B" gives field 1 "A" and field 2 "B", while 0 or 3 hit the caught index error and
        ''' give an empty string.
        ''' </summary>
        Default ReadOnly Property ReplyString(ByVal iField As Integer) As String
            Get
                Dim arrFields() As String
                Dim sz As String = String.Empty

                arrFields = Me.Data.Split(Chr(4))

                Try
                    sz = arrFields(iField - 1)
                Catch ex As Exception
                    sz = String.Empty
                End Try

                Return sz
            End Get
        End Property

        ''' <summary>
        ''' CDbl follows the current culture; an empty or non-numeric field yields 0.0, so 0.0
        ''' cannot tell a real zero from a missing field.
        ''' </summary>
        ReadOnly Property ReplyDouble(ByVal iField As Integer) As Double
            Get
                Dim dbl As Double = 0.0

                Try
                    dbl = CDbl(Me.ReplyString(iField))
                Catch ex As Exception
                    dbl = 0.0
                End Try

                Return dbl
            End Get
        End Property

        ''' <summary>
        ''' Removes one trailing character code 13 by rewriting m_szData, so Data returns the
        ''' trimmed text afterwards too. A one-character value is left as is, so a lone CR stays.
        ''' </summary>
        ReadOnly Property DataNoCR() As String
            Get
                If m_szData IsNot Nothing Then
                    If m_szData.Length > 1 Then
                        If m_szData.EndsWith(Chr(13)) Then
                            m_szData = Mid(m_szData, 1, m_szData.Length - 1)
                        End If
                    End If
                    Return m_szData
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Never Nothing; while a framed packet is incomplete it is empty, because PacketComplete
        ''' clears m_szData and sets it only on success.
        ''' </summary>
        ReadOnly Property Data() As String
            Get
                If m_szData IsNot Nothing Then
                    Return m_szData
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        ''' <summary>
        ''' Every byte received for this packet so far, including any before the start marker and
        ''' after the end marker.
        ''' </summary>
        Private m_arrBytes() As Byte

        ' The bytes after the end marker, which belong to the next packet.
        Friend m_arrRest() As Byte

        ''' <summary>
        ''' Only the first lBytesToAdd bytes are appended, so the unused tail of a reused receive
        ''' buffer never enters the packet.
        ''' </summary>
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
        End Sub

        ''' <summary>
        ''' Returns True once an end marker follows the start marker, or follows index 0 when there
        ''' is none. It then sets Data to the bytes strictly between the markers, RawData to the
        ''' whole buffer and m_arrRest to the bytes after the end marker.
        ''' </summary>
        ReadOnly Property PacketComplete() As Boolean
            Get
                'LOOK FOR START MARKER

                m_szData = String.Empty

                ' With no bytes yet, Data stays empty and the result is False.
                If m_arrBytes IsNot Nothing AndAlso m_arrBytes.Length > 0 Then

                    'NOTE: Start / End markers of 0 denote NO MARKER
                    If m_iStartMarker > 0 Then
                        ' Marker positions are kept between calls. -1 means not yet found. The
                        ' start search runs from index 0 of the whole accumulated buffer.
                        If m_iStartMarkerPos = -1 Then
                            For i As Integer = 0 To m_arrBytes.Length - 1
                                If m_arrBytes(i) = m_iStartMarker Then
                                    m_iStartMarkerPos = i
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        'No start marker - the packet starts at pos 0
                        m_iStartMarkerPos = -1
                    End If

                    If m_iEndMarker > 0 Then
                        ' The end marker is searched for only once the start marker is found, and
                        ' only past it, so bytes before the start marker never make a packet.
                        If m_iEndMarkerPos = -1 AndAlso (m_iStartMarker = 0 OrElse m_iStartMarkerPos <> -1) Then
                            ' With no start marker m_iStartMarkerPos is -1, so this scan begins at
                            ' index 0; until the end marker is found, each call rescans from the
                            ' same place.
                            For i As Integer = m_iStartMarkerPos + 1 To m_arrBytes.Length - 1
                                If m_arrBytes(i) = Me.m_iEndMarker Then
                                    m_iEndMarkerPos = i
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        'No end marker - consider found at pos 0
                        m_iEndMarkerPos = 0
                    End If

                    'If we have found an end marker
                    If m_iEndMarker > 0 Then
                        ' An end marker at index 0 completes an empty packet.
                        If m_iEndMarkerPos >= 0 Then

                            'If we have been told to use a start marker
                            'Then m_iStartMarkerPos must be > 0
                            'OTHERWISE, the start marker and end marker may be the same thing (usually used with text)

                            Dim iStartPos As Integer
                            Dim arrSub() As Byte

                            If m_iStartMarker > 0 Then
                                iStartPos = m_iStartMarkerPos + 1
                            Else
                                iStartPos = 0
                            End If

                            ' Example with no start marker: "ABC" then byte 10 puts the end at 3,
                            ' iStartPos 0, iLen 2, so arrSub holds the 3 bytes "ABC". With a start
                            ' marker at 0 and the end at 3, iStartPos is 1, iLen 1 and the packet
                            ' is the 2 bytes between. An end at index 0 gives iLen -1, and ReDim
                            ' makes a zero-length array.
                            Dim iLen As Integer = (m_iEndMarkerPos - 1) - iStartPos
                            ReDim arrSub(iLen)

                            Array.Copy(m_arrBytes, iStartPos, arrSub, 0, iLen + 1)

                            m_szData = ConvertByteArrayToString(arrSub)
                            ' RawData keeps the whole buffer, markers and any following bytes
                            ' included.
                            _szRawData = ConvertByteArrayToString(m_arrBytes)
                            ' Bytes past the end marker belong to the next packet; GetPacket moves
                            ' them to m_arrUnread.
                            m_arrRest = BytesAfter(m_arrBytes, m_iEndMarkerPos)
                            Return True
                        End If

                    Else
                        ' With no end marker the whole buffer is exposed as Data and RawData but
                        ' the result stays False, so a caller looping on PacketComplete keeps
                        ' reading until it stops on timeout or disconnect.
                        m_szData = ConvertByteArrayToString(m_arrBytes)
                        _szRawData = ConvertByteArrayToString(m_arrBytes)
                    End If
                End If

                Return False

            End Get
        End Property

        Private _szRawData As String = String.Empty
        Public Property RawData() As String
            Get
                Return _szRawData
            End Get
            Set(ByVal value As String)
                _szRawData = value
            End Set
        End Property

        ''' <summary>
        ''' Packet text is decoded with code page 858, while Send and Receive's event text use
        ''' Encoding.Default, so the two agree only where both encodings map a byte the same way.
        ''' </summary>
        Private Function ConvertByteArrayToString(ByVal b() As Byte) As String
            If b IsNot Nothing Then
                Return System.Text.Encoding.GetEncoding(858).GetString(b, 0, b.Length)
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' Grows arrMain with ReDim Preserve, which copies the whole array on each chunk, then
        ''' places the new bytes after the old. Example: 1025 bytes then 300 gives upper bound 1324,
        ''' the second chunk starting at index 1025.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
            Dim lOrigLen As Long
            If arrMain IsNot Nothing Then
                lOrigLen = arrMain.Length
                ReDim Preserve arrMain(lOrigLen + lBytesToAdd - 1)
            Else
                lOrigLen = 0
                ReDim arrMain(lBytesToAdd - 1)
            End If
            Array.Copy(arrToAdd, 0, arrMain, lOrigLen, lBytesToAdd)
        End Sub

    End Class

    ''' <summary>
    ''' Reads until one framed packet is complete, the peer is seen as gone, or no bytes arrive in
    ''' time. A marker argument of 0 keeps the result's default, so 0 for the end marker still means
    ''' byte 10, not no marker.
    ''' </summary>
    Public Function GetPacket(ByVal iTimeOutSecs As Integer, ByVal bStartMarker As Byte, ByVal bEndMarker As Byte) As cGetPacketResult
        Dim rPacketResult As New cGetPacketResult
        Dim iBytesRcv As Integer
        Dim objTimer As New cWaitTimer(0)
        Dim lTotalBytes As Long = 0
        ' Upper bound 1024, so each Receive can return up to 1025 bytes.
        Dim arrBuffer(1024) As Byte

        If bStartMarker > 0 Then
            rPacketResult.StartMarker = bStartMarker
        End If

        If bEndMarker > 0 Then
            rPacketResult.EndMarker = bEndMarker
        End If

        rPacketResult.m_szData = String.Empty
        rPacketResult.RawData = String.Empty

        Do
            If Not Me.Connected Then
                rPacketResult.m_eErrorCode = eErrorCode.eDisconnected
                Return rPacketResult
            End If

            ' Optional extra check, since Connected only reflects the socket's last operation.
            If Me.CheckConnectedWithPoll AndAlso Not Me.ConnectedWithPoll() Then
                rPacketResult.m_eErrorCode = eErrorCode.eDisconnected
                Return rPacketResult
            End If

            objTimer.TimeOutSeconds = iTimeOutSecs
            arrBuffer.Initialize()
            iBytesRcv = -1
            ' Goes through the property, so it also changes m_iReceiveTimeout, which DoWork passes
            ' back in as the timeout.
            Me.ReceiveTimeOut = 10

            ' Polls Available every 10 ms; leftover bytes in m_arrUnread count as available, so a
            ' packet left from the last call is read at once.
            Do While iBytesRcv < 1 AndAlso Not objTimer.TimerNowDue
                iBytesRcv = Me.Available
                If iBytesRcv >= 1 Then
                    Exit Do
                End If

                If Not Me.Connected Then
                    rPacketResult.m_eErrorCode = eErrorCode.eDisconnected
                    Return rPacketResult
                End If

                Thread.Sleep(10)
            Loop

            ' Bytes already gathered stay only in this result and are not offered to the next
            ' call.
            If iBytesRcv < 1 Then
                rPacketResult.m_eErrorCode = eErrorCode.eTimeOut
                Return rPacketResult
            End If

            arrBuffer.Initialize()

            Try
                ' Receive serves m_arrUnread before the socket; its own socket errors come back as
                ' -1, which adds nothing and loops again.
                iBytesRcv = Me.Receive(arrBuffer)
            Catch ex As Exception
                iBytesRcv = -1
                rPacketResult.m_eErrorCode = eErrorCode.eTimeOut
                Exit Do
            End Try

            If iBytesRcv <> -1 Then
                lTotalBytes += iBytesRcv
                rPacketResult.AddData(arrBuffer, iBytesRcv)
                If rPacketResult.PacketComplete Then
                    ' m_arrRest is Nothing when the end marker was the last byte read, which
                    ' clears m_arrUnread.
                    m_arrUnread = rPacketResult.m_arrRest
                    Exit Do
                End If
            End If
        Loop

        Return rPacketResult

    End Function

    ''' <summary>
    ''' Polls for read with a 1000 microsecond (1 ms) limit: readable with nothing available means
    ''' the peer closed; readable with data, or not readable, means still connected. Available
    ''' includes m_arrUnread, so leftover bytes count as data here. A missing client, an unconnected
    ''' TcpClient or any exception gives False.
    ''' </summary>
    Public Function ConnectedWithPoll() As Boolean
        Dim bConnected As Boolean = False
        Dim bNoneAvailable As Boolean

        Try
            If m_objTCPClient IsNot Nothing Then
                If m_objTCPClient.Client IsNot Nothing Then
                    If m_objTCPClient.Connected Then
                        Dim bReadable As Boolean = m_objTCPClient.Client.Poll(1000, SelectMode.SelectRead)
                        bNoneAvailable = (Me.Available = 0)
                        If bReadable Then
                            If bNoneAvailable = True Then
                                bConnected = False
                            Else
                                ' it's closed OR there is data
                                bConnected = True
                            End If
                        Else
                            bConnected = True
                        End If

                        'Poll(aValue As Integer, aMode As System.Net.Sockets.SelectMode) As Boolean)
                        'Determines the status of the Socket using a Time-out.
                        'Value Type: System.Int32
                        'The time-out value, in microseconds. A -1 value indicates an infinite time-out.

                        'aMode	Type: System.Net.Sockets.SelectMode
                        'One of the SelectMode values.

                        '	Return Value

                        'Type: System.Boolean
                        '		If SelectMode.SelectRead is passed for the aMode parameter, Poll returns true if the Socket has been closed, or if data is available for reading; otherwise, false is returned.
                        '		If SelectMode.SelectWrite is passed for the aMode parameter, Poll returns true if the connection is closed, or if the Socket can send data; otherwise, false is returned.
                        '		If SelectMode.SelectError is passed for the aMode parameter, Poll returns true if the connection is closed, or if the Socket has an error pending; otherwise, false is returned.
                        '		For all other cases, true is returned.

                        'Remarks

                        'The time-out value parameter is specified in microseconds. This value is negative if the time-out is an infinite one.

                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

        If bConnected = False Then
            ' Yields the rest of the time slice before reporting the connection as lost.
            Thread.Sleep(0)
        End If


        Return bConnected

    End Function

    ''' <summary>
    ''' Socket.Connected reports the state as of the last send or receive, so a peer close may only
    ''' show after a later operation or ConnectedWithPoll.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Dim bConn As Boolean = False
            Try
                If m_objTCPClient IsNot Nothing AndAlso m_objTCPClient.Client IsNot Nothing Then
                    bConn = m_objTCPClient.Client.Connected
                End If
            Catch ex As Exception
                bConn = False
            End Try
            Return bConn
        End Get
    End Property

    ''' <summary>
    ''' Encoding.Default depends on the runtime and system, unlike the fixed code page used to
    ''' decode packets.
    ''' </summary>
    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(stringToConvert)
    End Function

    ''' <summary>
    ''' Raises OnSendData before sending, and again with True as its fourth argument if Socket.Send
    ''' throws; returns the bytes sent or -1. No end marker is appended, so szData must carry its
    ''' own terminator if the peer needs one.
    ''' </summary>
    Public Function Send(ByVal szData As String) As Integer
        Dim bytes() As Byte = ConvertStringToByteArray(szData)
        Dim iBytesSent As Integer
        RaiseEvent OnSendData(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Sending: " & szData, False, Nothing))

        Try
            iBytesSent = m_objTCPClient.Client.Send(bytes, 0, bytes.Length, SocketFlags.None)
        Catch ex As Exception
            iBytesSent = -1
            RaiseEvent OnSendData(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Failed To Send: " & szData & " Ex: " & ex.Message, True, Nothing))
        End Try

        Return iBytesSent

    End Function

    ''' <summary>
    ''' Client-level markers used by SendAndGetReply and DoWork, with the same defaults as
    ''' cGetPacketResult's: 10 for the end and 0 for no start. Setting the end marker to 0 here
    ''' still yields 10, as GetPacket keeps the result's default.
    ''' </summary>
    Private m_iEndMarker As Byte = 10

    Public Property EndMarker As Byte
        Get
            Return m_iEndMarker
        End Get
        Set(ByVal value As Byte)
            m_iEndMarker = value
        End Set
    End Property

    Private m_iStartMarker As Byte = 0

    Public Property StartMarker As Byte
        Get
            Return m_iStartMarker
        End Get
        Set(ByVal value As Byte)
            m_iStartMarker = value
        End Set
    End Property

    ''' <summary>
    ''' The reply wait runs even when Send returned -1, and Send's result is not passed back;
    ''' iTimeout goes to GetPacket as its timeout.
    ''' </summary>
    Public Function SendAndGetReply(ByVal szData As String, ByVal iTimeout As Integer) As cGetPacketResult
        Me.Send(szData)
        Return Me.GetPacket(iTimeout, Me.StartMarker, Me.EndMarker)

    End Function

    ''' <summary>
    ''' Applied to the TcpClient only when the value changes; if that assignment throws, the new
    ''' value is still kept in m_iReceiveTimeout.
    ''' </summary>
    Public Property ReceiveTimeOut As Integer
        Get
            Return m_iReceiveTimeout
        End Get
        Set(ByVal value As Integer)
            If m_iReceiveTimeout <> value Then
                m_iReceiveTimeout = value
                If m_objTCPClient IsNot Nothing Then
                    Try
                        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
                    Catch ex As Exception
                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns the count of bytes placed at the start of bytes: 0 from the socket when the peer
    ''' closed, or -1 on a socket error.
    ''' </summary>
    Public Function Receive(ByRef bytes() As Byte) As Integer
        Dim szData As String
        Dim BytesRcv As Integer

        If m_arrUnread IsNot Nothing Then
            ' Bytes left past the last packet's end marker come first; their event was raised
            ' when they were read.
            BytesRcv = Math.Min(m_arrUnread.Length, bytes.Length)
            Array.Copy(m_arrUnread, bytes, BytesRcv)
            ' Example: 2000 unread bytes into a 1025-byte buffer copy 1025, and BytesAfter at
            ' index 1024 keeps the last 975; 5 unread bytes copy 5, and BytesAfter at index 4
            ' returns Nothing.
            m_arrUnread = BytesAfter(m_arrUnread, BytesRcv - 1)
            Return BytesRcv
        End If

        Try
            BytesRcv = m_objTCPClient.Client.Receive(bytes, 0, bytes.Length, SocketFlags.None)
        Catch ex As Exception
            BytesRcv = -1
        End Try

        ' While listening, DoWork raises OnRecieveData once per packet instead.
        If BytesRcv > 0 AndAlso Not m_bListening Then
            ' The event text uses Encoding.Default, and the whole buffer is passed along, of which
            ' only the first BytesRcv bytes come from this read.
            szData = Encoding.Default.GetString(bytes, 0, BytesRcv)
            RaiseEvent OnRecieveData(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Recv: " & szData, False, bytes))
        End If

        Return BytesRcv

    End Function

    ''' <summary>
    ''' Socket bytes waiting plus leftover bytes in m_arrUnread; the socket part is 0 when there is
    ''' no socket or reading it throws.
    ''' </summary>
    Public ReadOnly Property Available() As Integer
        Get
            Dim iAvailable As Integer = 0
            If m_objTCPClient IsNot Nothing Then
                If m_objTCPClient.Client IsNot Nothing Then
                    Try
                        iAvailable = m_objTCPClient.Client.Available
                    Catch ex As Exception
                        iAvailable = 0
                    End Try
                End If
            End If
            If m_arrUnread IsNot Nothing Then iAvailable += m_arrUnread.Length
            Return iAvailable
        End Get
    End Property

    ''' <summary>
    ''' Clearing m_bListening ends DoWork's loop at its next check, and the thread is also aborted.
    ''' Closing the TcpClient is what lets the next Connect find its socket Nothing and build a new
    ''' client. OnDisconnect is raised on every call, even when nothing was connected.
    ''' </summary>
    Public Sub Close()
        Dim ex As Exception
        m_bListening = False
        m_arrUnread = Nothing

        If m_objTCPClient IsNot Nothing Then
            Try
                m_objTCPClient.Close()
            Catch ex
            End Try
        End If

        If (Not m_objDoWorkThread Is Nothing) Then
            Try
                m_objDoWorkThread.Abort()
            Catch ex
            End Try
            m_objDoWorkThread = Nothing
        End If

        RaiseEvent OnDisconnect(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Disconnected", False, Nothing))

    End Sub

    ''' <summary>
    ''' Set by StartListening and cleared by Close or by a failed Start.
    ''' </summary>
    Private m_objDoWorkThread As Threading.Thread = Nothing

    ''' <summary>
    ''' The bytes after index iPos, or Nothing when there are none: what one packet leaves for the
    ''' next.
    ''' </summary>
    Friend Shared Function BytesAfter(ByVal arrBytes() As Byte, ByVal iPos As Integer) As Byte()
        ' An iPos at or past the last index leaves nothing, so callers store either Nothing or a
        ' non-empty array. Example: length 6 and iPos 3 give upper bound 1, the two bytes at
        ' indexes 4 and 5.
        If iPos >= arrBytes.Length - 1 Then Return Nothing
        Dim arrRest(arrBytes.Length - iPos - 2) As Byte
        Array.Copy(arrBytes, iPos + 1, arrRest, 0, arrRest.Length)
        Return arrRest
    End Function

    ''' <summary>
    ''' Raises OnRecieveData with the packet text for each complete packet, passing 0 as the thread
    ''' id and no bytes. Timeouts and disconnects are dropped and the loop goes on; any exception
    ''' ends the thread without an event.
    ''' </summary>
    Private Sub DoWork()
        Dim objArgs As cSimpleTCPServer.TCPServerEventArgs

        Try
            While m_bListening

                Dim rPacketResult As cGetPacketResult = Me.GetPacket(m_iReceiveTimeout, Me.StartMarker, Me.EndMarker)

                If rPacketResult.m_eErrorCode = eErrorCode.eNone Then
                    objArgs = New cSimpleTCPServer.TCPServerEventArgs(0, Me.IPAddress, rPacketResult.Data, False, Nothing)
                    RaiseEvent OnRecieveData(Me, objArgs)
                End If
            End While
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' m_bListening is set before the thread starts, so from here on Receive raises no per-chunk
    ''' events. Returns False only when Thread.Start throws.
    ''' </summary>
    Public Function StartListening() As Boolean
        m_bListening = True
        m_objDoWorkThread = New Threading.Thread(AddressOf DoWork)
        m_objDoWorkThread.Name = "TCPSession Start"
        Try
            m_objDoWorkThread.Start()
        Catch ex As Exception
            m_objDoWorkThread = Nothing
        End Try
        If (Not m_objDoWorkThread Is Nothing) Then
            Return True
        Else
            Return False
        End If
    End Function

End Class
