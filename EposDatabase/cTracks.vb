Imports System.IO

''' <summary>One TrackingMaster row as sent between tills.</summary>
Public Class cTrackMasterRec
    Public m_bSentFromMaster As Boolean
    Public m_szFileName As String = String.Empty

    ''' <summary>Reads one row of a bills list (cTrackingMaster.ReplyString); so far only the file (GUID).</summary>
    Public Sub DecodeString(ByVal szRow As String)
        m_szFileName = szRow.Split(ASCII.US)(0)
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

Public Class cClerkRec
    Public ClerkID As Long
    Public EngineerClerk As Boolean
End Class

Public Class cClerkMsgRec
    Public m_lClerkNo As Long
    Public m_szFileName As String = String.Empty
End Class
