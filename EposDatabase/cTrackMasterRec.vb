''' <summary>
''' One bill of a track list from the master. DecodeString reads a row of cTrackingMaster.ReplyString
''' (TracksList, OpenTracksList, GetMasterTracksList); DecodeTrackInfoReply reads a row of
''' cTrackingMaster.TrackInfoReply (GetTrackInfo, GetTrackListFromTrackCard, GetBackupTracks).
''' </summary>
Public Class cTrackMasterRec
    Public m_bSentFromMaster As Boolean
    Public m_szFileName As String = String.Empty
    Public m_eTrackType As cTransaction.eTrackType
    Public m_lOffset As Long
    Public m_lBillNo As Long
    Public m_szTrackDesc As String = String.Empty
    Public m_lLocation As Long
    Public m_iOnEcr As Integer
    Public m_dSubTotal As Decimal
    Public m_lItemCount As Long
    Public m_iMasterEcr As Integer
    Public m_lClerkLastUsed As Long
    Public m_lLockedToClerk As Long
    Public m_lCovers As Long
    Public m_bSuspended As Boolean
    Public m_bTraining As Boolean

    ''' <summary>Reads file (GUID), type, number, bill no, description, location, till it is open on, sub total, item count and master till.</summary>
    Public Sub DecodeString(ByVal szRow As String)
        Dim arr() As String = szRow.Split(ASCII.US)
        m_szFileName = arr(0)
        m_eTrackType = CType(cUtilities.StringToInt(arr(1)), cTransaction.eTrackType)
        m_lOffset = cUtilities.StringToLong(arr(2))
        m_lBillNo = cUtilities.StringToLong(arr(3))
        m_szTrackDesc = arr(4)
        m_lLocation = cUtilities.StringToLong(arr(5))
        m_iOnEcr = cUtilities.StringToInt(arr(6))
        m_dSubTotal = CDec(cUtilities.StringToDouble(arr(7)))
        m_lItemCount = cUtilities.StringToLong(arr(8))
        m_iMasterEcr = cUtilities.StringToInt(arr(9))
    End Sub

    ''' <summary>Reads the DecodeString fields, then clerk last used, clerk locked to, covers, suspended and training.</summary>
    Public Sub DecodeTrackInfoReply(ByVal szRow As String)
        DecodeString(szRow)
        Dim arr() As String = szRow.Split(ASCII.US)
        m_lClerkLastUsed = cUtilities.StringToLong(arr(10))
        m_lLockedToClerk = cUtilities.StringToLong(arr(11))
        m_lCovers = cUtilities.StringToLong(arr(12))
        m_bSuspended = cUtilities.StringToBool(arr(13))
        m_bTraining = cUtilities.StringToBool(arr(14))
    End Sub
End Class
