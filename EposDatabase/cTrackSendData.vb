''' <summary>
''' Header that goes before a bill stored on the master (SendTrackToMaster, UpdateTrackInfo,
''' StoreTrackAfterUpdate, MakeTrackNextTableOrTab): which bill, its state, the bytes of its .Bin
''' that follow and which locks the master lets go. SendString and DecodeString are its wire form.
''' </summary>
Public Class cTrackSendData
    Public BillNo As Long
    Public BillRelease As Boolean
    Public ClerkToRelease As Long
    Public CourseStatus As Integer
    Public CurrentClerk As Long
    Public FileSize As Long
    Public FirstClerkSoldItem As Long
    Public LastEcrStored As Integer
    Public LocalTrack As Boolean
    Public Location As Long
    Public Offset As Long
    Public ReleaseTrackLock As Boolean
    Public SuspendedSale As Boolean
    Public TrackName As String = String.Empty
    Public TrackType As cTransaction.eTrackType
    Public Training As Boolean
    Public TransactionGUID As String = String.Empty

    ''' <summary>Copies which bill it is and its state from the transaction.</summary>
    Public Sub InitFromTrans(ByVal objTrans As cTransaction)
        TransactionGUID = objTrans.TransactionGUID
        TrackType = objTrans.TrackType
        Offset = objTrans.Offset
        BillNo = objTrans.BillNo
        TrackName = objTrans.TrackName
        Location = objTrans.Location
        SuspendedSale = objTrans.SuspendedSale
        Training = objTrans.TrainingTrack
        FirstClerkSoldItem = objTrans.FirstClerkSoldItem
    End Sub

    ''' <summary>The fields in a fixed order, split by ASCII.US; DecodeString reads them back.</summary>
    Public ReadOnly Property SendString() As String
        Get
            Return String.Join(ASCII.US, New Object() {TransactionGUID, CInt(TrackType), Offset, BillNo, TrackName, Location, SuspendedSale, Training, CurrentClerk, ClerkToRelease, BillRelease, LocalTrack, CourseStatus, FileSize, LastEcrStored, FirstClerkSoldItem, ReleaseTrackLock})
        End Get
    End Property

    ''' <summary>Reads a SendString back; False when fields are missing.</summary>
    Public Function DecodeString(ByVal szData As String) As Boolean
        Dim arr() As String = szData.Split(ASCII.US)
        If arr.Length < 17 Then Return False
        TransactionGUID = arr(0)
        TrackType = CType(cUtilities.StringToInt(arr(1)), cTransaction.eTrackType)
        Offset = cUtilities.StringToLong(arr(2))
        BillNo = cUtilities.StringToLong(arr(3))
        TrackName = arr(4)
        Location = cUtilities.StringToLong(arr(5))
        SuspendedSale = cUtilities.StringToBool(arr(6))
        Training = cUtilities.StringToBool(arr(7))
        CurrentClerk = cUtilities.StringToLong(arr(8))
        ClerkToRelease = cUtilities.StringToLong(arr(9))
        BillRelease = cUtilities.StringToBool(arr(10))
        LocalTrack = cUtilities.StringToBool(arr(11))
        CourseStatus = cUtilities.StringToInt(arr(12))
        FileSize = cUtilities.StringToLong(arr(13))
        LastEcrStored = cUtilities.StringToInt(arr(14))
        FirstClerkSoldItem = cUtilities.StringToLong(arr(15))
        ReleaseTrackLock = cUtilities.StringToBool(arr(16))
        Return True
    End Function

    ''' <summary>Replaces the type InitFromTrans copied (a bill re-filed as a table or tab).</summary>
    Public Sub SetTrackType(ByVal eType As cTransaction.eTrackType)
        TrackType = eType
    End Sub
End Class
