' Holds the result records, status enums and small helpers that cTCPClient2 hands back from its
' requests. Most types are plain field holders with an error flag, an error message and a payload.
' The private cTcp class wraps one IPv4 TCP socket at a time: Connect builds a fresh socket, lets
' cTCPTimeoutConnect do the timed connect, then applies buffer and timeout options. ReadBytes and
' WriteBytes move raw bytes, and Close shuts the socket down and sets it to Nothing.
' cRoomInfoResult and cPostToRoomResult convert themselves to and from strings whose fields are
' split by vbStxChar, with room info records also split by vbLf.
Option Strict Off
Option Explicit On

Imports System.Net.Sockets
Imports EposDatabase

Partial Public Class cTCPClient2

    ''' <summary>
    ''' TrackOK has value 0, so a TrackResult whose eReturn was never assigned reads as TrackOK.
    ''' </summary>
    Public Enum eNumTrackResultReturnCodes
        TrackOK
        CommsError
        MultiEntrys
        TrackNotOnMaster
        DeSerialError
    End Enum

    Public Enum eIRCJobTypes
        UNKNOWN
        LOGON
    End Enum

    ''' <summary>
    ''' OFFLine is value 0 and is therefore the default eReturn of a new MasterStatus.
    ''' </summary>
    Public Enum eMasterStatus
        OFFLine
        OK
        BackupIsMaster
        NotMasterTerminal
    End Enum


    '============================ UDT s ======================================================

    Public Class cInitTerminalResult
        Public m_bError As Boolean
        Public m_szError As String

        ''' <summary>
        ''' Starts m_szError as an empty string rather than Nothing, so its length can be read
        ''' before any error is stored.
        ''' </summary>
        Sub New()
            m_szError = String.Empty
        End Sub
    End Class

    ''' <summary>
    ''' Members of a Structure declared with Dim are Public, so every field here can be read and
    ''' written by callers.
    ''' </summary>
    Public Structure MasterStatus
        Dim eReturn As eMasterStatus
        Dim iBackupEcr As Integer
    End Structure

    Public Structure Return_Result
        Dim szError As String
        Dim eStatus As cTCPDataBuffer2.enumStatusTypes
        Dim szFileName As String
    End Structure

    Public Class cSaveReceiptResult
        Public m_bSent As Boolean
        Public m_lFileLen As Long
        Public m_szError As String

        Sub New()
            m_szError = String.Empty
        End Sub
    End Class

    Public Enum eTABreakType
        UNKNOWN
        Auto
        BreakIn
        BreakOut
    End Enum

    Public Enum eTALogonType
        UNKNOWN
        Auto
        LogOn
        LogOff
    End Enum

    ''' <summary>
    ''' As a Structure this is copied on assignment, but objTrans is a reference, so copies still
    ''' share the same cTransaction.
    ''' </summary>
    Public Structure TrackResult
        Dim eReturn As eNumTrackResultReturnCodes
        Dim LockedOnEcr As Integer
        Dim LockedToClerk As Long
        Dim szFileName As String
        Dim lFileSize As Long
        Dim szError As String
        Dim objTrans As cTransaction
        Dim bHasASuspendedSale As Boolean
        Dim bNewTransCreated As Boolean
        Dim TrackLockedToClerk As Long
        Dim lItemsOnTrack As Long
        Dim EFTLockedOnECR As Long
        Dim bLocalTrack As Boolean
        Dim szSentToKPs As String
        Dim szSentToKVs As String
        Dim eTrackType As cTransaction.eTrackType
        Dim lTrackOffset As Long
    End Structure

    Public Enum eComPortStatus
        eNotAvailable
        ePrinterNotReady
        eOpenOK
        eRemoteTerminalNotInIRC
        eInvalidPortNumber
    End Enum

    Public Class cSteltronicOrdersTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords As cSteltronicOrdersHead.cSteltronicOrdersHeadRec()


    End Class

    ''' <summary>
    ''' Owns at most one socket. After Close, or after a failed Connect, m_objSocket is Nothing and
    ''' Available and Connected report 0 and False.
    ''' </summary>
    Private Class cTcp

        Private m_objSocket As Socket
        ''' <summary>
        ''' Used as the size of both the receive buffer and the send buffer, and set to 60000 in
        ''' New.
        ''' </summary>
        Private m_lRecieveBuffLen As Integer
        ''' <summary>
        ''' Kept by Connect so ReConnect can dial the same port again.
        ''' </summary>
        Private m_iPort As Integer
        ''' <summary>
        ''' Set only after a successful connect and not cleared by Close, so it keeps the last
        ''' address that connected.
        ''' </summary>
        Private m_szConnectedIP As String
        ''' <summary>
        ''' Cleared at the start of every Connect, then filled from the socket creation error or
        ''' from cTCPTimeoutConnect.ErrorMsg.
        ''' </summary>
        Private m_szConnectError As String

        ReadOnly Property ConnectError() As String
            Get
                If m_szConnectError Is Nothing Then
                    ConnectError = String.Empty
                Else
                    ConnectError = m_szConnectError
                End If
            End Get
        End Property


        ReadOnly Property ConnectedIP() As String
            Get
                ConnectedIP = m_szConnectedIP
            End Get
        End Property


        ''' <summary>
        ''' Reads the peer address from the current socket before calling Connect, because Connect
        ''' closes that socket first. The timeout of 0 becomes the 4 second default inside Connect.
        ''' After WriteBytes has closed the socket, m_objSocket is Nothing and this returns False.
        ''' </summary>
        Function ReConnect() As Boolean

            If m_objSocket Is Nothing Then
                Return False
            End If

            If m_objSocket.RemoteEndPoint Is Nothing Then
                Return False
            End If

            Dim szIP As String = String.Empty

            szIP = CType(m_objSocket.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString

            If szIP.Length > 0 Then
                Return Connect(szIP, m_iPort, 0)
            Else
                Return False
            End If
        End Function


        ''' <summary>
        ''' Fills the buffer from index 0 up to its full length. It returns the byte count, 0 when
        ''' the peer has closed gracefully, and -1 for any exception, including the 5 second receive
        ''' timeout and a Nothing socket. Unlike WriteBytes, it leaves the socket open on error.
        ''' </summary>
        Public Function ReadBytes(ByRef arrRecieveByteBuffer() As Byte) As Integer

            Dim iHowMany As Integer = 0
            Try
                iHowMany = m_objSocket.Receive(arrRecieveByteBuffer, 0, arrRecieveByteBuffer.Length, SocketFlags.None)
            Catch ex As Exception
                iHowMany = -1
            End Try

            Return iHowMany
        End Function


        Public Function WriteBytes(ByVal arrData() As Byte) As Boolean
            '! allways returns false as connection gets closed if ANY error occurs.

            Dim iLenSent As Integer = 0

            ' With no socket, iLenSent stays 0, so the result is False unless arrData is empty.
            If m_objSocket IsNot Nothing Then
                Try
                    iLenSent = m_objSocket.Send(arrData, 0, arrData.Length, SocketFlags.None)
                Catch ex As Exception
                    iLenSent = -1
                End Try
            End If

            ' On an exception the socket is closed and the function ends without a Return, which
            ' yields the Boolean default False. A partial send returns False but keeps the
            ' connection.
            If iLenSent = -1 Then
                Close()
            ElseIf iLenSent = arrData.Length Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' The 5000 ms timeouts make a blocked Send or Receive fail after 5 seconds instead of
        ''' waiting forever. Errors are swallowed, so Connect still reports success if an option is
        ''' refused.
        ''' </summary>
        Private Sub SetSocketOptions(ByRef objSocket As Socket)
            Try
                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, m_lRecieveBuffLen)

                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 5000)
                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 5000)

                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, m_lRecieveBuffLen)

            Catch ex As Exception

            End Try
        End Sub

        Function Connect(ByVal szIP As String, ByVal iPort As Integer, ByVal iTimeOutSeconds As Integer) As Boolean

            m_szConnectError = String.Empty

            ' Any value below 1, including the 0 passed by ReConnect, becomes 4 seconds.
            If iTimeOutSeconds < 1 Then
                iTimeOutSeconds = 4
            End If

            ' Stored before the address checks, so even a rejected call changes the port that
            ' ReConnect will use.
            m_iPort = iPort

            If szIP Is Nothing Then
                Return False
            End If

            If szIP.Length = 0 Then
                Return False
            End If

            ' Closing first keeps the one-socket rule and drops any previous connection before a
            ' new one is made.
            If m_objSocket IsNot Nothing Then
                Close()
            End If

            Try
                m_objSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Catch ex As Exception
                m_szConnectError = "Failed To Create Socket: " & ex.Message
                m_objSocket = Nothing
            End Try


            If m_objSocket IsNot Nothing Then
                ' Success is judged afterwards from this class's Connected property rather than
                ' from a return value, and the helper's ErrorMsg is copied only when that check
                ' fails.
                Dim objConnect As New cTCPTimeoutConnect(m_objSocket, iTimeOutSeconds, szIP, iPort)
                objConnect.Connect()

                If Connected = True Then
                    SetSocketOptions(m_objSocket)
                    m_szConnectedIP = szIP
                    Return True
                End If
                m_szConnectError = objConnect.ErrorMsg
            End If

            ' Reached when the socket could not be created or did not connect. Close releases the
            ' socket and leaves m_objSocket as Nothing, while ConnectError keeps the reason.
            Close()

            Return False
        End Function


        ''' <summary>
        ''' Bytes ready to read without blocking. 0 is returned both when nothing is waiting and
        ''' when there is no socket or the query throws, so 0 alone does not mean the link is up.
        ''' </summary>
        ReadOnly Property Available() As Integer

            Get

                Dim iAvailable As Integer

                iAvailable = 0
                If m_objSocket IsNot Nothing Then
                    Try
                        iAvailable = m_objSocket.Available
                    Catch ex As Exception
                        iAvailable = 0
                    End Try
                End If

                Return iAvailable

            End Get

        End Property

        ''' <summary>
        ''' Socket.Connected reflects the state at the socket's last send or receive, so a peer that
        ''' dropped silently can still read True here until the next I/O.
        ''' </summary>
        ReadOnly Property Connected() As Boolean

            Get

                Dim bConnected As Boolean

                bConnected = False
                If m_objSocket IsNot Nothing Then
                    Try
                        bConnected = m_objSocket.Connected
                    Catch ex As Exception
                        bConnected = False
                    End Try
                End If

                Connected = bConnected

            End Get

        End Property

        ''' <summary>
        ''' Shutdown is attempted only while connected, but the socket is always closed and set to
        ''' Nothing. A second call therefore does nothing, and every exception is swallowed.
        ''' </summary>
        Public Sub Close()
            If m_objSocket IsNot Nothing Then
                If Connected = True Then
                    Try
                        m_objSocket.Shutdown(SocketShutdown.Both)
                    Catch ex As Exception

                    End Try
                End If
                Try
                    '! make sure we close socket anyway
                    m_objSocket.Close()
                Catch ex As Exception

                End Try
                m_objSocket = Nothing
            End If
        End Sub


        Public Sub New()
            m_objSocket = Nothing
            m_lRecieveBuffLen = 60000
            m_szConnectedIP = String.Empty
            m_szConnectError = String.Empty
        End Sub
    End Class

    Public Class cStoreTrackResult
        Public Enum eNumErrorCodes
            ''' <summary>
            ''' eError is the enum's zero value, but New sets eOK, so a failure must be set
            ''' explicitly.
            ''' </summary>
            eError
            eOK
            eTrackChangedSinceLastStore
        End Enum

        Public m_eErrorCode As eNumErrorCodes
        Public m_szError As String
        Public m_lLongData As Long
        Public m_bAutoRetry As Boolean

        Sub New()
            m_eErrorCode = eNumErrorCodes.eOK
            m_szError = String.Empty
            m_lLongData = 0
        End Sub
    End Class

    Public Class cCashDecRequiredResult
        Public m_eCommsStatus As cTCPDataBuffer2.enumStatusTypes
        Public m_dSalesTotal As Double
        Public m_dCashDecTotal As Double
        Public m_bCashDecRequired As Boolean
        Public m_objEcrRec As cECRRec
    End Class

    Public Class cWasteageTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords As cWastageBookHead.cWastageBookHeadRec()
    End Class

    Public Class cWaitingListTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords As cWaitingList.cWaitingListRec()
    End Class

    Public Class cPlayLinkCheckinRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_eStatus As cPlayLinkBookingsHead.eStatus
        Public m_arrRecords As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec()
    End Class

    Public Class cKioskOrdersTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords As cKioskOrders.cKioskOrdersRec()
    End Class

    Public Class cRoomInfoResult
        Public ReadOnly Property DataString() As String
            Get
                Dim szData As String = String.Empty
                ' For room "12", booking 345, no error text and 2 guests, this gives H, 12, 345,
                ' an empty field, 2 and False joined by vbStxChar and ended by vbLf, followed by
                ' each guest's SendString. Booleans concatenate as True or False, which CBool in
                ' DecodePacket reads back.
                szData = szData & "H" & vbStxChar & m_szRoomNo & vbStxChar & m_lBookingNo & vbStxChar & m_szErrorDesc & vbStxChar & Me.GuestCount & vbStxChar & m_bError & vbLf

                If m_arrGuestInfo IsNot Nothing Then
                    For Each guest As cExternalDeviceRoomComms.cRoomResult.cRoomGuest In m_arrGuestInfo
                        szData &= guest.SendString()
                    Next
                End If
                Return szData
            End Get
        End Property

        ''' <summary>
        ''' Splits on vbLf and skips lines of one character or fewer. The first character, in either
        ''' case, picks a header (H) or guest (D) line. Guests are appended to any already held, not
        ''' replaced, so decoding twice into one object doubles them.
        ''' </summary>
        Public Sub DecodePacket(ByVal szData As String)
            Const FLD_TYPE = 1
            Const FLD_TYPE_HEADER = "H"
            Const FLD_TYPE_DETAIL = "D"
            Const FLD_HEADER_ID = 0
            Const FLD_ROOM_NUMBER = 1
            Const FLD_BOOKING_NO = 2
            Const FLD_ERROR_DESC = 3
            Const FLD_ERROR = 5

            Dim objGuestInfo As cExternalDeviceRoomComms.cRoomResult.cRoomGuest
            Dim arrData() As String
            arrData = szData.Split(vbLf)
            Dim szField As String = String.Empty
            Dim szHdr As String
            Dim arrElements() As String
            For Each vData As String In arrData
                If vData IsNot Nothing Then
                    If vData.Length > 1 Then
                        szHdr = Mid(vData, FLD_TYPE, 1).ToUpper


                        Select Case szHdr
                            Case FLD_TYPE_HEADER
                                arrElements = vData.Split(vbStxChar)
                                ' Index 0 is the H tag itself, and index 4 (the guest count
                                ' written by DataString) is ignored because GuestCount comes from
                                ' the guests actually added. CLng and CBool throw on text they
                                ' cannot convert, and the exception leaves the method.
                                For x As Integer = 0 To arrElements.Length - 1
                                    szField = arrElements(x)
                                    Select Case x
                                        Case FLD_HEADER_ID
                                        Case FLD_ROOM_NUMBER
                                            m_szRoomNo = szField
                                        Case FLD_BOOKING_NO
                                            m_lBookingNo = CLng(szField)
                                        Case FLD_ERROR_DESC
                                            m_szErrorDesc = szField
                                        Case FLD_ERROR
                                            m_bError = CBool(szField)
                                    End Select
                                Next

                            Case FLD_TYPE_DETAIL
                                objGuestInfo = New cExternalDeviceRoomComms.cRoomResult.cRoomGuest
                                ' The whole line, tag included, goes to DecodeSendString, which
                                ' reads the guest fields.
                                objGuestInfo.DecodeSendString(vData)
                                AddGuest(objGuestInfo)
                        End Select
                    End If
                End If
            Next

        End Sub
        Public m_szRoomNo As String = String.Empty 'Room #
        Public m_lBookingNo As Long 'Booking #
        Public m_arrGuestInfo As cExternalDeviceRoomComms.cRoomResult.cRoomGuest()
        Public m_szErrorDesc As String = String.Empty
        Public m_bError As Boolean = False
        ''' <summary>
        ''' Grows the array by one slot per call. The first call creates an array of length 1. With
        ''' 2 guests, iIndex becomes 2 and ReDim Preserve raises the upper bound to 2, giving length
        ''' 3 with the new guest at index 2. Each call copies the whole array.
        ''' </summary>
        Public Sub AddGuest(ByVal objGuest As cExternalDeviceRoomComms.cRoomResult.cRoomGuest)
            Dim iIndex As Integer = 0
            If m_arrGuestInfo Is Nothing Then
                m_arrGuestInfo = New cExternalDeviceRoomComms.cRoomResult.cRoomGuest(iIndex) {}
            Else
                iIndex = m_arrGuestInfo.Length
                ReDim Preserve m_arrGuestInfo(iIndex)
            End If

            m_arrGuestInfo(iIndex) = objGuest
        End Sub
        ''' <summary>
        ''' Returns 0 rather than failing when no guest has been added.
        ''' </summary>
        Public ReadOnly Property GuestCount() As Integer
            Get
                If m_arrGuestInfo Is Nothing Then
                    Return 0
                Else
                    Return m_arrGuestInfo.Length
                End If
            End Get
        End Property
    End Class

    Public Class cUpdateKioskOrderResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_iTerminalNo As Integer
    End Class

    Public Class cRemoveWaitingListResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer

        Public m_bDeleted As Boolean
        Public m_arrRecords As cTCPClient2.cRemoveWaitingListResult()

    End Class

    Public Class cGetRandomCodesResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_arrCodes As String()

    End Class

    Public Class cUpdatePlayLinkRecordResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
    End Class

    Public Class cGetTracksResult
        Public m_bError As Boolean
        Public m_szError As String
        ''' <summary>
        ''' Starts as Nothing, unlike cGetReceiptsListResult, whose collections exist from
        ''' construction.
        ''' </summary>
        Public m_CollTracks As Collection = Nothing
    End Class

    Public Class cGetReceiptsListResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        ''' <summary>
        ''' Created with the object together with m_arrGotKeys, so neither is Nothing unless
        ''' reassigned.
        ''' </summary>
        Public m_arrResults As Collection = New Collection

        Public m_arrGotKeys As Hashtable = New Hashtable
    End Class

    Public Class cChangeTransactionGUIDResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_bLocal As Boolean
        Public m_bCancel As Boolean
    End Class

    Public Class cGetTrackForBillPrintResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_objTrans As cTransaction
        Public m_lBytesExpected As Long
    End Class

    Public Class cGetKioskTransactionResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_objTransaction As cTransaction
    End Class

    Partial Public Class cPostToRoomResult
#Region "DataString"

        Public ReadOnly Property DataString() As String
            Get
                ' For no error, an empty description and reference R1, this gives False, an empty
                ' field and R1 joined by vbStxChar, the order DecodePacket expects.
                Return m_bError & vbStxChar _
                        & m_szErrorDesc & vbStxChar _
                        & m_szReference
            End Get
        End Property

        'Populate the object using the data string.
        Public Sub DecodePacket(ByVal szData As String)
            ' These indexes follow DataString's field order. Fields past index 2 are ignored, and
            ' a shorter string leaves the later members unchanged.
            Const FLD_ERROR = 0
            Const FLD_ERROR_DESC = 1
            Const FLD_REFERENCE = 2

            Dim arrData() As String
            Dim szField As String

            arrData = szData.Split(vbStxChar)
            For iIndex As Integer = 0 To arrData.Length - 1
                szField = arrData(iIndex)
                Select Case iIndex
                    Case FLD_ERROR
                        m_bError = cUtilities.StringToBool(szField)
                    Case FLD_ERROR_DESC
                        m_szErrorDesc = cUtilities.StringtoString(szField)
                    Case FLD_REFERENCE
                        m_szReference = cUtilities.StringtoString(szField)
                End Select
            Next

        End Sub

#End Region


    End Class


End Class
