' Runs the terminal's TCP listener. StartServer loads this terminal's configuration, creates the
' track folders, opens a listener on every local address and starts a background thread running
' DoListen, which accepts clients one at a time. Each accepted client is wrapped in a cTCPSession
' that is started at once. Unless MemoryWatch is on, the session's events are forwarded through
' this class's own events, with the session as sender. StopServer clears the run flag, sets the
' shared cTCPSession.AbortSessions flag and stops the listener, which ends the blocking accept.
' The nested enums and event-argument classes define the job codes and the text forms that are
' exchanged with sessions and peers.
Imports EposDatabase
Public Class cTCPServer2
    ''' <summary>
    ''' Numbered from 1, so a zero value matches no packet type.
    ''' </summary>
    Public Enum PacketTypes
        INITJOB = 1
        NORMAL = 2
        DISCONNECT = 3
        PINGBACK = 4
    End Enum

    ''' <summary>
    ''' Every member has an explicit number and the sequence has gaps. Job codes travel as decimal
    ''' text (see the Decode method of TrackUpdatedEventArgs), so an existing member's number must
    ''' never change, and a new member needs a number not already used.
    ''' </summary>
    Public Enum IRCJobTypes
        NoJobSpecified = 0
        OpenComPort = 1
        CloseComPort = 2
        InitThisTerminal = 3
        OpenTrack = 10
        SendTrackToMaster = 11
        RemoveTrack = 12
        ResetAllTrackLocks = 13
        SendTrackToBackup = 14
        SendProgram = 16
        ConnTest = 18
        GetTrackFile = 23
        RemoveBackupTrack = 25
        TracksList = 26
        IsMasterTerminal = 27
        NextOrderNo = 29
        SetClerkStatus = 30
        GetReport = 31
        CompleteReportData = 32
        UpdateTrackInfo = 35
        AnySuspendedSales = 36
        RemoveAllBackupTracks = 37
        GetProgramData = 38
        TALogonLogoff = 40
        TAStatus = 41
        TAList = 42
        ResetBillNumbers = 43
        BackOfficeGetProgram = 44
        GetImagesList = 45
        SendImage = 46
        GetImage = 47
        BackOfficeGetSalesData = 48
        BackOfficeClearSalesData = 49
        BackOfficeSendData = 50
        ClearAllTracks = 51
        HandheldWriteSales = 52
        SendFile = 53
        DoPosUpgrade = 54
        ResetTicketNumbers = 56
        EditClerkLock = 57
        PosLinkKV = 58
        MoveTrack = 59
        GetTrackFileForBillPrint = 60
        GetReservations = 61
        UpdateReservationByID = 62
        DeleteReservationByID = 63
        RemoveReservationType = 64
        DeleteFile = 65
        EditTrackingRecord = 66
        SaveReceipt = 67
        GetReceiptsList = 68
        GetFile = 69
        OpenUSBPort = 70
        CloseUSBPort = 71
        ResetKVMonitor = 72
        PendingSalesFilesCount = 73
        OpenLPTPort = 74
        CloseLPTPort = 75
        GetTrackForUpdate = 76
        StoreTrackAfterUpdate = 77
        TrackCount = 78
        ResetAllTrackLocksForTill = 79
        ListFiles = 80
        GetDateAndTime = 81
        SetDateAndTime = 82
        RemoteCommsGetProgram = 83
        RemoteCommsSetProgram = 84
        StartEndEvent = 85
        CashDecRequired = 86
        GetPluStock = 87
        SetSessionNo = 88
        OpenTracksList = 89
        NextTabTableSequence = 90
        MakeTrackNextTableOrTab = 92
        GetTrackInfo = 93
        OpenOPOSPort = 94
        CloseOPOSPort = 95
        EndOfSessionMarker = 96
        GetRoomInfo = 97
        PostRoomInfo = 98
        DeleteTrack = 99
        DeleteALLImages = 100
        SendClerkMsgFile = 101
        DeleteClerkMessages = 102
        GetMasterTracksList = 103
        GetMasterTrackFile = 104
        TaLogoffByID = 105
        OpenWindowsPort = 106
        CloseWindowsPort = 107
        ResetTrackLocksForTrack = 108
        SetTrackOwner = 109
        RemoteSetWebOrderStatus = 110
        GetTrackListFromTrackCard = 111
        SendTheme = 112
        ChangeTransactionGUID = 113
        GetWastageBook = 114
        ResetWastage = 115
        SetTableEnabledDisabled = 116
        GetWaitingList = 117
        RemoveWaitingList = 118
        UpdateWaitingList = 119
        UpdateSMSStatus = 120
        GetKioskOrders = 121
        UpdateKioskOrder = 122
        GetKioskTrackFile = 123
        GetTerminalDetails = 124
        GetBackupTracks = 125
        GetPlayLinkCheckins = 126
        UpdatePlayLinkRecord = 127
        GetSteltronicOrders = 128
        UpdateSteltronicOrder = 129
        GetRandomCodes = 130
        ResetRandomCodes = 131
        SubTrackFinalized = 132
    End Enum

    ''' <summary>
    ''' Members are numbered implicitly from 0 in declaration order, so NoJobSpecified is 0 and
    ''' SendTransItemsToKV is 1. Inserting or reordering a member renumbers every member after it,
    ''' so new members belong at the end.
    ''' </summary>
    Public Enum IRCKV2JobTypes
        NoJobSpecified
        SendTransItemsToKV
        PosLinkKV2Document
        PosLinkKV2DocumentLineUpdate
        SendFile
        DoPosUpgrade
        OpenLPTPort
        CloseLPTPort
        OpenWindowsPort
        CloseWindowsPort
        OpenUSBPort
        CloseUSBPort
        OpenOPOSPort
        CloseOPOSPort
        SendImage
        GetImage
        GetFile
        GetProgramData
        ListFiles
        SendProgram
        OpenComPort
        CloseComPort
        GetImagesList
        IsMasterTerminal
        DeleteFile
        DeleteALLImages
        ResetKVMonitor
        GetDateAndTime
        SetDateAndTime
        MakeBackupMasterECR
        SendKVDataFromPos
        SendKVItemStatus
        SendTicketBumpTime
        SendCookingStartTime
        Bonjour
        SendKVDataFromPosPassThrough
        SendUpdateHeaderField
        SendKVDocLine
        GetSoundList
        GetSound
        SendSound
        GetOrderDetails
        UpdateKVDocLine
        SendBinItemsStock
        ResetPassControl
        RemoveBinDetStock
        SendUpdateDetailField
        SendKVUpdateTicketCommandFromPOS
        SendKVUpdateTicketCommandFromPosPassThrough
        UpdateOrderStatus
    End Enum

    ''' <summary>
    ''' Shared by every server instance and thread in the process. A Hashtable allows many readers
    ''' but only one writer at a time, so concurrent writers need their own locking.
    ''' </summary>
    Public Shared gblClerkStatus As New Hashtable

    ''' <summary>
    ''' The terminal number is fixed when the object is constructed and cannot change afterwards.
    ''' The clerk and location can be reassigned at any time.
    ''' </summary>
    Public Class cClerkStatus
        Private m_lClerkNo As Long
        Private m_iLocation As Integer
        Private m_iEcr As Integer

        Public ReadOnly Property Ecr() As Integer
            Get
                Return m_iEcr
            End Get
        End Property

        Public Property Clerk() As Long
            Get
                Return m_lClerkNo
            End Get

            Set(value As Long)
                m_lClerkNo = value
            End Set
        End Property

        Public Property Location() As Integer
            Get
                Return m_iLocation
            End Get

            Set(value As Integer)
                m_iLocation = value
            End Set
        End Property

        Public Sub New(iEcrNo As Integer)
            m_iEcr = iEcrNo
        End Sub
    End Class


    ''' <summary>
    ''' Returns the shared table itself, so any change a caller makes is seen by every other user of
    ''' gblClerkStatus.
    ''' </summary>
    Public Shared Function GetClerkStatus() As Hashtable
        Return gblClerkStatus
    End Function

    ''' <summary>
    ''' Encoding.Default depends on the platform, and on .NET Framework it is the system ANSI code
    ''' page. Characters outside that encoding are replaced, so both ends must use the same encoding
    ''' for text to round-trip.
    ''' </summary>
    Public Shared Function ConvertStringToByteArray(stringToConvert As String) As Byte()
        Return System.Text.Encoding.Default.GetBytes(stringToConvert)
    End Function

    ''' <summary>
    ''' ENDMARKER is byte value 255. SEPERATOR is 10, the same line-feed character as
    ''' SEPERATOR_STRING, so splits at the byte level and the string level agree.
    ''' </summary>
    Public Const ENDMARKER As Integer = &HFF
    Public Const SEPERATOR As Integer = &HA
    Public Const SEPERATOR_STRING As String = vbLf

    ''' <summary>
    ''' Created only on the first successful StartServer and reused afterwards. StopServer stops it
    ''' but keeps the object.
    ''' </summary>
    Private m_Listener As Net.Sockets.TcpListener = Nothing
    Private m_ListenThread As System.Threading.Thread
    Private m_bRunning As Boolean
    Private m_iPort As Integer
    ''' <summary>
    ''' The hour of day (0 to 23) of the last memory flush, and the memory reading taken then, in
    ''' the MB units reported by cUtilities.UsingMemory.
    ''' </summary>
    Private m_iLastHour As Integer = 0
    Private m_dLastMemUsage As Double = 0

    ''' <summary>
    ''' Baseline taken right after the flush in StartServer, so the "Running" figure in the hourly
    ''' messages is measured from server start.
    ''' </summary>
    Private m_dStartMemoryUsage As Double = 0

    Private m_objClient As System.Net.Sockets.TcpClient


    Private m_szAppPath As String = String.Empty
    ''' <summary>
    ''' Only eEposServer reloads the terminal configuration in StartServer.
    ''' </summary>
    Private m_eServerType As eNumServerType = eNumServerType.eEposServer

    Public Enum eNumServerType
        eEposServer = 0
        eKPMonitor = 1
        ePaySencePrint = 2
        eKVConnect = 3
    End Enum

    ''' <summary>
    ''' m_bServerRunning becomes True only after Listener.Start succeeds, and it backs
    ''' ServerListening. The separate m_bRunning is the flag that keeps DoListen's loop going.
    ''' </summary>
    Private m_bServerRunning As Boolean = False
    ''' <summary>
    ''' Captured in StartServer and passed to every new session. It also controls whether DoListen
    ''' reports the hourly memory figures.
    ''' </summary>
    Private m_bWantStatusEvents As Boolean
    ''' <summary>
    ''' Read at each accept, so a change reaches only sessions accepted after it.
    ''' </summary>
    Private m_bEnableOnPacketEvent As Boolean = False

    ''' <summary>
    ''' One argument type serves every event here. Each constructor fills only some fields and
    ''' leaves the rest at their defaults (Nothing, 0, False, NoJobSpecified), so a handler must
    ''' know which constructor raised the event before trusting a field.
    ''' </summary>
    Public Class TCPServerEventArgs
        Inherits EventArgs
        Private m_lThreadID As Long
        Private m_iFromEcr As Integer
        Private m_szMessage As String = String.Empty
        Private m_szGUID As String = String.Empty
        Private m_objclient As Net.Sockets.TcpClient
        Private m_objSession As cTCPSession
        Private m_arrDataBuffers As ArrayList
        Private m_szClientIP As String = String.Empty
        Private m_eJobCode As IRCJobTypes
        Private m_bWasTimeOut As Boolean

        Public ReadOnly Property WasTimeOut() As Boolean
            Get
                Return m_bWasTimeOut
            End Get
        End Property

        Public ReadOnly Property DataBuffer() As ArrayList
            Get
                Return m_arrDataBuffers
            End Get
        End Property

        Public ReadOnly Property JobCode() As IRCJobTypes
            Get
                Return m_eJobCode
            End Get
        End Property

        Public ReadOnly Property Client() As Net.Sockets.TcpClient
            Get
                Return m_objclient
            End Get
        End Property

        Public ReadOnly Property ThreadID() As Long
            Get
                Return m_lThreadID
            End Get
        End Property

        Public ReadOnly Property FromEcr() As Integer
            Get
                Return m_iFromEcr
            End Get
        End Property

        ''' <summary>
        ''' GUID and ClientIP turn Nothing into an empty string, while Message passes Nothing
        ''' through unchanged.
        ''' </summary>
        Public ReadOnly Property GUID() As String
            Get
                If m_szGUID Is Nothing Then Return String.Empty
                Return m_szGUID
            End Get
        End Property

        Public ReadOnly Property ClientIP() As String
            Get

                If m_szClientIP Is Nothing Then Return String.Empty
                Return m_szClientIP
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                If m_szMessage Is Nothing Then Return Nothing
                Return m_szMessage
            End Get
        End Property
        Public Sub New(objSession As cTCPSession, lThreadID As Long, bWasTimeOut As Boolean, szClientIP As String, szGUID As String)
            m_lThreadID = lThreadID
            m_szClientIP = szClientIP
            m_bWasTimeOut = bWasTimeOut
            m_szGUID = szGUID
            m_objSession = objSession
        End Sub

        ''' <summary>
        ''' Used for OnConnect in DoListen. ThreadID, FromEcr, ClientIP and JobCode stay at their
        ''' defaults.
        ''' </summary>
        Public Sub New(objSession As cTCPSession, ByRef objclient As System.Net.Sockets.TcpClient, szGUID As String)
            m_szGUID = szGUID
            m_objclient = objclient
            m_objSession = objSession
        End Sub


        Public Sub New(lThreadID As Long, iFromEcr As Integer, eJobCode As IRCJobTypes, szClientIP As String, szMessage As String)
            m_lThreadID = lThreadID
            m_szClientIP = szClientIP
            m_eJobCode = eJobCode
            m_iFromEcr = iFromEcr
            m_szMessage = szMessage
        End Sub

        ''' <summary>
        ''' Status events raised by this class pass m_iPort in the szClientIP position, so their
        ''' ClientIP reads as the port number in text. The hourly memory messages pass String.Empty
        ''' there instead.
        ''' </summary>
        Public Sub New(lThreadID As Long, iFromEcr As Integer, szMessage As String, objSession As cTCPSession, arrDataBuffers As ArrayList, szClientIP As String, eJobCode As IRCJobTypes, bWasTimeOut As Boolean, szGUID As String, objclient As Net.Sockets.TcpClient)
            m_lThreadID = lThreadID
            m_arrDataBuffers = arrDataBuffers
            m_szClientIP = szClientIP
            m_eJobCode = eJobCode
            m_iFromEcr = iFromEcr
            m_szMessage = szMessage
            m_bWasTimeOut = bWasTimeOut
            m_szGUID = szGUID
            m_objclient = objclient
            m_objSession = objSession
        End Sub
    End Class

    ''' <summary>
    ''' Handed to each session at accept time, so toggling it does not affect sessions already
    ''' running.
    ''' </summary>
    Public Property EnableOnPacketEvent() As Boolean
        Get
            Return m_bEnableOnPacketEvent
        End Get
        Set(value As Boolean)
            m_bEnableOnPacketEvent = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing argument is ignored. Otherwise the existing gblThisEcr instance is kept, or
    ''' created if missing, and initialised from objEcrRec instead of the reference being replaced.
    ''' </summary>
    Public Sub SetThisEcr(objEcrRec As cECRRec)
        If objEcrRec Is Nothing Then Return
        If gblThisEcr Is Nothing Then gblThisEcr = New cECRRec
        gblThisEcr.InitFromEcrRec(objEcrRec)
    End Sub

    Private m_bMemoryWatch As Boolean

    ''' <summary>
    ''' When True, sessions accepted from then on get no event handlers, so their events never reach
    ''' this class's events. OnConnect is still raised for them.
    ''' </summary>
    Public Property MemoryWatch() As Boolean
        Get
            Return m_bMemoryWatch
        End Get

        Set(value As Boolean)
            m_bMemoryWatch = value
        End Set
    End Property

    Public Sub InitThisEcr()
        ' The current configuration is snapshotted into objPreviousEcr before the reload, so the old
        ' and new values can be compared afterwards. If nothing was loaded yet, the snapshot keeps
        ' cECRRec defaults and the call counts as a first load.
        Dim bChanged As Boolean = False
        Dim bFirstLoad As Boolean = False
        Dim objPreviousEcr As New EposDatabase.cECRRec
        Dim szErrMsg As String = String.Empty
        If Not gblThisEcr Is Nothing Then
            objPreviousEcr.InitFromEcrRec(gblThisEcr)
        Else
            bFirstLoad = True
        End If

        ' cGlobal.InitThisEcr is expected to load gblThisEcr. If it fails, two Status events are
        ' raised (a warning, then the error text), and the priority change, DisplayInfo and the
        ' resync are all skipped.
        If Not cGlobal.InitThisEcr(m_szAppPath, szErrMsg) Then
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Warning: Cannot Find Terminal Configuration", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Error: " & szErrMsg, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        Else

            ' Only these five fields count as a change. A reload that alters, for example, only
            ' the description reports "Config Refresh - No Change". On a first load the snapshot
            ' holds cECRRec defaults, so any of the five that loads as a non-default value counts
            ' as changed.
            If Not objPreviousEcr.EcrNo = gblThisEcr.EcrNo Then
                bChanged = True
            End If
            If Not objPreviousEcr.IPAddress = gblThisEcr.IPAddress Then
                bChanged = True
            End If
            If Not objPreviousEcr.IsMaster = gblThisEcr.IsMaster Then
                bChanged = True
            End If
            If Not objPreviousEcr.VLan = gblThisEcr.VLan Then
                bChanged = True
            End If
            If Not objPreviousEcr.SendSalesToTerminal = gblThisEcr.SendSalesToTerminal Then
                bChanged = True
            End If
            ' The priority is reapplied on every successful reload, so the flag can switch it
            ' either way without a restart. A failure to set it is ignored and the reload
            ' continues.
            If gblThisEcr.Flag2(cECRRec.eFlags2.DatawatchPriorityHigh) Then
                Try
                    System.Diagnostics.Process.GetCurrentProcess.PriorityClass = Diagnostics.ProcessPriorityClass.High
                Catch ex As Exception

                End Try
            Else
                Try
                    System.Diagnostics.Process.GetCurrentProcess.PriorityClass = Diagnostics.ProcessPriorityClass.Normal
                Catch ex As Exception

                End Try
            End If

            If bChanged Then
                ' DisplayInfo reads gblThisEcr directly, which is only sound on this branch, where
                ' the configuration has just loaded.
                DisplayInfo()
            Else
                RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Config Refresh - No Change", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
            End If
            ' bFirstLoad is set only when gblThisEcr was Nothing before the call, so the resync
            ' starts on the first successful load and only on Windows-platform terminals.
            If bFirstLoad Then
                If Not gblThisEcr Is Nothing AndAlso gblThisEcr.Platform = cECRRec.eNumPlatform.eWindows Then
                    Dim objBackup As New cSendRemoveBackupTrack(m_szAppPath, String.Empty, 0)
                    objBackup.StartResync()
                End If

            End If
        End If
    End Sub

    Private Sub Session_OnDisconnect(sender As Object, e As TCPServerEventArgs)
        ' DoListen attaches no handlers in memory-watch mode, so there is nothing to detach then.
        If m_bMemoryWatch Then Return
        Dim objSession As cTCPSession = DirectCast(sender, cTCPSession)

        ' Mirrors the six AddHandler calls in DoListen. A handler added there must also be removed
        ' here, or the session keeps a reference to this server.
        RemoveHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
        RemoveHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
        RemoveHandler objSession.OnRecache, AddressOf Session_OnRecache
        RemoveHandler objSession.Status, AddressOf Session_Status
        RemoveHandler objSession.OnTrackUpdated, AddressOf Session_OnTrackUpdated
        RemoveHandler objSession.OnKioskOrderUpdated, AddressOf Session_OnKioskOrderUpdated

        RaiseEvent OnDisconnect(sender, e)
    End Sub

    Private Sub Session_OnPacketsRecieved(sender As Object, e As TCPServerEventArgs)
        ' The forwarders pass the session, not this server, as sender, so handlers can cast sender
        ' to cTCPSession.
        RaiseEvent OnPacketsRecieved(sender, e)
    End Sub

    Private Sub Session_OnRecache(sender As Object, e As TCPServerEventArgs)
        RaiseEvent OnRecache(sender, e)
    End Sub


    Private Sub Session_Status(sender As Object, e As TCPServerEventArgs)
        RaiseEvent Status(sender, e)
    End Sub

    Private Sub Session_OnKioskOrderUpdated(sender As Object, e As KioskOrderUpdatedEventArgs)
        RaiseEvent OnKioskOrderUpdated(sender, e)
    End Sub

    Private Sub Session_OnTrackUpdated(sender As Object, e As TrackUpdatedEventArgs)
        RaiseEvent OnTrackUpdated(sender, e)
    End Sub

    Public Event OnTrackUpdated(sender As Object, e As TrackUpdatedEventArgs)

    ''' <summary>
    ''' Tracks Updated
    ''' </summary>
    Public Class TrackUpdatedEventArgs
        Inherits EventArgs
        Private m_iFromEcr As Integer
        Private m_szGUID As String = String.Empty
        Private m_eJobCode As IRCJobTypes
        Public ReadOnly Property GUID() As String
            Get
                If m_szGUID Is Nothing Then Return String.Empty
                Return m_szGUID
            End Get
        End Property

        'Tracks IRCJobTypes.UpdateTrackInfo = 35 

        Public ReadOnly Property JobCode() As IRCJobTypes
            Get
                Return m_eJobCode
            End Get
        End Property

        ''' <summary>
        ''' The fields are joined by ChrW(3), with a trailing separator, and the job code is written
        ''' as its number. For example, FromEcr 5, GUID "G" and UpdateTrackInfo give "5" ChrW(3) "G"
        ''' ChrW(3) "35" ChrW(3).
        ''' </summary>
        Public ReadOnly Property TCPSendString() As String
            Get
                Return m_iFromEcr & ChrW(3) & m_szGUID & ChrW(3) & m_eJobCode & ChrW(3)
            End Get
        End Property

        ''' <summary>
        ''' Reverses TCPSendString by position. "5␃G␃35␃" splits into "5", "G", "35" and a trailing
        ''' "", and index 3 onwards is ignored. Missing positions leave the current values, and a
        ''' GUID containing ChrW(3) would shift the job code.
        ''' </summary>
        Public Sub Decode(szData As String)
            Dim arrString() As String = szData.Split(ChrW(3))
            For iLoop As Integer = 0 To arrString.Length - 1
                Select Case iLoop
                    Case 0 : m_iFromEcr = cUtilities.StringToInt(arrString(iLoop))
                    Case 1 : m_szGUID = cUtilities.StringtoString(arrString(iLoop))
                    Case 2 : m_eJobCode = cUtilities.StringToInt(arrString(iLoop))
                End Select
            Next
        End Sub

        Public Sub New(iFromECR As Integer, szGUID As String, eJobCode As IRCJobTypes)
            m_iFromEcr = iFromECR
            m_szGUID = szGUID
            m_eJobCode = eJobCode
        End Sub
    End Class

    Public Class KioskOrderUpdatedEventArgs
        Inherits EventArgs
        Private m_iFromEcr As Integer
        Private m_szKioskOrderRef As String = String.Empty
        Private m_szKioskID As String = String.Empty
        Private m_iStatus As Integer = 0

        Public ReadOnly Property KioskID() As String
            Get
                Return m_szKioskID
            End Get
        End Property

        Public ReadOnly Property KioskOrderRef() As String
            Get
                Return m_szKioskOrderRef
            End Get
        End Property

        Public ReadOnly Property FromECR() As Integer
            Get
                Return m_iFromEcr
            End Get
        End Property

        Public ReadOnly Property Status() As Integer
            Get
                Return m_iStatus
            End Get
        End Property

        Public Sub New(iFromEcr As Integer, szKioskOrderRef As String, szKioskID As String, iStatus As Integer)
            m_iFromEcr = iFromEcr
            m_szKioskOrderRef = szKioskOrderRef
            m_szKioskID = szKioskID
            m_iStatus = iStatus
        End Sub
        ''' <summary>
        ''' Uses the same scheme with four fields. For example, ECR 2, ref "R1", kiosk "K" and
        ''' status 1 give "2␃R1␃K␃1␃", so the ref and kiosk ID must not contain ChrW(3).
        ''' </summary>
        Public ReadOnly Property TCPSendString() As String
            Get
                Return m_iFromEcr & ChrW(3) & m_szKioskOrderRef & ChrW(3) & m_szKioskID & ChrW(3) & m_iStatus & ChrW(3)
            End Get
        End Property

        ''' <summary>
        ''' Positions 0 to 3 map to ECR, order ref, kiosk ID and status. The empty element after the
        ''' trailing separator falls outside the Select and is dropped.
        ''' </summary>
        Public Sub Decode(szData As String)
            Dim arrString() As String = szData.Split(ChrW(3))
            For iLoop As Integer = 0 To arrString.Length - 1
                Select Case iLoop
                    Case 0 : m_iFromEcr = cUtilities.StringToInt(arrString(iLoop))
                    Case 1 : m_szKioskOrderRef = cUtilities.StringtoString(arrString(iLoop))
                    Case 2 : m_szKioskID = cUtilities.StringtoString(arrString(iLoop))
                    Case 3 : m_iStatus = cUtilities.StringToInt(arrString(iLoop))
                End Select
            Next
        End Sub

    End Class

    Public Event OnKioskOrderUpdated(sender As Object, e As KioskOrderUpdatedEventArgs)
    Public Event Status(sender As Object, e As TCPServerEventArgs)
    ''' <summary>
    ''' OnConnect is raised on the listen thread. Status can also come from whichever thread calls
    ''' StartServer, StopServer or InitThisEcr, so UI handlers must marshal to their own thread.
    ''' </summary>
    Public Event OnConnect(sender As Object, e As TCPServerEventArgs)
    Public Event OnDisconnect(sender As Object, e As TCPServerEventArgs)
    Public Event OnPacketsRecieved(sender As Object, e As TCPServerEventArgs)
    Public Event OnRecache(sender As Object, e As TCPServerEventArgs)

    Public ReadOnly Property ServerListening() As Boolean
        Get
            Return m_bServerRunning
        End Get
    End Property

    Public Sub DisplayInfo()
        ' TrackCount is called with (False, False), (False, True) and (True, False), and the
        ' results are reported as master, backup and local counts in that order. All three are
        ' read before any message is sent.
        Dim objMaster As New EposDatabase.cTrackingMaster
        Dim lMAsterCount As Long = objMaster.TrackCount(False, False)
        Dim lBackupCount As Long = objMaster.TrackCount(False, True)
        Dim lLocalCount As Long = objMaster.TrackCount(True, False)
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Server Listening:               = " & ServerListening, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        ' These lines read gblThisEcr without a check, so they expect the configuration to be
        ' loaded.
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: Ecr No           = " & gblThisEcr.EcrNo, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: Description      = " & gblThisEcr.Description, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: HostName         = " & gblThisEcr.HostName, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: IP               = " & gblThisEcr.IPAddress, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: Broadcast        = " & gblThisEcr.BroadcastAddress, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: Master Terminal  = " & gblThisEcr.IsMaster, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: Multi IP's       = " & gblThisEcr.MultiAddressesDetected, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: NIC              = " & gblThisEcr.NetWorkInterface, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "This Terminal: VLan No          = " & gblThisEcr.VLan, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Master Tracks                   = " & lMAsterCount, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Local Tracks                    = " & lLocalCount, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Backup Tracks                   = " & lBackupCount, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "PlatForm                        = " & gblThisEcr.PlatFormString, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Memory                          = " & cUtilities.UsingMemory & " MB", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
    End Sub

    ''' <summary>
    ''' The order of steps is: load the configuration (EPOS server only), create the folders, build
    ''' the listener, reset any earlier run, start listening, then start the listen thread. The
    ''' return value is whether Listener.Start succeeded and the thread started.
    ''' </summary>
    Public Function StartServer(szAppPath As String, iPort As Integer, eServerType As eNumServerType, bWantStatusEvents As Boolean, objPriority As System.Threading.ThreadPriority, bHandheld As Boolean) As Boolean
        'A Thread is essential for the server, since AcceptClient() blocks.
        'The thread executes DoListen(), which loops forever...

        m_iLastHour = Date.Now.Hour
        m_szAppPath = szAppPath

        m_eServerType = eServerType
        m_bWantStatusEvents = bWantStatusEvents
        Dim iThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId

        ' szAppPath is joined by plain concatenation, so it needs a trailing separator. For
        ' example, "C:\Pos\" gives "C:\Pos\TrackMaster".
        cUtilities.CreateFolder(m_szAppPath & "TrackMaster")
        cUtilities.CreateFolder(m_szAppPath & "TrackMasterBackup")
        cUtilities.CreateFolder(m_szAppPath & "BackupToSend")

        ' Other server types leave gblThisEcr as it is, and their sessions receive whatever it
        ' holds at accept time.
        If m_eServerType = eNumServerType.eEposServer Then
            InitThisEcr()

        End If

        m_iPort = iPort

        ' If construction throws, m_Listener stays Nothing, and the function returns False without
        ' raising any Status event.
        If m_Listener Is Nothing Then
            Try
                m_Listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, m_iPort) 'listen to all hosts

            Catch ex As Exception
                m_Listener = Nothing
            End Try
        End If

        If Not m_Listener Is Nothing Then
            ' StopServer sets AbortSessions to True so sessions from an earlier run are told to
            ' stop. The reset on the next line must follow it, or new sessions would see the abort
            ' flag too.
            StopServer(False) 'make sure any previous clients/server is reset
            cTCPSession.AbortSessions = False

            ' Both buffers are set to 65530 bytes on the listening socket, after StopServer, whose
            ' Stop replaces that socket.
            m_Listener.Server.ReceiveBufferSize = 65536 - 6
            m_Listener.Server.SendBufferSize = 65536 - 6
            Try
                m_Listener.Start()
                m_bServerRunning = True
            Catch ex As Exception
                RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Cannot Start Server: " & ex.Message, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                m_bServerRunning = False
            End Try
            If m_bServerRunning Then
                ' Must be True before the thread starts, or DoListen's loop exits at once.
                m_bRunning = True 'set the run flag
                m_ListenThread = New System.Threading.Thread(AddressOf DoListen)
                m_ListenThread.Name = "TCP Listen Thread"
                ' The caller chooses the priority, since this thread only blocks in accept and
                ' creates sessions.
                m_ListenThread.Priority = objPriority
                Try
                    m_ListenThread.Start()
                Catch ex As Exception
                    m_ListenThread = Nothing
                    RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Listen Thread Start Failed: " & ex.Message, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                End Try

                If Not m_ListenThread Is Nothing Then
                    RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, 0, "Server Started", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                Else
                    ' Stops the listener again and clears m_bServerRunning, so StartServer returns
                    ' False when no thread is accepting.
                    StopServer(False)
                End If

            End If
            ' The flush comes before the baseline reading, so hourly changes are measured against
            ' a collected heap.
            MemoryManagement.FlushAllMemory()
            m_dLastMemUsage = cUtilities.UsingMemory
            m_dStartMemoryUsage = m_dLastMemUsage
        End If
        Return m_bServerRunning
        'Note that processing starts (the DoListen() thread runs) asynchronously - so this Function will end immediately.
    End Function

    Public Function StopServer(bWantStatus As Boolean) As Boolean
        ' Cleared before the listener stops, so the exception from the blocked accept in DoListen
        ' is read as shutdown rather than retried. The method always returns True and can be
        ' called before any start.
        m_bRunning = False 'stop the thread flag
        If bWantStatus Then
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Trying To Stop Server", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        End If
        ' A shared flag, so it signals every session in the process, not only this server's
        ' sessions.
        cTCPSession.AbortSessions = True
        If Not m_Listener Is Nothing Then
            m_Listener.Stop()
            ' Polls in 50 ms steps until the listening socket no longer reports itself connected.
            While m_Listener.Server.Connected
                System.Threading.Thread.Sleep(50)
            End While
        End If

        m_bServerRunning = False
        If bWantStatus Then
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Server Stopped", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        End If

        Return True
    End Function

    'AcceptTcpClient() Method will block á la all events - so must be  in a thread or the server gets no events.
    Private Sub DoListen()
        ' Runs on the listen thread until m_bRunning is cleared. Each pass blocks for one client,
        ' starts its session, then checks whether the hour has changed.
        Dim client As System.Net.Sockets.TcpClient = Nothing

        Dim sessionObject As cTCPSession
        ' Called once each time the listen thread starts, before the first session is created.
        cTCPSession.InitTypes()

        Try
            Do While m_bRunning
                Try
                    client = m_Listener.AcceptTcpClient() 'block here
                Catch ex As Exception
                    ' Stopping the listener makes AcceptTcpClient throw. With m_bRunning already
                    ' False that ends the loop, while any other accept failure just goes round
                    ' again.
                    If Not m_bRunning Then
                        client = Nothing
                        Exit Do
                    End If
                    client = Nothing
                End Try

                If Not client Is Nothing Then
                    ' Each session receives the current settings and gblThisEcr at the moment it
                    ' is accepted.
                    sessionObject = New cTCPSession(m_szAppPath, client, m_bEnableOnPacketEvent, m_bWantStatusEvents, gblThisEcr)

                    If m_bMemoryWatch = True Then
                        'Do Nothing - will finish quickly and garbage collect !!
                    Else
                        AddHandler sessionObject.OnDisconnect, AddressOf Session_OnDisconnect
                        AddHandler sessionObject.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
                        AddHandler sessionObject.OnRecache, AddressOf Session_OnRecache
                        AddHandler sessionObject.Status, AddressOf Session_Status
                        AddHandler sessionObject.OnTrackUpdated, AddressOf Session_OnTrackUpdated
                        AddHandler sessionObject.OnKioskOrderUpdated, AddressOf Session_OnKioskOrderUpdated
                    End If

                    Try
                        ' If Start throws, the exception is swallowed, OnConnect is not raised,
                        ' and any handlers already attached stay attached.
                        sessionObject.Start(False)
                        RaiseEvent OnConnect(Me, New TCPServerEventArgs(sessionObject, client, sessionObject.SessionGUID))

                    Catch ex As Exception

                    End Try
                End If

                ' This check runs only after an accept returns or fails, so with no incoming
                ' connections no flush happens. It compares the hour of day only: a flush at 14:10
                ' followed by the next accept at 14:50 the following day finds the same hour and
                ' skips.
                If Not m_iLastHour = Date.Now.Hour Then
                    'Every hour, clean out memory.
                    m_iLastHour = Date.Now.Hour
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "GC Collect Start", Nothing, Nothing, String.Empty, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                    MemoryManagement.FlushAllMemory()
                    Dim dStartMem As Double = m_dLastMemUsage
                    m_dLastMemUsage = cUtilities.UsingMemory
                    ' Example: the last reading was 120.50 and the new one is 123.25, so dChange
                    ' is 2.75. dTotalChange is measured from the StartServer baseline, not from
                    ' the last flush.
                    Dim dChange As Double = m_dLastMemUsage - dStartMem
                    Dim dTotalChange As Double = m_dLastMemUsage - m_dStartMemoryUsage
                    dTotalChange = Math.Round(dTotalChange, 2)
                    dChange = Math.Round(dChange, 2)

                    Dim szMessage As String = String.Empty
                    ' A change of exactly 0 is reported as "Memory Decrease 0".
                    If dChange > 0 Then
                        szMessage = "Memory Increase " & dChange & " MB Running: " & dTotalChange & " Current: " & Math.Round(m_dLastMemUsage, 2)
                    Else
                        szMessage = "Memory Decrease " & dChange & " MB Running: " & dTotalChange & " Current: " & Math.Round(m_dLastMemUsage, 2)
                    End If
                    If m_bWantStatusEvents Then RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "GC Collect End " & szMessage, Nothing, Nothing, String.Empty, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                End If
            Loop
        Catch ex As System.Threading.ThreadAbortException
            ' An abort of the listen thread ends the method quietly. The runtime still rethrows
            ' ThreadAbortException when the catch block ends.
            Exit Sub
        End Try

    End Sub

End Class
