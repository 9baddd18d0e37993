' Requests lists and updates from a master server over TCP and turns each reply into local
' records. Every method builds a delimited request string, passes it with a job type and a receive
' timeout to InitJob, and reads the returned cTCPDataBuffer2, whose DataArray holds one encoded
' row per entry. Most readers test Status for PACKETOK, skip empty rows, decode each remaining row
' into a new record and append it. Results come back either as a new Collection or by filling a
' ByRef result object, which most methods create when it is Nothing. Failures are reported through
' the result's m_bError and m_szError fields rather than by throwing.
Option Explicit On
Imports EposDatabase


Partial Public Class cTCPClient2

#Region "Client Server Comms"


    ''' <summary>
    ''' Fetches track records for a location as a comma-separated request, for example location 3,
    ''' type value 1, False, True, False, offset 0 gives "3,1,False,True,False,0", because the enum
    ''' joins as its number and Booleans join as True or False. Rows are read whenever DataArray is
    ''' not Nothing, with no Status test, and are decoded with DecodeString, a different format from
    ''' the DecodeTrackInfoReply rows used by GetTrackInfoList.
    ''' </summary>
    Public Function GetTracksList(ByVal lLocation As Long, ByVal eType As cTransaction.eTrackType, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal lOffset As Long) As Collection
        Dim collOtherInfo As New Collection
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.TracksList, lLocation & "," & eType & "," & bSuspendedSale & "," & bTraining & "," & bFloatInLocationOnly & "," & lOffset, RECIEVE_TIMEOUT_SECONDS)
        If Not objInfoBuffer.DataArray Is Nothing Then
            For i = 0 To objInfoBuffer.DataArray.Length - 1
                ' Empty rows are skipped, so a blank entry in the reply never turns into a record.
                If objInfoBuffer(i) <> String.Empty Then
                    Dim objRec As cTrackMasterRec
                    objRec = New cTrackMasterRec
                    objRec.DecodeString(objInfoBuffer(i))
                    ' Marks the record as coming from the master server so later code can tell it
                    ' apart from locally built tracks.
                    objRec.m_bSentFromMaster = True
                    collOtherInfo.Add(objRec)
                End If

            Next
        End If

        Return collOtherInfo
    End Function


    ''' <summary>
    ''' Sends an empty request and decodes the reply rows exactly as GetTracksList does, returning
    ''' an empty collection when the buffer has no data array.
    ''' </summary>
    Public Function GetMasterTracksList() As Collection
        Dim collOtherInfo As New Collection
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetMasterTracksList, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If Not objInfoBuffer.DataArray Is Nothing Then
            For i = 0 To objInfoBuffer.DataArray.Length - 1
                If objInfoBuffer(i) <> String.Empty Then
                    Dim objRec As cTrackMasterRec
                    objRec = New cTrackMasterRec
                    objRec.DecodeString(objInfoBuffer(i))
                    objRec.m_bSentFromMaster = True
                    collOtherInfo.Add(objRec)
                End If

            Next
        End If

        Return collOtherInfo
    End Function

    ''' <summary>
    ''' Returns a fresh wastage record whose m_szError starts empty, so callers can read it without
    ''' a Nothing test.
    ''' </summary>
    Public Function ResetWastage(ByVal szIDS As String) As cWasteageTillRec
        Dim collOtherInfo As New Collection
        Dim objWastageRec As New cWasteageTillRec
        Dim objInfoBuffer As cTCPDataBuffer2
        objWastageRec.m_szError = String.Empty
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.ResetWastage, szIDS, RECIEVE_TIMEOUT_SECONDS)
        ' A PACKETOK reply leaves the record free of errors whatever data it carries; only a bad
        ' status sets the error flag and copies the buffer's message.
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objInfoBuffer.DataString = "1" Then
                'OK
            End If


        Else
            objWastageRec.m_bError = True
            objWastageRec.m_szError = objInfoBuffer.ErrorMessage
        End If
        Return objWastageRec
    End Function
    ''' <summary>
    ''' Appends wastage book heads to objRec.m_arrRecords, keeping any records already there, so
    ''' calling twice with the same object holds both replies' rows.
    ''' </summary>
    Public Sub GetWastageBook(ByRef objRec As cWasteageTillRec)
        Dim collOtherInfo As New Collection
        If objRec Is Nothing Then
            objRec = New cWasteageTillRec
        End If

        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetWastageBook, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim lIndex As Integer
                        ' The next slot is the current length, or 0 for a Nothing array: with two
                        ' records present, the new row lands at index 2.
                        If objRec.m_arrRecords Is Nothing Then
                            lIndex = 0
                        Else
                            lIndex = objRec.m_arrRecords.Length
                        End If
                        ' Grows the array by one element per row and keeps the existing entries,
                        ' so n rows cause n resizes.
                        ReDim Preserve objRec.m_arrRecords(lIndex)
                        objRec.m_arrRecords(lIndex) = New cWastageBookHead.cWastageBookHeadRec
                        objRec.m_arrRecords(lIndex).DecodeTrackInfoReply(objInfoBuffer(i))
                    End If
                Next
            End If
        Else
            ' On failure, records added by earlier calls stay in the array beside the error flag.
            objRec.m_bError = True
            objRec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Sends the kiosk order in its TrackInfoReply form; objrec is created if Nothing and is marked
    ''' failed unless the first reply value is 1.
    ''' </summary>
    Public Sub UpdateKioskOrder(ByVal objKioskOrderRec As cKioskOrders.cKioskOrdersRec, ByRef objrec As cUpdateKioskOrderResult)
        If objrec Is Nothing Then
            objrec = New cUpdateKioskOrderResult
        End If
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.UpdateKioskOrder, objKioskOrderRec.TrackInfoReply, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                ' A reply value other than 1 sets only m_bError and leaves m_szError as it was, so
                ' a caller may find an error flag with no message.
                Dim lResult As Long = objInfoBuffer.GetDataArrayValue(0)
                If lResult <> 1 Then objrec.m_bError = True
            End If
        Else
            objrec.m_bError = True
            objrec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Sends the waiting-list entry in its TrackInfoReply form and sets m_bDeleted only when the
    ''' first reply value is 1.
    ''' </summary>
    Public Sub UpdateWaitingList(ByVal objWaitListRec As cWaitingList.cWaitingListRec, ByRef objrec As cRemoveWaitingListResult)
        If objrec Is Nothing Then
            objrec = New cRemoveWaitingListResult
        End If
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.UpdateWaitingList, objWaitListRec.TrackInfoReply, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                Dim lResult As Long = objInfoBuffer.GetDataArrayValue(0)
                ' Any other value leaves both m_bDeleted and m_bError unchanged, so an
                ' unsuccessful update is not reported as an error.
                If lResult = 1 Then
                    objrec.m_bDeleted = True
                End If
            End If
        Else
            objrec.m_bError = True
            objrec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Updates the SMS status of a waiting-list entry identified by szGUID, reporting success
    ''' through m_bDeleted just as UpdateWaitingList does.
    ''' </summary>
    Public Sub UpdateSMSStatus(ByVal szGUID As String, ByVal eStatus As cWaitingList.cWaitingListRec.eSMSStatus, ByRef objrec As cRemoveWaitingListResult)
        If objrec Is Nothing Then
            objrec = New cRemoveWaitingListResult
        End If
        Dim objInfoBuffer As cTCPDataBuffer2
        ' The request is the GUID, MSG_FLD_DELIM, then the status as its numeric enum value.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.UpdateSMSStatus, szGUID & MSG_FLD_DELIM & eStatus, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                Dim lResult As Long = objInfoBuffer.GetDataArrayValue(0)
                If lResult = 1 Then
                    objrec.m_bDeleted = True
                End If
            End If
        Else
            objrec.m_bError = True
            objrec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Removes a waiting-list entry by GUID; m_bDeleted is set only when the server replies with 1,
    ''' and transport failures set the error fields.
    ''' </summary>
    Public Sub RemoveWaitingList(ByVal szGuid As String, ByRef objrec As cRemoveWaitingListResult)
        If objrec Is Nothing Then
            objrec = New cRemoveWaitingListResult
        End If
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.RemoveWaitingList, szGuid, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                Dim lResult As Long = objInfoBuffer.GetDataArrayValue(0)
                If lResult = 1 Then
                    objrec.m_bDeleted = True
                End If
            End If
        Else
            objrec.m_bError = True
            objrec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Asks the server for iCodesToGet codes between iMin and iMax of the given type, collecting
    ''' them in m_arrCodes.
    ''' </summary>
    Public Function GetRandomCodes(ByVal iCodesToGet As Integer, ByVal iMin As Integer, ByVal iMax As Integer, ByVal szType As String) As cGetRandomCodesResult
        Dim collOtherInfo As New Collection

        Dim objOut As New cGetRandomCodesResult

        ' Fields are joined with MSG_FLD_DELIM and the string ends with a trailing delimiter, for
        ' example 5, 1000, 9999, "X" gives 5, 1000, 9999, X, each followed by the delimiter.
        Dim szRequest As String = iCodesToGet & MSG_FLD_DELIM & iMin & MSG_FLD_DELIM & iMax & MSG_FLD_DELIM & szType & MSG_FLD_DELIM
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetRandomCodes, szRequest, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For iRecordCount As Integer = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(iRecordCount) <> String.Empty Then
                        ' Each reply row is a tag field then a value field split on MSG_FLD_DELIM.
                        Dim arrRec() As String = objInfoBuffer(iRecordCount).Split(MSG_FLD_DELIM)
                        ' Rows tagged "E" carry an error message and rows tagged "N" carry one
                        ' code; any other tag is ignored.
                        Select Case arrRec(0)
                            Case "E"
                                ' The loop keeps going after an error row, so codes in other rows
                                ' are still collected and the result may hold both codes and an
                                ' error.
                                objOut.m_bError = True
                                objOut.m_szError = arrRec(1)
                            Case "N"
                                Dim lIndex As Integer
                                If objOut.m_arrCodes Is Nothing Then
                                    lIndex = 0
                                Else
                                    lIndex = objOut.m_arrCodes.Length
                                End If
                                ' Codes are appended one slot at a time, so m_arrCodes stays
                                ' Nothing when no "N" rows arrive.
                                ReDim Preserve objOut.m_arrCodes(lIndex)
                                objOut.m_arrCodes(lIndex) = arrRec(1)

                        End Select
                    End If
                Next


            End If

        Else
            objOut.m_bError = True
            objOut.m_szError = objInfoBuffer.ErrorMessage
        End If
        Return objOut
    End Function
    ''' <summary>
    ''' Asks the server to reset the codes of one type; the request is the type followed by
    ''' MSG_FLD_DELIM.
    ''' </summary>
    Public Function ResetRandomCodes(ByVal szType As String) As cGetRandomCodesResult
        Dim objOut As New cGetRandomCodesResult

        Dim szRequest As String = szType & MSG_FLD_DELIM
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.ResetRandomCodes, szRequest, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            ' Element 0 is a status flag where "0" means failure; element 1 is the server's
            ' message in both cases, so m_szError may hold text even on success.
            If objInfoBuffer(0) = "0" Then
                objOut.m_bError = True
                objOut.m_szError = objInfoBuffer(1)
            Else
                objOut.m_bError = False
                objOut.m_szError = objInfoBuffer(1)
            End If
        Else
            objOut.m_bError = True
            objOut.m_szError = objInfoBuffer.ErrorMessage
        End If
        Return objOut
    End Function

    ''' <summary>
    ''' Fetches Steltronic order heads into objRec.m_arrRecords, appending to any records already
    ''' present.
    ''' </summary>
    Public Sub GetSteltronicOrders(ByRef objRec As cSteltronicOrdersTillRec, ByVal lOffset As Long, ByVal eLineType As cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType, ByVal eStatusCode As cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode, ByVal szOrderNo As String)
        If objRec Is Nothing Then
            objRec = New cSteltronicOrdersTillRec
        End If
        Dim objInfoBuffer As cTCPDataBuffer2
        ' The request joins offset, line type, status code and order number with MSG_FLD_DELIM,
        ' with both enums sent as numbers.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetSteltronicOrders, lOffset.ToString & MSG_FLD_DELIM & eLineType & MSG_FLD_DELIM & eStatusCode & MSG_FLD_DELIM & szOrderNo, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim lIndex As Integer
                        If objRec.m_arrRecords Is Nothing Then
                            lIndex = 0
                        Else
                            lIndex = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(lIndex)
                        objRec.m_arrRecords(lIndex) = New cSteltronicOrdersHead.cSteltronicOrdersHeadRec
                        objRec.m_arrRecords(lIndex).DecodeTrackInfoReply(objInfoBuffer(i))
                    End If
                Next
            End If
        Else
            objRec.m_bError = True
            objRec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Fetches waiting-list entries for one area, appending decoded cWaitingListRec rows to
    ''' objRec.m_arrRecords.
    ''' </summary>
    Public Sub GetWaitingList(ByRef objRec As cWaitingListTillRec, ByVal iAreaNo As Integer)
        Dim collOtherInfo As New Collection
        If objRec Is Nothing Then
            objRec = New cWaitingListTillRec
        End If

        Dim objInfoBuffer As cTCPDataBuffer2
        ' The area number alone forms the request.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetWaitingList, iAreaNo.ToString, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim lIndex As Integer
                        If objRec.m_arrRecords Is Nothing Then
                            lIndex = 0
                        Else
                            lIndex = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(lIndex)
                        objRec.m_arrRecords(lIndex) = New cWaitingList.cWaitingListRec
                        objRec.m_arrRecords(lIndex).DecodeTrackInfoReply(objInfoBuffer(i))
                    End If
                Next
            End If
        Else
            objRec.m_bError = True
            objRec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Sends a PlayLink booking in its SendString form; objret is not created here, so the caller
    ''' must pass an existing result object.
    ''' </summary>
    Public Sub UpdatePlayLinkRecord(ByVal objRec As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec, ByRef objret As cUpdatePlayLinkRecordResult)

        Dim objInfoBuffer As cTCPDataBuffer2

        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.UpdatePlayLinkRecord, objRec.SendString, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                ' A first element of "0" means the server refused the update and element 1 holds
                ' its message; any other value leaves objret untouched.
                If objInfoBuffer(0) = "0" Then
                    objret.m_bError = True
                    objret.m_szError = objInfoBuffer(1)
                End If
            Else
                ' An OK packet with no data array counts as a failure, with a fixed message.
                objret.m_bError = True
                objret.m_szError = "No Data Response"
            End If

        Else
            objret.m_bError = True
            objret.m_szError = objInfoBuffer.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' Fetches PlayLink check-ins filtered by objRec.m_eStatus, so the caller sets the status on
    ''' the object before the call; a Nothing objRec sends the default status of a new record.
    ''' </summary>
    Public Sub GetPlayLinkCheckins(ByRef objRec As cPlayLinkCheckinRec, ByVal objFromEcr As cECRRec)
        Dim collOtherInfo As New Collection
        If objRec Is Nothing Then
            objRec = New cPlayLinkCheckinRec
        End If

        Dim objInfoBuffer As cTCPDataBuffer2
        ' The status is sent as its numeric string via CStr.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetPlayLinkCheckins, CStr(objRec.m_eStatus), RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim lIndex As Integer
                        If objRec.m_arrRecords Is Nothing Then
                            lIndex = 0
                        Else
                            lIndex = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(lIndex)
                        objRec.m_arrRecords(lIndex) = New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec
                        objRec.m_arrRecords(lIndex).DecodeTrackInfoReply(objInfoBuffer(i))
                        ' Links every decoded booking in this call to the ECR record passed in, so
                        ' each row knows which terminal loaded it.
                        objRec.m_arrRecords(lIndex).m_objOnEcr = objFromEcr
                    End If
                Next
            End If
        Else
            objRec.m_bError = True
            objRec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub

    ''' <summary>
    ''' Fetches kiosk orders with an empty request and appends each decoded cKioskOrdersRec to
    ''' objRec.m_arrRecords.
    ''' </summary>
    Public Sub GetKioskOrders(ByRef objRec As cKioskOrdersTillRec)
        Dim collOtherInfo As New Collection
        If objRec Is Nothing Then
            objRec = New cKioskOrdersTillRec
        End If

        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetKioskOrders, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim lIndex As Integer
                        If objRec.m_arrRecords Is Nothing Then
                            lIndex = 0
                        Else
                            lIndex = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(lIndex)
                        objRec.m_arrRecords(lIndex) = New cKioskOrders.cKioskOrdersRec
                        objRec.m_arrRecords(lIndex).DecodeTrackInfoReply(objInfoBuffer(i))
                    End If
                Next
            End If
        Else
            objRec.m_bError = True
            objRec.m_szError = objInfoBuffer.ErrorMessage
        End If
    End Sub
    ''' <summary>
    ''' Fetches track records by type, offset and location, decoding rows with DecodeTrackInfoReply;
    ''' rows are read whenever DataArray is not Nothing, with no Status test.
    ''' </summary>
    Public Function GetTrackInfoList(ByVal lOffset As Long, ByVal eType As cTransaction.eTrackType, ByVal bTraining As Boolean, ByVal bEngineer As Boolean, ByVal lLocation As Long, ByVal bFloatInLocationOnly As Boolean) As Collection
        Dim collOtherInfo As New Collection

        Dim objInfoBuffer As cTCPDataBuffer2
        ' Field order here is type, offset, location, float flag, training, engineer, which
        ' differs from the parameter order.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetTrackInfo, eType & MSG_FLD_DELIM & lOffset & MSG_FLD_DELIM & lLocation & MSG_FLD_DELIM & bFloatInLocationOnly & MSG_FLD_DELIM & bTraining & MSG_FLD_DELIM & bEngineer, RECIEVE_TIMEOUT_SECONDS)

        If Not objInfoBuffer.DataArray Is Nothing Then
            For i = 0 To objInfoBuffer.DataArray.Length - 1
                If objInfoBuffer(i) <> String.Empty Then
                    Dim objTrackMasterRec As cTrackMasterRec
                    objTrackMasterRec = New cTrackMasterRec
                    objTrackMasterRec.DecodeTrackInfoReply(objInfoBuffer(i))
                    objTrackMasterRec.m_bSentFromMaster = True
                    collOtherInfo.Add(objTrackMasterRec)
                End If
            Next
        End If

        Return collOtherInfo
    End Function
    ''' <summary>
    ''' Fetches backup tracks for a location code into a cGetTracksResult.
    ''' </summary>
    Public Function GetBackupTracks(ByVal lLocationCode As Long) As cGetTracksResult
        Dim objTracksResult As New cGetTracksResult
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetBackupTracks, CStr(lLocationCode), RECIEVE_TIMEOUT_SECONDS)
        If Not objInfoBuffer.DataArray Is Nothing Then
            For i = 0 To objInfoBuffer.DataArray.Length - 1
                If objInfoBuffer(i) <> String.Empty Then
                    ' The collection is created only when the first non-empty row arrives, so
                    ' m_CollTracks stays Nothing for an empty reply and callers must test for
                    ' that.
                    If objTracksResult.m_CollTracks Is Nothing Then
                        objTracksResult.m_CollTracks = New Collection
                    End If
                    Dim objTrackMasterRec As cTrackMasterRec
                    objTrackMasterRec = New cTrackMasterRec
                    objTrackMasterRec.DecodeTrackInfoReply(objInfoBuffer(i))
                    objTrackMasterRec.m_bSentFromMaster = True
                    objTracksResult.m_CollTracks.Add(objTrackMasterRec)
                End If
            Next
        End If


        Return objTracksResult
    End Function
    ''' <summary>
    ''' Finds tracks linked to a card number, filtered by the training, engineer, location and
    ''' location-only flags.
    ''' </summary>
    Public Function GetTrackListFromTrackCard(ByVal szCardNo As String, ByVal bTraining As Boolean, ByVal bEngineer As Boolean, ByVal iLocation As Integer, ByVal bClerkLocationOnly As Boolean, ByVal bTableLocationOnly As Boolean, ByVal bTabLocationOnly As Boolean) As Collection
        Dim collOtherInfo As New Collection

        Dim objInfoBuffer As cTCPDataBuffer2
        ' All seven values are joined with MSG_FLD_DELIM in parameter order, with Booleans sent as
        ' True or False.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard, szCardNo & MSG_FLD_DELIM & bTraining & MSG_FLD_DELIM & bEngineer & MSG_FLD_DELIM & iLocation & MSG_FLD_DELIM & bClerkLocationOnly & MSG_FLD_DELIM & bTableLocationOnly & MSG_FLD_DELIM & bTabLocationOnly, RECIEVE_TIMEOUT_SECONDS)

        If Not objInfoBuffer.DataArray Is Nothing Then
            For i = 0 To objInfoBuffer.DataArray.Length - 1
                If objInfoBuffer(i) <> String.Empty Then
                    Dim objTrackMasterRec As New cTrackMasterRec
                    objTrackMasterRec.DecodeTrackInfoReply(objInfoBuffer(i))
                    objTrackMasterRec.m_bSentFromMaster = True
                    collOtherInfo.Add(objTrackMasterRec)
                End If
            Next
        End If


        Return collOtherInfo
    End Function

    ''' <summary>
    ''' Overload that fetches open tracks, including a bill number, and decodes rows with
    ''' DecodeString like the first GetTracksList.
    ''' </summary>
    Public Function GetTracksList(ByVal lLocation As Long, ByVal eType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bFloatInLocationOnly As Boolean) As Collection
        Dim collOtherInfo As New Collection
        Dim objInfoBuffer As cTCPDataBuffer2
        ' The sixth comma-separated field is always the literal True, for example location 3, type
        ' 1, offset 0, bill 42, False gives "3,1,0,42,False,True".
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.OpenTracksList, lLocation & "," & eType & "," & lOffset & "," & lBillNo & "," & bFloatInLocationOnly & "," & True, RECIEVE_TIMEOUT_SECONDS)
        If Not objInfoBuffer.DataArray Is Nothing Then
            For i = 0 To objInfoBuffer.DataArray.Length - 1
                If objInfoBuffer(i) <> String.Empty Then
                    Dim objRec As cTrackMasterRec
                    objRec = New cTrackMasterRec
                    objRec.DecodeString(objInfoBuffer(i))
                    objRec.m_bSentFromMaster = True
                    collOtherInfo.Add(objRec)
                End If
            Next

        End If


        Return collOtherInfo
    End Function
    ''' <summary>
    ''' Fetches time and attendance records with an empty request.
    ''' </summary>
    Public Function GetTAList() As Collection
        Dim collOtherInfo As New Collection
        Dim objInfoBuffer As cTCPDataBuffer2
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.TAList, "", RECIEVE_TIMEOUT_SECONDS)
        ' A failed job returns an empty collection with no error, so callers cannot tell failure
        ' from an empty list.
        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim objRec As cTimeAttendanceRec
                        objRec = New cTimeAttendanceRec
                        objRec.DecodeReplyString(objInfoBuffer(i))
                        collOtherInfo.Add(objRec)
                    End If
                Next

            End If
        End If

        Return collOtherInfo
    End Function

    ''' <summary>
    ''' Lists file names under a folder that match a mask, returned as strings in an ArrayList.
    ''' </summary>
    Public Function ListFiles(ByVal szFolderFromRoot As String, ByVal szMask As String) As ArrayList
        Dim arrFiles As New ArrayList

        Dim objInfoBuffer As cTCPDataBuffer2
        ' vbStxChar separates folder from mask here and file names in the reply. File names
        ' therefore cannot contain it.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.ListFiles, szFolderFromRoot & vbStxChar & szMask, RECIEVE_TIMEOUT_SECONDS)

        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataString Is Nothing Then
                ' The reply is one DataString rather than rows, split on vbStxChar into names.
                Dim szData() As String = objInfoBuffer.DataString.Split(vbStxChar)
                For Each szRow As String In szData
                    ' Empty segments, such as the one after a trailing separator, are dropped.
                    If Not szRow Is Nothing AndAlso szRow.Length > 0 Then
                        arrFiles.Add(szRow)
                    End If
                Next
            End If
        End If

        Return arrFiles
    End Function
    ''' <summary>
    ''' Fetches receipt history matching the date, time, terminal, clerk, track, media and adjusted
    ''' filters, adding the rows to objResult.
    ''' </summary>
    Public Sub GetReceiptsList(ByVal szDateFrom As String, ByVal szDateTo As String, ByVal szTimeFrom As String, ByVal szTimeTo As String, ByVal lTerminalNo As Long, ByVal lClerkNo As Long, ByVal lTrackType As Long, ByVal lTrackOffset As Long, ByVal lMediaNo As Long, ByVal bAdjustedOnly As Boolean, ByRef objResult As cGetReceiptsListResult, ByVal iMasterTillNo As Integer)

        If objResult Is Nothing Then
            objResult = New cGetReceiptsListResult
        End If
        Dim objInfoBuffer As cTCPDataBuffer2
        ' Uses a fixed 90-second timeout instead of RECIEVE_TIMEOUT_SECONDS, and joins all ten
        ' filters with commas in parameter order.
        objInfoBuffer = InitJob(cTCPServer2.IRCJobTypes.GetReceiptsList, szDateFrom & "," & szDateTo & "," & szTimeFrom & "," & szTimeTo & "," & lTerminalNo & "," & lClerkNo & "," & lTrackType & "," & lTrackOffset & "," & lMediaNo & "," & bAdjustedOnly, 90)

        If objInfoBuffer.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If Not objInfoBuffer.DataArray Is Nothing Then
                For i = 0 To objInfoBuffer.DataArray.Length - 1
                    If objInfoBuffer(i) <> String.Empty Then
                        Dim objReceiptRec As New cReceiptHistoryRec
                        objReceiptRec.DecodeString(objInfoBuffer(i))
                        ' Tags each receipt with the till number it was fetched from.
                        objReceiptRec.m_iGotFromTerminal = iMasterTillNo
                        objResult.m_arrResults.Add(objReceiptRec)
                        ' The key is the transaction GUID and position joined by a colon, for
                        ' example a GUID G1 at position 2 gives "G1:2".
                        Dim szKey As String = objReceiptRec.m_szTransGUID & ":" & objReceiptRec.m_lTransPos
                        ' m_arrResults receives every row, including repeats, while m_arrGotKeys
                        ' keeps only the first record for each key, even across calls that reuse
                        ' the same objResult.
                        If Not objResult.m_arrGotKeys.ContainsKey(szKey) Then
                            objResult.m_arrGotKeys.Add(szKey, objReceiptRec)
                        End If
                    End If
                Next

            End If
        Else
            objResult.m_bError = True
            ' The buffer's message is prefixed with a fixed text so callers can show it directly.
            objResult.m_szError = "Failed To Get Response: " & objInfoBuffer.ErrorMessage
        End If

    End Sub

#End Region

End Class
