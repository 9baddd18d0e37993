' This partial class is one TCP session's helper set. It hands out table, tab, order and tracking
' numbers and resets order counters, each under a lock that every session in the process shares.
' It reads the number from a cControl counter and skips values that a non-backup TrackingMaster
' row already uses. It then announces the result to other ECRs over UDP through cUDPSender, which
' gives them the same number. It also issues or resets random codes, beeps on a background thread,
' and closes the serial and USB ports. When m_bWantStatusEvents is set, progress and errors go out
' through the Status event.
Imports System.IO
Imports System.Net.Sockets
Imports System.Xml.Serialization
Imports System.ComponentModel
Imports EposDatabase
Imports System.Security.Cryptography


Partial Public Class cTCPSession

    Public Event Status As StatusEventHandler
    Public Event OnDisconnect As OnDisconnectEventHandler
    Public Event OnPacketsRecieved As OnPacketsRecievedEventHandler
    Public Event OnRecache As OnRecacheEventHandler
    Public Event OnTrackUpdated As OnTrackUpdatedEventHandler
    Public Event OnKioskOrderUpdated As OnKioskOrderUpdatedEventHandler

    Private Const TIMEOUT_SECONDS As Integer = 90
    Private Const FIRST_PACKET_TIMEOUT_SECONDS As Integer = 20

    Private m_Client As TcpClient
    Private m_bFileComms As Boolean = False

    Private m_bEnableOnPacketEvent As Boolean
    Private m_bWantStatusEvents As Boolean

    Private m_lThreadID As Long
    Private m_arrPacket As Byte()
    Private m_eCurrentJob As cTCPServer2.IRCJobTypes

    Private m_eCurrentPktType As cTCPDataBuffer2.ePacketType

    Private m_fs As FileStream 'do file streaming
    Private m_objSerialPort As System.IO.Ports.SerialPort
    Private m_objUSBPort As EposDatabase.cUSB
    Private m_objLPTPort As EposDatabase.cLPT
    Private m_objOPOSPort As EposDatabase.cOpos
    Private m_objWindowsPort As EposDatabase.cWindowsPrinting
    Private m_objDoWorkThread As Threading.Thread

    Private m_objThisEcr As cECRRec

    'Back Office Cross Site Vars
    Private m_arrBackOfficePrograms As ArrayList
    Private m_arrBackOfficeClearData As ArrayList

    'biodata

    Private Shared m_TrackUpdateLock As Object = New Object
    ''' <summary>
    ''' These lock objects are Shared, so every cTCPSession in the process holds the same instance.
    ''' A SyncLock on one of them makes that resource one-at-a-time across all concurrent sessions,
    ''' not just within one session.
    ''' </summary>
    Private Shared m_objRandomCodeLock As Object = New Object
    Private Shared m_ReceiptUpdateLock As Object = New Object
    Private Shared m_TAUpdateLock As Object = New Object
    Private Shared m_objBackOfficeGetSalesDataLock As Object = New Object
    Private Shared m_ClerkStatusLock As Object = New Object
    Private Shared m_ComPortLock As Object = New Object
    Private Shared m_ComPortDataLock As Object = New Object
    Private Shared m_USBPortLock As Object = New Object
    Private Shared m_LPTPortLock As Object = New Object
    Private Shared m_OPOSPortLock As Object = New Object
    Private Shared m_WindowsPortLock As Object = New Object
    ''' <summary>
    ''' These Shared flags are exposed through AbortSessions and AbortiLinkSessions. Setting one
    ''' from any instance changes the value that every session reads.
    ''' </summary>
    Private Shared m_bEndSessions As Boolean = False
    Private Shared m_bEndiLinkSessions As Boolean = False
    'cache recordset lock
    Private Shared m_objTypesLock As Object = New Object

    Private Shared m_BillNoLock As Object = New Object
    Private Shared m_NextTabTableSequenceNoLock As Object = New Object
    ''' <summary>
    ''' This dictionary starts as Nothing and is shared by all sessions, so whoever fills it must
    ''' allow for the Nothing state first.
    ''' </summary>
    Private Shared m_arrTablesToRecordSets As Generic.Dictionary(Of String, cRecordset) = Nothing

    Public Shared Property AbortiLinkSessions() As Boolean
        Get
            Return m_bEndiLinkSessions
        End Get
        Set(ByVal value As Boolean)
            m_bEndiLinkSessions = value
        End Set
    End Property

    Public Shared Property AbortSessions() As Boolean
        Get
            Return m_bEndSessions
        End Get
        Set(ByVal value As Boolean)
            m_bEndSessions = value
        End Set
    End Property

    ''' <summary>
    ''' Get the clients IP address
    ''' </summary>
    Public ReadOnly Property ClientIP() As String
        Get
            Dim szClientIP As String = "0.0.0.0"
            If Not m_Client Is Nothing Then
                Try
                    szClientIP = m_Client.Client.RemoteEndPoint.ToString
                Catch ex As Exception
                End Try
            End If
            Return szClientIP
        End Get
    End Property

    ''' <summary>
    ''' get the jobcode for the job that the ecr is trying to run
    ''' </summary>
    Public ReadOnly Property JobCode() As cTCPServer2.IRCJobTypes
        Get
            Return m_eCurrentJob
        End Get
    End Property

    ''' <summary>
    ''' returns the GUID for the current thread
    ''' </summary>
    Public ReadOnly Property SessionGUID() As String
        Get
            Return m_szGUID
        End Get
    End Property

    ''' <summary>
    ''' Beep computer a couple of times
    ''' </summary>
    Private Sub ErrorBeep()

        ' The beeps run on their own thread so the session thread is not held up. They take about
        ' 900 ms: three 200 ms sleeps plus the beep calls. A failure to start the thread is
        ' ignored, so an error beep can never turn into a session error.
        Dim objThread As New Threading.Thread(AddressOf DoBeepThread)
        objThread.Name = "TcpSession ErrorBeep"
        Try
            objThread.Start()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' function to beep computer in a separate thread, so not tie up the caller
    ''' </summary>
    Private Sub DoBeepThread()

        Dim i As Integer
        For i = 1 To 3
            NativeMethods.BeepAPI(1000, 100)
            Threading.Thread.Sleep(200)
        Next i

    End Sub

    Public Function NextTabTableSequenceNo(ByVal eTrackType As cTransaction.eTrackType) As Long

        ' Returns 0 for any track type other than Table or Tab, and in that case no counter is
        ' advanced.
        Dim KCounter As New cControl
        Dim objRealTracking As New cTrackingMaster
        Dim lNextNo As Long = 0
        Dim lCurr As Long = 0
        Dim eCounter As cControl.ControlTypes = 0

        Select Case eTrackType
            Case cTransaction.eTrackType.Table
                eCounter = cControl.ControlTypes.TableSequenceNo
            Case cTransaction.eTrackType.Tab
                eCounter = cControl.ControlTypes.TabSequenceNo
            Case Else
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "NextTabTableSequenceNo TrackType Not Supported: " & eTrackType))
                End If
        End Select

        ' eCounter is tested as a Boolean, so only a nonzero counter type goes on. The Case Else
        ' branch leaves it at 0 and skips the lock and the database entirely.
        If eCounter Then

            'claim the lock
            SyncLock m_NextTabTableSequenceNoLock

                Try

                    ' Counter values are drawn until one is not the Offset of a live (IsBackup=0)
                    ' TrackingMaster row of the same track type. For example, if the counter
                    ' yields 5 and a table 5 row exists, EOF is False, so the loop draws 6; if 6
                    ' is free, it returns 6. If Open itself fails, the drawn value is accepted
                    ' unchecked.
                    Do While lNextNo = 0

                        'Get Next number from Table / Tab Sequence
                        lCurr = KCounter.NextNumber(eCounter)

                        If objRealTracking.Open("Select Offset From TrackingMaster Where TrackType=" & CInt(eTrackType) & " AND Offset=" & lCurr & " AND IsBackup=0", True) Then
                            If objRealTracking.EOF Then
                                lNextNo = lCurr
                            End If
                        Else
                            lNextNo = lCurr
                        End If

                        objRealTracking.Close()

                    Loop

                    KCounter.Close()

                    'broadcast to other ecrs
                    If lNextNo > 0 Then
                        If Not cGlobal.gblThisEcr Is Nothing Then
                            Dim objUDPSender As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eIRCBroadcastTableTabSeqNo, CStr(eTrackType) & "," & CStr(lNextNo), cGlobal.gblThisEcr, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.UseWanIPForTCP), 11000, 12000)
                            objUDPSender.RunJob(Nothing)
                            objUDPSender.CloseSocket()
                            objUDPSender = Nothing
                        End If
                    End If
                Catch ex As Exception
                End Try
            End SyncLock

        End If

        Return lNextNo

    End Function

    ''' <summary>
    ''' Get the next order number
    ''' </summary>
    Public Function NextOrderNo(ByVal eBillType As EposDatabase.cControl.ControlTypes, ByVal bBroadCast As Boolean) As Long

        ' Both NextOrderNo overloads and ResetNextNo take m_BillNoLock. Because of that, a reset
        ' can never interleave with a draw, and two sessions cannot be given the same number from
        ' one counter.
        Dim KCounter As New cControl
        Dim objRealTracking As New cTrackingMaster
        Dim lNext As Long = 0
        Dim lCurr As Long

        SyncLock m_BillNoLock
            Try
                ' Only DirectOrderNo and TrackingNo are checked against TrackingMaster.
                ' DirectOrderNo matches the BillNo column. TrackingNo matches Offset with
                ' TrackType TrackingNo. TabOrderNo and every other type take the counter value as
                ' is, so the TabOrderNo branch behaves the same as Case Else.
                Select Case CInt(eBillType)
                    Case cControl.ControlTypes.DirectOrderNo
                        Do While lNext = 0
                            lCurr = KCounter.NextNumber(eBillType)
                            If objRealTracking.Open("Select BillNo From TrackingMaster Where BillNo=" & lCurr & " AND IsBackup=0", True) Then
                                If objRealTracking.EOF Then
                                    lNext = lCurr
                                End If
                            Else
                                lNext = lCurr
                            End If
                            objRealTracking.Close()
                        Loop
                        KCounter.Close()
                    Case cControl.ControlTypes.TrackingNo
                        Do While lNext = 0
                            lCurr = KCounter.NextNumber(eBillType)
                            If objRealTracking.Open("Select * From TrackingMaster Where Offset=" & lCurr & " AND TrackType=" & cTransaction.eTrackType.TrackingNo & " AND IsBackup=0", True) Then
                                If objRealTracking.EOF Then
                                    lNext = lCurr
                                End If
                            Else
                                lNext = lCurr
                            End If
                            objRealTracking.Close()
                        Loop
                        KCounter.Close()
                    Case cControl.ControlTypes.TabOrderNo
                        lNext = KCounter.NextNumber(eBillType)
                        KCounter.Close()
                    Case Else
                        lNext = KCounter.NextNumber(eBillType)
                        KCounter.Close()
                End Select

                If lNext > 0 Then
                    'broadcast to other ecrs
                    If bBroadCast Then
                        If Not cGlobal.gblThisEcr Is Nothing Then
                            Dim objUDPSender As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eIRCBroadcastNextNo, lNext.ToString & "," & CStr(eBillType), cGlobal.gblThisEcr, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.UseWanIPForTCP), 11000, 12000)
                            objUDPSender.RunJob(Nothing)
                            objUDPSender.CloseSocket()
                            objUDPSender = Nothing
                        End If
                    End If
                End If
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "NextOrderNo Exception: " & ex.Message))
                ' Both objects are closed here as well. The Close calls in the Try sit after the
                ' loops, so they are skipped when a draw or a query throws.
                KCounter.Close()
                objRealTracking.Close()
            End Try
        End SyncLock

        ' Returns 0 if any step throws; the reason goes to the Status event.
        Return lNext

    End Function

    ''' <summary>
    ''' Get the next order number but ensure does not go higher than lMaxNo
    ''' </summary>
    Public Function NextOrderNo(ByVal eBillType As EposDatabase.cControl.ControlTypes, ByVal bBroadCast As Boolean, ByVal lMaxNo As Long) As Long

        Dim KCounter As New cControl
        Dim objRealTracking As New cTrackingMaster
        Dim lNext As Long = 0
        Dim lCurr As Long

        SyncLock m_BillNoLock
            Try
                Select Case CInt(eBillType)
                    Case cControl.ControlTypes.DirectOrderNo
                        Do While lNext = 0
                            ' lMaxNo is passed on to the counter. The stop rule below depends on
                            ' the counter actually producing lMaxNo at some point.
                            lCurr = KCounter.NextNumber(eBillType, lMaxNo)
                            If objRealTracking.Open("Select BillNo From TrackingMaster Where BillNo=" & lCurr & " AND IsBackup=0", True) Then
                                If objRealTracking.EOF Then
                                    lNext = lCurr
                                End If
                            Else
                                lNext = lCurr
                            End If
                            objRealTracking.Close()
                            ' When lMaxNo is positive and the counter returns exactly lMaxNo, that
                            ' value is accepted even if a live row already uses it. This ensures
                            ' the loop ends once the cap is reached. For example, with lMaxNo 99,
                            ' if 98 and 99 are both in use, 98 is skipped and 99 is returned
                            ' anyway. With lMaxNo 0, only a free number ends the loop.
                            If lMaxNo > 0 Then
                                If lCurr = lMaxNo Then
                                    lNext = lCurr
                                End If
                            End If
                        Loop
                        KCounter.Close()
                    Case cControl.ControlTypes.TrackingNo
                        Do While lNext = 0
                            lCurr = KCounter.NextNumber(eBillType, lMaxNo)
                            If objRealTracking.Open("Select * From TrackingMaster Where Offset=" & lCurr & " AND TrackType=" & cTransaction.eTrackType.TrackingNo & " AND IsBackup=0", True) Then
                                If objRealTracking.EOF Then
                                    lNext = lCurr
                                End If
                            Else
                                lNext = lCurr
                            End If
                            objRealTracking.Close()
                            ' This is the same cap rule as for DirectOrderNo, applied to tracking
                            ' numbers.
                            If lMaxNo > 0 Then
                                If lCurr = lMaxNo Then
                                    lNext = lCurr
                                End If
                            End If
                        Loop
                        KCounter.Close()
                    Case cControl.ControlTypes.TabOrderNo
                        lNext = KCounter.NextNumber(eBillType, lMaxNo)
                        KCounter.Close()
                    Case Else
                        lNext = KCounter.NextNumber(eBillType, lMaxNo)
                        KCounter.Close()
                End Select

                If lNext > 0 Then
                    'broadcast to other ecrs
                    If bBroadCast Then
                        If Not cGlobal.gblThisEcr Is Nothing Then
                            Dim objUDPSender As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eIRCBroadcastNextNo, lNext.ToString & "," & CStr(eBillType), cGlobal.gblThisEcr, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.UseWanIPForTCP), 11000, 12000)
                            objUDPSender.RunJob(Nothing)
                            objUDPSender.CloseSocket()
                            objUDPSender = Nothing
                        End If
                    End If
                End If
            Catch ex As Exception
                If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "NextOrderNo Exception: " & ex.Message))
                KCounter.Close()
                objRealTracking.Close()
            End Try
        End SyncLock

        Return lNext

    End Function


    ''' <summary>
    ''' Reset the Bill No to Zero
    ''' </summary>
    ''' <param name="eBillType"></param>
    Public Function ResetNextNo(ByVal eBillType As EposDatabase.cControl.ControlTypes, ByVal bWantBroadcast As Boolean) As Boolean

        ' The result is cResetVal.m_bRet. It stays False if creating or resetting the counter
        ' throws. Once m_bRet is True, a failure during the broadcast is swallowed and True is
        ' still returned.
        Dim bDone As Boolean = False

        SyncLock m_BillNoLock
            Try
                Dim KCounterReset As New cControl
                Dim objReset As EposDatabase.cControl.cResetVal
                objReset = KCounterReset.Reset(eBillType)
                KCounterReset.Close()
                bDone = objReset.m_bRet
                If bDone Then
                    'broadcast reset to other ecrs
                    If bWantBroadcast Then
                        If Not cGlobal.gblThisEcr Is Nothing Then
                            ' The reset value is sent with the same job type and "value,type"
                            ' layout as NextOrderNo, so other ECRs receive it as an ordinary
                            ' next-number announcement.
                            Dim objUDPSender As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eIRCBroadcastNextNo, objReset.m_lResetVal & "," & CStr(eBillType), cGlobal.gblThisEcr, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.UseWanIPForTCP), 11000, 12000)
                            objUDPSender.RunJob(Nothing)
                            objUDPSender.CloseSocket()
                            objUDPSender = Nothing
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End SyncLock

        Return bDone

    End Function

    ''' <summary>
    ''' GetRandomCodes ("count US min US max US type US"): one "N US code" line per code handed out,
    ''' or "E US reason". ResetRandomCodes ("type US"): "1" or "0", then the message.
    ''' </summary>
    Private Function RandomCodesReply(ByVal arrParams() As String) As String
        ' The job code decides the mode. For ResetRandomCodes, arrParams(0) is the code type.
        ' Otherwise arrParams holds count, min, max and type in that order. Too few parameters
        ' raises an exception, which the Catch turns into the matching error reply.
        Dim bReset As Boolean = (m_eCurrentJob = cTCPServer2.IRCJobTypes.ResetRandomCodes)
        ' Returning from inside SyncLock still releases the lock, because SyncLock expands to a
        ' Try/Finally.
        SyncLock m_objRandomCodeLock
            Try
                If bReset Then
                    Call New cRandomCodes().Reset(arrParams(0))
                    Return "1" & vbLf & "Random Codes Reset"
                End If
                Dim arrCodes As List(Of Long) = New cRandomCodes().Issue(cUtilities.StringToInt(arrParams(0)), cUtilities.StringToInt(arrParams(1)), cUtilities.StringToInt(arrParams(2)), arrParams(3))
                ' When Issue gives back Nothing, the reply is a single "E" line and no codes are
                ' reported.
                If arrCodes Is Nothing Then Return "E" & MSG_FLD_DELIM & "Not Enough Random Codes Left"
                ' Each code becomes one "N" line, joined with line feeds and no trailing LF. For
                ' example, codes 17 and 42 give "N<delim>17", LF, "N<delim>42". An empty list
                ' gives an empty string.
                Return String.Join(vbLf, arrCodes.ConvertAll(Function(lCode) "N" & MSG_FLD_DELIM & lCode))
            Catch ex As Exception
                ' The error reply copies the success layout: a reset failure becomes "0", a line
                ' feed, then the message. An issue failure becomes "E", the field delimiter, then
                ' the message.
                Return If(bReset, "0" & vbLf, "E" & MSG_FLD_DELIM) & ex.Message
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Close the Serial Port if we have it open
    ''' </summary>
    Private Sub CloseSerialPort()
        ' The port name and the IsOpen flag are read in separate Try blocks. That way a port in a
        ' faulted state still gets a log line and is still closed and disposed instead of aborting
        ' the cleanup.
        If Not m_objSerialPort Is Nothing Then
            Dim bOpen As Boolean = False
            Dim szPort As String
            Try
                szPort = m_objSerialPort.PortName
            Catch ex As Exception
                szPort = String.Empty
            End Try
            Try
                bOpen = m_objSerialPort.IsOpen
            Catch ex As Exception
                bOpen = False
            End Try
            If bOpen Then
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Closing Serial Port: " & szPort))
                End If
            End If
            Try
                ' IsOpen is read again here. If it throws, the failure is reported as a close
                ' exception, and Dispose still runs below.
                If m_objSerialPort.IsOpen Then
                    m_objSerialPort.Close()
                End If
            Catch ex As Exception
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseSerialPort Exception Close: " & ex.Message))
                End If
            End Try
            Try
                m_objSerialPort.Dispose()
            Catch ex As Exception
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseSerialPort Exception: " & ex.Message))
                End If
            End Try
            ' The field is cleared whatever happened above, so calling this again is a no-op until
            ' a new port is assigned.
            m_objSerialPort = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Close the USB Port if we have it open
    ''' </summary>
    Private Sub CloseUSBPort()

        If Not m_objUSBPort Is Nothing Then

            Dim bOpen As Boolean = False
            Dim szPort As String

            Try
                szPort = m_objUSBPort.PortName
            Catch ex As Exception
                szPort = String.Empty
            End Try

            Try
                bOpen = m_objUSBPort.IsOpen
            Catch ex As Exception
                bOpen = False
            End Try

            If bOpen Then
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Closing USB Port: " & szPort))
                End If
            End If

            Try
                ' Unlike the serial path, ClosePort is called whether or not IsOpen reported True;
                ' the IsOpen check above only controls the status message.
                m_objUSBPort.ClosePort()
            Catch ex As Exception
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CloseUSBPort Exception: " & ex.Message))
                End If
            End Try

            ' The field is cleared even when ClosePort threw, so a failed close is not retried by
            ' later calls.
            m_objUSBPort = Nothing
        End If
    End Sub

End Class
