' Client-side calls that ask another terminal to run a job over TCP, and check the reply it sends
' back. Nearly every method follows the same pattern. InitJob sends a job code and a payload, then
' returns the first reply buffer. Element 0 of that reply, or its whole DataString, decides
' whether to go on. Downloads write to a local temp file through a FileStream, acknowledge with
' SendData, receive a known byte count through GetReply, then deserialize the file and delete it.
' Uploads send a name and length, stream the bytes, then wait for a final "1". RunJobAllTerminals
' passes its job to DoRunJob through member fields, and DoRunJob loops over every other terminal.
Imports System.Threading
Imports System.IO
Imports System.Windows.Forms
Imports EposDatabase

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Uploads a serialized transaction under a new GUID in place of szFromGUID. The payload is
    ''' fromGUID, byte length, new GUID, track type and offset, joined by SEPERATOR_STRING. A first
    ''' reply of "1" allows the memory stream to be sent, and a final DataString of "1" means
    ''' success. Otherwise element 1 of the reply holds the other terminal's error text. The result
    ''' starts with m_bError True, so every path that does not reach the final "1" reports an error.
    ''' </summary>
    Public Function ChangeTransactionGUID(ByVal szFromGUID As String, ByVal objNewTrack As cTransaction) As cChangeTransactionGUIDResult
        Dim objBufferFirstReply As cTcpDataBuffer2
        Dim objBufferFinalReply As cTCPDataBuffer2 = Nothing
        Dim objChangeResult As New cChangeTransactionGUIDResult
        Dim szTempTrackFile As String = m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & objNewTrack.TransactionGUID & ".Bin"
        objChangeResult.m_szError = String.Empty
        objChangeResult.m_bError = True

        ' The transaction is serialized into memory rather than to disk, so the length sent in the
        ' payload matches exactly the bytes that SendMemoryStream pushes next.
        Dim ms As New System.IO.MemoryStream
        objNewTrack.Serialize(ms, objChangeResult.m_szError)
        If ms IsNot Nothing Then
            ' An empty stream sends nothing. The message names the TrackMaster path only to
            ' identify the transaction.
            If ms.Length > 0 Then
                objBufferFirstReply = InitJob(cTCPServer2.IRCJobTypes.ChangeTransactionGUID, szFromGUID & cTCPServer2.SEPERATOR_STRING & ms.Length & cTCPServer2.SEPERATOR_STRING & objNewTrack.TransactionGUID & cTCPServer2.SEPERATOR_STRING & objNewTrack.TrackType & cTCPServer2.SEPERATOR_STRING & objNewTrack.Offset, RECIEVE_TIMEOUT_SECONDS)
                If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    If objBufferFirstReply(0) = "1" Then   'First Reply - OK To Send File
                        If SendMemoryStream(ms, Nothing) Then   'Ok, We Have Sent The File, Now Get The Final Reply
                            objBufferFinalReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If objBufferFinalReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then    'OK, We Got The Final Reply, Lets Check For Any Error
                                If objBufferFinalReply.DataString = "1" Then
                                    objChangeResult.m_bError = False
                                    objChangeResult.m_szError = String.Empty    'Ok, Nothing Went Wrong, There Was No Error
                                Else
                                    objChangeResult.m_bError = True
                                    objChangeResult.m_szError = objBufferFinalReply(1)
                                End If
                            Else
                                objChangeResult.m_bError = True
                                objChangeResult.m_szError = objBufferFinalReply.ErrorMessage
                            End If
                        Else
                            objChangeResult.m_bError = True
                            objChangeResult.m_szError = "Failed To Send File"
                        End If

                    Else
                        objChangeResult.m_bError = True
                        objChangeResult.m_szError = objBufferFirstReply(1)
                    End If
                Else
                    objChangeResult.m_bError = True
                    objChangeResult.m_szError = objBufferFirstReply.ErrorMessage
                End If
            Else
                objChangeResult.m_bError = True
                objChangeResult.m_szError = "File Has Zero Length: " & szTempTrackFile
            End If
            ' The stream is closed on both the sent and the empty-length paths before the result
            ' is returned.
            cUtilities.CloseMemoryStream(ms)
        Else
            objChangeResult.m_bError = True
            objChangeResult.m_szError = "Failed To Open File: " & szTempTrackFile
        End If

        Return objChangeResult
    End Function

    ''' <summary>
    ''' Returns reservations for a table and status, built from the reply. Each non-empty array
    ''' element is decoded by cReservationRec.DecodeString. On a bad status or no data, an empty
    ''' Collection comes back, so the caller cannot tell failure from no reservations.
    ''' </summary>
    Public Function GetReservationList(ByVal lTableNo As Long, ByVal eStatus As cReservationRec.eStatus) As Collection

        Dim objResCol As New Collection
        ' The payload is "table,status" with the enum's numeric value, for example "12,1".
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.GetReservations, lTableNo & "," & eStatus, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstReply.DataArray IsNot Nothing Then
                Dim objResRec As cReservationRec
                For i As Integer = 0 To objBufferFirstReply.DataArray.Length - 1
                    If objBufferFirstReply(i) <> String.Empty Then
                        objResRec = New cReservationRec
                        objResRec.DecodeString(objBufferFirstReply(i))
                        objResCol.Add(objResRec)

                    End If
                Next
            End If
        End If

        Return objResCol
    End Function

    ''' <summary>
    ''' Asks the other terminal to delete clerk messages. Each entry is sent as "clerkNo,fileName"
    ''' followed by SEPERATOR_STRING, so the payload ends with a separator. For clerk 3 with file A
    ''' and clerk 5 with file B, it is "3,A", separator, "5,B", separator. An empty list sends an
    ''' empty payload. The method returns True only for a DataString of "1".
    ''' </summary>
    Public Function DeleteClerkMessages(ByVal arrClerkMessages As System.Collections.ArrayList) As Boolean

        Dim bSent As Boolean = False
        Dim szStringToSend As String = String.Empty
        For Each objClerkMsg As EposDatabase.cClerkMsgRec In arrClerkMessages
            szStringToSend &= objClerkMsg.m_lClerkNo & "," & objClerkMsg.m_szFileName & cTCPServer2.SEPERATOR_STRING
        Next
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.DeleteClerkMessages, szStringToSend, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstReply.DataString = "1" Then
                bSent = True
            End If
        End If

        Return bSent
    End Function

    ''' <summary>
    ''' One method serves both delete and update. A delete sends only the record's database ID. An
    ''' update sends the whole record as ReplyString. Success needs a DataString of "1".
    ''' </summary>
    Public Function UpdateReservationByID(ByVal objReservationRec As cReservationRec, ByVal bDelete As Boolean) As Boolean

        Dim bUpdated As Boolean = False
        Dim objBufferFirstReply As cTcpDataBuffer2
        If bDelete Then
            objBufferFirstReply = InitJob(cTCPServer2.IRCJobTypes.DeleteReservationByID, objReservationRec.m_lDataBaseID, RECIEVE_TIMEOUT_SECONDS)
        Else
            objBufferFirstReply = InitJob(cTCPServer2.IRCJobTypes.UpdateReservationByID, objReservationRec.ReplyString, RECIEVE_TIMEOUT_SECONDS)
        End If

        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstReply.DataString = "1" Then
                bUpdated = True
            End If
        End If

        Return bUpdated
    End Function

    ''' <summary>
    ''' Returns the other terminal's track count, or -1 if the packet is not OK. Booleans joined
    ''' with &amp; become "True" or "False", so the payload looks like "True,False". Val reads
    ''' leading digits and yields 0 for text that is not numeric, so a reply such as "abc" gives 0,
    ''' not -1.
    ''' </summary>
    Function TrackCount(ByVal bLocal As Boolean, ByVal bBackup As Boolean) As Long

        Dim lCount As Long = -1
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.TrackCount, bLocal & "," & bBackup, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            Try
                lCount = Val(objBufferFirstReply.DataString)
            Catch ex As Exception
                lCount = -1
            End Try
        End If

        Return lCount
    End Function

    ''' <summary>
    ''' The table number and the enum's numeric status are joined by SEPERATOR_STRING, not by a
    ''' comma as in GetReservationList. True only for a DataString of "1".
    ''' </summary>
    Function RemoveReservationType(ByVal lTableNo As Long, ByVal eType As cReservationRec.eStatus) As Boolean

        Dim bRem As Boolean = False
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.RemoveReservationType, lTableNo & cTCPServer2.SEPERATOR_STRING & eType, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstReply.DataString = "1" Then
                bRem = True
            End If
        End If

        Return bRem
    End Function

    ''' <summary>
    ''' Requests the next order number for a bill type, capped by lMaxNo, sent as "type,max". CLng
    ''' throws on text that is not numeric, and that exception is swallowed. Any failure therefore
    ''' returns 0, which callers must treat as "no number".
    ''' </summary>
    Function NextOrderNo(ByVal eBillType As cControl.ControlTypes, ByVal lMaxNo As Long) As Long

        Dim lNextNo As Long = 0
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.NextOrderNo, eBillType & "," & lMaxNo, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            Try
                lNextNo = CLng(objBufferFirstReply.DataString)
            Catch ex As Exception

            End Try
        End If

        Return lNextNo
    End Function

    ''' <summary>
    ''' The track type's numeric value is the whole payload. Val returns 0 for text that is not
    ''' numeric, and 0 is also returned when the packet is not OK.
    ''' </summary>
    Public Function NextTableTabSeqNo(ByVal eTrackType As cTransaction.eTrackType) As Long

        Dim lNextNo As Long = 0
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.NextTabTableSequence, eTrackType, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            lNextNo = Val(objBufferFirstReply.DataString)
        End If

        Return lNextNo
    End Function

    ''' <summary>
    ''' Success means only that an OK packet came back. The reply content is not examined, unlike
    ''' most jobs here that need a "1".
    ''' </summary>
    Public Function ResetBillNumbers() As Boolean

        Dim bReset As Boolean
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.ResetBillNumbers, "", RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            bReset = True
        End If

        Return bReset
    End Function

    ''' <summary>
    ''' As with ResetBillNumbers, any OK packet counts as success regardless of its data.
    ''' </summary>
    Public Function ResetTicketNumbers() As Boolean

        Dim bReset As Boolean
        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.ResetTicketNumbers, "", RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            bReset = True
        End If

        Return bReset
    End Function

    ''' <summary>
    ''' Downloads a transaction for bill printing, with an optional lock flag sent as a number
    ''' through BoolToNumber. The file is written to Temp under the given name plus ".Bin". It is
    ''' deserialized into m_objTrans only when no error was recorded. The temp file is deleted on
    ''' every path, including failures.
    ''' </summary>
    Public Function GetTrackForBillPrint(ByVal szFileName As String, ByVal bLock As Boolean) As cGetTrackForBillPrintResult

        Dim fs As FileStream = Nothing
        Dim objResult As New cGetTrackForBillPrintResult
        Dim objBufferFirstReply As cTCPDataBuffer2 = Nothing

        Dim szTempFile As String = m_szAppPath & "Temp" & IO.Path.DirectorySeparatorChar & szFileName & ".Bin"
        objResult.m_szError = String.Empty
        ' The local file must be created before the job starts, because GetReply streams the
        ' incoming bytes straight into fs.
        fs = cUtilities.CreateFileStream(szTempFile)
        If fs IsNot Nothing Then
            objBufferFirstReply = InitJob(cTCPServer2.IRCJobTypes.GetTrackFileForBillPrint, szFileName & cTCPServer2.SEPERATOR_STRING & cUtilities.BoolToNumber(bLock), RECIEVE_TIMEOUT_SECONDS)
            If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                If objBufferFirstReply(0) = "1" Then   'Ok To Proceed
                    ' Element 2 of the first reply carries the byte count, and GetReply uses it to
                    ' know when the file is complete.
                    objResult.m_lBytesExpected = objBufferFirstReply.GetDataArrayValue(2)
                    ' The empty SendData tells the other terminal to start sending the file bytes.
                    If SendData(String.Empty) Then  'OK, We Have Sent The Data, Now Get The File
                        If GetReply(fs, objResult.m_lBytesExpected, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            objResult.m_bError = False
                            objResult.m_szError = String.Empty
                        Else
                            objResult.m_bError = True
                            objResult.m_szError = "No Response From Terminal"
                        End If
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Send Data To Terminal"
                    End If
                Else
                    objResult.m_szError = objBufferFirstReply(1)
                    objResult.m_bError = True
                End If
            Else
                objResult.m_bError = True
                objResult.m_szError = "No Response From Terminal"
            End If
            ' The stream must be closed before Deserialize reopens the same path below.
            cUtilities.CloseFileStream(fs)
        Else
            objResult.m_bError = True
            objResult.m_szError = "Cannot Open File: " & szTempFile
        End If

        If Not objResult.m_bError Then objResult.m_objTrans = cTransaction.Deserialize(szTempFile, False, Nothing)

        'Tidy Up Any Temp Files
        cUtilities.DeleteFile(szTempFile)

        Return objResult
    End Function

    ''' <summary>
    ''' Downloads PLU stock data directly into szFileName, not into a temp file, and leaves the file
    ''' in place for the caller. A first reply of "1" triggers a transfer. "2" means there is
    ''' nothing to fetch and still returns True. Any other value is a failure. szError is written
    ''' only on failure, so callers should clear it before the call.
    ''' </summary>
    Public Function GetPluStock(ByVal szFileName As String, ByRef szError As String) As Boolean
        Dim fs As FileStream = Nothing
        Dim objResult As cTCPDataBuffer2
        Dim bOk As Boolean = True
        Dim lBytesExpected As Long = 0

        fs = cUtilities.CreateFileStream(szFileName)
        If fs IsNot Nothing Then
            objResult = InitJob(cTCPServer2.IRCJobTypes.GetPluStock, "", RECIEVE_TIMEOUT_SECONDS)
            If objResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                Select Case objResult(0)
                    Case "1"
                        lBytesExpected = objResult.GetDataArrayValue(2)
                        If SendData(String.Empty) Then
                            If GetReply(fs, lBytesExpected, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                bOk = True
                            Else
                                bOk = False
                                szError = "No Response From Terminal"
                                ' szFileName is passed ByVal, so clearing it here does not reach
                                ' the caller.
                                szFileName = String.Empty
                            End If
                        Else
                            bOk = False
                            szError = "Failed To Send Data To Terminal"
                            szFileName = String.Empty
                        End If
                        'Ok, We Are Ready To Get The File
                    Case "2"    'Nothing To Do
                        bOk = True
                    Case Else
                        szError = "Cannot Open File On Terminal"
                        bOk = False
                        szFileName = String.Empty
                End Select
            Else
                bOk = False
                szError = "No Response From Terminal"
                szFileName = String.Empty
            End If
        Else
            szError = "Cannot Open File: " & szFileName
            szFileName = String.Empty
            bOk = False
        End If
        ' Closing runs after every branch. If fs is Nothing, that relies on CloseFileStream
        ' accepting Nothing.
        cUtilities.CloseFileStream(fs)

        Return bOk
    End Function

    ''' <summary>
    ''' Fetches a transaction file through the same temp-file download as GetTrackForBillPrint. It
    ''' returns the deserialized cTransaction, or Nothing with szError set when any step fails.
    ''' Unlike GetPluStock, a first reply other than "1" is always an error, and the error text is
    ''' local, not taken from the reply.
    ''' </summary>
    Public Function GetTransaction(ByVal szFileName As String, ByRef szError As String) As cTransaction
        Dim fs As FileStream = Nothing
        Dim objResult As cTCPDataBuffer2
        Dim bOk As Boolean = True
        Dim lBytesExpected As Long = 0
        Dim objTrack As cTransaction = Nothing

        Dim szTempFile As String = m_szAppPath & "Temp" & IO.Path.DirectorySeparatorChar & szFileName & ".Bin"
        fs = cUtilities.CreateFileStream(szTempFile)
        If fs IsNot Nothing Then
            objResult = InitJob(cTCPServer2.IRCJobTypes.GetTrackFile, szFileName, RECIEVE_TIMEOUT_SECONDS)
            If objResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                Select Case objResult(0)
                    Case "1"
                        lBytesExpected = objResult.GetDataArrayValue(2)
                        If SendData(String.Empty) Then
                            If GetReply(fs, lBytesExpected, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                bOk = True
                            Else
                                bOk = False
                                szError = "No Response From Terminal"
                                szFileName = String.Empty
                            End If
                        Else
                            bOk = False
                            szError = "Failed To Send Data To Terminal"
                            szFileName = String.Empty
                        End If
                        'Ok, We Are Ready To Get The File
                    Case Else
                        szError = "Cannot Open File On Terminal"
                        bOk = False
                        szFileName = String.Empty
                End Select
            Else
                bOk = False
                szError = "No Response From Terminal"
                szFileName = String.Empty
            End If
        Else
            szError = "Cannot Open File: " & szTempFile
            szFileName = String.Empty
            bOk = False
        End If
        cUtilities.CloseFileStream(fs)

        ' Deserialization runs only after a full download. The temp file is then deleted whatever
        ' the outcome.
        If bOk Then
            objTrack = cTransaction.Deserialize(szTempFile, False, Nothing)
        End If

        'Tidy Up Any Temp Files
        cUtilities.DeleteFile(szTempFile)

        Return objTrack
    End Function


    ''' <summary>
    ''' Downloads a kiosk transaction into a temp file and wraps it in a result object. On a
    ''' refusal, the other terminal's own message in element 1 becomes m_szError. On success,
    ''' m_bError is set False and the transaction is deserialized. The temp file is removed
    ''' afterwards either way.
    ''' </summary>
    Public Function GetKioskTransaction(ByVal szFileName As String) As cGetKioskTransactionResult
        Dim fs As FileStream = Nothing
        Dim objKioskResult As New cGetKioskTransactionResult
        Dim objResult As cTCPDataBuffer2
        Dim lBytesExpected As Long = 0

        Dim szTempFile As String = m_szAppPath & "Temp" & IO.Path.DirectorySeparatorChar & szFileName & ".Bin"
        fs = cUtilities.CreateFileStream(szTempFile)
        If fs IsNot Nothing Then
            objResult = InitJob(cTCPServer2.IRCJobTypes.GetKioskTrackFile, szFileName, RECIEVE_TIMEOUT_SECONDS)
            If objResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                Select Case objResult(0)
                    Case "1"
                        lBytesExpected = objResult.GetDataArrayValue(2)
                        If SendData(String.Empty) Then
                            If GetReply(fs, lBytesExpected, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                objKioskResult.m_bError = False
                            Else
                                objKioskResult.m_bError = True
                                objKioskResult.m_szError = "No Response From Terminal"
                            End If
                        Else
                            objKioskResult.m_bError = True
                            objKioskResult.m_szError = "Failed To Send Data To Terminal"
                        End If
                        'Ok, We Are Ready To Get The File
                    Case Else
                        objKioskResult.m_bError = True
                        objKioskResult.m_szError = objResult(1)
                End Select
            Else
                objKioskResult.m_bError = True
                objKioskResult.m_szError = "No Response From Terminal"
            End If
        Else
            objKioskResult.m_bError = True
            objKioskResult.m_szError = "Cannot Open File: " & szTempFile
        End If
        ' Closing happens outside the fs check, so this also runs when the file could not be
        ' created.
        cUtilities.CloseFileStream(fs)

        If Not objKioskResult.m_bError Then
            objKioskResult.m_objTransaction = cTransaction.Deserialize(szTempFile, False, Nothing)
        End If

        'Tidy Up Any Temp Files
        cUtilities.DeleteFile(szTempFile)

        Return objKioskResult
    End Function

    ''' <summary>
    ''' Asks whether the connected terminal is the master. A timeout or bad packet leaves bMaster at
    ''' its default of False, the same answer as "not master".
    ''' </summary>
    Public Function IsTrackMaster() As Boolean

        'Ask The Terminal If It Is The Master Terminal
        Dim bMaster As Boolean
        Dim objBufferFirstResult As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.IsMasterTerminal, Nothing, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstResult.DataString = "1" Then
                bMaster = True
            Else
                bMaster = False
            End If
        End If

        Return bMaster
    End Function

    ''' <summary>
    ''' Asks the other terminal to initialise this terminal. An OK packet with a first element other
    ''' than "1" copies the returned message into the result. A bad packet uses the buffer's own
    ''' ErrorMessage. On success the result keeps the field values it was constructed with.
    ''' </summary>
    Public Function InitThisTerminal() As cInitTerminalResult

        Dim objInitResult As New cInitTerminalResult
        Dim objBufferFirstResult As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.InitThisTerminal, Nothing, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstResult(0) <> "1" Then
                objInitResult.m_bError = True
                objInitResult.m_szError = objBufferFirstResult(1)
            End If
        Else
            objInitResult.m_bError = True
            objInitResult.m_szError = objBufferFirstResult.ErrorMessage
        End If

        Return objInitResult

    End Function

    ''' <summary>
    ''' Locks or unlocks a tracking file for a clerk, sent as "file,clerk". It waits 10 seconds, not
    ''' RECIEVE_TIMEOUT_SECONDS. True only for a DataString of "1". A failed packet leaves bOk
    ''' False.
    ''' </summary>
    Public Function EditClerkLock(ByVal szFileName As String, ByVal lClerkToLock As Long) As Boolean

        Dim bOk As Boolean
        Dim objBufferFirstResult As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.EditClerkLock, szFileName & "," & lClerkToLock, 10)
        If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstResult.DataString = "1" Then
                bOk = True
            Else
                bOk = False
            End If
        End If

        Return bOk
    End Function

    ''' <summary>
    ''' Edits one field of a tracking record. The payload order is file, value, field, clerk, with
    ''' value before field, unlike the parameter order, so the other terminal must read it in that
    ''' order. With no current clerk, the clerk number sent is 0. It waits 10 seconds, and True
    ''' needs a reply of "1".
    ''' </summary>
    Public Function EditTrackMasterField(ByVal szFileName As String, ByVal szField As String, ByVal szValue As String, ByRef objCurrentClerk As cClerkRec) As Boolean

        Dim bOk As Boolean
        Dim lLockingClerkNo As Long
        If objCurrentClerk IsNot Nothing Then lLockingClerkNo = objCurrentClerk.ClerkID
        Dim objBufferFirstResult As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.EditTrackingRecord, szFileName & cTCPServer2.SEPERATOR_STRING & szValue & cTCPServer2.SEPERATOR_STRING & szField & cTCPServer2.SEPERATOR_STRING & lLockingClerkNo, 10)
        If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstResult.DataString = "1" Then
                bOk = True
            Else
                bOk = False
            End If
        End If

        Return bOk
    End Function

    ''' <summary>
    ''' Sends location, clerk and logged-on flag as "location,clerk,True" or "...,False". Any OK
    ''' packet counts as success without checking its content.
    ''' </summary>
    Public Function SetClerkStatus(ByVal lLocation As Long, ByVal lClerk As Long, ByVal bLoggedon As Boolean) As Boolean

        Dim bOk As Boolean
        Dim objBufferFirstResult As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SetClerkStatus, lLocation & "," & lClerk & "," & bLoggedon, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            bOk = True
        End If

        Return bOk
    End Function

    ''' <summary>
    ''' Stores the job code, thread flag and data in member fields for DoRunJob to read, since the
    ''' thread entry point takes no arguments. They must be set before the thread starts. A second
    ''' call before the first job reads them would overwrite them. With bOnThread False, the job
    ''' runs and finishes before this returns.
    ''' </summary>
    Public Sub RunJobAllTerminals(ByVal bOnThread As Boolean, ByVal eJobCode As cTCPServer2.IRCJobTypes, ByVal szData As String)

        m_eDoRunJob_JobCode = eJobCode
        m_eDoRunJob_bOnThread = bOnThread
        m_eDoRunJob_szData = szData
        If bOnThread Then
            Dim objThread As New Threading.Thread(AddressOf Me.DoRunJob)
            objThread.Name = "TCPClientDoRunJob"
            objThread.Start()
        Else
            Me.DoRunJob()
        End If

    End Sub

    ''' <summary>
    ''' Walks every terminal record in the IRC file and skips the record that matches this terminal.
    ''' It connects to each other terminal, runs the stored job, and disconnects. Terminals marked
    ''' online that fail to connect are collected and taken offline only after the loop ends and the
    ''' file is closed. Only SetDateAndTime and SetTableEnabledDisabled do any work. Other job codes
    ''' just connect and disconnect.
    ''' </summary>
    Private Sub DoRunJob()

        Dim objIRCFile As cIRCFile = New cIRCFile
        Dim er As New EposDatabase.cECRRec
        Dim arrOffLineEPoints As New ArrayList

        objIRCFile.Find()

        ' When running on its own thread, the method closes and discards the current client socket
        ' and creates a new cTcp before any Connect call.
        If m_eDoRunJob_bOnThread Then
            If m_objClientSocket IsNot Nothing Then
                m_objClientSocket.Close()
                m_objClientSocket = Nothing
            End If
            m_objClientSocket = New cTCPClient2.cTcp
        End If

        While objIRCFile.EOF = False
            Dim objBufferFirstResult As cTCPDataBuffer2
            er = New EposDatabase.cECRRec
            er.InitFromIRCDatabase(objIRCFile)
            ' Records that match this terminal are skipped entirely, including the Disconnect and
            ' offline checks.
            If Not er.EcrMatch(m_objThisEcr) Then
                If Me.Connect(er) Then
                    Select Case m_eDoRunJob_JobCode
                        Case cTCPServer2.IRCJobTypes.SetDateAndTime
                            SendDateAndTime()
                        Case cTCPServer2.IRCJobTypes.SetTableEnabledDisabled
                            objBufferFirstResult = InitJob(cTCPServer2.IRCJobTypes.SetTableEnabledDisabled, m_eDoRunJob_szData, cTCPClient2.RECIEVE_TIMEOUT_SECONDS)
                            If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                If objBufferFirstResult.DataString = "1" Then
                                End If
                            End If
                        Case Else

                    End Select
                Else
                    ' Only terminals currently flagged online are queued, so ones already offline
                    ' are not taken offline again.
                    If er.OnLine Then
                        arrOffLineEPoints.Add(er)
                    End If
                End If
                ' Disconnect is called after every attempt, whether or not Connect succeeded.
                Me.Disconnect()
            End If
            objIRCFile.MoveNext()
        End While
        objIRCFile.Close()
        objIRCFile = Nothing

        'Take Off Line (But Not My Terminal)
        For Each er In arrOffLineEPoints
            cIRCFile.TakeOffLine(er)
        Next

    End Sub

    ''' <summary>
    ''' Sends this terminal's clock to the other terminal. The time is moved 0.9 seconds ahead and
    ''' the seconds are truncated, so 10:15:05.3 becomes 10:15:06.2 and is sent as "10,15,6". The
    ''' fields follow in the order hour, minute, second, day, month, year, with no zero padding.
    ''' True only for a reply of "1".
    ''' </summary>
    Public Function SendDateAndTime() As Boolean
        Dim bSent As Boolean
        Dim dtSend As Date = Date.Now.AddSeconds(0.9)
        Dim szDateTime As String = dtSend.Hour & "," & dtSend.Minute & "," & dtSend.Second & "," & dtSend.Day & "," & dtSend.Month & "," & dtSend.Year
        Dim objBufferFirstResult As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SetDateAndTime, szDateTime, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstResult.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstResult.DataString = "1" Then
                bSent = True
            End If
        End If

        Return bSent
    End Function

    ''' <summary>
    ''' Uploads a program file, named by the stream's file name and length. A first reply of "1"
    ''' allows SendFileStream, which updates the progress bar. A second reply of "1" confirms
    ''' receipt. If fs is Nothing, the method returns False without contacting the terminal. The
    ''' caller owns fs and must close it.
    ''' </summary>
    Public Function SendProgram(ByVal fs As System.IO.FileStream, ByVal objProgBar As System.Windows.Forms.ProgressBar) As Boolean

        Dim bSent As Boolean = False
        If fs Is Nothing Then Return False
        Dim szFileName As String = Path.GetFileName(fs.Name)

        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SendProgram, szFileName & "," & fs.Length, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstReply.DataString = "1" Then
                If Me.SendFileStream(fs, objProgBar) Then
                    Dim objBufferFinalReply As cTCPDataBuffer2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                    If objBufferFinalReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        If objBufferFinalReply.DataString = "1" Then
                            bSent = True
                        End If
                    End If
                End If
            End If
        End If

        Return bSent
    End Function

    ''' <summary>
    ''' Asks the other terminal to start its upgrade with an empty payload. True only for a
    ''' DataString of "1".
    ''' </summary>
    Public Function DoPosUpgrade() As Boolean

        Dim bDone As Boolean = False

        Dim objBufferFirstReply As cTcpDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.DoPosUpgrade, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objBufferFirstReply.DataString = "1" Then
                bDone = True
            End If
        End If


        Return bDone
    End Function

    ''' <summary>
    ''' Uploads a clerk message file. The payload has seven comma-separated fields: name, length,
    ''' subfolder, copy-only-if-missing flag, clerk ID, read flag and source flag. No field may
    ''' contain a comma. A first reply of "1" streams the file and needs a final "1". "2" counts as
    ''' success with no transfer. "0" or anything else returns False. The file is opened and closed
    ''' here.
    ''' </summary>
    Public Function SendClerkMessageFile(ByVal szFileNameToSend As String, ByVal objProgBar As System.Windows.Forms.ProgressBar, ByVal szDestSubFolder As String, ByVal bOnlyCopyIfFileDoesNotExist As Boolean, ByVal lClerkID As Long, ByVal bHasRead As Boolean, ByVal bFromStockNet As Boolean) As Boolean

        Dim fs As FileStream = cUtilities.OpenFileStream(szFileNameToSend)
        Dim bSent As Boolean = False
        If fs IsNot Nothing Then

            Dim objBufferFirstReply As cTcpDataBuffer2
            Dim objBufferFinalReply As cTCPDataBuffer2 = Nothing

            'Get The Length
            Dim lSize As Long = -1
            ' If the length cannot be read, lSize becomes -1 and nothing is sent. A zero-length
            ' file still passes this check and is sent.
            Try
                lSize = fs.Length
            Catch ex As Exception
                lSize = -1
            End Try

            If lSize > -1 Then

                Dim szFile As String = Path.GetFileName(fs.Name)

                objBufferFirstReply = InitJob(cTCPServer2.IRCJobTypes.SendClerkMsgFile, szFile & "," & fs.Length & "," & szDestSubFolder & "," & bOnlyCopyIfFileDoesNotExist & "," & lClerkID & "," & bHasRead & "," & bFromStockNet, RECIEVE_TIMEOUT_SECONDS)
                If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    Select Case objBufferFirstReply.DataString
                        Case "1"    'Do Send, The File Transfer
                            If Me.SendFileStream(fs, objProgBar) Then
                                objBufferFinalReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                                If objBufferFinalReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                    If objBufferFinalReply.DataString = "1" Then
                                        bSent = True
                                    End If
                                End If
                            End If
                        Case "2"    'File Already Exists That We Want To Overwrite
                            bSent = True
                        Case "0"    'Cant Send File
                            'Do Nothing
                    End Select
                End If
            End If
        End If

        cUtilities.CloseFileStream(fs)

        Return bSent
    End Function

    ''' <summary>
    ''' Uploads a file the same way as SendClerkMessageFile, with four payload fields. It also
    ''' reports progress in lblMessage, naming the destination from objToEcr. A "2" reply counts as
    ''' sent without a transfer. On "0", element 1 of the reply becomes the error shown. On any
    ''' other failure the shown reason is blank.
    ''' </summary>
    Public Function SendFile(ByVal szFileNameToSend As String, ByVal objProgBar As System.Windows.Forms.ProgressBar, ByVal lblMessage As Control, ByVal szDestSubFolder As String, ByVal bOnlyCopyIfFileDoesNotExist As Boolean, ByVal objToEcr As cECRRec) As Boolean

        Dim fs As FileStream = cUtilities.OpenFileStream(szFileNameToSend)
        Dim bSent As Boolean = False
        If fs IsNot Nothing Then

            Dim objBufferFirstReply As cTcpDataBuffer2
            Dim objBufferFinalReply As cTCPDataBuffer2 = Nothing

            'Get The Length
            Dim lSize As Long = -1
            Try
                lSize = fs.Length
            Catch ex As Exception
                lSize = -1
            End Try

            If lSize > -1 Then  'We Have Opened The File

                Dim szFile As String = Path.GetFileName(fs.Name)
                Dim szError As String = String.Empty

                'Tell The Front Terminal We Want To Send It A File
                UpdateControlText(lblMessage, "Sending " & szFile & ControlChars.CrLf & "To: " & objToEcr.FormattedDescription)
                objBufferFirstReply = InitJob(cTCPServer2.IRCJobTypes.SendFile, szFile & "," & fs.Length & "," & szDestSubFolder & "," & bOnlyCopyIfFileDoesNotExist, RECIEVE_TIMEOUT_SECONDS)
                If objBufferFirstReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                    Select Case objBufferFirstReply.DataString
                        Case "1"    'Do Send, The File Transfer
                            If Me.SendFileStream(fs, objProgBar) Then
                                objBufferFinalReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                                If objBufferFinalReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                    If objBufferFinalReply.DataString = "1" Then
                                        bSent = True
                                        UpdateControlText(lblMessage, szFile & " Sent OK")
                                    End If
                                End If
                            End If
                        Case "2"    'File Already Exists That We Want To Overwrite
                            bSent = True
                        Case "0"    'Cant Send File
                            szError = objBufferFirstReply(1)
                    End Select
                End If
                ' The failure text is shown for every unsent outcome, including timeouts and a
                ' missing final reply, not only for a "0" reply.
                If Not bSent Then UpdateControlText(lblMessage, "Failed To Send " & szFile & ControlChars.CrLf & szError & ControlChars.CrLf & "To: " & objToEcr.FormattedDescription)
            End If
        End If

        ' The stream opened at the top is closed on every path before returning.
        cUtilities.CloseFileStream(fs)

        Return bSent
    End Function


End Class
