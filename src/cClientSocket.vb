' Wraps one TCP client socket aimed at a fixed IP and port, turning strings into bytes for sending
' and assembling text replies from polled reads. Every member works through the shared m_objSocket
' field, which is Nothing until Connect succeeds and again after Disconnect; the reply and send
' methods report failure rather than throw when it is Nothing. The three GetReply variants share
' one pattern: they wait for data, then read one chunk and append it. They decode the whole
' accumulation and repeat until an end marker closes the text, nothing more is waiting, or a wait
' times out. Connect must run before any send or read.
Imports System.Net.Sockets
Imports System.Threading

Public Class cClientSocket

    ''' <summary>
    ''' Nothing means no socket; Connected, Available and the GetReply variants all treat that as
    ''' disconnected.
    ''' </summary>
    Private m_objSocket As Socket = Nothing
    Private m_objEventThread As Thread = Nothing
    ''' <summary>
    ''' Set only by the constructor; Connect reads it together with m_szIP.
    ''' </summary>
    Private m_iPort As Integer = 0
    Private m_szIP As String = String.Empty
    Private m_dtLastPacketTime As Date
    Private m_bWantFailOver As Boolean = False

    ''' <summary>
    ''' Substituted whenever a GetReply variant is given fewer than 5 seconds, including the default
    ''' of 0.
    ''' </summary>
    Const TIMEOUT_SECONDS As Integer = 30

    ''' <summary>
    ''' Result of one GetReply call: a status plus the text and byte count collected across all of
    ''' that call's reads.
    ''' </summary>
    Public Class cTCPReply
        Public Enum enumStatusTypes
            PACKETOK = 0
            TIMEOUT = 1
            EXCEPTION = 2
            NOTCONNECTED = 3
            SESSIONTERMINATED = 4
            PACKETOVERLOAD = 5
            DISCONNECTED = 6
        End Enum

        ''' <summary>
        ''' Each return path of the GetReply variants assigns this; on TIMEOUT the text already
        ''' collected stays in ReplyString.
        ''' </summary>
        Public m_eStatus As enumStatusTypes
        Private m_szReplyString As String
        ''' <summary>
        ''' Grows by each Receive count, so it is the total bytes appended to the reply, not the
        ''' size of the last read.
        ''' </summary>
        Public m_lBytesRecieved As Long

        Public Property ReplyString() As String
            Get
                ' Never hands back Nothing, so GetReply can take ReplyString.Length without a null
                ' check.
                If m_szReplyString Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szReplyString
                End If
            End Get
            Set(ByVal value As String)
                m_szReplyString = value
            End Set
        End Property

        Public Sub New()

        End Sub
    End Class

    ''' <summary>
    ''' Extends arrMain by lBytesToAdd and copies that many leading bytes of arrToAdd onto its end.
    ''' Example: arrMain of 4 bytes plus 3 gives ReDim Preserve arrMain(6), which is 7 elements, and
    ''' the copy starts at offset 4.
    ''' </summary>
    Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, _
                            ByVal lBytesToAdd As Integer)

        Dim lOrigLen As Long
        If arrMain IsNot Nothing Then
            lOrigLen = arrMain.Length
            ' ReDim takes an upper bound, hence the -1; Preserve keeps the earlier bytes in place.
            ReDim Preserve arrMain(lOrigLen + lBytesToAdd - 1)
        Else
            ReDim arrMain(lBytesToAdd - 1)
        End If

        ' On the Nothing branch lOrigLen keeps its default 0, so the copy starts at the front of
        ' the new array.
        Array.Copy(arrToAdd, 0, arrMain, lOrigLen, lBytesToAdd)


    End Sub

    ''' <summary>
    ''' Sends the whole buffer in one Send call and succeeds only if the reported count equals the
    ''' buffer length; an exception becomes -1 and a missing socket leaves the count at 0, both
    ''' giving False.
    ''' </summary>
    Private Function WriteTCPData(ByVal arrSendBuff As Array) As Boolean

        Dim i As Integer = 0

        'Asc and AscW both convert char to ascii,
        'AscW doesnt keep multibyte chars together and returns a unicode value
        If arrSendBuff Is Nothing Then Return False

        If Not (m_objSocket Is Nothing) Then

            Try
                i = m_objSocket.Send(arrSendBuff, 0, arrSendBuff.Length, SocketFlags.None)
            Catch ex As Exception
                i = -1
            End Try
        End If

        If (i = arrSendBuff.Length) Then
            WriteTCPData = True
        Else
            WriteTCPData = False
        End If

    End Function

    ''' <summary>
    ''' Maps each character to one byte through Asc, so the byte count equals the string length,
    ''' e.g. "AB" gives 65, 66; szData must not be Nothing, since Length is read first.
    ''' </summary>
    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        'copy all string chars into a byte array
        Dim bArr(stringToConvert.Length - 1) As Byte
        Dim i As Integer = 0
        Dim c As Char
        For Each c In stringToConvert
            bArr(i) = Asc(c)
            i += 1
        Next
        Return bArr

    End Function

    ''' <summary>
    ''' True only when every converted byte was accepted by a single Send.
    ''' </summary>
    Public Function SendTCPData(ByVal szData As String) As Boolean

        ' Convert str to bytes for send op.
        Dim arrData() As Byte = ConvertStringToByteArray(szData)
        Return WriteTCPData(arrData)

    End Function

    ''' <summary>
    ''' Tells the wait loops to stop once the deadline is reached. It also stops them when more than
    ''' dTimeoutSeconds + 1 seconds remain, which happens if the clock is set back after the
    ''' deadline was computed. Example: a 30 s deadline followed by a 5 minute clock change leaves
    ''' about 330 s, which is over 31, so True.
    ''' </summary>
    Private Function TimerNowDue(ByRef dtNextTime As Date, ByVal dTimeoutSeconds As Double) As Boolean
        Dim dtTimeNow As Date = Date.Now
        Dim ts As TimeSpan = dtNextTime - dtTimeNow
        If dtTimeNow >= dtNextTime Then
            Return True
        ElseIf ts.TotalSeconds < 0 Then
            Return True
        ElseIf ts.TotalSeconds > (dTimeoutSeconds + 1) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Reads until the reply ends with szEndMarker, or with an empty marker until the socket shows
    ''' nothing more waiting. The deadline restarts on every pass, so a slow trickle of data can
    ''' keep this running well past iTimeOutSecs in total.
    ''' </summary>
    Public Function GetReply(ByVal szEndMarker As String,
                             Optional ByVal iTimeOutSecs As Integer = 0) As cTCPReply
        'Set timeout in seconds
        'iTimeout=0 means use default timeout

        Dim iTimeOutCheck As Integer = 100 'milliseconds
        Dim objReply As cTCPReply = New cTCPReply
        Dim bytArray() As Byte
        Dim lSocketbuffer As Integer = 0
        Dim bytRecieveBuffer() As Byte
        Dim dtNextTimeCheck As Date
        Dim iCount As Integer
        Dim bNotFound As Boolean
        Dim j As Integer


        If m_objSocket Is Nothing Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        Try
            ' The per-read buffer is sized from the socket's receive buffer option; a failure or a
            ' value below 1 is reported as DISCONNECTED.
            lSocketbuffer = m_objSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)
        Catch ex As Exception
            lSocketbuffer = 0
        End Try

        If lSocketbuffer < 1 Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        ' ReDim with an upper bound of lSocketbuffer makes lSocketbuffer + 1 elements.
        ReDim bytRecieveBuffer(lSocketbuffer)

        If iTimeOutSecs < 5 Then
            iTimeOutSecs = TIMEOUT_SECONDS
        End If
        ' Fixed 200 ms pause before the first poll, giving the peer time to start answering.
        System.Threading.Thread.Sleep(200)

' Each pass re-checks the connection and sets a fresh deadline before waiting again.
TryAgain:
        'Need to send a TCP Query with no reply (enq,generate X,etc) and the TCP connection
        'detects a disconnect. We know this because m_Objsocketiops.received returns an error.)

        If Not Connected Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        dtNextTimeCheck = Date.Now.AddSeconds(iTimeOutSecs)

        ' Polls every 100 ms; Available returns -1 on a missing or failed socket, so that keeps
        ' the loop going until Connected turns false or the deadline passes.
        Do While Available < 1 AndAlso Not TimerNowDue(dtNextTimeCheck, iTimeOutSecs)

            If Not Connected Then
                objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                Return objReply
            End If

            If Available >= 1 Then
                Exit Do
            End If

            System.Threading.Thread.Sleep(iTimeOutCheck)

        Loop

        iCount = -1

        ' Still nothing waiting means the deadline expired, so this returns TIMEOUT, even on a
        ' later pass that already gathered partial text.
        If Available < 1 Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.TIMEOUT
            Return objReply
        End If

        bytRecieveBuffer.Initialize()

        Try
            ' Available was at least 1 just above, so this call returns at once with up to the
            ' buffer's length.
            iCount = m_objSocket.Receive(bytRecieveBuffer, 0, bytRecieveBuffer.Length, SocketFlags.None)
        Catch ex As Exception
            iCount = -1
            objReply.m_eStatus = cTCPReply.enumStatusTypes.EXCEPTION
            Return objReply
        End Try

        If iCount <> -1 Then
            objReply.m_lBytesRecieved += iCount
            AddToArray(bytRecieveBuffer, bytArray, iCount)
            ' The whole accumulated byte array is decoded again each pass, so a multibyte
            ' character split across two reads comes out whole once both halves arrive.
            objReply.ReplyString = System.Text.Encoding.Default.GetString(bytArray, 0, bytArray.Length)


            'We are expecting an end marker that tells us the data transmission for this
            If szEndMarker.Length > 0 Then
                Dim arrMarkerChars() As Char = szEndMarker.ToCharArray
                Dim arrReplyChars() As Char
                Dim j2 As Integer
                bNotFound = False
                ' Index where the marker would begin if it ends the reply. Example: reply
                ' "DATAEND" (7) and marker "END" (3) give j = 4, and characters 4 to 6 are
                ' compared. A reply shorter than the marker gives j < 0 and another read.
                j = objReply.ReplyString.Length - szEndMarker.Length
                arrReplyChars = objReply.ReplyString.ToCharArray()
                If j < 0 Then
                    'keep looking
                Else
                    For j2 = 0 To arrMarkerChars.Length - 1
                        ' Any mismatch sets bNotFound, but the loop still walks the full marker
                        ' length before the result is used.
                        If Asc(arrMarkerChars(j2)) <> Asc(arrReplyChars(j)) Then
                            'Keep the flags separate as C00 is the same
                            'as END See below
                            bNotFound = True
                        End If
                        j += 1
                    Next
                    If bNotFound Then
                        'keep looking
                    Else
                        objReply.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                        GoTo GotChars
                    End If
                End If
            Else
                'Still want to wait for the end marker
                'If iTimeOutSecs is not exceeded.
                If Available < 1 Then
                    ' With no marker, the reply is complete as soon as nothing more is waiting
                    ' right after this read; otherwise another pass appends the rest.
                    GoTo GotChars
                End If

            End If

        End If


        ' Marker not yet seen, or more bytes are pending: go back and wait for the next chunk.
        GoTo TryAgain


GotChars:

        ' Both exits, marker found or no marker with no pending data, end here as PACKETOK.
        objReply.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK

        Return objReply

    End Function

    ''' <summary>
    ''' Behaves like GetReply except that the caller can fix the per-read size. A positive
    ''' iBufferLen yields exactly iBufferLen bytes per Receive, e.g. 512 gives ReDim (511), which is
    ''' 512 elements. Below 1, the socket option is used instead.
    ''' </summary>
    Public Function GetReply2(ByVal szEndMarker As String,
                              ByVal iBufferLen As Integer,
                              Optional ByVal iTimeOutSecs As Integer = 0) As cTCPReply
        'Set timeout in seconds
        'iTimeout=0 means use default timeout

        Dim iTimeOutCheck As Integer = 100 'milliseconds
        Dim objReply As cTCPReply = New cTCPReply
        Dim bytArray() As Byte
        Dim lSocketbuffer As Integer = 0
        Dim bytRecieveBuffer() As Byte
        Dim dtNextTimeCheck As Date
        Dim iCount As Integer
        Dim bNotFound As Boolean
        Dim j As Integer


        If m_objSocket Is Nothing Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        If iBufferLen < 1 Then
            Try
                lSocketbuffer = m_objSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)
            Catch ex As Exception
                ' -1 rather than 0, because the test below rejects only negatives.
                lSocketbuffer = -1
            End Try
        Else
            ' Upper bound for ReDim, so the buffer holds exactly iBufferLen bytes.
            lSocketbuffer = iBufferLen - 1
        End If

        ' Unlike GetReply, a socket option of 0 passes here and gives a one-byte buffer.
        If lSocketbuffer < 0 Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        ReDim bytRecieveBuffer(lSocketbuffer)

        If iTimeOutSecs < 5 Then
            iTimeOutSecs = TIMEOUT_SECONDS
        End If
        System.Threading.Thread.Sleep(200)

TryAgain:
        'Need to send a TCP Query with no reply (enq,generate X,etc) and the TCP connection
        'detects a disconnect. We know this because m_Objsocketiops.received returns an error.)

        If Not Connected Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        dtNextTimeCheck = Date.Now.AddSeconds(iTimeOutSecs)

        Do While Available < 1 AndAlso Not TimerNowDue(dtNextTimeCheck, iTimeOutSecs)

            If Not Connected Then
                objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                Return objReply
            End If

            If Available >= 1 Then
                Exit Do
            End If

            System.Threading.Thread.Sleep(iTimeOutCheck)

        Loop

        iCount = -1

        If Available < 1 Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.TIMEOUT
            Return objReply
        End If

        bytRecieveBuffer.Initialize()

        Try
            iCount = m_objSocket.Receive(bytRecieveBuffer, 0, bytRecieveBuffer.Length, SocketFlags.None)
        Catch ex As Exception
            iCount = -1
            objReply.m_eStatus = cTCPReply.enumStatusTypes.EXCEPTION
            Return objReply
        End Try

        If iCount <> -1 Then
            objReply.m_lBytesRecieved += iCount
            AddToArray(bytRecieveBuffer, bytArray, iCount)
            objReply.ReplyString = System.Text.Encoding.Default.GetString(bytArray, 0, bytArray.Length)


            'We are expecting an end marker that tells us the data transmission for this
            If szEndMarker.Length > 0 Then
                Dim arrMarkerChars() As Char = szEndMarker.ToCharArray
                Dim arrReplyChars() As Char
                Dim j2 As Integer
                bNotFound = False
                j = objReply.ReplyString.Length - szEndMarker.Length
                arrReplyChars = objReply.ReplyString.ToCharArray()
                If j < 0 Then
                    'keep looking
                Else
                    For j2 = 0 To arrMarkerChars.Length - 1
                        If Asc(arrMarkerChars(j2)) <> Asc(arrReplyChars(j)) Then
                            'Keep the flags separate as C00 is the same
                            'as END See below
                            bNotFound = True
                        End If
                        j += 1
                    Next
                    If bNotFound Then
                        'keep looking
                    Else
                        objReply.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                        GoTo GotChars
                    End If
                End If
            Else
                'Still want to wait for the end marker
                'If iTimeOutSecs is not exceeded.
                If Available < 1 Then
                    GoTo GotChars
                End If

            End If

        End If


        GoTo TryAgain


GotChars:

        objReply.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK

        Return objReply

    End Function

    ''' <summary>
    ''' Same reading and marker logic as GetReply, but the caller chooses the initial pause and the
    ''' polling step is 2 ms instead of 100 ms. This lets replies that arrive quickly return with
    ''' little added latency.
    ''' </summary>
    Public Function GetReplyNoDelay(ByVal szEndMarker As String,
                                    ByVal iStartDelay As Integer,
                                    Optional ByVal iTimeOutSecs As Integer = 0) As cTCPReply
        'Set timeout in seconds
        'iTimeout=0 means use default timeout

        Dim objReply As cTCPReply = New cTCPReply
        Dim bytArray() As Byte
        Dim lSocketbuffer As Integer = 0
        Dim bytRecieveBuffer() As Byte
        Dim dtNextTimeCheck As Date
        Dim iCount As Integer
        Dim bNotFound As Boolean
        Dim j As Integer

        If m_objSocket Is Nothing Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        Try
            lSocketbuffer = m_objSocket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)
        Catch ex As Exception
            lSocketbuffer = 0
        End Try 'Getsocketoption not supported

        If lSocketbuffer < 1 Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        ReDim bytRecieveBuffer(lSocketbuffer)

        If iTimeOutSecs < 5 Then
            iTimeOutSecs = TIMEOUT_SECONDS
        End If

        ' iStartDelay is in milliseconds; 0 skips the pause. Thread.Sleep rejects negative values
        ' other than -1, and -1 waits forever.
        System.Threading.Thread.Sleep(iStartDelay)

TryAgain:
        'Need to send a TCP Query with no reply (enq,generate X,etc) and the TCP connection
        'detects a disconnect. We know this because m_Objsocketiops.received returns an error.)

        If Not Connected Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
            Return objReply
        End If

        dtNextTimeCheck = Date.Now.AddSeconds(iTimeOutSecs)

        Do While Available < 1 AndAlso Not TimerNowDue(dtNextTimeCheck, iTimeOutSecs)

            If Not Connected Then
                objReply.m_eStatus = cTCPReply.enumStatusTypes.DISCONNECTED
                Return objReply
            End If

            If Available >= 1 Then
                Exit Do
            End If

            ' 2 ms polling reacts faster than the 100 ms used by GetReply and GetReply2 at the
            ' cost of more wake-ups.
            System.Threading.Thread.Sleep(2)

        Loop

        iCount = -1

        If Available < 1 Then
            objReply.m_eStatus = cTCPReply.enumStatusTypes.TIMEOUT
            Return objReply
        End If

        bytRecieveBuffer.Initialize()

        Try
            iCount = m_objSocket.Receive(bytRecieveBuffer, 0, bytRecieveBuffer.Length, SocketFlags.None)
        Catch ex As Exception
            iCount = -1
            objReply.m_eStatus = cTCPReply.enumStatusTypes.EXCEPTION
            Return objReply
        End Try

        If iCount <> -1 Then
            objReply.m_lBytesRecieved += iCount
            AddToArray(bytRecieveBuffer, bytArray, iCount)
            objReply.ReplyString = System.Text.Encoding.Default.GetString(bytArray, 0, bytArray.Length)


            'We are expecting an end marker that tells us the data transmission for this
            If szEndMarker.Length > 0 Then
                Dim arrMarkerChars() As Char = szEndMarker.ToCharArray
                Dim arrReplyChars() As Char
                Dim j2 As Integer
                bNotFound = False
                j = objReply.ReplyString.Length - szEndMarker.Length
                arrReplyChars = objReply.ReplyString.ToCharArray()
                If j < 0 Then
                    'keep looking
                Else
                    For j2 = 0 To arrMarkerChars.Length - 1
                        If Asc(arrMarkerChars(j2)) <> Asc(arrReplyChars(j)) Then
                            'Keep the flags separate as C00 is the same
                            'as END See below
                            bNotFound = True
                        End If
                        j += 1
                    Next
                    If bNotFound Then
                        'keep looking
                    Else
                        objReply.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK
                        GoTo GotChars
                    End If
                End If
            Else
                'Still want to wait for the end marker
                'If iTimeOutSecs is not exceeded.
                If Available < 1 Then
                    GoTo GotChars
                End If

            End If

        End If


        GoTo TryAgain


GotChars:

        objReply.m_eStatus = cTCPReply.enumStatusTypes.PACKETOK

        Return objReply

    End Function


    ''' <summary>
    ''' Shuts down and closes the socket, ignoring errors from either step, then clears the field; a
    ''' second call does nothing because the field is already Nothing.
    ''' </summary>
    Public Sub Disconnect()

        If Not (m_objSocket Is Nothing) Then

            If (Connected) Then
                Try
                    ' False means the socket cannot be reused, which suits the Close and clearing
                    ' that follow.
                    m_objSocket.Disconnect(False)
                Catch ex As Exception
                End Try
            End If

            Try
                m_objSocket.Close()
            Catch ex As Exception
            End Try
            ' Clearing the field is what makes later calls report DISCONNECTED instead of touching
            ' a closed socket.
            m_objSocket = Nothing
        End If
    End Sub

    Public ReadOnly Property IPAddr() As String
        Get
            If m_szIP Is Nothing Then
                Return String.Empty
            Else
                Return m_szIP
            End If
        End Get
    End Property

    Public ReadOnly Property PortNo() As Integer
        Get
            Return m_iPort
        End Get
    End Property

    ''' <summary>
    ''' Any existing connection is dropped first, then cTCPTimeoutConnect is given the field, the
    ''' timeout and the stored IP and port. Success is judged only by Connected afterwards, and on
    ''' failure Disconnect clears whatever socket was left.
    ''' </summary>
    Public Function Connect(ByVal iTimeoutSeconds As Integer) As Boolean

        Disconnect()

        Dim objCTCP As New cTCPTimeoutConnect(m_objSocket, iTimeoutSeconds, m_szIP, m_iPort)

        'This function terminates when the Connect function succeeds or fails
        objCTCP.Connect()

        Dim b As Boolean = Me.Connected

        If Not b Then
            Disconnect()
        End If

        Return b

    End Function

    ''' <summary>
    ''' Blocking Receive into the caller's buffer; any exception, including a missing socket,
    ''' returns -1, and Socket.Receive itself returns 0 when the peer has closed.
    ''' </summary>
    Public Function Read(ByVal buffer() As Byte, ByVal Offset As Integer, ByVal Size As Integer) As Integer

        Read = -1

        Try
            Read = m_objSocket.Receive(buffer, Offset, Size, SocketFlags.None)
        Catch ex As Exception
            Read = -1
        End Try
    End Function


    ''' <summary>
    ''' Socket.Connected reflects the state as of the last socket operation, so a dropped peer may
    ''' show as connected until a send or receive fails.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Dim b As Boolean = False

            If (Not m_objSocket Is Nothing) Then
                Try
                    b = m_objSocket.Connected
                Catch ex As Exception
                    b = False
                End Try
            End If
            Return b
        End Get
    End Property

    ''' <summary>
    ''' A single value covers two cases: -1 for no socket or a failed query, 0 for connected with
    ''' nothing waiting; callers test &lt; 1 to cover both.
    ''' </summary>
    Public ReadOnly Property Available() As Integer
        Get
            Dim i As Integer
            i = -1  '-ve vaue means we are disconnected

            If Not (m_objSocket Is Nothing) Then
                Try
                    i = m_objSocket.Available
                Catch ex As Exception
                    i = -1
                End Try
            End If

            Return i
        End Get
    End Property

    ''' <summary>
    ''' Polls every 2 ms until bytes are waiting or dTimeOutSecs passes. It returns the waiting
    ''' count, so a timeout gives 0, and a dropped connection during the wait gives -1.
    ''' </summary>
    Public Function WaitForData(ByVal dTimeOutSecs As Double) As Integer

        'Returns timeout if no data present after dTimeOutSecs has expired
        Dim dtNextTimeCheck As Date

        dtNextTimeCheck = Date.Now.AddSeconds(dTimeOutSecs)

        Do While Available < 1 AndAlso Not TimerNowDue(dtNextTimeCheck, dTimeOutSecs)      'Loop for timeout period...

            If Not Connected Then
                Return -1
            End If

            If Available >= 1 Then
                Exit Do
            End If

            System.Threading.Thread.Sleep(2)    '2ms sleep  while waiting for data
        Loop

        Return Available

    End Function

    ''' <summary>
    ''' Stores only the target address and port; no socket exists until Connect runs.
    ''' </summary>
    Public Sub New(ByVal iPortNo As Integer, ByVal szIP As String)

        m_szIP = szIP
        m_iPort = iPortNo
    End Sub


End Class
