Imports System.Data

' Stand-in for the hotel property-management system (a server that cannot be had here) behind
' cRoomsInterface and cExternalDeviceRoomComms: its guests are the rows of the RoomGuests table
' (room, booking, guest number, name) and the charges posted to rooms go to RoomPostings.
Public Class cRoomsInterface
    Public Enum eFlags
        Flag1 = 0
        Flag2 = 1
    End Enum
    Public UserName As String = String.Empty
    Public Password As String = String.Empty
    Public CommsMode As Integer
    Public RoomsSystem As Integer
    Public HandShake As Integer
    Public Parity As Integer
    Public StopBits As Integer
    Public BaudRate As Integer
    Public ComPort As Integer
    Public DataBits As Integer
    Public IPPort As Integer
    Public URL As String = String.Empty
    Public TimeOut As Integer
    Public ProfitCentre As String = String.Empty
    ''' <summary>The interface options, one bit per eFlags value.</summary>
    Public Flags1 As Long

    Public Function GetFlag1(ByVal eFlag As eFlags) As Boolean
        Return (Flags1 And (1L << CInt(eFlag))) <> 0
    End Function
End Class

Public Class cExternalDeviceRoomComms
    Inherits cRecordset

    Public Const ROOM_NOT_FOUND As String = "Room Not Found"

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "RoomGuests"
        End Get
    End Property

    Public Class cPostToRoomResult
        Public m_bError As Boolean
        Public m_szErrorDesc As String = String.Empty
        Public m_szReference As String = String.Empty

        Public Class cFolioResult
            Public m_iGuestNo As Integer
            Public m_szDesc As String = String.Empty
            Public m_szItemData As String = String.Empty
        End Class
    End Class

    Public Class cRoomResult
        Public m_lBookingNo As Long
        Public m_bError As Boolean
        Public m_szErrorDesc As String = String.Empty
        Public m_arrGuests As New List(Of cRoomGuest)

        Public Class cRoomGuest
            Public m_iGuestNo As Integer
            Public m_szName As String = String.Empty

            ''' <summary>The guest as a "D" line of cRoomInfoResult.DataString: D, number, name, ended by LF.</summary>
            Public Function SendString() As String
                Return "D" & vbStxChar & m_iGuestNo & vbStxChar & m_szName & vbLf
            End Function

            Public Sub DecodeSendString(ByVal szLine As String)
                Dim arrFields() As String = szLine.TrimEnd(ControlChars.Lf).Split(vbStxChar)
                m_iGuestNo = cUtilities.StringToInt(arrFields(1))
                m_szName = arrFields(2)
            End Sub
        End Class
    End Class

    ''' <summary>The guests of a room in folio order.</summary>
    Private Shared Function Guests(ByVal szRoomNo As String) As DataRowCollection
        Return RunSQL("SELECT BookingNo, GuestNo, Name FROM RoomGuests WHERE RoomNo=@p0 ORDER BY GuestNo", True, szRoomNo).Rows
    End Function

    Public Function GetRoom(ByVal szRoomNo As String) As cRoomResult
        Dim objResult As New cRoomResult
        For Each objRow As DataRow In Guests(szRoomNo)
            objResult.m_lBookingNo = Convert.ToInt64(objRow("BookingNo"))
            objResult.m_arrGuests.Add(New cRoomResult.cRoomGuest With {.m_iGuestNo = Convert.ToInt32(objRow("GuestNo")), .m_szName = Convert.ToString(objRow("Name"))})
        Next
        If objResult.m_arrGuests.Count = 0 Then
            objResult.m_bError = True
            objResult.m_szErrorDesc = ROOM_NOT_FOUND
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Posts the charge to the guest whose folio (position from 1) it names; its reference is the
    ''' posting's number. A charge without a guest to a room of several guests is refused with the
    ''' folios to choose from: 16-character fields, "?" first, then "F" and each guest's name.
    ''' </summary>
    Public Function PostToRoom(ByVal objCharge As cPostToRoomData) As cPostToRoomResult
        Dim objResult As New cPostToRoomResult
        Dim objGuests As DataRowCollection = Guests(objCharge.m_szRoomNo)
        If objGuests.Count = 0 OrElse objCharge.m_iGuestNo > objGuests.Count Then
            objResult.m_bError = True
            objResult.m_szErrorDesc = ROOM_NOT_FOUND
        ElseIf objGuests.Count > 1 AndAlso objCharge.m_iGuestNo < 1 Then
            objResult.m_bError = True
            objResult.m_szErrorDesc = "?".PadRight(16)
            For Each objRow As DataRow In objGuests
                objResult.m_szErrorDesc &= Left("F" & Convert.ToString(objRow("Name")), 16).PadRight(16)
            Next
        Else
            Dim objGuest As DataRow = objGuests(Math.Max(objCharge.m_iGuestNo, 1) - 1)
            objResult.m_szReference = Convert.ToString(RunSQL("INSERT INTO RoomPostings (RoomNo, GuestNo, Amount) VALUES (@p0, @p1, @p2);SELECT last_insert_rowid()", True, objCharge.m_szRoomNo, objGuest("GuestNo"), objCharge.m_dAmount).Rows(0)(0))
        End If
        Return objResult
    End Function
End Class
