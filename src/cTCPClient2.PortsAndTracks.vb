' Opens and closes printer ports and uploads transaction tracks and files by sending numbered jobs
' to a server through InitJob and reading back a reply buffer whose first field is a status code.
' The open-port methods resend the same comma-separated request up to a given number of times,
' stopping early on success or an invalid port. They pause between tries according to the code
' returned. The upload methods use a two-step exchange: first a job announcing the data and its
' length, then, only if the server answers "1", the raw stream via SendFileStream or
' SendMemoryStream, and finally a second confirmation read with GetReply. That order must be kept,
' because each reply is read as the answer to the step just before it.
Imports System.Threading
Imports EposDatabase.cUtilities
Imports EposDatabase.cPrinters

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Builds one request string and sends it up to iTrys times, keeping the outcome of the last
    ''' reply that arrived; with iTrys below 1 the loop never runs and the result stays
    ''' eNotAvailable with an empty error. Example with iTrys = 3 and codes 2, 2, 1: it sleeps one
    ''' second twice, then returns eOpenOK, but m_szError still holds the text from the second
    ''' reply, because error text is only written on a non-1 code and is never cleared.
    ''' </summary>
    Public Function OpenComPort(szPortName As String, iBaudRate As Integer, iSendBufferLength As Integer, iTrys As Integer, eHandShake As eHandShake, iPrinterDelay As Integer, bGetPaperStatus As Boolean, bSendWholePacket As Boolean) As cOpenPortResult
        Dim objReply As cTCPDataBuffer2
        Dim objResult As New cOpenPortResult
        Dim iResult As Integer = 0
        Dim iCount As Integer
        Dim iGetPaperStatus As Integer = 0
        Dim iSendWholePacket As Integer = 0

        ' These defaults are what the caller gets if no reply ever arrives with PACKETOK status,
        ' since the loop only updates the result inside that check.
        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        ' A non-positive buffer length is replaced by 1024, so the server never receives a zero or
        ' negative size from here.
        If (iSendBufferLength < 1) Then
            iSendBufferLength = 1024
        End If
        If bGetPaperStatus Then
            iGetPaperStatus = 1
        End If
        If bSendWholePacket Then
            iSendWholePacket = 1
        End If
        ' A reply that is not PACKETOK skips the whole body, including the sleeps, so failed
        ' transports are retried straight away, paced only by InitJob's own timeout.
        For iCount = 1 To iTrys
            ' Field order is positional on the server side: port name, baud rate, a literal
            ' "False", buffer length, handshake as its numeric enum value, delay, paper flag as
            ' 1/0 and whole-packet flag as 1/0. For example, a requested length of 0 is sent as
            ' 1024 in the fourth field.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenComPort, szPortName & "," & iBaudRate & "," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & iGetPaperStatus & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                Try
                    ' Val reads the leading number of the field, so non-numeric text becomes 0 and
                    ' is treated as "not available" and retried; the Catch only applies if reading
                    ' the field itself throws, which gives -1 and the Case Else path.
                    iResult = Val(objReply(0))
                Catch ex As Exception
                    iResult = -1
                End Try
                ' The second field is read as error text only for non-success codes; a missing
                ' field leaves the error empty instead of failing the call.
                If (iResult <> 1) Then
                    Try
                        objResult.m_szError = objReply(1)
                    Catch ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    ' Paper status is read on every reply, including failures, and falls back to
                    ' eUnknown if the third field cannot be read.
                    objResult.m_ePaperStatus = Val(objReply(2))
                Catch ex As Exception
                    objResult.m_ePaperStatus = cTCPSession.eNumPrinterPaperStatus.eUnknown
                End Try
                ' Codes 1 and 3 end the retries; 0, 2 and anything else retry. "Printer not ready"
                ' waits a full second, because the device is expected to need longer than the 10
                ' ms used for other codes.
                Select Case iResult
                    Case 1
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case 0
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                    Case 2
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        Thread.Sleep(1000)
                    Case 3
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                End Select
            End If
        Next iCount
        ' After all tries run out, the status reflects the last reply received, not the best one.
        Return (objResult)
    End Function

    ''' <summary>
    ''' Follows the same retry and reply handling as OpenComPort, but identifies the device by a
    ''' numeric port number.
    ''' </summary>
    Public Function OpenUSBPort(iPortNo As Integer, iSendBufferLength As Integer, iTrys As Integer, eHandShake As eHandShake, iPrinterDelay As Integer, bGetPaperStatus As Boolean, bSendWholePacket As Boolean) As cOpenPortResult
        Dim objReply As cTCPDataBuffer2
        Dim objResult As New cOpenPortResult
        Dim iResult As Integer = 0
        Dim iCount As Integer
        Dim iGetPaperStatus As Integer = 0
        Dim iSendWholePacket As Integer = 0

        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        If (iSendBufferLength < 1) Then
            iSendBufferLength = 1024
        End If
        If bGetPaperStatus Then
            iGetPaperStatus = 1
        End If
        If bSendWholePacket Then
            iSendWholePacket = 1
        End If
        For iCount = 1 To iTrys
            ' A literal "0" fills the baud-rate slot so that every later field stays at the same
            ' position as in the COM request.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenUSBPort, iPortNo & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & iGetPaperStatus & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                Try
                    iResult = Val(objReply(0))
                Catch ex As Exception
                    iResult = -1
                End Try
                If (iResult <> 1) Then
                    Try
                        objResult.m_szError = objReply(1)
                    Catch ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    objResult.m_ePaperStatus = Val(objReply(2))
                Catch ex As Exception
                    objResult.m_ePaperStatus = cTCPSession.eNumPrinterPaperStatus.eUnknown
                End Try
                Select Case iResult
                    Case 1
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case 0
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                    Case 2
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        Thread.Sleep(1000)
                    Case 3
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                End Select
            End If
        Next iCount
        Return (objResult)
    End Function

    ''' <summary>
    ''' Same retry and reply handling as OpenComPort, with the port named by a string and no baud
    ''' rate.
    ''' </summary>
    Public Function OpenLPTPort(szPortName As String, iSendBufferLength As Integer, iTrys As Integer, eHandShake As eHandShake, iPrinterDelay As Integer, bGetPaperStatus As Boolean, bSendWholePacket As Boolean) As cOpenPortResult
        Dim objReply As cTCPDataBuffer2
        Dim objResult As New cOpenPortResult
        Dim iResult As Integer = 0
        Dim iCount As Integer
        Dim iGetPaperStatus As Integer = 0
        Dim iSendWholePacket As Integer = 0

        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        If (iSendBufferLength < 1) Then
            iSendBufferLength = 1024
        End If
        If bGetPaperStatus Then
            iGetPaperStatus = 1
        End If
        If bSendWholePacket Then
            iSendWholePacket = 1
        End If
        For iCount = 1 To iTrys
            ' As with USB, "0" stands in the baud position to keep the field layout shared with
            ' the other open requests.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenLPTPort, szPortName & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & iGetPaperStatus & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                Try
                    iResult = Val(objReply(0))
                Catch ex As Exception
                    iResult = -1
                End Try
                If (iResult <> 1) Then
                    Try
                        objResult.m_szError = objReply(1)
                    Catch ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    objResult.m_ePaperStatus = Val(objReply(2))
                Catch ex As Exception
                    objResult.m_ePaperStatus = cTCPSession.eNumPrinterPaperStatus.eUnknown
                End Try
                Select Case iResult
                    Case 1
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case 0
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                    Case 2
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        Thread.Sleep(1000)
                    Case 3
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                End Select
            End If
        Next iCount
        Return (objResult)
    End Function

    ''' <summary>
    ''' Same retry loop as the other open methods, but the request carries two extra settings before
    ''' the paper flag.
    ''' </summary>
    Public Function OpenOPOSPort(szPortName As String, iSendBufferLength As Integer, iTrys As Integer, eHandShake As eHandShake, iPrinterDelay As Integer, bSendLogo As Boolean, iCodePage As Integer, bGetPaperStatus As Boolean, bSendWholePacket As Boolean) As cOpenPortResult
        Dim objReply As cTCPDataBuffer2
        Dim objResult As New cOpenPortResult
        Dim iResult As Integer = 0
        Dim iCount As Integer
        Dim iGetPaperStatus As Integer = 0
        Dim iSendWholePacket As Integer = 0

        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        If (iSendBufferLength < 1) Then
            iSendBufferLength = 1024
        End If
        If bGetPaperStatus Then
            iGetPaperStatus = 1
        End If
        If bSendWholePacket Then
            iSendWholePacket = 1
        End If
        For iCount = 1 To iTrys
            ' bSendLogo is concatenated directly and so travels as "True" or "False", while the
            ' paper and whole-packet flags are sent as 1 or 0; iCodePage comes before the paper
            ' flag, which shifts the last two fields by two places compared with the COM layout.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenOPOSPort, szPortName & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & bSendLogo & "," & iCodePage & "," & iGetPaperStatus & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                Try
                    iResult = Val(objReply(0))
                Catch ex As Exception
                    iResult = -1
                End Try
                If (iResult <> 1) Then
                    Try
                        objResult.m_szError = objReply(1)
                    Catch ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    objResult.m_ePaperStatus = Val(objReply(2))
                Catch ex As Exception
                    objResult.m_ePaperStatus = cTCPSession.eNumPrinterPaperStatus.eUnknown
                End Try
                Select Case iResult
                    Case 1
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case 0
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                    Case 2
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        Thread.Sleep(1000)
                    Case 3
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                End Select
            End If
        Next iCount
        Return (objResult)
    End Function
    ''' <summary>
    ''' Same retry loop as OpenOPOSPort, with a printer number added to the request.
    ''' </summary>
    Public Function OpenWindowsPort(szPortName As String, iSendBufferLength As Integer, iTrys As Integer, eHandShake As eHandShake, iPrinterDelay As Integer, bSendLogo As Boolean, iCodePage As Integer, bGetPaperStatus As Boolean, lPrinterNo As Long, bSendWholePacket As Boolean) As cOpenPortResult
        Dim objReply As cTCPDataBuffer2
        Dim objResult As New cOpenPortResult
        Dim iResult As Integer = 0
        Dim iCount As Integer
        Dim iGetPaperStatus As Integer = 0
        Dim iSendWholePacket As Integer = 0

        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        If (iSendBufferLength < 1) Then
            iSendBufferLength = 1024
        End If
        If bGetPaperStatus Then
            iGetPaperStatus = 1
        End If
        If bSendWholePacket Then
            iSendWholePacket = 1
        End If

        For iCount = 1 To iTrys
            ' lPrinterNo sits between the paper flag and the whole-packet flag, so the
            ' whole-packet flag is the last field here too, but at a different index than in the
            ' OPOS request.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenWindowsPort, szPortName & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & bSendLogo & "," & iCodePage & "," & iGetPaperStatus & "," & lPrinterNo & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                Try
                    ' Unlike the other open methods, the field is converted implicitly rather than
                    ' through Val, so non-numeric text throws and lands on -1 instead of 0; both
                    ' values still end in eNotAvailable and a 10 ms retry.
                    iResult = objReply(0)
                Catch ex As Exception
                    iResult = -1
                End Try
                If (iResult <> 1) Then
                    Try
                        objResult.m_szError = objReply(1)
                    Catch ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    objResult.m_ePaperStatus = Val(objReply(2))
                Catch ex As Exception
                    objResult.m_ePaperStatus = cTCPSession.eNumPrinterPaperStatus.eUnknown
                End Try
                Select Case iResult
                    Case 1
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case 0
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                    Case 2
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        Thread.Sleep(1000)
                    Case 3
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        Thread.Sleep(10)
                End Select
            End If
        Next iCount
        Return (objResult)
    End Function

    ''' <summary>
    ''' Sends a single close job with no parameters and does not retry; True needs both a PACKETOK
    ''' reply and a first field of exactly "1", and any other text or transport failure gives False.
    ''' </summary>
    Public Function CloseUSBPort() As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bOK As Boolean

        objReply = InitJob(cTCPServer2.IRCJobTypes.CloseUSBPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
            If (objReply(0) = "1") Then
                bOK = True
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return (bOK)
    End Function

    ''' <summary>
    ''' Same single-shot close pattern as CloseUSBPort, for the LPT job type.
    ''' </summary>
    Public Function CloseLPTPort() As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bOK As Boolean

        objReply = InitJob(cTCPServer2.IRCJobTypes.CloseLPTPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
            If (objReply(0) = "1") Then
                bOK = True
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return (bOK)
    End Function

    ''' <summary>
    ''' Same single-shot close pattern, for the OPOS job type.
    ''' </summary>
    Public Function CloseOPOSPort() As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bOK As Boolean

        objReply = InitJob(cTCPServer2.IRCJobTypes.CloseOPOSPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
            If (objReply(0) = "1") Then
                bOK = True
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return (bOK)
    End Function
    ''' <summary>
    ''' Same single-shot close pattern, for the Windows printer job type.
    ''' </summary>
    Public Function CloseWindowsPort() As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bOK As Boolean

        objReply = InitJob(cTCPServer2.IRCJobTypes.CloseWindowsPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
            If (objReply(0) = "1") Then
                bOK = True
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return (bOK)
    End Function

    ''' <summary>
    ''' Same single-shot close pattern, for the COM job type.
    ''' </summary>
    Public Function CloseComPort() As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bOK As Boolean

        objReply = InitJob(cTCPServer2.IRCJobTypes.CloseComPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
            If (objReply(0) = "1") Then
                bOK = True
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return (bOK)
    End Function

    ''' <summary>
    ''' Uploads a saved backup track in three steps: announce its name and size, stream the bytes
    ''' once the server accepts, then wait for a final "1". A missing, unopenable or empty file
    ''' returns False without contacting the server.
    ''' </summary>
    Public Function SendBackupTrack(szFileName As String) As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim objTrackReply As cTCPDataBuffer2 = Nothing
        Dim bOK As Boolean = False
        Dim lOffset As Integer = 0
        ' The parts are joined by plain concatenation, so m_szAppPath must already end with a
        ' separator. For a name of "T1" this yields the app path followed by BackupToSend, a
        ' separator and T1.Bin.
        Dim szBackupFileName As String = m_szAppPath & "BackupToSend" & IO.Path.DirectorySeparatorChar & szFileName & ".Bin"
        Dim fsBackup As IO.FileStream

        If (IO.File.Exists(szBackupFileName)) Then
            fsBackup = OpenFileStream(szBackupFileName)
            If (fsBackup IsNot Nothing) Then
                ' An empty file is never announced; the stream is still closed below and the
                ' method returns False.
                If (fsBackup.Length > 0) Then
                    ' The offset is always 0 here, so the server is told to expect the whole file
                    ' from its start.
                    objReply = InitJob(cTCPServer2.IRCJobTypes.SendTrackToBackup, szFileName & "," & fsBackup.Length & "," & lOffset, RECIEVE_TIMEOUT_SECONDS)
                    If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                        If (objReply.DataString = "1") Then
                            ' The stream is sent only after the announce reply is exactly "1";
                            ' sending earlier would put raw bytes where the server is still
                            ' expecting a job reply.
                            If (SendFileStream(fsBackup, Nothing)) Then
                                ' This second reply confirms the stored data. It is separate from
                                ' the announce reply and must be read after the stream has been
                                ' sent.
                                objTrackReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                                If (objTrackReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                                    If (objTrackReply.DataString = "1") Then
                                        bOK = True
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Every path that opened the stream reaches this close, whether the exchange
                ' succeeded or not.
                CloseFileStream(fsBackup)
            End If
        End If
        Return (bOK)
    End Function

    ''' <summary>
    ''' Describes a transaction with a cTrackSendData header, sends it as a job, and streams the
    ''' serialized track only if the server answers "1". The result's error code, message and
    ''' auto-retry flag tell the caller which stage failed.
    ''' </summary>
    Public Function StoreTrack(lCurrentClerk As Long, iClerkToRelease As Long, lLocation As Long, ByRef objTransaction As EposDatabase.cTransaction, s As IO.MemoryStream, bTraining As Boolean, bBillRelease As Boolean, bWasLocalMode As Boolean, iCourseStatus As Integer) As cStoreTrackResult
        Dim objReply As cTCPDataBuffer2
        Dim objTrackReply As cTCPDataBuffer2 = Nothing
        Dim objStoreTrackResult As New cStoreTrackResult
        Dim objNewTrackInfo As EposDatabase.cTrackSendData
        ' Every branch below overwrites these defaults, so "Unknown Error" is only a starting
        ' value.
        objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
        objStoreTrackResult.m_szError = "Unknown Error"

        If (objTransaction IsNot Nothing) Then
            objNewTrackInfo = New EposDatabase.cTrackSendData()
            objNewTrackInfo.InitFromTrans(objTransaction)
            objNewTrackInfo.ClerkToRelease = iClerkToRelease
            ' FileSize tells the server how many bytes will follow, so it must match the stream
            ' that is sent later.
            objNewTrackInfo.FileSize = s.Length
            objNewTrackInfo.Location = lLocation
            objNewTrackInfo.SuspendedSale = objTransaction.SuspendedSale
            objNewTrackInfo.Training = bTraining
            objNewTrackInfo.CurrentClerk = lCurrentClerk
            objNewTrackInfo.BillRelease = bBillRelease
            objNewTrackInfo.LocalTrack = bWasLocalMode
            objNewTrackInfo.CourseStatus = iCourseStatus

            ' The reply is compared as a whole string: "1" means send now, "2" means the stored
            ' track differs from the caller's copy, and anything else is a refusal.
            objReply = InitJob(cTCPServer2.IRCJobTypes.SendTrackToMaster, objNewTrackInfo.SendString, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                Select Case (objReply.DataString)
                    Case "1" 'Send Now
                        ' If the send itself fails, m_bAutoRetry is left unset; only failures
                        ' after the data went out are marked for automatic retry.
                        If (SendMemoryStream(s, Nothing)) Then
                            ' The confirmation wait is a fixed 10 here, not
                            ' RECIEVE_TIMEOUT_SECONDS as in the other uploads.
                            objTrackReply = GetReply(10)
                            If (objTrackReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                                If (objTrackReply.DataString = "1") Then
                                    objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                                    objStoreTrackResult.m_szError = String.Empty
                                Else
                                    objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                    objStoreTrackResult.m_szError = "Failed To Store Track"
                                    ' Auto-retry is flagged when the data was sent but the server
                                    ' did not confirm storage, or no confirmation arrived.
                                    objStoreTrackResult.m_bAutoRetry = True
                                End If
                            Else
                                objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                objStoreTrackResult.m_szError = "Failed To Get Response"
                                objStoreTrackResult.m_bAutoRetry = True
                            End If
                        Else
                            objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                            objStoreTrackResult.m_szError = "Failed To Send Data"
                        End If
                    ' No data is sent in this case; the caller gets eTrackChangedSinceLastStore so
                    ' it can react to a track that was changed elsewhere.
                    Case "2" 'Track Different
                        objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                        objStoreTrackResult.m_szError = "Track Modified Since Last Store"
                    Case Else
                        objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                        objStoreTrackResult.m_szError = "Failed To Store Track"
                End Select
            Else
                objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                objStoreTrackResult.m_szError = "Failed To Get Response"
            End If
        Else
            objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            objStoreTrackResult.m_szError = "No Transaction"
        End If

        Return (objStoreTrackResult)
    End Function

    ''' <summary>
    ''' Uses the same announce, send and confirm exchange as StoreTrack, but marks the header as a
    ''' bill release of a new track type. It also returns a number from the server in m_lLongData.
    ''' CourseStatus is not set and auto-retry is never flagged.
    ''' </summary>
    Public Function MakeTrackNextTableOrTab(lCurrentClerk As Long, lLocation As Long, ByRef objTransaction As EposDatabase.cTransaction, s As IO.MemoryStream, bTraining As Boolean, bWasLocalMode As Boolean, eNewType As EposDatabase.cTransaction.eTrackType) As cStoreTrackResult
        Dim objReply As cTCPDataBuffer2
        Dim objTrackReply As cTCPDataBuffer2 = Nothing
        Dim objStoreTrackResult As New cStoreTrackResult
        Dim objNewTrackInfo As EposDatabase.cTrackSendData
        objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
        objStoreTrackResult.m_szError = "Unknown Error"

        If (objTransaction IsNot Nothing) Then
            objNewTrackInfo = New EposDatabase.cTrackSendData()
            objNewTrackInfo.InitFromTrans(objTransaction)
            ' -1 is sent as the clerk to release, and BillRelease is forced to True, whatever the
            ' caller's state.
            objNewTrackInfo.ClerkToRelease = -1
            objNewTrackInfo.FileSize = s.Length
            objNewTrackInfo.Location = lLocation
            objNewTrackInfo.SuspendedSale = objTransaction.SuspendedSale
            objNewTrackInfo.Training = bTraining
            objNewTrackInfo.CurrentClerk = lCurrentClerk
            objNewTrackInfo.BillRelease = True
            ' The new table or tab type comes from the caller; the rest of the header is filled
            ' the same way as in StoreTrack.
            objNewTrackInfo.SetTrackType(eNewType)
            objNewTrackInfo.LocalTrack = bWasLocalMode
            objReply = InitJob(cTCPServer2.IRCJobTypes.MakeTrackNextTableOrTab, objNewTrackInfo.SendString, RECIEVE_TIMEOUT_SECONDS)
            If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                ' The first reply field is compared as a number rather than as the whole reply
                ' string, because the reply carries a second value alongside the status.
                Select Case (objReply.GetDataArrayValue(0))
                    Case 1 'Send Now
                        ' The second field is captured before any data is sent, and every later
                        ' failure resets it to 0. So a non-zero value is returned only with eOK,
                        ' and the "2" and refusal branches leave it at its default.
                        objStoreTrackResult.m_lLongData = objReply.GetDataArrayValue(1)
                        If (SendMemoryStream(s, Nothing)) Then
                            objTrackReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If (objTrackReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                                If (objTrackReply.DataString = "1") Then
                                    objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                                    objStoreTrackResult.m_szError = String.Empty
                                Else
                                    objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                    objStoreTrackResult.m_szError = "Failed To Store Track"
                                    ' Cleared so the caller cannot mistake the server's number for
                                    ' a completed move when storage was not confirmed.
                                    objStoreTrackResult.m_lLongData = 0
                                End If
                            Else
                                objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                objStoreTrackResult.m_szError = "Failed To Get Response"
                                objStoreTrackResult.m_lLongData = 0
                            End If
                        Else
                            objStoreTrackResult.m_lLongData = 0
                            objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                            objStoreTrackResult.m_szError = "Failed To Send Data"
                        End If
                    Case 2 'Track Different
                        objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                        objStoreTrackResult.m_szError = "Track Modified Since Last Store"
                    Case Else
                        objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                        objStoreTrackResult.m_szError = "Failed To Store Track"
                End Select
            Else
                objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                objStoreTrackResult.m_szError = "Failed To Get Response"
            End If
        Else
            objStoreTrackResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            objStoreTrackResult.m_szError = "No Transaction"
        End If

        Return (objStoreTrackResult)
    End Function

    ''' <summary>
    ''' Uploads a handheld sales file with its business date, following the same announce, send and
    ''' confirm sequence as SendBackupTrack. A Nothing name or a stream that cannot be opened
    ''' returns False, while an empty file is still announced and sent.
    ''' </summary>
    Public Function WriteHandHeldSales(szFileName As String, dtBusDate As Date, bSendToBackOffice As Boolean) As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim objTrackReply As cTCPDataBuffer2 = Nothing
        Dim bOK As Boolean = False
        Dim fsNew As IO.FileStream

        If (szFileName IsNot Nothing) Then
            ' Only the bare file name is sent to the server; the full path is used locally to open
            ' the file.
            Dim szNewFileName As String = IO.Path.GetFileName(szFileName)
            fsNew = OpenFileStream(szFileName)
            If (fsNew IsNot Nothing) Then
                ' Fields are separated by Chr(2) instead of commas. The date is sent as separate
                ' day, month and year numbers, so no culture-specific date text is involved. The
                ' back-office flag travels as "True" or "False".
                objReply = InitJob(cTCPServer2.IRCJobTypes.HandheldWriteSales, szNewFileName & Chr(2) & fsNew.Length & Chr(2) & dtBusDate.Day & Chr(2) & dtBusDate.Month & Chr(2) & dtBusDate.Year & Chr(2) & bSendToBackOffice, RECIEVE_TIMEOUT_SECONDS)
                If (objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                    If (objReply.DataString = "1") Then
                        If (SendFileStream(fsNew, Nothing)) Then
                            objTrackReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If (objTrackReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                                If (objTrackReply.DataString = "1") Then
                                    bOK = True
                                End If
                            End If
                        End If
                    End If
                End If
                ' The stream is closed on every path after a successful open, including when the
                ' server rejects the announce or the confirmation fails.
                CloseFileStream(fsNew)
            End If
        End If
        Return (bOK)
    End Function

End Class
