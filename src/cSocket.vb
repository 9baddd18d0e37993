Imports System.IO
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security

Public Class cSocket
#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' The single underlying TCP socket. Connect replaces it and Close disposes it and sets it to
    ''' Nothing. Most members treat Nothing as disconnected.
    ''' </summary>
    Private m_objSocket As Socket = Nothing
#Enable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' AbortRead sets this flag and Read2 clears it when it starts. Only Read2 checks it, once per
    ''' polling pass.
    ''' </summary>
    Private m_bAbortRead As Boolean = False
    Private m_bIgnoreCertErrors As Boolean = False
    ''' <summary>
    ''' SetSocketOptions applies this byte count to both the receive buffer and the send buffer of
    ''' the socket.
    ''' </summary>
    Private m_lRecieveBuffLen As Integer = 60000
    Private m_iPort As Integer
    Private m_szServer As String
    Private m_szConnectedIP As String = String.Empty
    Private m_eSSLVer As eSSL
    ''' <summary>
    ''' SetupSSL creates this over m_objNetworkStream when UseSSLVersion is not eNONE. In that case
    ''' ReadBytes and WriteBytes go through it instead of the raw socket.
    ''' </summary>
    Private m_objSSLStream As SslStream = Nothing
    ''' <summary>
    ''' Connect fills this only when its argument is treated as a name, and nothing in the class
    ''' clears it. SetupSSL passes it as the TLS target host, and ReConnect prefers it over the
    ''' remote address.
    ''' </summary>
    Private m_szHostName As String = String.Empty
    Private m_objNetworkStream As NetworkStream = Nothing
    Private m_szLastError As String
    ' Bytes read past the end marker of the last message; ReadBytes hands them out before the socket's.
    Private m_arrUnread As Byte() = Nothing
    ''' <summary>
    ''' Chooses the transport: eNONE uses the raw socket, eSSL12 forces TLS 1.2 in SetupSSL, and any
    ''' other value authenticates with the default protocols.
    ''' </summary>
    Public Enum eSSL
        eNONE = 0
        eSSL1 = 1
        eSSL12 = 2
    End Enum

    Public Enum eErrorCodes
        eNoError = 0
        eDisconnected = 1
        eTimeOut = 2
    End Enum
    ''' <summary>
    ''' Holds the outcome of one Read or Read2 call: the raw bytes, their text, whether an end
    ''' marker was seen, an error code and the text split into fields.
    ''' </summary>
    Public Class cReadResult
#Disable Warning IDE1006 ' Naming Styles
        Public m_eErrorCode As eErrorCodes
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
        Public m_arrBytes As Byte()
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
        Public m_szData As String
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
        Public m_bPacketComplete As Boolean
#Enable Warning IDE1006 ' Naming Styles
#Disable Warning IDE1006 ' Naming Styles
        Public m_arrDataBits() As String
#Enable Warning IDE1006 ' Naming Styles
        ''' <summary>
        ''' Turns both Nothing and an empty string into String.Empty, so callers need no null check.
        ''' </summary>
        ReadOnly Property DataString() As String
            Get
                If Not m_szData Is Nothing Then
                    If m_szData.Length > 0 Then
                        Return m_szData
                    Else
                        Return String.Empty
                    End If
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        ReadOnly Property ErrorString() As String
            Get
                Select Case Me.m_eErrorCode
                    Case eErrorCodes.eDisconnected
                        Return "Disconnected"
                    Case eErrorCodes.eNoError
                        Return String.Empty
                    Case eErrorCodes.eTimeOut
                        Return "Timeout"
                    Case Else
                        Return String.Empty
                End Select
            End Get
        End Property
        ''' <summary>
        ''' Default indexed property with 1-based positions, so IntValue(1) reads element 0. A
        ''' position past the end, an empty field or text that CInt cannot convert gives 0. Position
        ''' 0 indexes -1, which throws inside the Try and also gives 0.
        ''' </summary>
        Default ReadOnly Property IntValue(ByVal iPos As Integer) As Integer
            Get
                Dim iVal As Integer = 0
                If Not Me.m_arrDataBits Is Nothing Then
                    If Me.m_arrDataBits.Length >= iPos Then
                        Try
                            If Me.m_arrDataBits(iPos - 1).Length > 0 Then iVal = CInt(Me.m_arrDataBits(iPos - 1)) Else iVal = 0
                        Catch ex As Exception
                        End Try
                    End If
                End If
                Return iVal
            End Get
        End Property
        ''' <summary>
        ''' Goes through StringValue, so the same 1-based position rules apply. Any text that CLng
        ''' rejects gives 0.
        ''' </summary>
        ReadOnly Property LongValue(ByVal iPos As Integer) As Int64
            Get
                Dim szValue As String = Me.StringValue(iPos)
                Dim lVal As Int64 = 0
                If szValue.Length > 0 Then
                    Try
                        lVal = CLng(szValue)
                    Catch ex As Exception
                        lVal = 0
                    End Try
                End If
                Return lVal
            End Get
        End Property
        ''' <summary>
        ''' "1", "TRUE" and "Y" give True, the last two in any letter case. Anything else, such as
        ''' "yes" or "0", and a missing field give False.
        ''' </summary>
        ReadOnly Property BoolValue(ByVal iPos As Integer) As Boolean
            Get
                Dim szValue As String = Me.StringValue(iPos)
                Dim bVal As Boolean = False
                If szValue.Length > 0 Then
                    If szValue = "1" Then bVal = True
                    If szValue.ToUpper = "TRUE" Then bVal = True
                    If szValue.ToUpper = "Y" Then bVal = True
                End If
                Return bVal
            End Get
        End Property
        ''' <summary>
        ''' Val reads the leading numeric part and stops at the first character it cannot use, so
        ''' "12.5kg" gives 12.5 and "abc" gives 0. Val always treats "." as the decimal point,
        ''' whatever the culture.
        ''' </summary>
        ReadOnly Property DoubleValue(ByVal iPos As Integer) As Double
            Get
                Dim szValue As String = Me.StringValue(iPos)
                Dim dblVal As Double = 0
                If szValue.Length > 0 Then
                    Try
                        dblVal = Val(szValue)
                    Catch ex As Exception
                        dblVal = 0
                    End Try
                End If
                Return dblVal
            End Get
        End Property
        ''' <summary>
        ''' Builds a result from text a caller supplies, splitting it on the character with code 4
        ''' rather than on a caller-chosen separator. Nothing leaves m_arrDataBits as it was.
        ''' </summary>
        Public Sub Init(ByVal szData As String)
            Me.m_szData = szData
            If Not Me.m_szData Is Nothing Then
                Me.m_arrDataBits = Me.m_szData.Split(Chr(4))
            End If
        End Sub
        ''' <summary>
        ''' Uses 1-based positions like IntValue, so position 2 returns element 1. A position beyond
        ''' the field count, or position 0, returns String.Empty.
        ''' </summary>
        ReadOnly Property StringValue(ByVal iPos As Integer) As String
            Get
                Dim szVal As String = String.Empty
                If Not Me.m_arrDataBits Is Nothing Then
                    If Me.m_arrDataBits.Length >= iPos Then
                        Try
                            If Me.m_arrDataBits(iPos - 1).Length > 0 Then
                                szVal = Me.m_arrDataBits(iPos - 1)
                            Else
                                szVal = String.Empty
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                End If
                Return szVal
            End Get
        End Property
    End Class
    ''' <summary>
    ''' SetupSSL reads this during Connect, and ReadBytes and WriteBytes read it on every call, so
    ''' it must be set before Connect. Changing it later switches the I/O path without rebuilding
    ''' the streams.
    ''' </summary>
    Public Property UseSSLVersion() As eSSL
        Get
            Return Me.m_eSSLVer
        End Get
        Set(ByVal Value As eSSL)
            Me.m_eSSLVer = Value
        End Set
    End Property
    ''' <summary>
    ''' Set only after Connect fully succeeds, including the TLS handshake. Close does not reset it.
    ''' </summary>
    ReadOnly Property ConnectedIP() As String
        Get
            Return Me.m_szConnectedIP
        End Get
    End Property
    ''' <summary>
    ''' Needs the current socket object, because the remote address comes from its RemoteEndPoint.
    ''' After Close, including the Close that a failed WriteBytes performs, m_objSocket is Nothing
    ''' and this returns False. A stored host name wins over the numeric address, so the name is
    ''' looked up in DNS again.
    ''' </summary>
    Public Function ReConnect() As Boolean
        If Me.m_objSocket Is Nothing Then Return False
        If Me.m_objSocket.RemoteEndPoint Is Nothing Then Return False
        Dim szIP As String = String.Empty
        szIP = CType(Me.m_objSocket.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString
        If Me.m_szHostName.Length > 0 Then
            Return Connect(Me.m_szHostName, Me.m_iPort)
        Else
            If szIP.Length > 0 Then
                Return Connect(szIP, Me.m_iPort)
            Else
                Return False
            End If
        End If
    End Function


    ''' <summary>
    ''' Returns the number of bytes placed in the buffer, or -1 with m_szLastError set. Leftover
    ''' bytes saved by a Read call are served first, and the socket is not touched on that call. For
    ''' example, 100 leftover bytes and a 50-byte buffer copy 50, and m_arrUnread becomes what
    ''' BytesAfter returns for index 49.
    ''' </summary>
    Public Function ReadBytes(ByRef arrRecieveByteBuffer As Byte()) As Integer
        Dim iBytesRead As Integer = 0
        If Not Me.m_arrUnread Is Nothing Then
            iBytesRead = Math.Min(Me.m_arrUnread.Length, arrRecieveByteBuffer.Length)
            Array.Copy(Me.m_arrUnread, arrRecieveByteBuffer, iBytesRead)
            Me.m_arrUnread = cSimpleTCPClient.BytesAfter(Me.m_arrUnread, iBytesRead - 1)
        ElseIf Not Me.m_objSocket Is Nothing Then
            ' With eNONE the raw socket is read directly. Otherwise the bytes must come through
            ' the SslStream, because the socket carries encrypted records.
            If Me.UseSSLVersion = eSSL.eNONE Then
                Try
                    ' Blocks until data arrives or the receive timeout set in SetSocketOptions
                    ' expires. The Read methods call this only after Available reports data, so
                    ' the wait is normally short.
                    iBytesRead = Me.m_objSocket.Receive(arrRecieveByteBuffer, 0, arrRecieveByteBuffer.Length, SocketFlags.None)
                Catch ex As Exception
                    iBytesRead = -1
                    Me.m_szLastError = ex.Message
                End Try
            Else
                If Not Me.m_objSSLStream Is Nothing Then
                    Try
                        iBytesRead = Me.m_objSSLStream.Read(arrRecieveByteBuffer, 0, arrRecieveByteBuffer.Length)
                    Catch ex As Exception
                        iBytesRead = -1
                        Me.m_szLastError = ex.Message
                    End Try
                Else
                    iBytesRead = -1
                    Me.m_szLastError = "No SSL Stream"
                End If
            End If
        Else
            iBytesRead = -1
            Me.m_szLastError = "NULL Socket"
        End If
        Return iBytesRead
    End Function


    ''' <summary>
    ''' Grows arrMain and appends the first lBytesToAdd bytes of arrToAdd. For example, a 5-byte
    ''' arrMain plus 3 bytes is redimensioned to upper bound 7 (length 8), and the copy starts at
    ''' index 5. A Nothing arrMain starts at length 0.
    ''' </summary>
    Private Sub AddToArray(ByVal arrToAdd As Byte(), ByRef arrMain As Byte(), ByVal lBytesToAdd As Long)
        Dim lCurrLen As Long
        If Not arrMain Is Nothing Then
            lCurrLen = arrMain.Length
            ReDim Preserve arrMain(lCurrLen + lBytesToAdd - 1)
        Else
            ReDim arrMain(lBytesToAdd - 1)
        End If
        Array.Copy(arrToAdd, 0, arrMain, lCurrLen, lBytesToAdd)
    End Sub

    ''' <summary>
    ''' Gathers chunks until the first bEndMkr byte appears. The wait deadline is recomputed on each
    ''' pass, so iTimeOut limits the silence before each chunk, not the whole read. A timeout or
    ''' disconnect returns early with the bytes gathered so far, m_bPacketComplete False and no
    ''' field split. With bEndMkr 0 no marker is searched for, so the call ends only through timeout
    ''' or disconnect.
    ''' </summary>
    Public Function Read(ByVal iTimeOut As Integer, ByVal bEndMkr As Byte, ByVal szFieldSep As String) As cSocket.cReadResult
        Dim dtTimeOut As Date
        Dim iBytesRead As Integer
        Dim lTotalBytes As Int64 = 0
        ' The upper bound is 60000, so the buffer holds 60001 bytes, and ReadBytes fills as many
        ' as arrive in one call.
        Dim arrReadBuff(60000) As Byte
        Dim result As New cSocket.cReadResult
        result.m_bPacketComplete = False
        result.m_arrBytes = Nothing
        result.m_szData = String.Empty
        result.m_eErrorCode = eErrorCodes.eNoError
        While True
            dtTimeOut = Date.Now.AddSeconds(iTimeOut)
            If Me.m_objSocket Is Nothing Then
                result.m_eErrorCode = eErrorCodes.eDisconnected
                Me.m_szLastError = "No Socket"
                Return result
            Else
                If Not Me.Connected Then
                    result.m_eErrorCode = eErrorCodes.eDisconnected
                    Return result
                Else
                    ' Polls every 100 ms. Available also counts leftover bytes, so a message left
                    ' over from the previous read is processed without waiting on the socket.
                    Do While Me.Available < 1
                        If Not Me.Connected Then
                            result.m_eErrorCode = eErrorCodes.eDisconnected
                            Me.m_szLastError = "Disconnected"
                            Exit Do
                        Else
                            If Date.Now > dtTimeOut Then
                                result.m_eErrorCode = eErrorCodes.eTimeOut
                                Me.m_szLastError = "TimeOut"
                                Exit Do
                            Else
                                If Me.Available < 1 Then Threading.Thread.Sleep(100)
                            End If
                        End If
                    Loop
                End If
                ' Reached when the inner wait ended without data. An eDisconnected code set by the
                ' loop is kept; otherwise the outcome is reported as a timeout.
                If Me.Available < 1 Then
                    If result.m_eErrorCode = eErrorCodes.eNoError Then
                        result.m_eErrorCode = eErrorCodes.eTimeOut
                        Me.m_szLastError = "TimeOut"
                    End If
                    Return result
                Else
                    iBytesRead = -1
                    arrReadBuff.Initialize()
                    iBytesRead = Me.ReadBytes(arrReadBuff)
                    ' A count of zero or -1 adds nothing, and the loop goes back to waiting.
                    If iBytesRead > 0 Then
                        lTotalBytes = lTotalBytes + iBytesRead
                        AddToArray(arrReadBuff, result.m_arrBytes, iBytesRead)
                        'check end markers this time round
                        Dim iEndMkr As Integer = -1
                        If bEndMkr > 0 Then
                            ' Rescans from index 0 after every chunk, so the first marker in the
                            ' whole message is found even if it arrived in an earlier chunk.
                            For iPos As Integer = 0 To (result.m_arrBytes.Length - 1)
                                If result.m_arrBytes(iPos) = bEndMkr Then
                                    iEndMkr = iPos
                                    Exit For
                                End If
                            Next
                        End If
                        If iEndMkr <> -1 Then
                            ' The text stops before the marker, while the trimmed byte array keeps
                            ' it. For example, bytes 65,66,3,67 with marker 3 give iEndMkr 2, text
                            ' "AB" and m_arrBytes of length 3, and byte 67 is kept in m_arrUnread
                            ' for the next read.
                            result.m_szData = System.Text.Encoding.Default.GetString(result.m_arrBytes, 0, iEndMkr)
                            Me.m_arrUnread = cSimpleTCPClient.BytesAfter(result.m_arrBytes, iEndMkr)
                            ReDim Preserve result.m_arrBytes(iEndMkr)
                            result.m_bPacketComplete = True
                        Else
                            ' Until a marker arrives, the text is rebuilt from all bytes so far,
                            ' so a caller that gets a timeout still sees the partial message in
                            ' m_szData.
                            result.m_szData = System.Text.Encoding.Default.GetString(result.m_arrBytes, 0, result.m_arrBytes.Length)
                        End If
                        If result.m_bPacketComplete Then Exit While
                    End If
                End If
            End If
        End While
        ' An empty separator leaves m_arrDataBits as Nothing, so every indexed accessor returns
        ' its default value.
        If szFieldSep.Length > 0 Then
            result.m_arrDataBits = result.m_szData.Split(szFieldSep)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Runs the same read loop as the three-argument overload. The only difference is the
    ''' start-marker check at the end, which is applied only when the loop ends on an end marker,
    ''' since a timeout or disconnect returns before it.
    ''' </summary>
    Public Function Read(ByVal iTimeOut As Integer, ByVal bEndMkr As Byte, ByVal szFieldSep As String, ByVal bStartMarker As Byte) As cSocket.cReadResult
        Dim dtTimeOut As Date
        Dim iBytesRead As Integer
        Dim lTotalBytes As Int64 = 0
        Dim arrReadBuff(60000) As Byte
        Dim result As New cSocket.cReadResult
        result.m_bPacketComplete = False
        result.m_arrBytes = Nothing
        result.m_szData = String.Empty
        result.m_eErrorCode = eErrorCodes.eNoError
        While True
            dtTimeOut = Date.Now.AddSeconds(iTimeOut)
            If Me.m_objSocket Is Nothing Then
                result.m_eErrorCode = eErrorCodes.eDisconnected
                Me.m_szLastError = "No Socket"
                Return result
            Else
                If Not Me.Connected Then
                    result.m_eErrorCode = eErrorCodes.eDisconnected
                    Return result
                Else
                    Do While Me.Available < 1
                        If Not Me.Connected Then
                            result.m_eErrorCode = eErrorCodes.eDisconnected
                            Me.m_szLastError = "Disconnected"
                            Exit Do
                        Else
                            If Date.Now > dtTimeOut Then
                                result.m_eErrorCode = eErrorCodes.eTimeOut
                                Me.m_szLastError = "TimeOut"
                                Exit Do
                            Else
                                If Me.Available < 1 Then Threading.Thread.Sleep(100)
                            End If
                        End If
                    Loop
                End If
                If Me.Available < 1 Then
                    If result.m_eErrorCode = eErrorCodes.eNoError Then
                        result.m_eErrorCode = eErrorCodes.eTimeOut
                        Me.m_szLastError = "TimeOut"
                    End If
                    Return result
                Else
                    iBytesRead = -1
                    arrReadBuff.Initialize()
                    iBytesRead = Me.ReadBytes(arrReadBuff)
                    If iBytesRead > 0 Then
                        lTotalBytes = lTotalBytes + iBytesRead
                        AddToArray(arrReadBuff, result.m_arrBytes, iBytesRead)

                        'check end markers this time round
                        Dim iEndMkr As Integer = -1
                        If bEndMkr > 0 Then
                            For iPos As Integer = 0 To (result.m_arrBytes.Length - 1)
                                If result.m_arrBytes(iPos) = bEndMkr Then
                                    iEndMkr = iPos
                                    Exit For
                                End If
                            Next
                        End If
                        If iEndMkr <> -1 Then
                            result.m_szData = System.Text.Encoding.Default.GetString(result.m_arrBytes, 0, iEndMkr)
                            Me.m_arrUnread = cSimpleTCPClient.BytesAfter(result.m_arrBytes, iEndMkr)
                            ReDim Preserve result.m_arrBytes(iEndMkr)
                            result.m_bPacketComplete = True
                        Else
                            result.m_szData = System.Text.Encoding.Default.GetString(result.m_arrBytes, 0, result.m_arrBytes.Length)
                        End If
                        If result.m_bPacketComplete Then Exit While
                    End If
                End If
            End If
        End While
        ' A nonzero start marker must be the first character of the text, and Mid(…, 2) strips it.
        ' If it is missing, the text is emptied and the result is marked incomplete, even though
        ' the end marker was found and the bytes were consumed.
        If bStartMarker > 0 Then
            If result.m_szData.StartsWith(Chr(bStartMarker)) Then
                result.m_szData = Mid(result.m_szData, 2)
            Else
                result.m_szData = String.Empty
                result.m_bPacketComplete = False
            End If
        End If
        If szFieldSep.Length > 0 Then
            result.m_arrDataBits = result.m_szData.Split(szFieldSep)
        End If
        Return result
    End Function
    ''' <summary>
    ''' Takes effect only while Read2 is looping, because Read2 clears the flag when it starts.
    ''' </summary>
    Public Sub AbortRead()
        Me.m_bAbortRead = True
    End Sub
    ''' <summary>
    ''' Unlike Read, keeps one deadline that moves forward only when bytes arrive, so iTimeOut is
    ''' the longest idle gap allowed. Each pass also checks the abort flag and ConnectedWithPoll,
    ''' and sleeps 30 ms when nothing is available. The start marker and field split are applied
    ''' only after the end marker is seen.
    ''' </summary>
    Public Function Read2(ByVal iTimeOut As Integer, ByVal bEndMkr As Byte, ByVal szFieldSep As String, ByVal bStartMarker As Byte) As cSocket.cReadResult
        Dim iBytesRead As Integer
        Dim lTotalBytes As Int64 = 0
        Dim arrReadBuff(60000) As Byte
        Dim result As New cSocket.cReadResult
        Me.m_bAbortRead = False
        result.m_bPacketComplete = False
        result.m_arrBytes = Nothing
        result.m_szData = String.Empty
        result.m_eErrorCode = eErrorCodes.eNoError
        Dim dtTimeOut As Date = Date.Now.AddSeconds(iTimeOut)
        Dim bFirstRead As Boolean = True
        While True
            If Date.Now >= dtTimeOut Then
                result.m_eErrorCode = eErrorCodes.eTimeOut
                Me.m_szLastError = "Timeout"
                Exit While
            End If
            If Me.m_bAbortRead Then
                ' An abort is reported with the eTimeOut code; only m_szLastError ("Aborted")
                ' tells it apart from a real timeout.
                result.m_eErrorCode = eErrorCodes.eTimeOut
                Me.m_szLastError = "Aborted"
                Exit While
            End If
            If Me.m_objSocket Is Nothing Then
                result.m_eErrorCode = eErrorCodes.eDisconnected
                Me.m_szLastError = "No Socket"
                Exit While
            End If
            ' ConnectedWithPoll detects a closed peer, which Socket.Connected reports only after
            ' an operation has failed.
            If Not Me.ConnectedWithPoll Then
                result.m_eErrorCode = eErrorCodes.eDisconnected
                Me.m_szLastError = "Not Connected"
                Exit While
            End If
            iBytesRead = -1
            arrReadBuff.Initialize()
            If bFirstRead Then
                If Me.Available > 0 Then
                    iBytesRead = Me.ReadBytes(arrReadBuff)
                Else
                    iBytesRead = 0
                End If
                bFirstRead = False
            Else
                If Me.Available > 0 Then
                    iBytesRead = Me.ReadBytes(arrReadBuff)
                Else
                    iBytesRead = 0
                End If
            End If
            If iBytesRead > 0 Then
                ' Each received chunk restarts the idle window, so with iTimeOut 5 and a chunk
                ' every 4 seconds the read never times out.
                dtTimeOut = Date.Now.AddSeconds(iTimeOut)
                lTotalBytes = lTotalBytes + iBytesRead
                AddToArray(arrReadBuff, result.m_arrBytes, iBytesRead)

                'check end markers this time round
                Dim iEndMkr As Integer = -1
                If bEndMkr > 0 Then
                    For iPos As Integer = 0 To (result.m_arrBytes.Length - 1)
                        If result.m_arrBytes(iPos) = bEndMkr Then
                            iEndMkr = iPos
                            Exit For
                        End If
                    Next
                End If
                If iEndMkr <> -1 Then
                    result.m_szData = System.Text.Encoding.Default.GetString(result.m_arrBytes, 0, iEndMkr)
                    Me.m_arrUnread = cSimpleTCPClient.BytesAfter(result.m_arrBytes, iEndMkr)
                    ReDim Preserve result.m_arrBytes(iEndMkr)
                    result.m_bPacketComplete = True
                Else
                    result.m_szData = System.Text.Encoding.Default.GetString(result.m_arrBytes, 0, result.m_arrBytes.Length)
                End If
                If result.m_bPacketComplete Then
                    If bStartMarker > 0 Then
                        If result.m_szData.StartsWith(Chr(bStartMarker)) Then
                            result.m_szData = Mid(result.m_szData, 2)
                        Else
                            result.m_szData = String.Empty
                            result.m_bPacketComplete = False

                        End If
                    End If
                    If szFieldSep.Length > 0 Then
                        result.m_arrDataBits = result.m_szData.Split(szFieldSep)
                    End If
                    Exit While
                End If
            Else
                System.Threading.Thread.Sleep(30)
            End If
        End While
        Return result
    End Function
    ''' <summary>
    ''' Encodes with Encoding.Default, the same encoding the Read methods decode with, so text
    ''' passes between them unchanged.
    ''' </summary>
    Public Function Send(ByVal szData As String) As Boolean
        Dim arrBytes As Byte() = Me.ConvertStringToByteArray(szData)
        Return Me.WriteBytes(arrBytes)
    End Function
    Public Function Send(ByVal arrBytes As Byte()) As Boolean
        Return Me.WriteBytes(arrBytes)
    End Function
    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(stringToConvert)
    End Function
    ''' <summary>
    ''' Returns True only when every byte was handed off. A hard failure (-1) closes the connection,
    ''' so a later ReConnect returns False. A short send on the raw socket returns False but leaves
    ''' the connection open.
    ''' </summary>
    Public Function WriteBytes(ByVal arrData As Byte()) As Boolean
        Dim iSent As Integer = 0
        If Not Me.m_objSocket Is Nothing Then
            If Me.UseSSLVersion = eSSL.eNONE Then
                Try
                    iSent = Me.m_objSocket.Send(arrData, 0, arrData.Length, SocketFlags.None)
                Catch ex As Exception
                    Me.m_szLastError = ex.Message
                    iSent = -1
                End Try
            Else
                If Not Me.m_objSSLStream Is Nothing Then
                    Try
                        Me.m_objSSLStream.Write(arrData, 0, arrData.Length)
                        ' SslStream.Write either writes the whole array or throws, so success
                        ' counts as a full send.
                        iSent = arrData.Length
                    Catch ex As Exception
                        Me.m_szLastError = ex.Message
                        iSent = -1
                    End Try
                Else
                    iSent = -1
                    Me.m_szLastError = "No SSL Stream"
                End If
            End If
        Else
            iSent = -1
            Me.m_szLastError = "NULL Socket"
        End If
        If iSent = -1 Then
            Me.Close()
            Return False
        Else
            If iSent = arrData.Length Then
                Return True
            Else
                Me.m_szLastError = "Failed To Send All Data"
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Connect calls this once the connection is up. Each option is set in its own Try, so one
    ''' unsupported option does not stop the rest. The timeouts come from TimeOutSeconds: the
    ''' default of 3 gives 3000 ms for blocking receive and send.
    ''' </summary>
    Private Sub SetSocketOptions(ByRef objSocket As Socket)
        Try
            objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, m_lRecieveBuffLen)
        Catch ex As Exception
        End Try
        Try
            objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, Me.TimeOutSeconds * 1000)
        Catch ex As Exception
        End Try
        Try
            objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, Me.TimeOutSeconds * 1000)
        Catch ex As Exception
        End Try
        Try
            objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, m_lRecieveBuffLen)
        Catch ex As Exception
        End Try
        Try
            objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
        Catch ex As Exception
        End Try
        Me.SetKeepAlive(Me.m_objSocket, 1000, 1000)
    End Sub


    ''' <summary>
    ''' Builds the 12-byte keep-alive structure that IOControlCode.KeepAliveValues expects: an on
    ''' flag, the idle time and the retry interval, each as a 4-byte value from BitConverter. A zero
    ''' time or interval writes an off flag. Returns False when IOControl throws.
    ''' </summary>
    Private Function SetKeepAlive(ByRef tcpSocket As System.Net.Sockets.Socket, ByVal keepAliveTime As UInteger, ByVal keepAliveInterval As UInteger) As Boolean
        'NOTE: *all* parameters are specified in milliseconds.
        'keepAliveTime specifies the timeout, in milliseconds, with no activity until the first keep - alive packet is sent.
        'keepAliveInterval specifies the interval, in milliseconds, between when successive keep - alive packets are sent if no acknowledgement is received.
        Dim keepAliveOnByte As Byte() = New Byte((3) * 4 - 1) {}
        Dim intOnByte As UInteger = &H1
        If keepAliveTime = 0 Or keepAliveInterval = 0 Then intOnByte = 0
        System.Array.Copy(System.BitConverter.GetBytes(intOnByte), 0, keepAliveOnByte, 0 * 4, 4)
        System.Array.Copy(System.BitConverter.GetBytes(keepAliveTime), 0, keepAliveOnByte, 1 * 4, 4)
        System.Array.Copy(System.BitConverter.GetBytes(keepAliveInterval), 0, keepAliveOnByte, 2 * 4, 4)
        Try
            Dim bytesWrittenConnectionStatus As Byte() = System.BitConverter.GetBytes(CType(0, UInteger))
            tcpSocket.IOControl(IOControlCode.KeepAliveValues, keepAliveOnByte, bytesWrittenConnectionStatus)
        Catch ex As System.Exception
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Accepts every server certificate, whatever sslPolicyErrors reports. SetupSSL passes it to
    ''' the SslStream only when IgnoreSSLErrors is True.
    ''' </summary>
    Public Function CertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
        Return True
    End Function


    ''' <summary>
    ''' SetupSSL reads this when it first builds the SslStream, so it must be set before Connect.
    ''' </summary>
    Public Property IgnoreSSLErrors() As Boolean
        Get
            Return Me.m_bIgnoreSSLErrors
        End Get
        Set(ByVal Value As Boolean)
            Me.m_bIgnoreSSLErrors = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds a NetworkStream and an SslStream over the connected socket and runs the client
    ''' handshake against m_szHostName. With eNONE it does nothing and returns True. Existing
    ''' streams are reused; Close is what releases them between connections. When stream creation or
    ''' authentication throws, it returns False and sets m_szLastError.
    ''' </summary>
    Private Function SetupSSL() As Boolean
        Dim bRet As Boolean = False
        Me.m_szLastError = String.Empty
        If Me.UseSSLVersion() <> eSSL.eNONE Then
            If Me.m_objNetworkStream Is Nothing Then
                Try
                    Me.m_objNetworkStream = New NetworkStream(Me.m_objSocket)
                Catch ex As Exception
                    Me.m_szLastError = ex.Message
                    bRet = False
                End Try
            End If
            If Not Me.m_objNetworkStream Is Nothing Then
                If Me.m_objSSLStream Is Nothing Then
                    Try
                        If Me.IgnoreSSLErrors Then
                            Me.m_objSSLStream = New SslStream(Me.m_objNetworkStream, False, New RemoteCertificateValidationCallback(AddressOf CertificateValidationCallback), Nothing)
                        Else
                            Me.m_objSSLStream = New SslStream(Me.m_objNetworkStream)
                        End If
                    Catch ex As Exception
                        Me.m_szLastError = ex.Message
                        bRet = False
                    End Try
                End If
            End If
            If Not Me.m_objSSLStream Is Nothing Then
                bRet = True
                Select Case Me.UseSSLVersion()
                    Case eSSL.eSSL12
                        Try
                            ' Limits the handshake to TLS 1.2 and asks for certificate revocation
                            ' checking.
                            Me.m_objSSLStream.AuthenticateAsClient(Me.m_szHostName, Nothing, Security.Authentication.SslProtocols.Tls12, True)
                            Me.m_szLastError = String.Empty
                            bRet = True
                        Catch ex As Exception
                            Me.m_szLastError = ex.Message
                            bRet = False
                        End Try
                    Case Else
                        Try
                            ' Uses the protocols the runtime allows by default. A failure here
                            ' also leaves bRet False.
                            Me.m_objSSLStream.AuthenticateAsClient(Me.m_szHostName)
                        Catch ex As Exception
                            Me.m_szLastError = ex.Message
                            bRet = False
                        End Try
                End Select
            End If
        Else
            bRet = True
        End If
        Return bRet
    End Function
    ReadOnly Property GetLastError() As String
        Get
            If Me.m_szLastError Is Nothing Then
                Return String.Empty
            Else
                Return Me.m_szLastError
            End If
        End Get
    End Property


#Disable Warning IDE1006 ' Naming Styles
    ''' <summary>
    ''' Used both as the connect timeout passed to cTCPTimeoutConnect and, times 1000, as the socket
    ''' send and receive timeouts. Changes take effect at the next Connect; the Read methods take
    ''' their own timeout argument.
    ''' </summary>
    Private m_iTimeOutSeconds As Integer = 3
#Enable Warning IDE1006 ' Naming Styles
    Property TimeOutSeconds() As Integer
        Get
            Return Me.m_iTimeOutSeconds
        End Get
        Set(ByVal iNew As Integer)
            Me.m_iTimeOutSeconds = iNew
        End Set
    End Property

    ''' <summary>
    ''' Connect stores this before any check, so it holds the last requested port even when that
    ''' Connect failed.
    ''' </summary>
    ReadOnly Property Port() As Integer
        Get
            Return m_iPort
        End Get
    End Property
    ''' <summary>
    ''' Also set at the very start of Connect, so it shows the last requested address or name
    ''' whether or not the connection succeeded.
    ''' </summary>
    ReadOnly Property Server() As String
        Get
            If Me.m_szServer Is Nothing Then Return String.Empty Else Return Me.m_szServer
        End Get
    End Property

#Disable Warning IDE1006 ' Naming Styles
    Private m_bIgnoreSSLErrors As Boolean
#Enable Warning IDE1006 ' Naming Styles

    ''' <summary>
    ''' Decides whether szIPorHost is a dotted IPv4 address or a name. Text of at most 15
    ''' characters, with exactly three dots, that IPAddress.TryParse accepts is used as is; anything
    ''' else is looked up in DNS and the first IPv4 address is taken. It then replaces any existing
    ''' socket, connects with a timeout, applies socket options and runs SetupSSL. Every failure
    ''' path ends in Close.
    ''' </summary>
    Public Function Connect(ByVal szIPorHost As String, ByVal iPort As Integer) As Boolean

        Dim szIP As String = String.Empty
        Dim bRet As Boolean = False
        Me.m_iPort = iPort
        Me.m_szServer = szIPorHost
        If Not szIPorHost Is Nothing Then
            If szIPorHost.Length > 0 Then
                Dim bTestForHostName As Boolean = False
                Dim iDotCnt As Integer = 0
                ' 15 is the longest dotted IPv4 text (four 3-digit parts and three dots), so a
                ' string of 16 or more characters always goes to DNS.
                If szIPorHost.Length <= 15 Then
                    For Each c In szIPorHost
                        If c = "." Then
                            iDotCnt += 1
                        End If
                    Next
                    If iDotCnt <> 3 OrElse Not System.Net.IPAddress.TryParse(szIPorHost, Nothing) Then bTestForHostName = True
                Else
                    bTestForHostName = True
                End If
                If bTestForHostName = True Then
                    Me.m_szHostName = szIPorHost
                    Dim arrAddress As System.Net.IPAddress() = Nothing
                    Try
                        arrAddress = System.Net.Dns.GetHostAddresses(szIPorHost)
                    Catch ex As Exception
                        m_szLastError = ex.Message
                    End Try
                    If Not arrAddress Is Nothing Then
                        For Each objAddress As System.Net.IPAddress In arrAddress
                            ' Only InterNetwork addresses are taken, because the socket below is
                            ' created for IPv4. A host that resolves only to IPv6 ends with
                            ' "Failed To Get IP From Host".
                            If objAddress.AddressFamily = AddressFamily.InterNetwork Then
                                szIP = objAddress.ToString()
                                Exit For
                            End If
                        Next
                    End If
                Else
                    szIP = szIPorHost
                End If
                If szIP.Length > 0 Then
                    If Not Me.m_objSocket Is Nothing Then
                        Me.Close()
                    End If
                    Try
                        Me.m_objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
                    Catch ex As Exception
                        Me.m_szLastError = ex.Message
                        Me.m_objSocket = Nothing
                    End Try
                    If Not Me.m_objSocket Is Nothing Then
                        Try
                            Me.m_objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                        Catch ex As Exception
                        End Try
                        ' Success is judged afterwards from Me.Connected, not from a value
                        ' returned by this object.
                        Dim objTimeOutConnect As New cTCPTimeoutConnect(Me.m_objSocket, Me.TimeOutSeconds, szIP, iPort)

                        objTimeOutConnect.Connect()
                        If Me.Connected = True Then
                            Me.SetSocketOptions(Me.m_objSocket)
                            If Me.SetupSSL Then
                                Me.m_szConnectedIP = szIP
                                bRet = True
                            End If
                        End If
                    End If
                Else
                    m_szLastError = "Failed To Get IP From Host"
                End If
            Else
                m_szLastError = "No IP Address"
            End If
        Else
            m_szLastError = "No IP Address"
        End If
        ' Also releases the socket created above when the connect or the TLS handshake failed.
        If Not bRet Then Me.Close()
        Return bRet
    End Function


    ''' <summary>
    ''' Adds the leftover byte count to what the system has buffered, so the Read loops treat saved
    ''' bytes as ready data. A socket error counts as 0 bytes.
    ''' </summary>
    ReadOnly Property Available() As Integer
        Get
            Dim iTot As Integer = 0
            If Not Me.m_objSocket Is Nothing Then
                Try
                    iTot = Me.m_objSocket.Available()
                Catch ex As Exception
                    iTot = 0
                End Try
            End If
            If Not Me.m_arrUnread Is Nothing Then iTot += Me.m_arrUnread.Length
            Return iTot
        End Get
    End Property


    ''' <summary>
    ''' Default indexed property. Poll waits up to 1000 microseconds (1 ms) for the given mode, and
    ''' False is returned when there is no socket.
    ''' </summary>
    Default ReadOnly Property PollSocket(ByVal eMode As SelectMode) As Boolean
        Get
            If Not Me.m_objSocket Is Nothing Then
                If Not Me.m_objSocket Is Nothing Then
                    Return Me.m_objSocket.Poll(1000, eMode)
                End If
            End If
            Return False
        End Get
    End Property
    ''' <summary>
    ''' A socket that polls readable while Available is 0 has had its peer close or reset, so that
    ''' case returns False. Because Available includes leftover bytes, pending leftover data keeps
    ''' the result True. Any exception also gives False.
    ''' </summary>
    Public Function ConnectedWithPoll() As Boolean
        Dim bRet As Boolean = False
        Try
            SyncLock Me
                If Not Me.m_objSocket Is Nothing Then
                    Dim bSelectRead = Me.m_objSocket.Poll(1000, Net.Sockets.SelectMode.SelectRead)
                    Dim bAvailableZero = (Me.Available = 0)
                    If bSelectRead AndAlso bAvailableZero = True Then
                        bRet = False
                    Else
                        bRet = True
                    End If
                Else
                    bRet = False
                End If
            End SyncLock
        Catch ex As Exception
            bRet = False
        End Try
        ' Sleep(0) gives up the rest of the time slice after a failed check.
        If Not bRet Then Threading.Thread.Sleep(0)
        Return bRet
    End Function


    ''' <summary>
    ''' Socket.Connected reflects the state as of the last operation, so a peer that closed quietly
    ''' can still read as True here. ConnectedWithPoll catches that case.
    ''' </summary>
    ReadOnly Property Connected() As Boolean
        Get
            Dim bRet As Boolean = False
            If Not Me.m_objSocket Is Nothing Then
                Try
                    bRet = Me.m_objSocket.Connected
                Catch ex As Exception
                    bRet = False
                    Me.m_szLastError = "Connection Error: " & ex.Message
                End Try
            End If
            Return bRet
        End Get
    End Property
    ''' <summary>
    ''' Releases the leftover buffer, the streams and the socket in that order, ignoring any
    ''' exception. Each field is set to Nothing, so a second call does nothing more.
    ''' m_szConnectedIP, m_szHostName and the port keep their values.
    ''' </summary>
    Public Sub Close()
        Me.m_arrUnread = Nothing
        If Not Me.m_objNetworkStream Is Nothing Then
            Try
                Me.m_objNetworkStream.Close()
                Me.m_objNetworkStream.Dispose()
            Catch ex As Exception
            End Try
            Me.m_objNetworkStream = Nothing
        End If
        If Not Me.m_objSSLStream Is Nothing Then
            Try
                Me.m_objSSLStream.Close()
            Catch ex As Exception
            End Try
            Try
                Me.m_objSSLStream.Dispose()
            Catch ex As Exception
            End Try
            Me.m_objSSLStream = Nothing
        End If
        If Not Me.m_objSocket Is Nothing Then
            If Me.Connected Then
                Try
                    ' Shutdown runs only while the socket is connected; the socket is closed in
                    ' either case.
                    Me.m_objSocket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception
                End Try
            End If
            Try
                Me.m_objSocket.Close()
            Catch ex As Exception
            End Try
            Me.m_objSocket = Nothing
        End If

    End Sub

    ''' <summary>
    ''' The values match System.Net.SecurityProtocolType, so a member can be converted to it with
    ''' CType.
    ''' </summary>
    Public Enum MySecurityProtocolType
        Ssl3 = System.Net.SecurityProtocolType.Ssl3
        Tls = System.Net.SecurityProtocolType.Tls
        Tls11 = 768 ' SecurityProtocolType.Tls11
        Tls12 = 3072 ' SecurityProtocolType.Tls12
    End Enum
End Class
