Imports System.IO

Public Class cTransItem
    Public Enum eLineTypes
        Sale = 0
    End Enum
    Public LineType As eLineTypes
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
