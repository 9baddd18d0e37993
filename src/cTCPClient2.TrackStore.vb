' Client-side requests for a remote track server. Each public method sends one job through InitJob
' with its arguments packed into a delimited string. It then checks the reply's Status for
' PACKETOK and reads the first field or DataString as the server's answer. SaveReceipt,
' StoreTrackAfterUpdate and UpdateTrackInfo carry a transaction file in a four-step handshake: the
' job string, a "1" from the server, the file bytes through SendFileStream, then a second reply
' from GetReply that must also say "1". MoveTrack runs the other way, downloading a track file
' into the application folder and deserializing it. SubTrackFinalized and RemoveTrackFromMaster
' wait 10 seconds; every other job uses RECIEVE_TIMEOUT_SECONDS.
Imports EposDatabase.cTransaction
Imports EposDatabase.cUtilities
Imports EposDatabase.cLog

Imports System.IO

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Sends one receipt file with its header fields and reports the outcome in a
    ''' cSaveReceiptResult. m_lFileLen holds the stream length, and m_bSent is set only when both
    ''' server replies start with "1". Otherwise m_szError carries the server's second field or a
    ''' local message. SendFileStream consumes and closes the stream once the server accepts the
    ''' job; if the job is refused or the length is zero, fs is left as the caller passed it.
    ''' </summary>
    Public Function SaveReceipt(fs As FileStream, _
                                lClerkID As Long, _
                                dtDate As Date, _
                                lTransNo As Long, _
                                iTransPos As Integer, _
                                eTrackType As EposDatabase.cTransaction.eTrackType, _
                                lTrackOffset As Long, _
                                dSaleTotal As Double, _
                                szTrackName As String, _
                                szTransGUID As String, lMainMediaNo As Long, dDiscount As Double) As cTCPClient2.cSaveReceiptResult

        Dim sReply As cTCPDataBuffer2
        Dim sBuffer As cTCPDataBuffer2 = Nothing
        Dim objRet As New cTCPClient2.cSaveReceiptResult
        ' Fields of this job are joined with this character instead of the commas used by most
        ' other jobs, so a comma inside szTrackName does not start a new field.
        Dim ch As Char = "●"

        ' A stream whose Length cannot be read, such as one already closed, counts as empty. That
        ' skips the whole exchange and reports "No File Length".
        Try
            objRet.m_lFileLen = fs.Length
        Catch ex As Exception
            objRet.m_lFileLen = 0
        End Try

        If objRet.m_lFileLen > 0 Then

            ' Field order is fixed: clerk, transaction number, position, track type as its numeric
            ' value, offset and sale total. Next come the date parts day, month, year, hour and
            ' minute, with seconds dropped. Last are track name, GUID, file length, main media
            ' number and discount.
            sReply = Me.InitJob(cTCPServer2.IRCJobTypes.SaveReceipt, lClerkID & ch & _
                                lTransNo & ch & _
                                iTransPos & ch & _
                                eTrackType & ch & _
                                lTrackOffset & ch & _
                                dSaleTotal & ch & _
                                dtDate.Day & ch & _
                                dtDate.Month & ch & _
                                dtDate.Year & ch & _
                                dtDate.Hour & ch & _
                                dtDate.Minute & ch & _
                                szTrackName & ch & _
                                szTransGUID & ch & _
                                objRet.m_lFileLen.ToString & ch & _
                                lMainMediaNo & ch & _
                                dDiscount, RECIEVE_TIMEOUT_SECONDS)
            ' Two checks are needed. PACKETOK only means a reply arrived; field 0 carries the
            ' server's own yes or no, and field 1 its reason for a refusal.
            If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

                'Send Was Successful But Did The Server Do What We Wanted ?
                If sReply(0) = "1" Then

                    'The Slave Is Ready To Send Other End We Can Assume The Job Was Issued Correctly
                    If SendFileStream(fs, Nothing) Then

                        'Got Response ?
                        sBuffer = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                        If sBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            If sBuffer(0) = "1" Then
                                objRet.m_bSent = True
                            Else
                                objRet.m_szError = sBuffer(1)
                            End If
                        Else
                            objRet.m_szError = sBuffer.ErrorMessage
                        End If
                    Else
                        objRet.m_szError = "Failed To Send File"
                    End If

                Else

                    'Server Refused To Play Ball
                    objRet.m_szError = sReply(1)
                End If

            Else
                objRet.m_szError = sReply.ErrorMessage
            End If

        Else
            objRet.m_szError = "No File Length"
        End If

        Return objRet

    End Function

    ''' <summary>
    ''' Serializes the transaction to "&lt;szAppPath&gt;&lt;TransactionGUID&gt;.Bin", sends a
    ''' cTrackSendData header and then the file. Returns True only when both server replies are
    ''' exactly "1". Location and training flag come from the transaction here, whereas
    ''' UpdateTrackInfo takes them as arguments. The .Bin file is deleted only on success, so after
    ''' a failure it stays in szAppPath.
    ''' </summary>
    Public Function StoreTrackAfterUpdate(szAppPath As String, _
                                          objTransaction As EposDatabase.cTransaction, _
                                          ByRef objCurrentClerk As EposDatabase.cClerkRec, _
                                          iThisEcr As Integer) As Boolean

        Dim bReturn As Boolean = False
        Dim sReply As cTCPDataBuffer2
        Dim fs As FileStream
        Dim sBuffer As cTCPDataBuffer2 = Nothing
        Dim objTrackSendData As New EposDatabase.cTrackSendData
        Dim szPathAndFileName As String = String.Empty
        Dim szError As String = String.Empty

        ' szAppPath is joined without a separator, so it must already end with one.
        szPathAndFileName = szAppPath & objTransaction.TransactionGUID & ".Bin"
        ' Serialize must return a positive value for anything to be sent. Zero or less skips to
        ' returning False with no file opened.
        If objTransaction.Serialize(szPathAndFileName, szError) > 0 Then

            'Open The File Stream
            fs = EposDatabase.cUtilities.OpenFileStream(szPathAndFileName)

            'Init The Data Send
            objTrackSendData.InitFromTrans(objTransaction)
            ' FileSize tells the server how many bytes follow the handshake, so it is read from
            ' the stream opened on the freshly serialized file.
            objTrackSendData.FileSize = fs.Length
            objTrackSendData.Location = objTransaction.Location
            objTrackSendData.Training = objTransaction.TrainingTrack
            objTrackSendData.CurrentClerk = objCurrentClerk.ClerkID
            objTrackSendData.LastEcrStored = iThisEcr
            objTrackSendData.FirstClerkSoldItem = objTransaction.FirstClerkSoldItem

            ' Unlike SaveReceipt, acceptance is judged on the whole DataString rather than on its
            ' first field.
            sReply = Me.InitJob(cTCPServer2.IRCJobTypes.StoreTrackAfterUpdate, objTrackSendData.SendString, RECIEVE_TIMEOUT_SECONDS)
            If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

                'Send Was Successful But Did The Server Do What We Wanted ?
                If sReply.DataString = "1" Then

                    'The Slave Is Ready To Send Other End We Can Assume The Job Was Issued Correctly
                    If SendFileStream(fs, Nothing) Then

                        'Got Response ?
                        sBuffer = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                        If sBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            If sBuffer.DataString = "1" Then
                                bReturn = True
                            End If
                        End If

                    End If

                End If

            End If

            ' SendFileStream closes fs itself when it runs. This call covers the paths where the
            ' server refused the job before any bytes went out.
            EposDatabase.cUtilities.CloseFileStream(fs)

        End If

        If bReturn Then

            EposDatabase.cUtilities.DeleteFile(szPathAndFileName)

        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Same handshake as StoreTrackAfterUpdate, but with a stream the caller already holds.
    ''' Location, training flag, clerk and lock release are passed in explicitly. SendFileStream
    ''' closes fs when the server accepts the job; after a refusal or a failed first reply the
    ''' stream comes back still open, and closing it is left to the caller.
    ''' </summary>
    Public Function UpdateTrackInfo(lCurrentClerk As Long, lLocation As Long, _
                                    objTransaction As EposDatabase.cTransaction, _
                                    fs As FileStream, _
                                    bTraining As Boolean, iThisEcr As Integer, bReleaseTrackLock As Boolean) As Boolean   'v2.15.90
        ''v2.14.67

        Dim bReturn As Boolean = False
        Dim sReply As cTCPDataBuffer2
        Dim sBuffer As cTCPDataBuffer2 = Nothing
        Dim objTrackSendData As New EposDatabase.cTrackSendData

        'Init The Data Send
        objTrackSendData.InitFromTrans(objTransaction)
        ' Precondition: fs must still be open, because its Length is read here without a guard.
        objTrackSendData.FileSize = fs.Length
        objTrackSendData.Location = lLocation
        objTrackSendData.Training = bTraining
        objTrackSendData.CurrentClerk = lCurrentClerk
        objTrackSendData.LastEcrStored = iThisEcr
        objTrackSendData.FirstClerkSoldItem = objTransaction.FirstClerkSoldItem
        ' ReleaseTrackLock is the only header field this job sets beyond those
        ' StoreTrackAfterUpdate sets.
        objTrackSendData.ReleaseTrackLock = bReleaseTrackLock   'v2.15.90 ''v2.14.67

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.UpdateTrackInfo, objTrackSendData.SendString, RECIEVE_TIMEOUT_SECONDS)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            'Send Was Successful But Did The Server Do What We Wanted ?
            If sReply.DataString = "1" Then

                'The Slave Is Ready To Send Other End We Can Assume The Job Was Issued Correctly
                If SendFileStream(fs, Nothing) Then

                    'Got Response ?
                    sBuffer = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                    If sBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        If sBuffer.DataString = "1" Then
                            bReturn = True
                        End If
                    End If

                End If

            End If

        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Sends location, clerk, current track GUID and the two flags as one comma list; the booleans
    ''' are written as their text "True" or "False". Returns True only when the reply is PACKETOK,
    ''' complete and exactly "1". Any transport problem reads as False.
    ''' </summary>
    Public Function AnySuspendedTracks(lLocation As Long, lClerkID As Long, szCurrentTrackGUID As String, bTraining As Boolean, bFloatInLocationOnly As Boolean) As Boolean

        Dim bReturn As Boolean
        Dim sReply As cTCPDataBuffer2

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.AnySuspendedSales, lLocation & "," & lClerkID & "," & _
                            szCurrentTrackGUID & "," & bTraining & "," & bFloatInLocationOnly, RECIEVE_TIMEOUT_SECONDS)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK AndAlso sReply.PacketComplete Then

            If sReply.DataString = "1" Then
                bReturn = True
            Else
                bReturn = False
            End If

        Else

            bReturn = False

        End If

        Return bReturn

    End Function

    ''' <summary>
    ''' Reports a sub-track's finalization to the server. The total uses the invariant culture so
    ''' the decimal point is always "." (12.5D becomes "12.5", not "12,5", which would add a comma
    ''' field). Reply "1" maps to eOK and "2" to eTrackChangedSinceLastStore. Anything else maps to
    ''' eError with the raw reply appended.
    ''' </summary>
    Public Function SubTrackFinalized(szTransID As String, bWasLocal As Boolean, _
                                  dTransTotal As Decimal, szEFTTransRef As String, bFinalize As Boolean, eTrackType As EposDatabase.cTransaction.eTrackType, lTrackOffset As Long, iTransPOS As Integer) As cTCPClient2.cStoreTrackResult

        Dim objReturn As New cTCPClient2.cStoreTrackResult
        Dim sReply As cTCPDataBuffer2
        Dim szResult As String

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.SubTrackFinalized, szTransID & "," & bWasLocal & "," & _
                            dTransTotal.ToString(Globalization.CultureInfo.InvariantCulture) & "," & szEFTTransRef & "," & eTrackType & "," & _
                            lTrackOffset & "," & bFinalize & "," & iTransPOS, 10)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            szResult = sReply.DataString

            Select Case szResult
                Case "1"
                    objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK
                    objReturn.m_szError = String.Empty
                Case "2"
                    objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                    objReturn.m_szError = "Track Modified Since Last Store"
                Case Else
                    objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eError
                    objReturn.m_szError = "Failed To SubTrackFinalized Track From Master: " & sReply.DataString
            End Select

        Else
            objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eError
            ' Status is appended with the enum's numeric value, so the message ends in a number
            ' rather than a name.
            objReturn.m_szError = "Failed To SubTrackFinalized Track From Master " & sReply.Status
        End If

        Return objReturn

    End Function

    ''' <summary>
    ''' Reply handling matches SubTrackFinalized. The field list starts with the log-off flag and
    ''' has no transaction position: logoff, id, was-local, total, EFT reference, track type,
    ''' offset, finalize.
    ''' </summary>
    Public Function RemoveTrackFromMaster(szTransID As String, bLogoffClerk As Boolean, bWasLocal As Boolean, _
                                  dTransTotal As Decimal, szEFTTransRef As String, bFinalize As Boolean, eTrackType As EposDatabase.cTransaction.eTrackType, lTrackOffset As Long) As cTCPClient2.cStoreTrackResult

        Dim objReturn As New cTCPClient2.cStoreTrackResult
        Dim sReply As cTCPDataBuffer2
        Dim szResult As String

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.RemoveTrack, bLogoffClerk & "," & szTransID & "," & bWasLocal & "," & _
                            dTransTotal.ToString(Globalization.CultureInfo.InvariantCulture) & "," & szEFTTransRef & "," & eTrackType & "," & _
                            lTrackOffset & "," & bFinalize, 10)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            szResult = sReply.DataString

            Select Case szResult
                Case "1"
                    objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK
                    objReturn.m_szError = String.Empty
                Case "2"
                    objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                    objReturn.m_szError = "Track Modified Since Last Store"
                Case Else
                    objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eError
                    objReturn.m_szError = "Failed To Remove Track From Master: " & sReply.DataString
            End Select

        Else
            objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eError
            objReturn.m_szError = "Failed To Remove Track From Master " & sReply.Status
        End If

        Return objReturn

    End Function

    ''' <summary>
    ''' Only the track id is sent. Both "OK" and "1" count as success; every other reply becomes
    ''' eError with the reply text appended.
    ''' </summary>
    Public Function DeleteTrackFromMaster(szTransID As String) As cTCPClient2.cStoreTrackResult

        Dim objReturn As New cTCPClient2.cStoreTrackResult
        Dim sReply As cTCPDataBuffer2
        Dim szResult As String

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.DeleteTrack, szTransID, RECIEVE_TIMEOUT_SECONDS)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            'Got Response ?
            szResult = sReply.DataString

            If szResult = "OK" Then

                objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK
                objReturn.m_szError = String.Empty

            ElseIf szResult = "1" Then

                objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eOK
                objReturn.m_szError = String.Empty

            Else

                objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eError
                objReturn.m_szError = "Failed To Delete Track From Master: " & sReply.DataString

            End If

        Else
            objReturn.m_eErrorCode = cTCPClient2.cStoreTrackResult.eNumErrorCodes.eError
            objReturn.m_szError = "Failed To Delete Track From Master " & sReply.Status
        End If

        Return objReturn

    End Function

    ''' <summary>
    ''' Reuses the RemoveTrack job with just two fields, "False,&lt;name&gt;". The log-off flag is
    ''' always False, and the name sits where RemoveTrackFromMaster puts the transaction id.
    ''' </summary>
    Public Function RemoveTrackByName(szTrackName As String) As Boolean

        Dim sReply As cTCPDataBuffer2
        Dim bClerkAlsoRemoved As Boolean = False

        'v2.14.67
        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.RemoveTrack, bClerkAlsoRemoved & "," & szTrackName, RECIEVE_TIMEOUT_SECONDS)
        If (sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) AndAlso _
             (sReply.DataString = "1") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' True only for a PACKETOK reply whose data is exactly "1"; the file name is sent unchanged.
    ''' </summary>
    Public Function RemoveBackupTrack(szFileName As String) As Boolean

        Dim sReply As cTCPDataBuffer2

        'v2.14.67
        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.RemoveBackupTrack, szFileName, RECIEVE_TIMEOUT_SECONDS)
        If (sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) AndAlso _
             (sReply.DataString = "1") Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes fs to the socket in blocks of up to 60000 bytes, from its current position until Read
    ''' returns zero, then closes fs on every path. Callers therefore must not use the stream
    ''' afterwards. Returns True when the bytes written reach the stream's length: 150000 bytes go
    ''' as 60000, 60000 and 30000 before a zero read ends the loop. An empty file writes nothing and
    ''' returns True. If Length throws, nothing is written and the result is False. Every caller in
    ''' this file passes Nothing for objProgBar.
    ''' </summary>
    Public Function SendFileStream(fs As FileStream, objProgBar As System.Windows.Forms.ProgressBar) As Boolean

        Dim bOK As Boolean = True
        Dim lFileLength As Long = 0
        Dim lBlocKSize As Long = 60000
        ' A VB array bound is the top index, so this and the ReDim below allocate 60001 bytes, one
        ' more than Read is asked to fill.
        Dim bData(lBlocKSize) As Byte
        Dim lReadBytes As Long
        Dim lBytesSent As Long = 0

        Try
            lFileLength = fs.Length
        Catch ex As Exception
            bOK = False
            lFileLength = 0
        End Try

        If bOK Then

            Me.UpdateProgressBar(objProgBar, 0)

            While True

                ReDim bData(lBlocKSize)
                Try
                    lReadBytes = fs.Read(bData, 0, lBlocKSize)
                Catch ex As Exception
                    ' A read error ends the loop like end of file; the length comparison after the
                    ' loop then catches the shortfall.
                    lReadBytes = -1
                End Try
                If lReadBytes <= 0 Then Exit While

                If lFileLength > 0 Then

                    'Update Progress Bar
                    Try
                        ' Progress is the read position as a percentage of the length, so 120000
                        ' of 150000 gives 80. Errors while updating are swallowed so they never
                        ' stop the transfer.
                        Me.UpdateProgressBar(objProgBar, fs.Position / lFileLength * 100)
                    Catch ex As Exception
                    End Try

                End If

                ' Trims the buffer to exactly the bytes read, so neither the spare byte nor the
                ' unused tail of a short last block is written.
                ReDim Preserve bData(lReadBytes - 1)
                bOK = m_objClientSocket.WriteBytes(bData)
                If Not bOK Then Exit While

                'Update Count
                lBytesSent += lReadBytes

            End While

            ' lBytesSent counts only bytes read from the starting position, so a stream not
            ' positioned at zero ends short and returns False.
            If lBytesSent >= lFileLength Then

                'We Sent All Data OK
                bOK = True

            Else
                'Failed To Send All Data
                bOK = False
            End If
        End If

        EposDatabase.cUtilities.CloseFileStream(fs)

        Return bOK

    End Function

    ''' <summary>
    ''' Rewinds the memory stream to 0 and sends all of it in blocks of up to 60000 bytes. The last
    ''' block is sized to what remains, so every buffer is written in full. Unlike SendFileStream,
    ''' this leaves the stream open. A Nothing stream returns False; an empty one writes nothing and
    ''' returns True. Any failure is logged with both counts.
    ''' </summary>
    Public Function SendMemoryStream(s As System.IO.MemoryStream, objProgBar As System.Windows.Forms.ProgressBar) As Boolean

        Dim bOK As Boolean = False
        Dim lFileLength As Long = 0
        Dim lBlocKSize As Long = 60000
        Dim bData(lBlocKSize) As Byte
        Dim lReadBytes As Long = 0
        Dim lBytesSent As Long = 0
        Dim lPos As Long = 0

        Me.UpdateProgressBar(objProgBar, 0)

        If s IsNot Nothing Then

            s.Position = 0
            lFileLength = s.Length

            Do

                ' Shrinks the block for the tail: 130000 bytes go as 60000, 60000, then 10000,
                ' with lPos tracking how much has been read.
                If s.Length - lPos < lBlocKSize Then
                    lBlocKSize = s.Length - lPos
                End If

                ' Bound lBlocKSize - 1 gives exactly lBlocKSize bytes, since WriteBytes below
                ' sends the whole array without trimming.
                ReDim bData(lBlocKSize - 1)
                Try
                    lReadBytes = s.Read(bData, 0, lBlocKSize)
                Catch ex As Exception
                    lReadBytes = -1
                End Try
                If lReadBytes <= 0 Then Exit Do

                lPos += lReadBytes

                If s.Length > 0 Then
                    Me.UpdateProgressBar(objProgBar, s.Position / s.Length * 100)
                End If

                bOK = m_objClientSocket.WriteBytes(bData)
                If Not bOK Then Exit Do
                lBytesSent += lReadBytes

            Loop While lBytesSent <> s.Length

            If lBytesSent >= lFileLength Then

                'We Sent All Data OK
                bOK = True

            End If
        End If

        If Not bOK Then
            ' Also reached for a Nothing stream, where both logged counts are zero.
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.vError, "SendMemoryStream Failed lBytesSent " & lBytesSent & " lDataLength = " & lFileLength)
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Sends a time-and-attendance log-on or log-off for a clerk. Returns the server's record as
    ''' decoded by cTimeAttendanceRec; when the reply is not PACKETOK, only m_bCommsError is set.
    ''' The mode goes as its integer value, and the tolerance uses the invariant culture so 0.5
    ''' keeps "." and adds no comma field. Date parts go year, month, day, hour, minute, second,
    ''' unlike SaveReceipt's day-first order.
    ''' </summary>
    Public Function TaLogonLogoff(iClerkID As Long, _
                                  eMode As cTCPClient2.eTALogonType, _
                                  dHoursTolerance As Double, _
                                  lCurrentJob As Long, _
                                  dtNowDate As Date) As EposDatabase.cTimeAttendanceRec

        Dim sReply As cTCPDataBuffer2
        Dim iModeAsInt As Integer = eMode
        Dim objReturn As New EposDatabase.cTimeAttendanceRec

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.TALogonLogoff, iClerkID & "," & iModeAsInt & "," & _
                    dHoursTolerance.ToString(Globalization.CultureInfo.InvariantCulture) & "," & lCurrentJob & "," & _
                    dtNowDate.Year & "," & _
                    dtNowDate.Month & "," & _
                    dtNowDate.Day & "," & _
                    dtNowDate.Hour & "," & _
                    dtNowDate.Minute & "," & _
                    dtNowDate.Second, RECIEVE_TIMEOUT_SECONDS)

        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            'Got Response ?
            objReturn.DecodeReplyString(sReply.DataString)

        Else
            objReturn.m_bCommsError = True
        End If

        Return objReturn

    End Function

    ''' <summary>
    ''' Queries a clerk's attendance state. Tolerance formatting and the decode-or-comms-error
    ''' result are the same as in TaLogonLogoff.
    ''' </summary>
    Public Function TaStatus(iClerkID As Long, dHoursTolerance As Double) As EposDatabase.cTimeAttendanceRec

        Dim sReply As cTCPDataBuffer2
        Dim objReturn As New EposDatabase.cTimeAttendanceRec

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.TAStatus, iClerkID & "," & dHoursTolerance.ToString(Globalization.CultureInfo.InvariantCulture), RECIEVE_TIMEOUT_SECONDS)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            'Got Response ?
            objReturn.DecodeReplyString(sReply.DataString)

        Else
            objReturn.m_bCommsError = True
        End If

        Return objReturn

    End Function

    ''' <summary>
    ''' Logs off the attendance record lDatabaseID at the given day, month, year, hour and minute,
    ''' in that order and without seconds. szError is copied from the decoded record only on a
    ''' PACKETOK reply; on a comms failure it keeps whatever the caller passed in.
    ''' </summary>
    Public Function TaLogoffByID(lDatabaseID As Long, _
                                 iDay As Integer, _
                                 iMonth As Integer, _
                                 iYear As Integer, _
                                 iHour As Integer, _
                                 iMin As Integer, _
                                 ByRef szError As String) As EposDatabase.cTimeAttendanceRec

        Dim sReply As cTCPDataBuffer2
        Dim objReturn As New EposDatabase.cTimeAttendanceRec

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.TaLogoffByID, lDatabaseID & "," & iDay & "," & iMonth & "," & iYear & "," & iHour & "," & iMin, RECIEVE_TIMEOUT_SECONDS)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            'Got Response ?
            objReturn.DecodeReplyString(sReply.DataString)
            szError = objReturn.m_szError

        Else
            objReturn.m_bCommsError = True
        End If

        Return objReturn

    End Function

    ''' <summary>
    ''' Asks the server to move a track to offset lToOffset. It then downloads the moved track's
    ''' file into m_szAppPath and deserializes it into objTransResult.objTrans. Reply field 0 is a
    ''' status code: 0 is success and 1 to 7 are named failures. On success, fields 3 and 4 fill
    ''' szSentToKPs and szSentToKVs, 5 the file name and 6 its size. Every failure sets CommsError
    ''' with a message in szError.
    ''' </summary>
    Public Function MoveTrack(ByVal szSourceTrackGUID As String, _
                              ByVal lToOffset As Long, _
                              ByRef objCurrentClerk As EposDatabase.cClerkRec) As cTCPClient2.TrackResult

        'Ask The TrackMaster Server To Move A Track From Remote Table To Our Suspended Table Allocating The Next Free Trackno
        Dim sReply As cTCPDataBuffer2
        Dim lClerkID As Long
        Dim iResult As Integer
        Dim objTransResult As New cTCPClient2.TrackResult
        Dim ch As Char = "●"
        Dim szDebug As String

        lClerkID = 0

        objTransResult.szError = String.Empty
        objTransResult.szSentToKPs = String.Empty
        objTransResult.szSentToKVs = String.Empty

        ' With no clerk object the job sends clerk ID 0.
        If objCurrentClerk IsNot Nothing Then
            lClerkID = objCurrentClerk.ClerkID
        End If

        sReply = Me.InitJob(cTCPServer2.IRCJobTypes.MoveTrack, szSourceTrackGUID & ch & lToOffset & ch & lClerkID, RECIEVE_TIMEOUT_SECONDS)
        If sReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            'Got Response ?
            Try
                ' Val reads the leading numeric text of field 0. The Try turns any conversion
                ' exception into -1, which falls to "Invalid Response".
                iResult = Val(sReply(0))
            Catch ex As Exception
                iResult = -1
            End Try

            Select Case iResult
                Case 0
                    'Remote Moved Track OK, Created New Guid
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK
                    objTransResult.szSentToKPs = sReply(3)
                    objTransResult.szSentToKVs = sReply(4)
                    objTransResult.szFileName = sReply(5)
                    objTransResult.lFileSize = sReply.GetDataArrayValue(6)
                    ' The server-supplied name becomes part of a local path below, so anything but
                    ' a plain file name is rejected before a file is created.
                    If Not IsPlainFileName(objTransResult.szFileName, False) Then
                        objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                        objTransResult.szError = "Invalid File Name"
                    End If

                Case 1
                    'Cannot Update TrackMaster Database
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Cannot Update TrackMaster Database"

                Case 2
                    'Cannot Serialize Remote Track
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Cannot Serialize Remote Track"

                Case 3
                    'Cannot De-Serialize Remote Track
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Cannot De-Serialize Remote Track"

                Case 4
                    'Track Is Locked
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Track Is Locked"

                Case 5
                    'Track Not Found
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Track Not Found"

                Case 6
                    'Invalid Data Length
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Invalid Data Length"

                Case 7
                    'Destination Table Has Items
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Destination Table Has Items"

                Case Else
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Invalid Response"

            End Select

            ' Only reached with TrackOK, so the file name has already passed the plain-name check.
            If objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK Then

                Dim fs As FileStream = Nothing
                Dim objTrans As EposDatabase.cTransaction = Nothing
                Dim bOK As Boolean = True
                ' Any earlier copy at this path is deleted and a new file created, so the download
                ' always starts from an empty file.
                Dim szPathAndFilename As String = m_szAppPath & objTransResult.szFileName & ".Bin"

                'Ensure The File Does Not Already Exist    
                EposDatabase.cUtilities.DeleteFile(szPathAndFilename)

                'Create The Incoming File
                fs = EposDatabase.cUtilities.CreateFileStream(szPathAndFilename)

                'Got File ?
                If fs IsNot Nothing Then

                    'Got Create File
                    If Me.SendData(String.Empty) Then

                        ' The empty SendData is the go signal for the server. GetReply is then
                        ' given fs and the expected size from field 6, so the incoming bytes are
                        ' received into the file.
                        If Me.GetReply(fs, objTransResult.lFileSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            bOK = True
                        Else
                            bOK = False
                            objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                            objTransResult.szError = "No Response From TrackMaster"
                        End If

                    Else
                        bOK = False
                        objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                        objTransResult.szError = "Failed To Send Data To Terminal"
                    End If

                    'We Have Got File Or Not
                    EposDatabase.cUtilities.CloseFileStream(fs)

                Else

                    'Failed To Create New File
                    objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTransResult.szError = "Cannot Open File: " & szPathAndFilename
                    bOK = False

                End If

                'Finally
                If bOK Then

                    ' Deserializes the file just downloaded. A Nothing result turns the outcome
                    ' into CommsError so the caller does not start this track.
                    objTrans = EposDatabase.cTransaction.Deserialize(szPathAndFilename, True, szDebug)

                    If (objTrans Is Nothing) Then
                        'Cannot De-Serialize - Dont Start This Track
                        objTransResult.szError = "Remote Cannot DeSerialize: " & szPathAndFilename
                        objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    Else
                        objTransResult.szError = String.Empty
                        objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK
                    End If

                    ' Set only after a successful download; it is Nothing when deserialization
                    ' failed.
                    objTransResult.objTrans = objTrans

                End If

                ' Runs on every path after a TrackOK status code, so the downloaded file is
                ' removed before returning whether or not it was usable.
                EposDatabase.cUtilities.DeleteFile(szPathAndFilename)

            End If

        Else
            objTransResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
            objTransResult.szError = "No Response From TrackMaster"

        End If

        Return objTransResult

    End Function


End Class
