' Stand-in for the hotel property-management system (a server that cannot be had here) behind
' cRoomsInterface and cExternalDeviceRoomComms. Written in full by the hospitality issue.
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
    Public Function GetFlag1(ByVal eFlag As eFlags) As Boolean
        Throw New NotImplementedException("Hotel rooms: cRoomsInterface.GetFlag1")
    End Function
End Class

Public Class cExternalDeviceRoomComms
    Public Class cPostToRoomResult
        Public Class cFolioResult
            Public m_iGuestNo As Integer
            Public m_szDesc As String = String.Empty
            Public m_szItemData As String = String.Empty
        End Class
    End Class
    Public Class cRoomResult
        Public Class cRoomGuest
            Public Function SendString() As String
                Throw New NotImplementedException("Hotel rooms: cRoomGuest.SendString")
            End Function
            Public Sub DecodeSendString(ByVal szLine As String)
                Throw New NotImplementedException("Hotel rooms: cRoomGuest.DecodeSendString")
            End Sub
        End Class
    End Class
End Class
