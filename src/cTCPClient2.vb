' Client side of a job protocol with a master terminal, carried over the class's socket. Each
' public method packs its arguments into one delimited string, using ASCII.EOT, ASCII.US or
' commas. It sends the string as a typed job through InitJob (InitKVJob for the KV job) with a
' timeout in seconds, then reads the returned cTCPDataBuffer2 by its Status, its first data item
' or its whole DataString. GetReportFile, GetBackOfficeReport and GetTrackForUpdate download in
' two stages: the first reply gives an ok flag and a byte count in item 2; an empty SendData
' answers it, and GetReply streams that many bytes into a local FileStream. ResetAllTrackLocks and
' SetDateAndTime may set the device clock from a seven-field comma reply.
Imports EposComms.cTCPServer2
Imports EposDatabase
Imports EposDatabase.DataAccess
Imports EposDatabase.cInterfaces


Partial Public Class cTCPClient2

    Private m_objThisEcr As cECRRec
    Private m_eDoRunJob_JobCode As cTCPServer2.IRCJobTypes

    ''' <summary>
    ''' Sends an empty PINGBACK packet and waits up to 5 seconds for a PACKETOK reply. A closed
    ''' socket returns False at once without touching the connection. A failed send or any other
    ''' reply status calls Disconnect, so reading this property can change the connection state.
    ''' </summary>
    Public ReadOnly Property ConnectedWithPingBack() As Boolean
        Get
            If m_objClientSocket.Connected = False Then Return False
            If Me.DataTransmit(String.Empty, cTCPServer2.PacketTypes.PINGBACK) Then
                With Me.GetReply(5)
                    If .Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then Return True
                End With
            End If
            Me.Disconnect()
            Return False
        End Get
    End Property

    Public ReadOnly Property Connected() As Boolean
        Get
            Return Me.m_objClientSocket.Connected()
        End Get
    End Property

    ''' <summary>
    ''' Sends raw bytes, then waits iTimeOut for one reply. Never returns Nothing: if the send fails
    ''' or no reply object comes back, it returns a buffer with Status TIMEOUT, so callers only need
    ''' to test Status.
    ''' </summary>
    Public Function SendAndReply(ByVal arrData As Byte(), ByVal iTimeOut As Integer) As cTCPDataBuffer2
        Dim objReply As cTCPDataBuffer2 = Nothing
        If Me.SendData(arrData) = True Then
            objReply = Me.GetReply(iTimeOut)
        End If
        If objReply Is Nothing Then
            objReply = New cTCPDataBuffer2(Nothing, -1)
            objReply.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
        End If
        Return objReply
    End Function

    ''' <summary>
    ''' String overload of the send-and-wait above, with the same rule: a failed send or a missing
    ''' reply becomes a TIMEOUT buffer.
    ''' </summary>
    Public Function SendAndReply(ByVal szData As String, ByVal iTimeout As Integer) As cTCPDataBuffer2
        Dim objReply As cTCPDataBuffer2 = Nothing
        If Me.SendData(szData) = True Then
            objReply = Me.GetReply(iTimeout)
        End If
        If objReply Is Nothing Then
            objReply = New cTCPDataBuffer2(Nothing, -1)
            objReply.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
        End If
        Return objReply
    End Function

    ''' <summary>
    ''' Payload is the ECR number and the report text joined by ASCII.EOT; for example ECR 3 sends
    ''' "3", EOT, then the text. Success needs a PACKETOK reply whose first item is "1".
    ''' </summary>
    Public Function CompleteReport(ByVal iEcrNo As Integer, ByVal szReport As String) As Boolean
        Dim objData As cTCPDataBuffer2
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.CompleteReportData, iEcrNo & ASCII.EOT & szReport, RECIEVE_TIMEOUT_SECONDS)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData(0) = "1" Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Sends four ASCII.EOT-separated fields in this order: ECR number, status, customer ID, order
    ''' number. Success is a PACKETOK reply with "1" as its first item.
    ''' </summary>
    Public Function RemoteSetWebOrderStatus(ByVal iEcrNo As Integer, ByVal iStatus As Integer, ByVal lCustomerID As Long, ByVal lOrderNo As Long) As Boolean
        Dim objData As cTCPDataBuffer2

        objData = Me.InitJob(cTCPServer2.IRCJobTypes.RemoteSetWebOrderStatus, iEcrNo.ToString & ASCII.EOT & iStatus.ToString & ASCII.EOT & lCustomerID.ToString & ASCII.EOT & lOrderNo.ToString, RECIEVE_TIMEOUT_SECONDS)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData(0) = "1" Then Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Payload is "flag,clerk"; for example all locks with clerk 12 sends "1,12", and a Nothing
    ''' clerk or a non-positive ClerkID sends 0. The timeout is a fixed 10 seconds rather than
    ''' RECIEVE_TIMEOUT_SECONDS.
    ''' </summary>
    Public Function ResetAllTrackLocks(ByVal bAllLocks As Boolean, ByRef objCurrentClerk As cClerkRec) As Boolean
        Dim lClerkID As Long = 0
        Dim lAllLocksFlag As Long = 0
        Dim objReply As cTCPDataBuffer2

        If bAllLocks = True Then lAllLocksFlag = 1


        If objCurrentClerk IsNot Nothing Then
            If objCurrentClerk.ClerkID > 0 Then lClerkID = objCurrentClerk.ClerkID
        End If

        objReply = Me.InitJob(cTCPServer2.IRCJobTypes.ResetAllTrackLocks, lAllLocksFlag.ToString & "," & lClerkID, 10)
        ' Any PACKETOK reply returns True, whether or not the device clock gets set. The clock is
        ' set only when the reply has exactly seven comma fields.
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then

            If objReply.DataString.Length > 0 Then
                Dim arrDatePart As String()
                Dim objDevDateTime As DeviceDateTime
                arrDatePart = Split(objReply.DataString, ",")
                If arrDatePart.Length = 7 Then
                    Dim dtDevDat As DateTime
                    objDevDateTime = New DeviceDateTime
                    Try
                        ' Fields 0 to 5 are day, month, year, hour, minute and second, which is
                        ' why the DateTime arguments take index 2 first; the seventh field is read
                        ' by nothing here. An out-of-range part makes the constructor throw, and
                        ' the empty Catch then leaves the clock unchanged.
                        dtDevDat = New DateTime(Val(arrDatePart(2)), Val(arrDatePart(1)), Val(arrDatePart(0)), Val(arrDatePart(3)), Val(arrDatePart(4)), Val(arrDatePart(5)))
                        objDevDateTime.SetDeviceTime(Me.m_szAppPath, dtDevDat, "cTCPClient2.ResetAllTrackLocks")
                    Catch ex As Exception

                    End Try
                End If
            End If
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Payload is "terminal,clerk", with the clerk ID defaulting to 0 as in ResetAllTrackLocks.
    ''' Only the reply status is checked, not its content.
    ''' </summary>
    Public Function ResetTrackLocksForTill(ByVal lTerminalNo As Long, ByRef objCurrentClerk As cClerkRec) As Boolean
        Dim lClerkID As Long = 0
        Dim objReply As cTCPDataBuffer2

        If objCurrentClerk IsNot Nothing Then
            If objCurrentClerk.ClerkID > 0 Then lClerkID = objCurrentClerk.ClerkID
        End If

        objReply = Me.InitJob(cTCPServer2.IRCJobTypes.ResetAllTrackLocksForTill, lTerminalNo.ToString & "," & lClerkID.ToString, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then Return True
        Return False
    End Function


    ''' <summary>
    ''' Four comma fields; the Boolean is sent as "True" or "False" text. The track file name goes
    ''' in as given, between commas. Success is judged only by a PACKETOK status.
    ''' </summary>
    Public Function ResetTrackLocksForTrack(ByVal lTerminalNo As Long, ByVal szTrackFileName As String, ByVal lCurrentClerk As Long, ByVal bResetClerkLock As Boolean) As Boolean
        Dim objReply As cTCPDataBuffer2
        objReply = Me.InitJob(cTCPServer2.IRCJobTypes.ResetTrackLocksForTrack, lTerminalNo.ToString & "," & szTrackFileName & "," & lCurrentClerk.ToString & "," & bResetClerkLock.ToString, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Asks the master for its time and applies it to this device. Unlike ResetAllTrackLocks, this
    ''' returns True only when a seven-field reply parses into a valid DateTime and SetDeviceTime
    ''' does not throw.
    ''' </summary>
    Public Function SetDateAndTime() As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bReturn As Boolean = False
        objReply = Me.InitJob(cTCPServer2.IRCJobTypes.GetDateAndTime, "", RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objReply.DataString.Length > 0 Then
                Dim arrDatePart As String()
                Dim objDevDateTime As DeviceDateTime
                arrDatePart = Split(objReply.DataString, ",")
                If arrDatePart.Length = 7 Then
                    Dim dtDevDat As DateTime
                    objDevDateTime = New DeviceDateTime
                    Try
                        dtDevDat = New DateTime(Val(arrDatePart(2)), Val(arrDatePart(1)), Val(arrDatePart(0)), Val(arrDatePart(3)), Val(arrDatePart(4)), Val(arrDatePart(5)))
                        objDevDateTime.SetDeviceTime(Me.m_szAppPath, dtDevDat, "cTcpClient.SetDateAndTime")
                        bReturn = True
                    Catch ex As Exception

                    End Try
                End If
            End If
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' objEcrRec is not sent; it is only copied into the result. The comms status is always
    ''' recorded, so callers can tell a comms failure from a "not required" answer.
    ''' </summary>
    Public Function CashDecRequired(ByVal objEcrRec As cECRRec) As cCashDecRequiredResult
        Dim objData As cTCPDataBuffer2
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.CashDecRequired, "", RECIEVE_TIMEOUT_SECONDS)
        Dim objReturn As cCashDecRequiredResult

        objReturn = New cCashDecRequiredResult
        objReturn.m_objEcrRec = objEcrRec
        objReturn.m_eCommsStatus = objData.Status

        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData.DataString.Length > 0 Then
                Dim arrString As String()
                arrString = Split(objData.DataString, ",")
                ' Reply format is "required,sales,cashdec"; for example "1,250.5,100" gives
                ' required True, sales 250.5 and cash dec total 100. A reply with any other field
                ' count leaves the result's defaults.
                If arrString.Length = 3 Then
                    If arrString(0) = "1" Then objReturn.m_bCashDecRequired = True
                    objReturn.m_dCashDecTotal = Val(arrString(2))
                    objReturn.m_dSalesTotal = Val(arrString(1))
                End If
            End If
        End If
        Return objReturn
    End Function


    Public Function RecordEndOfSession(ByVal dtBusDate As Date, ByVal szGUID As String, ByVal szLocation As String, ByVal iSessionNo As Integer, ByVal iTillNo As Integer, ByVal iNewSessionNo As Integer, ByVal bSelected As Boolean, ByVal bSessionsFromTill As Boolean) As Boolean
        Dim objData As cTCPDataBuffer2
        Dim bReply As Boolean = False
        ' Fields are separated by ASCII.US, and the business date is sent as separate day,
        ' month and year fields. Booleans go as "True" or "False". Success needs the whole
        ' reply to equal "1", not just its first item.
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.EndOfSessionMarker, szGUID & ASCII.US & szLocation & ASCII.US & dtBusDate.Day & ASCII.US & dtBusDate.Month & ASCII.US & dtBusDate.Year & ASCII.US & iSessionNo.ToString & ASCII.US & iTillNo.ToString & ASCII.US & iNewSessionNo.ToString & ASCII.US & bSelected.ToString & ASCII.US & bSessionsFromTill.ToString, RECIEVE_TIMEOUT_SECONDS)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData.DataString = "1" Then bReply = True
        End If
        Return bReply
    End Function

    ''' <summary>
    ''' The date goes as unpadded "day,month,year", for example "9,11" followed by the year. The
    ''' whole reply must equal "1".
    ''' </summary>
    Public Function ResetKVMonitor(ByVal dtResetForDate As Date) As Boolean
        Dim objData As cTCPDataBuffer2
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.ResetKVMonitor, dtResetForDate.Day & "," & dtResetForDate.Month & "," & dtResetForDate.Year, RECIEVE_TIMEOUT_SECONDS)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData.DataString = "1" Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Goes through InitKVJob with the KV2 job-type enum instead of InitJob; szData is passed
    ''' through unchanged.
    ''' </summary>
    Public Function SendTransItemsToKV(ByVal szData As String) As Boolean
        Dim objData As cTCPDataBuffer2
        objData = Me.InitKVJob(cTCPServer2.IRCKV2JobTypes.SendTransItemsToKV, szData, RECIEVE_TIMEOUT_SECONDS)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData.DataString = "1" Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Empty payload; success needs the whole reply to equal "1".
    ''' </summary>
    Public Function ClearAllTracks() As Boolean
        Dim objData As cTCPDataBuffer2
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.ClearAllTracks, "", RECIEVE_TIMEOUT_SECONDS)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objData.DataString = "1" Then Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Downloads report data into "BatchReport-N.tmp" under the app path. The result carries a
    ''' non-empty file name only when m_bOK is True.
    ''' </summary>
    Public Function GetReportFile(ByVal iEcrNo As Integer, _
                                  ByVal iBatchReportNo As Integer, _
                                  ByVal szReport As String, _
                                  ByVal dtBusDate As Date) As cGetReportFileResult
        Dim objSendData As cTCPDataBuffer2
        Dim oRecievedata As cTCPDataBuffer2 = Nothing
        Dim lFilesize As Long = 0
        Dim iNoOfReports As Integer
        Dim iMaxTimeOutSeconds As Integer
        Dim objFileStream As System.IO.FileStream
        Dim objReturn As cGetReportFileResult

        objReturn = New cGetReportFileResult
        objReturn.m_bOK = False
        objReturn.m_szFileName = m_szAppPath & "BatchReport-" & iBatchReportNo & ".tmp"
        objReturn.m_szError = String.Empty
        ' Deletes any earlier copy first so a failed run cannot leave stale content behind under
        ' the same name.
        cUtilities.DeleteFile(objReturn.m_szFileName)
        If szReport Is Nothing Then szReport = String.Empty
        ' The reply timeout is 20 seconds for each Chr(3) in szReport; three of them give 60
        ' seconds. A report string with no Chr(3) gives a timeout of 0.
        For Each cReportChar As Char In szReport

            If cReportChar = Chr(3) Then
                iNoOfReports = iNoOfReports + 1
            End If
        Next

        iMaxTimeOutSeconds = 20 * iNoOfReports

        objFileStream = cUtilities.CreateFileStream(objReturn.m_szFileName)
        If objFileStream IsNot Nothing Then
            ' Payload is ASCII.EOT-separated: ECR number, then day, month, year, then the report
            ' string.
            objSendData = Me.InitJob(cTCPServer2.IRCJobTypes.GetReport, iEcrNo & ASCII.EOT & dtBusDate.Day & ASCII.EOT & dtBusDate.Month & ASCII.EOT & dtBusDate.Year & ASCII.EOT & szReport, iMaxTimeOutSeconds)

            Select Case objSendData.Status

                Case cTCPDataBuffer2.enumStatusTypes.PACKETOK
                    ' "1" in item 0 means the terminal has the report ready, and item 2 holds its
                    ' byte count. The empty SendData tells the terminal to start streaming, and
                    ' GetReply writes exactly that many bytes into objFileStream.
                    If objSendData(0) = "1" Then
                        lFilesize = objSendData.GetDataArrayValue(2)
                        If Me.SendData(String.Empty) Then
                            oRecievedata = GetReply(objFileStream, lFilesize, RECIEVE_TIMEOUT_SECONDS)
                            If oRecievedata.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                objReturn.m_bOK = True
                            Else
                                objReturn.m_szError = "No Response From Terminal" & vbNewLine & oRecievedata.ErrorMessage
                            End If
                        Else
                            objReturn.m_szError = "Failed To Send Data To Terminal"
                        End If
                    Else
                        objReturn.m_szError = "Cannot Open File On Terminal"
                    End If
                Case Else
                    objReturn.m_szError = objSendData.ErrorMessage
            End Select
            ' The stream is closed on every branch of the Select before the cleanup below tries to
            ' delete the file.
            cUtilities.CloseFileStream(objFileStream)
        Else
            objReturn.m_szError = "Cannot Open File: " & objReturn.m_szFileName
            objReturn.m_szFileName = String.Empty
        End If
        ' On any failure the partial file is deleted and the name cleared. The file-open failure
        ' path has already cleared it, so no delete is attempted there.
        If objReturn.m_bOK = False AndAlso objReturn.m_szFileName.Length > 0 Then
            cUtilities.DeleteFile(objReturn.m_szFileName)
            objReturn.m_szFileName = String.Empty
        End If
        Return objReturn
    End Function


    ''' <summary>
    ''' Keeps only the ASCII digits 0 to 9, in order, and converts them; "R12a3" gives 123, and a
    ''' string with no digits gives 0. A digit run too long for a Long makes CLng throw, and the
    ''' Catch turns that into 0.
    ''' </summary>
    Private Function MakeNumber(ByVal szString As String) As Long
        Dim ch As Char
        Dim bOK As Boolean
        Dim szDigits As String = String.Empty

        For Each ch In szString
            bOK = False
            Select Case ch
                Case CChar("0")
                    bOK = True
                Case CChar("1")
                    bOK = True
                Case CChar("2")
                    bOK = True
                Case CChar("3")
                    bOK = True
                Case CChar("4")
                    bOK = True
                Case CChar("5")
                    bOK = True
                Case CChar("6")
                    bOK = True
                Case CChar("7")
                    bOK = True
                Case CChar("8")
                    bOK = True
                Case CChar("9")
                    bOK = True
            End Select
            If bOK Then
                szDigits = szDigits & ch
            End If
        Next
        Try
            Return CLng(Val(szDigits))
        Catch ex As Exception
            Return 0
        End Try

    End Function
    ''' <summary>
    ''' Saves a back-office report in the StockLinkReports folder under the app path, created if
    ''' needed. The file name is day, month, session and ECR, each padded to two digits, then "."
    ''' and szReport. For example day 9, month 11, session 1, ECR 7 and report "R4" give
    ''' "09110107.R4". Values over 99 keep all their digits.
    ''' </summary>
    Public Function GetBackOfficeReport(ByVal objEcr As cECRRec, _
                                        ByVal lSessionNo As Long, _
                                        ByVal dtSLBusDate As Date, _
                                        ByVal szReport As String) As Return_Result
        Dim objFileStream As System.IO.FileStream = Nothing
        Dim objSendData As cTCPDataBuffer2 = Nothing
        Dim oRecievedata As cTCPDataBuffer2 = Nothing
        Dim bOK As Boolean = True
        Dim lFileSize As Long
        Dim szFileName As String = String.Empty
        Dim szReportFolder As String

        Dim objReturn As Return_Result
        objReturn = New Return_Result
        objReturn.szError = String.Empty
        objReturn.eStatus = cTCPDataBuffer2.enumStatusTypes.PACKETOK

        szReportFolder = Me.m_szAppPath & "StockLinkReports"
        cUtilities.CreateFolder(szReportFolder)
        szFileName = szReportFolder & IO.Path.DirectorySeparatorChar & dtSLBusDate.Day.ToString.PadLeft(2, "0") & dtSLBusDate.Month.ToString.PadLeft(2, "0") & lSessionNo.ToString.PadLeft(2, "0") & objEcr.EcrNo.ToString.PadLeft(2, "0") & "." & szReport

        objFileStream = cUtilities.CreateFileStream(szFileName)
        ' Assigning Nothing to an enum gives 0. The report number actually sent is the digits
        ' pulled from szReport, so "R4" becomes 4.
        Dim eReportNo As cReportTotals.eNumReports = Nothing
        eReportNo = MakeNumber(szReport)
        If objFileStream IsNot Nothing Then

            ' Payload is comma-separated: report number, day, month, year. The session and ECR
            ' numbers only shape the local file name and are not sent.
            objSendData = Me.InitJob(cTCPServer2.IRCJobTypes.BackOfficeGetSalesData, CInt(eReportNo) & "," & dtSLBusDate.Day & "," & dtSLBusDate.Month & "," & dtSLBusDate.Year, RECIEVE_TIMEOUT_SECONDS)
            If objSendData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                If objSendData(0) = "1" Then
                    lFileSize = objSendData.GetDataArrayValue(2)
                    If Me.SendData(String.Empty) Then
                        oRecievedata = Me.GetReply(objFileStream, lFileSize, RECIEVE_TIMEOUT_SECONDS)
                        If oRecievedata.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            bOK = True
                        Else
                            bOK = False
                            objReturn.szError = "No Response From Terminal"
                            objReturn.eStatus = oRecievedata.Status
                        End If
                    Else
                        ' A failed send is reported with status TIMEOUT, the same as a reply that
                        ' never arrives.
                        bOK = False
                        objReturn.szError = "Failed To Send Data To Terminal"
                        objReturn.eStatus = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
                    End If
                Else
                    objReturn.szError = "Cannot Open File On Terminal"
                    objReturn.eStatus = objSendData.Status
                    bOK = False
                End If
            Else
                bOK = False
                objReturn.szError = "No Response From Terminal"
                objReturn.eStatus = objSendData.Status
            End If
            cUtilities.CloseFileStream(objFileStream)

        Else
            objReturn.szError = "Cannot Open File: " & szFileName
            objReturn.eStatus = cTCPDataBuffer2.enumStatusTypes.EXCEPTION
            bOK = False
        End If

        ' bOK starts True and every failure path sets it False. The file name is returned only on
        ' success; on failure szFileName stays unset and the file written so far is not deleted
        ' here.
        If bOK = True Then
            objReturn.eStatus = cTCPDataBuffer2.enumStatusTypes.PACKETOK
            objReturn.szError = String.Empty
            objReturn.szFileName = szFileName
        End If

        Return objReturn
    End Function

    ''' <summary>
    ''' Status starts as NOTCONNECTED and becomes PACKETOK only when the clear job is acknowledged.
    ''' Every other reply status, including a timeout, is reported as NOTCONNECTED, and szError is
    ''' always empty.
    ''' </summary>
    Public Function ClearBackOfficeReport(ByVal szReport As String) As Return_Result

        Dim objReturn As Return_Result
        objReturn = New Return_Result
        objReturn.szError = String.Empty
        objReturn.eStatus = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
        Dim eReportNo As cReportTotals.eNumReports = Nothing
        eReportNo = MakeNumber(szReport)
        If Me.InitJob(cTCPServer2.IRCJobTypes.BackOfficeClearSalesData, CInt(eReportNo).ToString, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then objReturn.eStatus = cTCPDataBuffer2.enumStatusTypes.PACKETOK

        Return objReturn
    End Function


    ''' <summary>
    ''' Sends one room enquiry made of 26 fields, each followed by ASCII.US, the last one included.
    ''' The receiver depends on this exact order, so a new field must go where the master expects
    ''' it. szLocation is field 19, not first.
    ''' </summary>
    Public Function GetRoomInfo(ByVal szLocation As String, _
                                ByVal szSiteID As String, _
                                ByVal szAreaID As String, _
                                ByVal objRoomsInterface As cRoomsInterface, _
                                ByVal szRoomNo As String, _
                                ByVal szPaymentMethod As String, _
                                ByVal objClerk As cClerkRec, _
                                ByVal objThisEcr As cECRRec, _
                                ByVal iRequestType As Integer, _
                                ByVal szInquiryInformation As String, _
                                ByVal iMaximumReturnedMatches As Integer) As cRoomInfoResult
        Dim objData As cTCPDataBuffer2 = Nothing
        Dim objReturn As New cRoomInfoResult
        Dim szData As String = String.Empty
        szData = szData & szSiteID & ASCII.US
        szData = szData & szAreaID & ASCII.US
        szData = szData & objRoomsInterface.UserName & ASCII.US
        szData = szData & objRoomsInterface.Password & ASCII.US
        szData = szData & szRoomNo & ASCII.US
        szData = szData & objRoomsInterface.CommsMode & ASCII.US
        ' Both flags are read through GetFlag1; only the enum argument differs between them.
        szData = szData & objRoomsInterface.GetFlag1(cRoomsInterface.eFlags.Flag1) & ASCII.US
        szData = szData & objRoomsInterface.GetFlag1(cRoomsInterface.eFlags.Flag2) & ASCII.US
        szData = szData & objRoomsInterface.RoomsSystem & ASCII.US
        szData = szData & objRoomsInterface.HandShake & ASCII.US
        szData = szData & objRoomsInterface.Parity & ASCII.US
        szData = szData & objRoomsInterface.StopBits & ASCII.US
        szData = szData & objRoomsInterface.BaudRate & ASCII.US
        szData = szData & objRoomsInterface.ComPort & ASCII.US
        szData = szData & objRoomsInterface.DataBits & ASCII.US
        szData = szData & objRoomsInterface.IPPort & ASCII.US
        szData = szData & objRoomsInterface.URL & ASCII.US
        szData = szData & objRoomsInterface.TimeOut & ASCII.US
        szData = szData & szLocation & ASCII.US
        szData = szData & objClerk.ClerkID & ASCII.US
        szData = szData & objRoomsInterface.ProfitCentre & ASCII.US
        szData = szData & szPaymentMethod & ASCII.US
        szData = szData & objThisEcr.EcrNo & ASCII.US
        szData = szData & iRequestType & ASCII.US
        szData = szData & szInquiryInformation & ASCII.US
        szData = szData & iMaximumReturnedMatches & ASCII.US

        ' Fixed 10-second timeout. On PACKETOK the result object parses the raw reply itself;
        ' otherwise only its error text is set.
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.GetRoomInfo, szData, 10)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            objReturn.DecodePacket(objData.DataString)
        Else
            objReturn.m_szErrorDesc = objData.ErrorMessage
        End If
        Return objReturn
    End Function
    ''' <summary>
    ''' The payload is built entirely by objRoomData.DataString. On any non-PACKETOK status the
    ''' result is marked as an error and carries the comms error message.
    ''' </summary>
    Public Function PostToRoom(ByVal objRoomData As cPostToRoomData, ByVal objRoomsInterface As cRoomsInterface) As cPostToRoomResult
        Dim objData As cTCPDataBuffer2 = Nothing
        Dim objReturn As New cPostToRoomResult
        objData = Me.InitJob(cTCPServer2.IRCJobTypes.PostRoomInfo, objRoomData.DataString, 10)
        If objData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            objReturn.DecodePacket(objData.DataString)
        Else
            objReturn.m_bError = True
            objReturn.m_szErrorDesc = objData.ErrorMessage
        End If
        Return objReturn
    End Function

    ''' <summary>
    ''' Asks the master to lock a transaction for this clerk. The first reply item is a code: 1
    ''' means locked elsewhere, 2 means ok to download, 3 means several entries and 4 means the
    ''' track is not on the master. For code 2 the track file is downloaded, checked, deserialised
    ''' and then deleted locally.
    ''' </summary>
    Public Function GetTrackForUpdate(ByVal szTransGUID As String, ByRef objCurrentClerk As cClerkRec) As TrackResult
        Dim lReturnNo As Integer
        Dim objSendData As cTCPDataBuffer2 = Nothing
        Dim objReturn As New TrackResult
        Dim bReturn As Boolean = True
        Dim objTrans As cTransaction
        Dim lFilesize As Long
        Dim szEcrFile As String
        Dim objFile As System.IO.FileStream = Nothing


        objReturn.szFileName = String.Empty
        objReturn.szError = String.Empty


        If objCurrentClerk Is Nothing Then
            objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
            objReturn.szError = "No Current Clerk"
            Return objReturn
        End If


        ' Payload is the clerk ID and the transaction GUID, each followed by ASCII.US. Timeout is
        ' 10 seconds.
        objSendData = Me.InitJob(cTCPServer2.IRCJobTypes.GetTrackForUpdate, objCurrentClerk.ClerkID & ASCII.US & szTransGUID & ASCII.US, 10)
        If objSendData.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            Try
                lReturnNo = Val(objSendData(0))
            Catch ex As Exception
                lReturnNo = -1
            End Try

            Select Case lReturnNo
                ' Code 1 is reported as CommsError, with lock details filled only as far as the
                ' reply reaches. A five-item reply fills ECR, clerk, message and the track clerk
                ' from items 1 to 4, and skips items 5 and 6. A lone "1" leaves the error text
                ' empty.
                Case 1
                    objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
                    If objSendData.DataArray.Length <= 1 Then Exit Select

                    objReturn.LockedOnEcr = CInt(objSendData.GetDataArrayValue(1))
                    objReturn.LockedToClerk = objSendData.GetDataArrayValue(2)
                    objReturn.szError = objSendData(3)
                    If objSendData.DataArray.Length > 4 Then objReturn.TrackLockedToClerk = objSendData.GetDataArrayValue(4)
                    If objSendData.DataArray.Length > 5 Then objReturn.EFTLockedOnECR = objSendData.GetDataArrayValue(5)
                    If objSendData.DataArray.Length <= 6 Then Exit Select

                    objReturn.szFileName = objSendData(6)
                ' Code 2 fields: file name, byte count, suspended-sale flag, new-transaction flag
                ' and item count. The two flags convert from reply text to Boolean.
                Case 2
                    objReturn.eReturn = eNumTrackResultReturnCodes.TrackOK
                    objReturn.szFileName = objSendData(1)
                    objReturn.lFileSize = objSendData.GetDataArrayValue(2)
                    objReturn.bHasASuspendedSale = objSendData(3)
                    objReturn.bNewTransCreated = objSendData(4)
                    objReturn.lItemsOnTrack = objSendData.GetDataArrayValue(5)
                Case 3
                    objReturn.eReturn = eNumTrackResultReturnCodes.MultiEntrys
                    objReturn.szFileName = objSendData.DataString
                Case 4
                    objReturn.eReturn = eNumTrackResultReturnCodes.TrackNotOnMaster
                    objReturn.szFileName = objSendData.DataString
                Case Else
                    objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
                    objReturn.szError = "Unknown Response"
            End Select
        Else
            objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
            objReturn.szError = "Master Error: " & objSendData.ErrorMessage
        End If

        ' The file name comes from the reply and is joined onto the app path, so it must be a bare
        ' name; "..\x" is refused. An empty name passes because bAllowEmpty defaults to True.
        If objReturn.eReturn = eNumTrackResultReturnCodes.TrackOK AndAlso Not IsPlainFileName(objReturn.szFileName) Then
            objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
            objReturn.szError = "Invalid File Name: " & objReturn.szFileName
        End If

        'Then get the track file
        If objReturn.eReturn = eNumTrackResultReturnCodes.TrackOK Then
            szEcrFile = m_szAppPath & objReturn.szFileName & ".Bin"
            ' Clears any leftover download with the same name before the new bytes are streamed
            ' in.
            cUtilities.DeleteFile(szEcrFile)
            objFile = cUtilities.CreateFileStream(szEcrFile)
            If objFile IsNot Nothing Then
                ' Same item 2 byte count as in code 2. The empty SendData is the go-ahead that
                ' starts the terminal's stream.
                lFilesize = objSendData.GetDataArrayValue(2)
                If Me.SendData(String.Empty) Then
                    If Me.GetReply(objFile, lFilesize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        bReturn = True
                    Else
                        bReturn = False
                        objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
                        objReturn.szError = "No Response From TrackMaster"
                    End If
                Else
                    bReturn = False
                    objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
                    objReturn.szError = "Failed To Send Data To Terminal"
                End If
                cUtilities.CloseFileStream(objFile)
            Else
                objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
                objReturn.szError = "Cannot Open File: " & szEcrFile
                bReturn = False
            End If
            ' Deserialisation is tried only after a complete download. A Nothing result turns an
            ' ok track into CommsError, and objTrans is set in both cases.
            If bReturn = True Then
                objTrans = cTransaction.Deserialize(szEcrFile, True)

                If objTrans Is Nothing Then
                    objReturn.szError = "Remote Cannot DeSerialize: " & szEcrFile
                    objReturn.eReturn = eNumTrackResultReturnCodes.CommsError
                Else
                    objReturn.szError = String.Empty
                    objReturn.eReturn = eNumTrackResultReturnCodes.TrackOK
                End If
                objReturn.objTrans = objTrans
            End If
            ' The local .Bin copy is removed on every code-2 path, whether the download and
            ' deserialisation succeeded or not.
            cUtilities.DeleteFile(szEcrFile)
        End If
        Return objReturn
    End Function

    ''' <summary>
    ''' Rejects any name holding characters that Path.GetInvalidFileNameChars lists, which on
    ''' Windows includes both slash characters. It also rejects any name that Path.GetFileName
    ''' would shorten, and "." and "..". For example "a\b" is refused and "Track01" is accepted.
    ''' Empty or Nothing returns bAllowEmpty; an exception from Path is treated as not plain.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal szName As String, Optional ByVal bAllowEmpty As Boolean = True) As Boolean
        If String.IsNullOrEmpty(szName) Then Return bAllowEmpty
        Try
            If szName.IndexOfAny(System.IO.Path.GetInvalidFileNameChars()) >= 0 Then Return False
            If szName = "." OrElse szName = ".." Then Return False
            Return System.IO.Path.GetFileName(szName) = szName
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Payload is "file name,new owner". Item 0 "1" means success; otherwise item 1 carries the
    ''' master's error text, and a comms failure carries the buffer's error message instead.
    ''' </summary>
    Public Function SetTrackOwner(ByVal objTrackRec As cTrackMasterRec, ByVal iNewOwner As Integer) As cSetTrackOwnerResult
        Dim objReply As cTCPDataBuffer2
        Dim objReturn As New cSetTrackOwnerResult
        objReturn.m_szError = String.Empty
        objReturn.m_bOK = False
        objReply = InitJob(cTCPServer2.IRCJobTypes.SetTrackOwner, objTrackRec.m_szFileName & "," & iNewOwner, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objReply(0) = "1" Then
                objReturn.m_bOK = True
            Else
                objReturn.m_szError = objReply(1)
            End If
        Else
            objReturn.m_szError = objReply.ErrorMessage
        End If
        Return objReturn
    End Function

End Class
