' Drives a printer port for this session over serial, USB, LPT, OPOS or Windows printing, and also
' answers EFT-completion, room and kiosk-order requests. An open job parses its comma-separated
' settings into the m_iPort/m_ePort/m_bPort fields and creates one port object. PrintPortData and
' the paper-status query then pick that port from m_eCurrentJob, so it must still hold the Open
' job type when data arrives. PortPaperStatus writes two query sequences and decodes the byte read
' back for each through GetPaperStatus. Opening, closing and writing run under a lock chosen per
' port type, and each job ends with one SendReply.
Option Strict Off
Option Explicit On
Imports System
Imports System.Net.Sockets
Imports EposDatabase

Partial Public Class cTCPSession



    Private Function GetPaperStatus(ByVal arrRet() As Byte, ByVal arrOffLine() As Byte) As eNumPrinterPaperStatus

        ' Stays eUnknown when neither array holds a byte, for example when both query writes
        ' failed and PortPaperStatus passed Nothing for each.
        GetPaperStatus = eNumPrinterPaperStatus.eUnknown

        Dim Bit1 As Boolean
        Dim Bit2 As Boolean
        Dim Bit3 As Boolean
        Dim Bit4 As Boolean
        Dim Bit5 As Boolean
        Dim Bit6 As Boolean
        Dim Bit7 As Boolean
        Dim Bit8 As Boolean
        Dim Bit9 As Boolean
        Dim Bit10 As Boolean
        Dim Bit11 As Boolean
        Dim Bit12 As Boolean
        Dim Bit13 As Boolean
        Dim Bit14 As Boolean
        Dim Bit15 As Boolean
        Dim Bit16 As Boolean
        If Not arrRet Is Nothing Then
            If arrRet.Length >= 1 Then
                Dim objByte As ULong = arrRet(0)

                ' Only the first byte of the reply is decoded, so the upper eight flags are
                ' cleared before ConvertDecimalToFlag fills them.
                Bit9 = False
                Bit10 = False
                Bit11 = False
                Bit12 = False
                Bit13 = False
                Bit14 = False
                Bit15 = False
                Bit16 = False

                cRecordset.ConvertDecimalToFlag(objByte, Bit1, Bit2, Bit3, Bit4, Bit5, Bit6, Bit7, Bit8, _
                                                                Bit9, Bit10, Bit11, Bit12, Bit13, Bit14, Bit15, Bit16)
                ' Flags are tested in order, so a later match wins. If the first flag is clear and
                ' the fourth and seventh are both set, the result goes OK, then ePaperLow, then
                ' ends as ePaperOut. If the first flag is set, the status byte leaves the result
                ' at eUnknown.
                If Bit1 = False Then
                    GetPaperStatus = eNumPrinterPaperStatus.eOK
                    If Bit4 = True Then
                        GetPaperStatus = eNumPrinterPaperStatus.ePaperLow
                    End If
                    If Bit7 = True Then
                        GetPaperStatus = eNumPrinterPaperStatus.ePaperOut
                    End If
                End If
            End If
        End If
        ' The off-line byte is checked last, so eCoverOpen overrides any paper result from the
        ' status byte.
        If Not arrOffLine Is Nothing Then
            If arrOffLine.Length >= 1 Then
                Dim objByte As ULong = arrOffLine(0)
                Bit16 = False
                Bit15 = False
                Bit14 = False
                Bit13 = False
                Bit12 = False
                Bit11 = False
                Bit10 = False
                Bit9 = False
                cRecordset.ConvertDecimalToFlag(objByte, Bit1, Bit2, Bit3, Bit4, Bit5, Bit6, Bit7, Bit8, _
                                                              Bit16, Bit15, Bit14, Bit13, Bit12, Bit11, Bit10, Bit9)
                If Bit3 = True Then
                    'Cover Open
                    GetPaperStatus = eNumPrinterPaperStatus.eCoverOpen
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' The query sequence that PortPaperStatus writes second; its one-byte reply feeds the cover
    ''' check in GetPaperStatus.
    ''' </summary>
    Public Function PrinterOffLineBytes() As Array
        PrinterOffLineBytes = New Byte() {16, 4, 2}
    End Function
    ''' <summary>
    ''' The query sequence that PortPaperStatus writes first; its one-byte reply feeds the paper
    ''' checks in GetPaperStatus.
    ''' </summary>
    Public Function PrinterStatusBytes() As Array
        PrinterStatusBytes = New Byte() {16, 4, 4}
    End Function

    ''' <summary>
    ''' Reads one byte per Read call and appends each to arrMain. The three-second deadline restarts
    ''' after every byte, so the loop ends after three seconds of silence or once iExpected bytes
    ''' have arrived. With iExpected of zero or less, only silence ends it. Returns Nothing when the
    ''' port is missing or closed, or when no byte came.
    ''' </summary>
    Private Function ReadPortBytes(ByRef objPort As System.IO.Ports.SerialPort, ByVal iExpected As Integer) As Byte()
        Dim arrReadBuffer(0) As Byte
        Dim arrMain() As Byte = Nothing

        Dim dtFinish As Date
        Dim lTotRead As Integer
        Dim lLastRead As Integer

        ReadPortBytes = Nothing

        If objPort Is Nothing Then
            Exit Function
        End If

        If objPort.IsOpen = False Then
            Exit Function
        End If

        dtFinish = Date.Now.AddSeconds(3)
        lLastRead = 0
        lTotRead = 0

        Do While Date.Now < dtFinish

            Try

                ' The serial port opened by OpenPrinterPort has a 100 ms ReadTimeout, so an idle
                ' printer raises TimeoutException here. The empty Catch swallows it and the loop
                ' polls again until the deadline.
                lLastRead = objPort.Read(arrReadBuffer, 0, arrReadBuffer.Length)
                If lLastRead > 0 Then
                    lTotRead = lTotRead + lLastRead
                    AddToArray(arrReadBuffer, arrMain)
                    dtFinish = Date.Now.AddSeconds(3)
                End If

            Catch ex As Exception


            End Try
            If iExpected > 0 AndAlso lTotRead >= iExpected Then
                Exit Do
            End If
        Loop

        ReadPortBytes = arrMain

    End Function
    ''' <summary>
    ''' Same one-byte polling loop as the serial overload, applied to a cLPT port.
    ''' </summary>
    Private Function ReadPortBytes(ByRef objPort As EposDatabase.cLPT, ByVal iExpected As Integer) As Byte()

        Dim arrReadBuffer(0) As Byte
        Dim arrMain() As Byte = Nothing

        Dim dtFinish As Date
        Dim lTotRead As Integer
        Dim lLastRead As Integer

        ReadPortBytes = Nothing

        If objPort Is Nothing Then
            Exit Function
        End If

        If objPort.IsOpen = False Then
            Exit Function
        End If

        dtFinish = Date.Now.AddSeconds(3)
        lLastRead = 0
        lTotRead = 0

        Do While Date.Now < dtFinish

            Try
                lLastRead = objPort.Read(arrReadBuffer, 0, arrReadBuffer.Length)
                If lLastRead > 0 Then
                    lTotRead = lTotRead + lLastRead
                    AddToArray(arrReadBuffer, arrMain)
                    dtFinish = Date.Now.AddSeconds(3)
                End If

            Catch ex As Exception


            End Try
            If iExpected > 0 AndAlso lTotRead >= iExpected Then
                Exit Do
            End If
        Loop

        ReadPortBytes = arrMain

    End Function

    ''' <summary>
    ''' Appends arrToAdd to the end of arrMain and creates arrMain when it is Nothing. lCount stays
    ''' 0 in that case, so the copy starts at index 0. Example: arrMain has 3 bytes and one byte is
    ''' added; ReDim Preserve makes upper bound 3 (length 4) and the byte is copied to index 3.
    ''' </summary>
    Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte)

        Dim lCount As Int64

        If arrToAdd Is Nothing = False Then

            If arrMain Is Nothing = False Then
                lCount = arrMain.Length
                ReDim Preserve arrMain(lCount + arrToAdd.Length - 1)
            Else
                ReDim arrMain(arrToAdd.Length - 1)
            End If

            Array.Copy(arrToAdd, 0, arrMain, lCount, arrToAdd.Length)

        End If

    End Sub

    ''' <summary>
    ''' Same one-byte polling loop as the serial overload, applied to a cUSB port.
    ''' </summary>
    Private Function ReadPortBytes(ByRef objPort As EposDatabase.cUSB, ByVal iExpected As Integer) As Byte()

        Dim arrReadBuffer(0) As Byte
        Dim arrMain() As Byte = Nothing

        Dim dtFinish As Date
        Dim lTotRead As Integer
        Dim lLastRead As Integer

        ReadPortBytes = Nothing

        If objPort Is Nothing Then
            Exit Function
        End If

        If objPort.IsOpen = False Then
            Exit Function
        End If

        dtFinish = Date.Now.AddSeconds(3)
        lLastRead = 0
        lTotRead = 0

        Do While Date.Now < dtFinish

            Try
                lLastRead = objPort.Read(arrReadBuffer, 0, arrReadBuffer.Length)
                If lLastRead > 0 Then
                    lTotRead = lTotRead + lLastRead
                    AddToArray(arrReadBuffer, arrMain)
                    dtFinish = Date.Now.AddSeconds(3)
                End If

            Catch ex As Exception

            End Try
            If iExpected > 0 AndAlso lTotRead >= iExpected Then
                Exit Do
            End If
        Loop

        ReadPortBytes = arrMain

    End Function

    ''' <summary>
    ''' Records the final value for an EFT reference through cEFTTransactionsComplete.AddFinal. A
    ''' Nothing or empty reference does nothing. The AddFinal result only appears in the closing
    ''' status event; the caller gets nothing back.
    ''' </summary>
    Public Sub HandleEFTRefComplete(ByVal szEFTRef As String, ByVal dFinalValue As Decimal)
        Dim bRet As Boolean

        If Not szEFTRef Is Nothing Then
            If szEFTRef.Length > 0 Then

                If m_bWantStatusEvents = True Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, 0, cTCPServer2.IRCJobTypes.NoJobSpecified, m_szClientIP, "HandleEFTRefComplete" & " Ref: " & szEFTRef & " Val: " & dFinalValue))
                End If


                Dim objComp As New cEFTTransactionsComplete()

                bRet = objComp.AddFinal(szEFTRef, dFinalValue)
                ' The record object is closed before the result is reported, whatever AddFinal
                ' returned.
                objComp.Close()
                If m_bWantStatusEvents = True Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, 0, cTCPServer2.IRCJobTypes.NoJobSpecified, m_szClientIP, "Out HandleEFTRefComplete" & " Ref: " & szEFTRef & " Val: " & dFinalValue & " Result: " & bRet))
                End If

            End If
        End If

    End Sub

    ''' <summary>
    ''' GetRoomInfo: asks the hotel's property-management system for the guests of the room in the fifth
    ''' field of the request (fields ended by ASCII.US) and answers with cRoomInfoResult.DataString.
    ''' </summary>
    Private Function GetRoomInfo(ByVal szRequest As String) As String
        Dim objReply As New cTCPClient2.cRoomInfoResult
        ' A request with fewer than five fields throws IndexOutOfRangeException here.
        objReply.m_szRoomNo = szRequest.Split(ASCII.US)(4)
        Dim objRoom As cExternalDeviceRoomComms.cRoomResult = New cExternalDeviceRoomComms().GetRoom(objReply.m_szRoomNo)
        objReply.m_lBookingNo = objRoom.m_lBookingNo
        objReply.m_bError = objRoom.m_bError
        objReply.m_szErrorDesc = objRoom.m_szErrorDesc
        ' Each guest returned for the room is copied into the reply; the booking number and error
        ' fields come straight from the room lookup.
        For Each objGuest As cExternalDeviceRoomComms.cRoomResult.cRoomGuest In objRoom.m_arrGuests
            objReply.AddGuest(objGuest)
        Next
        Return objReply.DataString
    End Function

    ''' <summary>
    ''' PostRoomInfo: posts the charge of a cPostToRoomData.DataString to the property-management system
    ''' and answers with cPostToRoomResult.DataString.
    ''' </summary>
    Private Function PostToRoom(ByVal szRequest As String) As String
        Dim objCharge As New cPostToRoomData
        ' The whole request string is handed to DecodeDataString, so the charge fields come from
        ' the caller's encoding of cPostToRoomData.
        objCharge.DecodeDataString(szRequest)
        Dim objPosted As cExternalDeviceRoomComms.cPostToRoomResult = New cExternalDeviceRoomComms().PostToRoom(objCharge)
        Dim objReply As New cTCPClient2.cPostToRoomResult
        objReply.m_bError = objPosted.m_bError
        objReply.m_szErrorDesc = objPosted.m_szErrorDesc
        objReply.m_szReference = objPosted.m_szReference
        Return objReply.DataString
    End Function

    ''' <summary>
    ''' UpdateKioskOrder: saves the order of a TrackInfoReply line and tells the till program through
    ''' OnKioskOrderUpdated; "1" when saved.
    ''' </summary>
    Private Function UpdateKioskOrder(ByVal szLine As String) As String
        Dim objOrder As New cKioskOrders.cKioskOrdersRec
        objOrder.DecodeTrackInfoReply(szLine)
        ' The decoded record only supplies the notification arguments. SaveLine stores the raw
        ' line, and a failed save returns "0" before any notification.
        If Not New cKioskOrders().SaveLine(szLine, False) Then Return "0"
        OnKioskOrderUpdate(m_iEcrNo, objOrder.m_szKioskOrderRef, objOrder.m_szKioskID, objOrder.m_iStatus)
        Return "1"
    End Function

    ' The printer port that this session opened: its settings as the open job sent them.
    Private m_iPortBufferLength As Integer = 1024
    ''' <summary>
    ''' Defaults apply until an open job overwrites them; a port opened with fewer settings fields
    ''' fails in OpenPrinterPort before opening.
    ''' </summary>
    Private m_ePortHandShake As cPrinters.eHandShake = cPrinters.eHandShake.None
    Private m_iPortPrinterDelay As Integer = 0
    ''' <summary>
    ''' When True, both OpenPrinterPort and PrintPortData query the paper status after their work.
    ''' </summary>
    Private m_bPortPaperStatus As Boolean = False
    ''' <summary>
    ''' Only the serial WritePortBytes call receives this flag.
    ''' </summary>
    Private m_bPortSendWholePacket As Boolean = False

    ''' <summary>
    ''' The lock, shared by every session, of the port that the current job opens or closes.
    ''' </summary>
    Private Function PortLock() As Object
        ' Every job not listed, including the com-port open and close jobs, falls through to
        ' m_ComPortLock.
        Select Case m_eCurrentJob
            Case cTCPServer2.IRCJobTypes.OpenUSBPort, cTCPServer2.IRCJobTypes.CloseUSBPort
                Return m_USBPortLock
            Case cTCPServer2.IRCJobTypes.OpenLPTPort, cTCPServer2.IRCJobTypes.CloseLPTPort
                Return m_LPTPortLock
            Case cTCPServer2.IRCJobTypes.OpenOPOSPort, cTCPServer2.IRCJobTypes.CloseOPOSPort
                Return m_OPOSPortLock
            Case cTCPServer2.IRCJobTypes.OpenWindowsPort, cTCPServer2.IRCJobTypes.CloseWindowsPort
                Return m_WindowsPortLock
        End Select
        Return m_ComPortLock
    End Function

    ''' <summary>
    ''' Opens the port of an open job from "port,baud,False,buffer length,handshake,printer delay,..."
    ''' with the paper-status flag in field 6 (8 after the OPOS and Windows logo and code page) and
    ''' the whole-packet flag last. A port already open in this session is closed first. Replies
    ''' "1" or "0", the error text and the paper status.
    ''' </summary>
    Private Sub OpenPrinterPort(ByVal szJobData As String)
        Dim arrParts() As String = szJobData.Split(","c)
        Dim szError As String = String.Empty
        Dim ePaper As eNumPrinterPaperStatus = eNumPrinterPaperStatus.eUnknown
        Dim bLogoFields As Boolean = (m_eCurrentJob = cTCPServer2.IRCJobTypes.OpenOPOSPort OrElse m_eCurrentJob = cTCPServer2.IRCJobTypes.OpenWindowsPort)
        Try
            ' Val gives 0 for a missing or non-numeric field, so Math.Max keeps the block length
            ' at least 1. With "COM1,9600,False,0,..." the buffer length becomes 1, and
            ' PrintPortData still advances one byte per block.
            m_iPortBufferLength = Math.Max(1, CInt(Val(arrParts(3))))
            ' The settings are stored before the port is created, so a failed open still leaves
            ' the new values in the fields.
            m_ePortHandShake = CInt(Val(arrParts(4)))
            m_iPortPrinterDelay = CInt(Val(arrParts(5)))
            ' Example: for "COM1,9600,False,1024,0,0,1,x,1" the paper-status field at index 6 is
            ' "1", so the flag is True. The whole-packet flag is read from the last field, also
            ' "1" here.
            m_bPortPaperStatus = (Val(arrParts(If(bLogoFields, 8, 6))) = 1)
            m_bPortSendWholePacket = (Val(arrParts(arrParts.Length - 1)) = 1)
            SyncLock PortLock()
                ' Each case closes this session's previous port of the same type before creating
                ' the new one, under the same lock. Case Else handles OpenWindowsPort and any
                ' other job.
                Select Case m_eCurrentJob
                    Case cTCPServer2.IRCJobTypes.OpenComPort
                        CloseSerialPort()
                        m_objSerialPort = New System.IO.Ports.SerialPort(arrParts(0), CInt(Val(arrParts(1))))
                        ' A printer that does not answer must not hold ReadPortBytes in one Read.
                        m_objSerialPort.ReadTimeout = 100
                        m_objSerialPort.Open()
                    Case cTCPServer2.IRCJobTypes.OpenUSBPort
                        CloseUSBPort()
                        m_objUSBPort = New cUSB(m_szAppPath, "USB" & arrParts(0))
                    Case cTCPServer2.IRCJobTypes.OpenLPTPort
                        CloseLPTPort()
                        m_objLPTPort = New cLPT(m_szAppPath, arrParts(0))
                    Case cTCPServer2.IRCJobTypes.OpenOPOSPort
                        CloseOPOSPort()
                        m_objOPOSPort = New cOpos(m_szAppPath, arrParts(0))
                    Case Else
                        CloseWindowsPort()
                        m_objWindowsPort = New cWindowsPrinting(m_szAppPath, arrParts(0))
                End Select
            End SyncLock
            ' The status query runs outside the lock, on the port just opened.
            If m_bPortPaperStatus Then ePaper = PortPaperStatus()
        Catch ex As Exception
            szError = ex.Message
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenPrinterPort Exception: " & szError))
        End Try
        ' Success sends "1", an empty line and the paper status as an integer. A failure sends
        ' "0", the exception message and eUnknown as an integer, unless the failure came after the
        ' status was read.
        SendReply(If(szError = String.Empty, "1", "0") & vbLf & szError & vbLf & CInt(ePaper))
    End Sub

    ''' <summary>
    ''' Closes the port of a close job and replies "1".
    ''' </summary>
    Private Sub ClosePrinterPort()
        ' Case Else closes the Windows port for any job not listed.
        SyncLock PortLock()
            Select Case m_eCurrentJob
                Case cTCPServer2.IRCJobTypes.CloseComPort
                    CloseSerialPort()
                Case cTCPServer2.IRCJobTypes.CloseUSBPort
                    CloseUSBPort()
                Case cTCPServer2.IRCJobTypes.CloseLPTPort
                    CloseLPTPort()
                Case cTCPServer2.IRCJobTypes.CloseOPOSPort
                    CloseOPOSPort()
                Case Else
                    CloseWindowsPort()
            End Select
        End SyncLock
        SendReply("1")
    End Sub

    ''' <summary>
    ''' Prints the bytes of a data packet on the port that the current open job opened, in blocks
    ''' of the buffer length sent, then reads the paper status if the open job asked for it.
    ''' Replies "1" or "0", the error text and the paper status; the session goes on either way.
    ''' </summary>
    Private Function PrintPortData(ByVal arrData() As Byte) As Boolean
        Dim bOK As Boolean = True
        Dim lSent As Integer = 0
        Dim lBuff As Integer
        Dim ePaper As eNumPrinterPaperStatus = eNumPrinterPaperStatus.eUnknown
        Dim iLength As Integer = 0
        If arrData IsNot Nothing Then iLength = arrData.Length
        ' Com-port printing locks m_ComPortDataLock rather than m_ComPortLock, so serial writes do
        ' not wait on serial opens and closes. The other port types share their open and close
        ' lock.
        SyncLock If(m_eCurrentJob = cTCPServer2.IRCJobTypes.OpenComPort, m_ComPortDataLock, PortLock())
            Try
                ' Example: 2500 bytes with a buffer length of 1024 are written as blocks of 1024,
                ' 1024 and 452. The loop stops after the first block that fails. Nothing or empty
                ' data writes nothing and still replies "1".
                Do While bOK AndAlso lSent < iLength
                    lBuff = Math.Min(m_iPortBufferLength, iLength - lSent)
                    bOK = WritePortData(arrData, lSent, lBuff)
                    lSent += lBuff
                Loop
                ' The status is only queried when every block was written.
                If bOK AndAlso m_bPortPaperStatus Then ePaper = PortPaperStatus()
            Catch ex As Exception
                bOK = False
            End Try
        End SyncLock
        SendReply(If(bOK, "1" & vbLf, "0" & vbLf & "Cannot Print To Port") & vbLf & CInt(ePaper))
        ' Always True, so print failures are reported only through the reply and never end the
        ' session.
        Return True
    End Function

    ''' <summary>
    ''' Writes lBuff bytes starting at offset lSent to the port chosen by m_eCurrentJob. Case Else
    ''' uses the Windows port. OPOS and Windows writes return False when their port object is
    ''' Nothing.
    ''' </summary>
    Private Function WritePortData(ByVal arrData() As Byte, ByVal lSent As Integer, ByVal lBuff As Integer) As Boolean
        Select Case m_eCurrentJob
            Case cTCPServer2.IRCJobTypes.OpenComPort
                Return WritePortBytes(m_objSerialPort, arrData, lSent, lBuff, m_iPortPrinterDelay, m_ePortHandShake, m_bPortSendWholePacket)
            Case cTCPServer2.IRCJobTypes.OpenUSBPort
                Return WritePortBytes(m_objUSBPort, arrData, lSent, lBuff, m_iPortPrinterDelay, m_ePortHandShake)
            Case cTCPServer2.IRCJobTypes.OpenLPTPort
                Return WritePortBytes(m_objLPTPort, arrData, lSent, lBuff, m_iPortPrinterDelay, m_ePortHandShake)
            Case cTCPServer2.IRCJobTypes.OpenOPOSPort
                Return m_objOPOSPort IsNot Nothing AndAlso m_objOPOSPort.Write(arrData, lSent, lBuff)
            Case Else
                Return m_objWindowsPort IsNot Nothing AndAlso m_objWindowsPort.Write(arrData, lSent, lBuff)
        End Select
    End Function

    ''' <summary>
    ''' Sends the printer the status and off-line queries and decodes the byte it answers to each.
    ''' </summary>
    Private Function PortPaperStatus() As eNumPrinterPaperStatus
        Dim arrStatus() As Byte = PrinterStatusBytes()
        Dim arrOffLine() As Byte = PrinterOffLineBytes()
        ' A failed write sends Nothing on to GetPaperStatus, which then ignores that query.
        If WritePortData(arrStatus, 0, arrStatus.Length) Then arrStatus = ReadPortData() Else arrStatus = Nothing
        If WritePortData(arrOffLine, 0, arrOffLine.Length) Then arrOffLine = ReadPortData() Else arrOffLine = Nothing
        Return GetPaperStatus(arrStatus, arrOffLine)
    End Function

    ''' <summary>
    ''' Serial, USB and LPT reads use the three-second polling loop and stop after one byte. OPOS
    ''' and Windows make a single Read into arrByte and return Nothing unless exactly one byte came
    ''' back.
    ''' </summary>
    Private Function ReadPortData() As Byte()
        Dim arrByte(0) As Byte
        Select Case m_eCurrentJob
            Case cTCPServer2.IRCJobTypes.OpenComPort
                Return ReadPortBytes(m_objSerialPort, 1)
            Case cTCPServer2.IRCJobTypes.OpenUSBPort
                Return ReadPortBytes(m_objUSBPort, 1)
            Case cTCPServer2.IRCJobTypes.OpenLPTPort
                Return ReadPortBytes(m_objLPTPort, 1)
            Case cTCPServer2.IRCJobTypes.OpenOPOSPort
                If m_objOPOSPort.Read(arrByte, 0, 1) = 1 Then Return arrByte
            Case Else
                If m_objWindowsPort.Read(arrByte, 0, 1) = 1 Then Return arrByte
        End Select
        Return Nothing
    End Function

End Class
