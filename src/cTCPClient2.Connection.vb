' Runs one client connection to a master terminal, used to send numbered jobs and read the framed
' replies. Every Connect variant first closes the shared cTcp socket and then reconnects it. An IP
' address is looked up by terminal number when the record has none. InitJob or InitKVJob then
' sends a newline-separated header as an INITJOB packet and waits for the reply in GetReply.
' GetReply polls the socket and feeds chunks from one reused receive buffer into a
' cTCPDataBuffer2. OpenTrack builds on this sequence: it sends the job, reads a status code, then
' streams a transaction file to disk, deserializes it and acknowledges with "1" or "0". Calls on
' one instance share the socket and buffer, so they must run in this order, one job at a time.
Imports EposDatabase

Partial Public Class cTCPClient2
    ''' <summary>
    ''' The one socket object for this instance; CloseSocket only closes it, so each Connect and
    ''' ReConnect reuses this same object.
    ''' </summary>
    Private m_objClientSocket As New cTcp()
    ''' <summary>
    ''' Timeout used only by the Connect overload that takes an ECR record and port; the other
    ''' overloads pass their own fixed or caller-given seconds.
    ''' </summary>
    Private m_iConnectionTimeOutSeconds As Integer = 4

    Private m_lRecieveBuffLen As Integer = 60000
    ''' <summary>
    ''' VB array bounds are inclusive, so this allocates 60001 bytes (indices 0 to 60000); both
    ''' GetReply overloads read into this one buffer on every chunk.
    ''' </summary>
    Private m_Recievebytebuffer() As Byte = New Byte(m_lRecieveBuffLen) {}
    Private m_szAppPath As String = String.Empty
    Private m_bLocalFileComms As Boolean = False
    Private m_eDoRunJob_bOnThread As Boolean = False
    Private m_eDoRunJob_szData As String = String.Empty


    Partial Public Class cPostToRoomResult
        Public m_bError As Boolean = False
        Public m_szErrorDesc As String = String.Empty
        Public m_szReference As String = String.Empty

        ''' <summary>
        ''' Treats m_szErrorDesc as fixed-width 16-character fields and turns them into folios only
        ''' when one field is a lone "?"; otherwise it returns Nothing, as it also does when
        ''' m_bError is False or the text is one character or shorter.
        ''' </summary>
        Public Function GetFolios() As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult()
            Dim objFolio As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult = Nothing
            Dim bASKSeen As Boolean = False
            Dim arrFolios() As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult = Nothing

            If m_bError AndAlso m_szErrorDesc.Length > 1 Then
                Dim iCount As Integer = 1
                Dim objAL As New ArrayList
                Dim szField As String = String.Empty

                ' Characters are gathered until 16 have been seen; a trailing field shorter than
                ' 16 never reaches the check below and is dropped, so a 40-character text yields
                ' fields 1-16 and 17-32 and loses the last 8.
                For Each szChar As String In m_szErrorDesc
                    szField &= szChar
                    If iCount = 16 Then
                        ' Padding is trimmed, so all-blank fields are skipped rather than stored;
                        ' the "?" field sets the flag and is not itself a folio.
                        szField = Trim(szField)
                        If szField.Length > 0 Then
                            If szField = "?" Then
                                bASKSeen = True
                            Else
                                objAL.Add(szField)
                            End If
                        End If
                        szField = String.Empty
                        iCount = 1
                    Else
                        iCount += 1
                    End If
                Next

                If bASKSeen Then
                    ' Guest numbers are 1-based in field order, so the first non-"?" field becomes
                    ' guest 1 even when "?" came before or after it.
                    Dim iTotalFolios As Integer = 1
                    For Each szItem As String In objAL
                        objFolio = New cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult
                        objFolio.m_iGuestNo = iTotalFolios
                        ' The description drops the first character of the field, while the item
                        ' data keeps the full trimmed field; a one-character field gives an empty
                        ' description.
                        objFolio.m_szDesc = Mid$(szItem, 2)
                        objFolio.m_szItemData = szItem

                        Dim iArrayIdx As Integer
                        ' The array grows by one element per folio using ReDim Preserve, so it
                        ' stays Nothing when no folio fields were collected.
                        If arrFolios Is Nothing Then
                            iArrayIdx = 0
                            ReDim arrFolios(iArrayIdx)
                        Else
                            iArrayIdx = arrFolios.Length
                            ReDim Preserve arrFolios(iArrayIdx)
                        End If
                        arrFolios(iArrayIdx) = objFolio

                        iTotalFolios += 1
                    Next
                End If
            End If
            Return arrFolios
        End Function
    End Class

    Public Class cGetReportFileResult
        Public m_szFileName As String
        Public m_bOK As Boolean
        Public m_szError As String
    End Class

    Public Class cOpenPortResult
        Public m_eResult As eComPortStatus
        Public m_szError As String
        Public m_ePaperStatus As cTCPSession.eNumPrinterPaperStatus
    End Class


    Public Class cSetTrackOwnerResult
        Public m_bOK As Boolean
        Public m_szError As String
    End Class

    ''' <summary>
    ''' Asks the master to open or create a track, sending the job through InitJob with a 10-second
    ''' reply wait. On code 2 it fetches the transaction file, deserializes it and acknowledges it.
    ''' The returned TrackResult carries the outcome code, any error text and, on success, the
    ''' transaction.
    ''' </summary>
    Public Function OpenTrack(iLocation As Integer, ByRef objCurrentClerk As cClerkRec, eType As cTransaction.eTrackType,
                            lOffset As Long, lBillNo As Long,
                            bAutoAssignBillNo As Boolean,
                            bSaleSuspended As Boolean,
                            bTraining As Boolean,
                            bFloatInLocationOnly As Boolean,
                            bCreate As Boolean,
                            szSeatKey As String,
                            szTrackDesc As String,
                            lClerkLockedToTrack As Long,
                            bIgnoreClerkNextPickup As Boolean,
                            objPreviousTransaction As cTransaction,
                            lMaxBillNo As Long) As TrackResult
        Dim objSlave As cTCPDataBuffer2 = Nothing
        Dim objRecieve As cTCPDataBuffer2 = Nothing
        Dim objResult As New TrackResult

        objResult.szError = String.Empty
        objResult.szFileName = String.Empty

        Dim bServer As Boolean = False
        Dim lClerkID As Long = 0
        Dim bEngineer As Boolean = False
        ' Without a clerk the ID sent is 0.
        If objCurrentClerk IsNot Nothing Then
            lClerkID = objCurrentClerk.ClerkID
            bEngineer = objCurrentClerk.EngineerClerk
        End If

        ' The server flag is True only when this terminal's record exists and its platform is
        ' anything other than IrcBinary.
        If Not m_objThisEcr Is Nothing Then
            If m_objThisEcr.Platform = cECRRec.eNumPlatform.IrcBinary Then
                bServer = False
            Else
                bServer = True
            End If
        Else
            bServer = False
        End If

        Dim szPrevTransGUID As String = String.Empty
        If objPreviousTransaction IsNot Nothing Then
            szPrevTransGUID = objPreviousTransaction.TransactionGUID
        End If

        ' Seventeen fields are joined with ChrW(31), in a fixed order the receiver reads by
        ' position. Booleans go as "True"/"False" text, and an absent previous transaction sends
        ' an empty GUID field. Any field text that itself contains ChrW(31) would shift every
        ' later field.
        objSlave = InitJob(cTCPServer2.IRCJobTypes.OpenTrack, iLocation &
                            ChrW(31) & lClerkID &
                            ChrW(31) & eType &
                            ChrW(31) & lOffset &
                            ChrW(31) & lBillNo &
                            ChrW(31) & bAutoAssignBillNo &
                            ChrW(31) & bSaleSuspended &
                            ChrW(31) & bTraining &
                            ChrW(31) & bFloatInLocationOnly &
                            ChrW(31) & bCreate &
                            ChrW(31) & bServer &
                            ChrW(31) & szSeatKey &
                            ChrW(31) & szTrackDesc &
                            ChrW(31) & lClerkLockedToTrack &
                            ChrW(31) & bIgnoreClerkNextPickup &
                            ChrW(31) & szPrevTransGUID &
                            ChrW(31) & lMaxBillNo, 10)

        If objSlave.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            Dim iResult As Integer
            Try
                ' Val gives 0 for non-numeric text, and an empty data array throws and gives -1;
                ' both fall through to Case Else as a comms error.
                iResult = System.Math.Round(Val(objSlave.DataArray(0)))
            Catch ex As Exception
                iResult = -1
            End Try
            Select Case iResult
                Case 1  'CommsError
                    objResult.eReturn = eNumTrackResultReturnCodes.CommsError
                    ' Lock details come in fields 1 to 3; fields 4, 5 and 6 are read only when the
                    ' reply is long enough to carry them.
                    If objSlave.DataArray.Length > 1 Then
                        objResult.LockedOnEcr = objSlave.GetDataArrayValue(1)
                        objResult.LockedToClerk = objSlave.GetDataArrayValue(2)
                        objResult.szError = objSlave.DataArray(3)
                        If objSlave.DataArray.Length > 4 Then
                            objResult.TrackLockedToClerk = objSlave.GetDataArrayValue(4)
                        End If
                        If objSlave.DataArray.Length > 5 Then
                            objResult.EFTLockedOnECR = objSlave.GetDataArrayValue(5)
                        End If
                        If objSlave.DataArray.Length > 6 Then
                            objResult.szFileName = objSlave.DataArray(6)
                        End If
                    End If
                Case 2  'Track Returned OK
                    objResult.eReturn = eNumTrackResultReturnCodes.TrackOK
                    ' Success layout: field 1 is the file name without extension, 2 its byte size,
                    ' 3 and 4 Boolean flags parsed with CBool, 5 the item count.
                    objResult.szFileName = objSlave.DataArray(1)
                    objResult.lFileSize = objSlave.GetDataArrayValue(2)
                    objResult.bHasASuspendedSale = CBool(objSlave.DataArray(3))
                    objResult.bNewTransCreated = CBool(objSlave.DataArray(4))
                    objResult.lItemsOnTrack = objSlave.GetDataArrayValue(5)
                Case 3  'Multiple Track Found
                    objResult.eReturn = eNumTrackResultReturnCodes.MultiEntrys
                    ' For multiple matches or a track not on the master, the whole reply string is
                    ' kept in szFileName for the caller to interpret.
                    objResult.szFileName = objSlave.DataString
                Case 4  'Track Not On Master
                    objResult.eReturn = eNumTrackResultReturnCodes.TrackNotOnMaster
                    objResult.szFileName = objSlave.DataString
                Case Else   'Probably an InitJob Fail
                    objResult.eReturn = eNumTrackResultReturnCodes.CommsError
                    objResult.szError = "Unknown Response"
            End Select
        Else
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "OpenTrack InitJob Fail: " & objSlave.ErrorMessage)
            objResult.eReturn = eNumTrackResultReturnCodes.CommsError
            objResult.szError = "Master Error: " & objSlave.ErrorMessage
        End If

        If objResult.eReturn = eNumTrackResultReturnCodes.TrackOK Then
            Dim fs As IO.FileStream = Nothing
            Dim lExpectedSize As Long = 0
            ' The local copy is m_szAppPath plus the name sent by the master plus ".Bin". It is
            ' written only when the full path resolves inside the app folder, so a name such as
            ' "..\x" ends with "Cannot Open File".
            Dim szFileName As String = m_szAppPath & objResult.szFileName & ".Bin"
            Dim bInAppFolder As Boolean = IsPathInAppFolder(szFileName)

            If bInAppFolder Then
                ' Any leftover file of the same name is removed before a fresh stream is created.
                cUtilities.DeleteFile(szFileName)

                fs = cUtilities.CreateFileStream(szFileName)
            End If

            If Not fs Is Nothing Then
                ' The same size field read above becomes the expected length, so GetReply writes
                ' the incoming bytes into fs rather than memory.
                lExpectedSize = objSlave.GetDataArrayValue(2)

                ' An empty NORMAL packet is sent first; only after it goes out is the file reply
                ' read, with a 4-second wait per chunk.
                If SendData(String.Empty) Then
                    objRecieve = GetReply(fs, lExpectedSize, 4)
                    If objRecieve.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        cLog.Log(m_szAppPath, cLog.eLogType.Comms, "OpenTrack GetReplyForFile Status: " & objRecieve.Status)
                        objResult.eReturn = eNumTrackResultReturnCodes.CommsError
                        objResult.szError = "Failed To Get Data From " & m_objClientSocket.ConnectedIP & vbNewLine & objRecieve.ErrorMessage
                    End If
                Else
                    objResult.eReturn = eNumTrackResultReturnCodes.CommsError
                    objResult.szError = "Failed To Send Data To TrackMaster"
                End If

                ' The stream is closed before Deserialize opens the same path, and on every branch
                ' that opened it.
                cUtilities.CloseFileStream(fs)

                If objRecieve IsNot Nothing Then
                    If objRecieve.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Dim szErr As String = String.Empty
                        Dim szSerial As String = String.Empty
                        ' An acknowledgement is sent in every case once a reply was read: "1" when
                        ' the transaction deserializes, "0" when it does not or the transfer
                        ' failed. The reply to the acknowledgement is not inspected.
                        objResult.objTrans = cTransaction.Deserialize(szFileName, True, szErr)
                        If objResult.objTrans Is Nothing Then
                            objResult.szError = cUsrTxt.Txt("Remote Cannot DeSerialize") & vbNewLine & System.IO.Path.GetFileName(szFileName) & vbNewLine & szErr
                            objResult.eReturn = eNumTrackResultReturnCodes.DeSerialError
                            SendAndReply("0", 4)
                        Else
                            objResult.szError = String.Empty
                            objResult.eReturn = eNumTrackResultReturnCodes.TrackOK
                            SendAndReply("1", 4)
                        End If
                    Else
                        SendAndReply("0", 4)
                    End If
                End If
            Else
                objResult.eReturn = eNumTrackResultReturnCodes.CommsError
                objResult.szError = "Cannot Open File: " & szFileName
            End If
            ' The .Bin file is deleted again whether the fetch worked or not, so it exists only
            ' during this call.
            If bInAppFolder Then
                cUtilities.DeleteFile(szFileName)
            End If
        End If

        Return objResult
    End Function

    ''' <summary>
    ''' Returns True only when szPath's full form starts with the app folder path, compared without
    ''' regard to case; any exception from an invalid path returns False.
    ''' </summary>
    Private Function IsPathInAppFolder(ByVal szPath As String) As Boolean
        Try
            ' Appending "_" makes GetDirectoryName return the app folder itself when m_szAppPath
            ' ends in a separator, e.g. "C:\App\" gives "C:\App", which then becomes "C:\App\" so
            ' "C:\AppX\..." cannot match.
            Dim szBase As String = IO.Path.GetDirectoryName(IO.Path.GetFullPath(m_szAppPath & "_"))
            If Not szBase.EndsWith(IO.Path.DirectorySeparatorChar.ToString()) Then
                szBase &= IO.Path.DirectorySeparatorChar
            End If
            Return IO.Path.GetFullPath(szPath).StartsWith(szBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub CloseSocket()
        If Not m_objClientSocket Is Nothing Then
            m_objClientSocket.Close()
        End If
    End Sub


    ''' <summary>
    ''' Connects with a fixed 4-second timeout and ignores ConnectionTimeOutSeconds; a port below 1
    ''' becomes 16000.
    ''' </summary>
    Public Function Connect(ByVal szIP As String, ByVal iPort As Integer) As Boolean
        Dim iTimeOutSecond As Integer = 4

        If iPort < 1 Then
            iPort = 16000
        End If

        ' The existing connection is closed before the IP is validated, so even a call with a
        ' Nothing or empty IP leaves the client disconnected.
        CloseSocket()

        If szIP Is Nothing Then
            Return False
        End If

        If szIP.Length = 0 Then
            Return False
        End If

        'do connect.
        Connect = m_objClientSocket.Connect(szIP, iPort, iTimeOutSecond)

        'close if not connected
        If Not Connect Then
            CloseSocket()
        End If

    End Function

    ''' <summary>
    ''' Same as the IP-string Connect but with the caller's timeout; the result is returned through
    ''' the function name.
    ''' </summary>
    Public Function ConnectWithTimeout(szIP As String, iPort As Integer, iTimeOutSeconds As Integer) As Boolean
        If iPort < 1 Then
            iPort = 16000
        End If

        CloseSocket()

        If szIP Is Nothing Then
            Return False
        End If

        If szIP.Length = 0 Then
            Return False
        End If

        'do connect.
        ConnectWithTimeout = m_objClientSocket.Connect(szIP, iPort, iTimeOutSeconds)

        'close if not connected
        If Not ConnectWithTimeout Then
            CloseSocket()
        End If
    End Function

    Public Property ConnectionTimeOutSeconds As Integer
        Get
            Return m_iConnectionTimeOutSeconds
        End Get
        Set(value As Integer)
            m_iConnectionTimeOutSeconds = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the record's IP address, or, when it is empty and EcrNo is positive, the address of the
    ''' terminal found by number. The connect timeout comes from ConnectionTimeOutSeconds. Ports
    ''' below 1 are not replaced here.
    ''' </summary>
    Public Function Connect(ByVal objEcrRec As cECRRec, Optional ByVal iPort As Integer = 16000) As Boolean
        Dim bWas As Boolean = False
        Dim szIP As String = String.Empty
        Dim objECR As cECRRec = Nothing

        If objEcrRec Is Nothing Then
            Return False
        Else
            szIP = objEcrRec.IPAddress

            'back door
            If szIP.Length = 0 Then
                If objEcrRec.EcrNo > 0 Then
                    objECR = cGlobal.FindTerminal(m_szAppPath, objEcrRec.EcrNo, m_objThisEcr)
                    If objECR IsNot Nothing Then
                        szIP = objECR.IPAddress
                    End If
                End If
            End If

            CloseSocket()

            If Not (m_objClientSocket Is Nothing) Then
                ' If the lookup found nothing, the empty IP is still passed to the socket, and the
                ' failed connect then closes it again.
                bWas = m_objClientSocket.Connect(szIP, iPort, Me.ConnectionTimeOutSeconds)
            Else
                bWas = False
            End If

            If Not bWas Then
                CloseSocket()
            End If

            Return bWas
        End If
    End Function

    ''' <summary>
    ''' Like the record-based Connect but with a 4-second timeout, cut to 2 seconds when
    ''' bShortConnect is set. Each attempt is logged with its elapsed seconds, plus the socket's
    ''' error text when it fails.
    ''' </summary>
    Public Function Connect(ByVal objEcrRec As cECRRec,
                             ByVal bShortConnect As Boolean,
                             Optional ByVal iPort As Integer = 16000) As Boolean
        Dim bWas As Boolean = False
        Dim iTimeOutSecond As Integer = 4
        Dim szIP As String = String.Empty
        Dim objECR As cECRRec = Nothing

        ' A port below 10 is only logged and is still used for the connect.
        If iPort < 10 Then
            'raise error
            cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect Warning Port < 10 " & iPort)
        End If

        If objEcrRec Is Nothing Then
            'raise error
            cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect No ECR Rec")
            Return False
        Else
            If bShortConnect Then
                iTimeOutSecond = 2
            End If

            szIP = objEcrRec.IPAddress

            'back door
            If szIP.Length = 0 Then
                If objEcrRec.EcrNo > 0 Then
                    objECR = cGlobal.FindTerminal(m_szAppPath, objEcrRec.EcrNo, m_objThisEcr)
                    If objECR IsNot Nothing Then
                        cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect Got IP From IRC: " & objEcrRec.EcrNo)
                        szIP = objECR.IPAddress
                    End If
                End If
            End If

            CloseSocket()

            If Not (m_objClientSocket Is Nothing) Then
                Dim tStart As Date = Date.Now
                ' Elapsed time is measured around the blocking connect so the log shows how long a
                ' failure took against the timeout.
                bWas = m_objClientSocket.Connect(szIP, iPort, iTimeOutSecond)
                Dim tDiff As TimeSpan = Date.Now - tStart
                If Not bWas Then
                    'raise error
                    cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort & " TimeOutSeconds: " & iTimeOutSecond & " Result = " & bWas & " Sec: " & Math.Round(tDiff.TotalSeconds, 2) & " Error: " & m_objClientSocket.ConnectError)
                Else
                    'raise log
                    cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort & " TimeOutSeconds: " & iTimeOutSecond & " Result = " & bWas & " Sec: " & Math.Round(tDiff.TotalSeconds, 2))
                End If
            Else
                'raise error
                cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort & " ClientSocket NULL")
                bWas = False
            End If

            If Not bWas Then
                CloseSocket()
            End If

            Return bWas

        End If

    End Function

    ''' <summary>
    ''' The record-based connect with a caller-supplied timeout; it resolves the IP and logs the
    ''' same way as the bShortConnect overload.
    ''' </summary>
    Public Function ConnectWithTimeout(objEcrRec As cECRRec, ByVal iTimeoutSeconds As Integer, Optional ByVal iPort As Integer = 16000) As Boolean
        Dim bWas As Boolean = False
        Dim szIP As String = String.Empty
        Dim objECR As cECRRec = Nothing

        If iPort < 10 Then
            'raise error
            cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect Warning Port < 10 " & iPort)
        End If

        If objEcrRec Is Nothing Then
            'raise error
            cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect No ECR Rec")
            Return False
        Else
            szIP = objEcrRec.IPAddress

            'back door
            If szIP.Length = 0 Then
                If objEcrRec.EcrNo > 0 Then
                    objECR = cGlobal.FindTerminal(m_szAppPath, objEcrRec.EcrNo, m_objThisEcr)
                    If objECR IsNot Nothing Then
                        cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect Got IP From IRC: " & objEcrRec.EcrNo)
                        szIP = objECR.IPAddress
                    End If
                End If
            End If

            CloseSocket()

            If Not (m_objClientSocket Is Nothing) Then
                Dim tStart As Date = Date.Now
                bWas = m_objClientSocket.Connect(szIP, iPort, iTimeoutSeconds)
                Dim tDiff As TimeSpan = Date.Now - tStart
                If Not bWas Then
                    'raise error
                    cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort & " TimeOutSeconds: " & iTimeoutSeconds & " Result = " & bWas & " Sec: " & Math.Round(tDiff.TotalSeconds, 2) & " Error: " & m_objClientSocket.ConnectError)
                Else
                    'raise log
                    cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort & " TimeOutSeconds: " & iTimeoutSeconds & " Result = " & bWas & " Sec: " & Math.Round(tDiff.TotalSeconds, 2))
                End If
            Else
                'raise error
                cLog.Log(m_szAppPath, cLog.eLogType.RevenueCalender, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort & " ClientSocket NULL")
                bWas = False
            End If

            If Not bWas Then
                CloseSocket()
            End If

            Return bWas

        End If
    End Function

    ''' <summary>
    ''' Reads one framed reply into a new cTCPDataBuffer2. It stops on a complete or overloaded
    ''' packet, a lost connection, a read error, or a wait with no bytes longer than iTimeOut
    ''' seconds.
    ''' </summary>
    Public Function GetReply(Optional ByVal iTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As cTCPDataBuffer2
        Dim objResult As New cTCPDataBuffer2(Nothing, -1)
        Dim tTimer As New cTimer(0)
        Dim iByteCount As Integer

        'save seconds if can.
        If iTimeOut < 1 Then
            ' Zero or negative timeouts are replaced by the default, so InitJob callers cannot ask
            ' for an instant return.
            iTimeOut = RECIEVE_TIMEOUT_SECONDS
        End If

        While 1 = 1
            'check connected or not.
            If Not m_objClientSocket.Connected Then
                objResult.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                Exit While
            End If

            'wait for data as may several packets 
            tTimer.TimeOutSeconds = iTimeOut
            While m_objClientSocket.Available < 1 AndAlso Not tTimer.TimerNowDue
                'not connected
                If Not m_objClientSocket.Connected Then
                    objResult.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                    Exit While
                End If

                'some data.
                If m_objClientSocket.Available >= 1 Then
                    Exit While
                End If
                Threading.Thread.Sleep(NOBYTES_DELAY_TIME)
            End While

            'timeout?
            If m_objClientSocket.Available < 1 Then
                'timeout....
                If objResult.Status <> cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED Then objResult.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
                Exit While
            End If

            'read bytes - only what we are told is avail.
            m_Recievebytebuffer.Initialize()
            ' ReadBytes returning -1 marks a socket exception; 0 bytes simply goes round the loop
            ' again to wait for more.
            iByteCount = m_objClientSocket.ReadBytes(m_Recievebytebuffer)

            'exception?
            If iByteCount = -1 Then
                objResult.Status = cTCPDataBuffer2.enumStatusTypes.EXCEPTION
                Exit While
            End If

            'data?
            If iByteCount > 0 Then

                'pass to slave to decode.
                objResult.AddData(m_Recievebytebuffer, iByteCount)

                'packet complete, or more bytes than it declared.
                If objResult.PacketComplete OrElse objResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOVERLOAD Then
                    Exit While
                End If

            End If

        End While

        Return objResult

    End Function

    ''' <summary>
    ''' Variant of GetReply that, given a positive expected size, builds the buffer over fs so
    ''' received data goes to the file. A size of 0 or less behaves like the plain overload. A
    ''' timeout below 1 is not replaced here.
    ''' </summary>
    Public Function GetReply(fs As IO.FileStream, lExpectedSize As Long, Optional ByVal iTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As cTCPDataBuffer2
        Dim tTimer As New cTimer(0)
        Dim iByteCount As Integer
        Dim Result As cTCPDataBuffer2

        If lExpectedSize > 0 Then
            Result = New cTCPDataBuffer2(fs, lExpectedSize)
        Else
            Result = New cTCPDataBuffer2(Nothing, -1)
        End If

        While True
            'check connected or not.
            If Not m_objClientSocket.Connected Then
                Result.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                Exit While
            End If

            'wait for data as may several packets 
            tTimer.TimeOutSeconds = iTimeOut
            While m_objClientSocket.Available < 1 AndAlso Not tTimer.TimerNowDue
                'not connected
                If Not m_objClientSocket.Connected Then
                    Result.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                    Exit While
                End If

                'some data.
                If m_objClientSocket.Available >= 1 Then
                    Exit While
                End If
                Threading.Thread.Sleep(NOBYTES_DELAY_TIME)
            End While

            'timeout?
            If m_objClientSocket.Available < 1 Then
                'timeout....
                If Result.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    Exit While
                End If
                Result.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
                Exit While
            End If

            'read bytes - only what we are told is avail.
            m_Recievebytebuffer.Initialize()
            iByteCount = m_objClientSocket.ReadBytes(m_Recievebytebuffer)

            'exception?
            If iByteCount = -1 Then
                Result.Status = cTCPDataBuffer2.enumStatusTypes.EXCEPTION
                Exit While
            End If

            'data?
            If iByteCount > 0 Then
                Result.AddData(m_Recievebytebuffer, iByteCount)
                'packet complete, or more bytes than it declared.
                If Result.PacketComplete OrElse Result.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOVERLOAD Then
                    Exit While
                End If
            End If
        End While

        Return Result

    End Function

    ''' <summary>
    ''' Identical to InitJob except that the header starts with "INKVJOB" and the job number comes
    ''' from the KV job enumeration.
    ''' </summary>
    Public Function InitKVJob(eJob As cTCPServer2.IRCKV2JobTypes, _
                            Optional ByVal szJobData As String = "", _
                            Optional ByVal lTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As cTCPDataBuffer2
        Dim RecievedData As cTCPDataBuffer2 = Nothing
        Dim tStart As Date

        Dim bWas As Boolean = m_objClientSocket.Connected
        tStart = Date.Now

        'if not connected try again - might be swapping to main network.. who knows....
        If Not bWas Then
            ' A dropped socket gets one ReConnect attempt before the job is sent; failure returns
            ' a NOTCONNECTED buffer instead of throwing.
            bWas = m_objClientSocket.ReConnect()
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob Reconnect Result = " & bWas & " Job = " & eJob)
        End If

        'got socket - send init job code.
        If bWas Then

            'build up data here. so we can log byte count size and actual data.
            Dim sb As New System.Text.StringBuilder
            ' Header lines, each ending in LF: tag, terminal number, description, VLan, job
            ' number, job data. Job data containing LF would appear to the receiver as extra
            ' lines.
            sb.Append("INKVJOB" & vbLf)
            sb.Append(CStr(m_objThisEcr.EcrNo) & vbLf)
            sb.Append(m_objThisEcr.Description & vbLf)
            sb.Append(CStr(m_objThisEcr.VLan) & vbLf)
            sb.Append(CStr(eJob) & vbLf)
            sb.Append(szJobData & vbLf)

            If DataTransmit(sb.ToString, cTCPServer2.PacketTypes.INITJOB) Then
                'get reply for job
                RecievedData = GetReply(lTimeOut)
                If RecievedData.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob RecievedData.Status = " & RecievedData.Status & " Job: " & eJob)
                End If
            Else
                RecievedData = New cTCPDataBuffer2(Nothing, -1)
                RecievedData.Status = cTCPDataBuffer2.enumStatusTypes.FAILEDTOSEND
                cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob RecievedData.Status = FAILEDTOSEND Job: " & eJob)
            End If
        Else
            'set Dataclsass to report error.. no comms available...
            RecievedData = New cTCPDataBuffer2(Nothing, -1)
            RecievedData.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob RecievedData.Status = NOTCONNECTED Job: " & eJob)
        End If

        'return data class
        Dim tDiff As TimeSpan = Date.Now - tStart
        ' Only jobs taking longer than 10 seconds in total are logged with their duration.
        If tDiff.TotalSeconds > 10 Then
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob Took: " & tDiff.TotalSeconds & " Job: " & eJob)
        End If

        Return RecievedData
    End Function
    ''' <summary>
    ''' Sends a job header as an INITJOB packet and returns the reply buffer, which is never
    ''' Nothing. FAILEDTOSEND or NOTCONNECTED mark jobs that never reached the reply stage. Callers
    ''' such as OpenTrack check Status for PACKETOK before reading DataArray.
    ''' </summary>
    Public Function InitJob(eJob As cTCPServer2.IRCJobTypes, _
                            Optional ByVal szJobData As String = "", _
                            Optional ByVal lTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As cTCPDataBuffer2
        Dim RecievedData As cTCPDataBuffer2 = Nothing
        Dim tStart As Date

        Dim bWas As Boolean = m_objClientSocket.Connected
        tStart = Date.Now

        'if not connected try again - might be swapping to main network.. who knows....
        If Not bWas Then
            bWas = m_objClientSocket.ReConnect()
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob Reconnect Result = " & bWas & " Job = " & eJob)
        End If

        'got socket - send init job code.
        If bWas Then

            'build up data here. so we can log byte count size and actual data.
            Dim sb As New System.Text.StringBuilder
            sb.Append("INITJOB" & vbLf)
            sb.Append(CStr(m_objThisEcr.EcrNo) & vbLf)
            sb.Append(m_objThisEcr.Description & vbLf)
            sb.Append(CStr(m_objThisEcr.VLan) & vbLf)
            sb.Append(CStr(eJob) & vbLf)
            sb.Append(szJobData & vbLf)

            ' The reply wait uses lTimeOut, which GetReply raises to the default when it is below
            ' 1.
            If DataTransmit(sb.ToString, cTCPServer2.PacketTypes.INITJOB) Then
                'get reply for job
                RecievedData = GetReply(lTimeOut)
                If RecievedData.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob RecievedData.Status = " & RecievedData.Status & " Job: " & eJob)
                End If
            Else
                RecievedData = New cTCPDataBuffer2(Nothing, -1)
                RecievedData.Status = cTCPDataBuffer2.enumStatusTypes.FAILEDTOSEND
                cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob RecievedData.Status = FAILEDTOSEND Job: " & eJob)
            End If
        Else
            'set Dataclsass to report error.. no comms available...
            RecievedData = New cTCPDataBuffer2(Nothing, -1)
            RecievedData.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob RecievedData.Status = NOTCONNECTED Job: " & eJob)
        End If

        'return data class
        Dim tDiff As TimeSpan = Date.Now - tStart
        If tDiff.TotalSeconds > 10 Then
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "InitJob Took: " & tDiff.TotalSeconds & " Job: " & eJob)
        End If

        Return RecievedData
    End Function

    ''' <summary>
    ''' A DISCONNECT packet is sent only while connected, and the socket is then closed in either
    ''' case.
    ''' </summary>
    Public Sub Disconnect()
        If Not m_objClientSocket Is Nothing Then
            If m_objClientSocket.Connected Then
                DataTransmit(String.Empty, cTCPServer2.PacketTypes.DISCONNECT)
            End If
            CloseSocket()
        End If
    End Sub

    Public Function IsConnected() As Boolean
        Return m_objClientSocket.Connected
    End Function

    ''' <summary>
    ''' Fills the instance's terminal record from objThisEcr using InitFromEcrRec, creating the
    ''' record first if none exists. InitJob, InitKVJob and OpenTrack later read its number,
    ''' description, VLan and platform.
    ''' </summary>
    Public Sub New(ByVal szAppPath As String, ByVal objThisEcr As cECRRec)
        MyBase.New()

        If m_objThisEcr Is Nothing Then
            m_objThisEcr = New cECRRec
        End If

        m_objThisEcr.InitFromEcrRec(objThisEcr)

        ' m_szAppPath is joined to file names without a separator, so it is expected to end with
        ' one: "C:\App\" gives "C:\App\Temp", while "C:\App" would give "C:\AppTemp".
        m_szAppPath = szAppPath
        ' Copies of bills fetched from the master are written to the Temp folder.
        cUtilities.CreateFolder(m_szAppPath & "Temp")

    End Sub

    ''' <summary>
    ''' Sends the text as a NORMAL packet and returns False without sending when the socket is not
    ''' connected.
    ''' </summary>
    Public Function SendData(szData As String) As Boolean
        Return DataTransmit(szData)
    End Function

    Public Function SendData(arrData As Byte()) As Boolean
        Return DataTransmit(arrData)
    End Function

    ''' <summary>
    ''' A Nothing string is sent as an empty packet. The text is converted to bytes and framed with
    ''' the packet type by CreateSendBuff before one WriteBytes call.
    ''' </summary>
    Private Function DataTransmit(ByVal szData As String, Optional ByVal ePktType As cTCPServer2.PacketTypes = cTCPServer2.PacketTypes.NORMAL) As Boolean

        Dim bWas As Boolean = False

        If Not m_objClientSocket.Connected Then
            cLog.Log(m_szAppPath, cLog.eLogType.Comms, "cTCPCLient DataTransmit Client Not Connected")
        Else
            If szData Is Nothing Then
                szData = String.Empty
            End If

            Dim arrSend() As Byte = cTCPSession.CreateSendBuff(cTCPServer2.ConvertStringToByteArray(szData), ePktType)

            bWas = m_objClientSocket.WriteBytes(arrSend)
        End If

        Return bWas
    End Function

    ''' <summary>
    ''' Byte overload of the framing send; unlike the string overload it returns False without
    ''' logging when not connected.
    ''' </summary>
    Private Function DataTransmit(ByVal arrDataBuff As Byte(), Optional ByVal ePktType As cTCPServer2.PacketTypes = cTCPServer2.PacketTypes.NORMAL) As Boolean
        If Not m_objClientSocket.Connected Then
            Return False
        Else
            'create send buffer
            Dim arrSend() As Byte = cTCPSession.CreateSendBuff(arrDataBuff, ePktType)

            'send data.
            Return m_objClientSocket.WriteBytes(arrSend)
        End If
    End Function

End Class
