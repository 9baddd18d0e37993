Public Class cKioskOrders
    Public Class cKioskOrdersRec
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Throw New NotImplementedException("Hospitality: cKioskOrdersRec.TrackInfoReply")
            End Get
        End Property
        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Throw New NotImplementedException("Hospitality: cKioskOrdersRec.DecodeTrackInfoReply")
        End Sub
    End Class
End Class

Public Class cWaitingList
    Public Class cWaitingListRec
        Public Enum eSMSStatus
            None = 0
        End Enum
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Throw New NotImplementedException("Hospitality: cWaitingListRec.TrackInfoReply")
            End Get
        End Property
        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Throw New NotImplementedException("Hospitality: cWaitingListRec.DecodeTrackInfoReply")
        End Sub
    End Class
End Class

Public Class cSteltronicOrdersDet
    Public Class cSteltronicOrdersDetRec
        Public Enum eLineType
            All = 0
        End Enum
    End Class
End Class

Public Class cSteltronicOrdersHead
    Public Class cSteltronicOrdersHeadRec
        Public Enum eStatusCode
            All = 0
        End Enum
        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Throw New NotImplementedException("Hospitality: cSteltronicOrdersHeadRec.DecodeTrackInfoReply")
        End Sub
    End Class
End Class

Public Class cPlayLinkBookingsHead
    Public Enum eStatus
        None = 0
    End Enum
    Public Class cPlayLinkBookingsHeadRec
        Public m_objOnEcr As cECRRec
        Public ReadOnly Property SendString() As String
            Get
                Throw New NotImplementedException("Hospitality: cPlayLinkBookingsHeadRec.SendString")
            End Get
        End Property
        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Throw New NotImplementedException("Hospitality: cPlayLinkBookingsHeadRec.DecodeTrackInfoReply")
        End Sub
    End Class
End Class

Public Class cReservationRec
    Public Enum eStatus
        None = 0
    End Enum
    Public m_lDataBaseID As Long
    Public ReadOnly Property ReplyString() As String
        Get
            Throw New NotImplementedException("Hospitality: cReservationRec.ReplyString")
        End Get
    End Property
    Public Sub DecodeString(ByVal szRow As String)
        Throw New NotImplementedException("Hospitality: cReservationRec.DecodeString")
    End Sub
End Class

Public Class cPostToRoomData
    Public ReadOnly Property DataString() As String
        Get
            Throw New NotImplementedException("Hospitality: cPostToRoomData.DataString")
        End Get
    End Property
End Class

Public Class cImages
    Public Enum eImageType
        BootImage = 0
        KeyboardImage = 1
        Notes = 2
        TablePlan = 3
        ScreenSaver = 4
        RearDisplay = 5
        Logo = 6
        ReceiptImages = 7
        KioskImage = 8
        KioskScreenSaver = 9
        BiometricTemplates = 10
    End Enum
End Class

Public Class cPrinters
    Public Enum eHandShake
        None = 0
        DSR = 1
        CTS = 2
    End Enum
End Class
