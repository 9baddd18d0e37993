Imports System.IO

''' <summary>A bill (track): the serialisable transaction kept as TrackMaster/&lt;GUID&gt;.Bin on the master till.</summary>
Public Class cTransaction

    Public Enum eTrackType
        eClerk = 0
        eTable = 1
        eTab = 2
        TrackingNo = 3
        Table = eTable
        Tab = eTab
    End Enum

    Public Enum eManualJournalTypes
        SupervisorLogout = 1
    End Enum

    Public BillNo As Long
    Public CreatedOnMasterTerminal As Integer
    Public FirstClerkSoldItem As Long
    Public Location As Long
    Public Offset As Long
    Public SuspendedSale As Boolean
    Public TrackName As String = String.Empty
    Public TrackType As eTrackType
    Public TrainingTrack As Boolean
    Public TransactionGUID As String = String.Empty

    Public Sub New(ByVal eType As eTrackType, ByVal lOffset As Long, ByVal lClerkNo As Long, ByVal iEcrNo As Integer, ByVal bTraining As Boolean, ByVal iLocation As Integer, ByVal bFlag As Boolean, ByVal iValue As Integer)
        Throw New NotImplementedException("Bills: cTransaction")
    End Sub

    Public Shared Function Deserialize(ByVal szFileName As String, ByVal bFlag As Boolean, Optional ByRef szError As String = "") As cTransaction
        Throw New NotImplementedException("Bills: cTransaction.Deserialize")
    End Function

    Public Function Serialize(ByVal szFileName As String, ByRef szError As String) As Integer
        Throw New NotImplementedException("Bills: cTransaction.Serialize")
    End Function

    Public Function Serialize(ByVal ms As MemoryStream, ByRef szError As String) As Integer
        Throw New NotImplementedException("Bills: cTransaction.Serialize")
    End Function

End Class

''' <summary>The TrackingMaster table: which till holds which bill, locks, bill numbers, backups.</summary>
Public Class cTrackingMaster
    Inherits cRecordset

    Public Class cFindTrackResult
        Public m_bFound As Boolean
    End Class

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TrackingMaster"
        End Get
    End Property

    Public Sub AddBackupTrack(ByVal szTrackFile As String)
        Throw New NotImplementedException("Backup bills: cTrackingMaster.AddBackupTrack")
    End Sub

    Public Sub DeleteBackupTracks(ByVal szAppPath As String)
        Throw New NotImplementedException("Backup bills: cTrackingMaster.DeleteBackupTracks")
    End Sub

    Public Function FindNextPickupForClerkTrack(ByVal bReadOnly As Boolean, ByVal iLocation As Integer, ByVal bSuspended As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal lClerkNo As Long) As cFindTrackResult
        Throw New NotImplementedException("Bills: cTrackingMaster.FindNextPickupForClerkTrack")
    End Function

    Public Function FindTrack(ByVal bReadOnly As Boolean, ByVal iLocation As Integer, ByVal eType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bFlag2 As Boolean, ByVal bSuspended As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal bFlag3 As Boolean) As cFindTrackResult
        Throw New NotImplementedException("Bills: cTrackingMaster.FindTrack")
    End Function

    ''' <summary>The latest value of a date column over the rows that szWhere selects.</summary>
    Public Function MaxTime(ByVal szFieldName As String, ByVal szWhere As String) As Date
        Dim szSQL As String = "SELECT MAX(" & szFieldName & ") FROM TrackingMaster"
        If szWhere <> String.Empty Then szSQL &= " WHERE " & szWhere
        Dim objValue As Object = RunSQL(szSQL, True).Rows(0)(0)
        If objValue Is DBNull.Value Then Return Date.MinValue
        Return Convert.ToDateTime(objValue)
    End Function

    Public Function ReplyString(ByVal iThisEcrNo As Integer) As String
        Throw New NotImplementedException("Bills: cTrackingMaster.ReplyString")
    End Function

    ''' <summary>Counts master (F,F), backup (F,T) and local (T,F) bills.</summary>
    Public Function TrackCount(ByVal bLocal As Boolean, ByVal bBackup As Boolean) As Long
        Return Convert.ToInt64(RunSQL("SELECT COUNT(*) FROM TrackingMaster WHERE LocalTrack=@p0 AND IsBackup=@p1", True, bLocal, bBackup).Rows(0)(0))
    End Function

    Public Function TrackInUse(ByVal iThisEcrNo As Integer, ByVal lNextPickupClerk As Long) As Long
        Throw New NotImplementedException("Bills: cTrackingMaster.TrackInUse")
    End Function

    Public Function TrackLockedToClerk(ByVal lClerkNo As Long, ByVal lLockToClerk As Long) As Long
        Throw New NotImplementedException("Bills: cTrackingMaster.TrackLockedToClerk")
    End Function

    Public Sub UpDateONEcr(ByVal szKioskSessionGUID As String, ByVal iEcrNo As Integer)
        Throw New NotImplementedException("Bills: cTrackingMaster.UpDateONEcr")
    End Sub

End Class

''' <summary>One TrackingMaster row as sent between tills.</summary>
Public Class cTrackMasterRec
    Public m_bSentFromMaster As Boolean
    Public m_szFileName As String = String.Empty

    Public Sub DecodeString(ByVal szRow As String)
        Throw New NotImplementedException("Bills II: cTrackMasterRec.DecodeString")
    End Sub

    Public Sub DecodeTrackInfoReply(ByVal szRow As String)
        Throw New NotImplementedException("Bills II: cTrackMasterRec.DecodeTrackInfoReply")
    End Sub
End Class

''' <summary>Header that goes before a bill stored on the master.</summary>
Public Class cTrackSendData
    Public BillRelease As Boolean
    Public ClerkToRelease As Long
    Public CourseStatus As Integer
    Public CurrentClerk As Long
    Public FileSize As Long
    Public FirstClerkSoldItem As Long
    Public LastEcrStored As Integer
    Public LocalTrack As Boolean
    Public Location As Long
    Public ReleaseTrackLock As Boolean
    Public SuspendedSale As Boolean
    Public Training As Boolean

    Public Sub InitFromTrans(ByVal objTrans As cTransaction)
        Throw New NotImplementedException("Bills: cTrackSendData.InitFromTrans")
    End Sub

    Public ReadOnly Property SendString() As String
        Get
            Throw New NotImplementedException("Bills: cTrackSendData.SendString")
        End Get
    End Property

    Public Sub SetTrackType(ByVal eType As cTransaction.eTrackType)
        Throw New NotImplementedException("Bills: cTrackSendData.SetTrackType")
    End Sub
End Class

''' <summary>The Control table: next bill, order, tab, table and tracking numbers.</summary>
Public Class cControl
    Inherits cRecordset

    Public Enum ControlTypes
        eBill = 1
        DirectOrderNo = 2
        TabOrderNo = 3
        TabSequenceNo = 4
        TableSequenceNo = 5
        TrackingNo = 6
    End Enum

    Public Class cResetVal
        Public m_bRet As Boolean
        Public m_lResetVal As Long
    End Class

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "Control"
        End Get
    End Property

    Public Function NextNumber(ByVal eType As ControlTypes) As Long
        Throw New NotImplementedException("Numbers: cControl.NextNumber")
    End Function

    Public Function NextNumber(ByVal eType As ControlTypes, ByVal lMaxNo As Long) As Long
        Throw New NotImplementedException("Numbers: cControl.NextNumber")
    End Function

    Public Function Reset(ByVal eType As ControlTypes) As cResetVal
        Throw New NotImplementedException("Numbers: cControl.Reset")
    End Function
End Class

''' <summary>Final values of completed EFT transactions.</summary>
Public Class cEFTTransactionsComplete
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "EFTTransactionsComplete"
        End Get
    End Property

    Public Function AddFinal(ByVal szEFTRef As String, ByVal dFinalValue As Decimal) As Boolean
        Throw New NotImplementedException("Bills II: cEFTTransactionsComplete.AddFinal")
    End Function
End Class

Public Class cJournalFile
    Public Shared Function AddJournalEntry(ByVal szAppPath As String, ByVal szText As String, ByVal eType As cTransaction.eManualJournalTypes, ByVal objEcr As cECRRec, ByVal obj5 As Object, ByVal obj6 As Object, ByVal b7 As Boolean, ByVal n8 As Integer, ByVal n9 As Integer, ByVal obj10 As Object, ByVal n11 As Integer, ByVal n12 As Integer) As Boolean
        Throw New NotImplementedException("Reports: cJournalFile.AddJournalEntry")
    End Function
End Class

Public Class cReceiptHistoryRec
    Public m_iGotFromTerminal As Integer
    Public m_lTransPos As Long
    Public m_szTransGUID As String = String.Empty

    Public Sub DecodeString(ByVal szRow As String)
        Throw New NotImplementedException("Receipts: cReceiptHistoryRec.DecodeString")
    End Sub
End Class

Public Class cPluStockRec
    Public Enum eNumCountDownType
        None = 0
    End Enum
End Class

Public Class cReportTotals
    Public Enum eNumReports
        None = 0
    End Enum
End Class

Public Class cClerkRec
    Public ClerkID As Long
    Public EngineerClerk As Boolean
End Class

Public Class cClerkMsgRec
    Public m_lClerkNo As Long
    Public m_szFileName As String = String.Empty
End Class

Public Class cTimeAttendanceRec
    Public m_bCommsError As Boolean

    Public Sub DecodeReplyString(ByVal szReply As String)
        Throw New NotImplementedException("Clerks: cTimeAttendanceRec.DecodeReplyString")
    End Sub
End Class
