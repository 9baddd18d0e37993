''' <summary>The ReceiptHistory table: a row for each receipt filed on the master, its file in Receipts/.</summary>
Public Class cReceiptHistory
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "ReceiptHistory"
        End Get
    End Property

    ''' <summary>
    ''' The receipts that match "dateFrom,dateTo,timeFrom,timeTo,till,clerk,trackType,trackOffset,
    ''' media,adjustedOnly" (GetReceiptsList), as rows that cReceiptHistoryRec.DecodeString reads. An
    ''' empty or unreadable date or time and a number of 0 leave that field out of the search;
    ''' adjustedOnly keeps the receipts with a discount.
    ''' </summary>
    Public Function FindReceipts(ByVal arrFilter() As String) As String
        Dim arrValues(9) As Object
        Dim dt As Date
        For i As Integer = 0 To 3
            arrValues(i) = If(Date.TryParse(arrFilter(i), dt), dt.ToString(If(i < 2, "yyyy-MM-dd", "HH:mm:ss")), String.Empty)
        Next
        For i As Integer = 4 To 8
            arrValues(i) = cUtilities.StringToLong(arrFilter(i))
        Next
        arrValues(9) = cUtilities.StringToBool(arrFilter(9))
        Return RowsToReply(RunSQL("SELECT TerminalNo, ClerkID, TransNo, TransPos, TrackType, TrackOffset, SaleTotal, ReceiptDate, TrackName, TransGUID, MainMediaNo, Discount, FileName FROM ReceiptHistory" &
                                  " WHERE (@p0='' OR date(ReceiptDate)>=@p0) AND (@p1='' OR date(ReceiptDate)<=@p1) AND (@p2='' OR time(ReceiptDate)>=@p2) AND (@p3='' OR time(ReceiptDate)<=@p3)" &
                                  " AND (@p4=0 OR TerminalNo=@p4) AND (@p5=0 OR ClerkID=@p5) AND (@p6=0 OR TrackType=@p6) AND (@p7=0 OR TrackOffset=@p7) AND (@p8=0 OR MainMediaNo=@p8)" &
                                  " AND (@p9=0 OR Discount<>0) ORDER BY ReceiptDate, ID", True, arrValues))
    End Function
End Class

''' <summary>One row of the receipts history as the master sends it.</summary>
Public Class cReceiptHistoryRec
    Public m_iGotFromTerminal As Integer
    Public m_iTerminalNo As Integer
    Public m_lClerkID As Long
    Public m_lTransNo As Long
    Public m_lTransPos As Long
    Public m_eTrackType As cTransaction.eTrackType
    Public m_lTrackOffset As Long
    Public m_dSaleTotal As Double
    Public m_dtDate As Date
    Public m_szTrackName As String = String.Empty
    Public m_szTransGUID As String = String.Empty
    Public m_lMainMediaNo As Long
    Public m_dDiscount As Double
    ''' <summary>The receipt's file name in the master's Receipts folder.</summary>
    Public m_szFileName As String = String.Empty

    ''' <summary>Reads a row of cReceiptHistory.FindReceipts.</summary>
    Public Sub DecodeString(ByVal szRow As String)
        Dim arr() As String = szRow.Split(ASCII.US)
        m_iTerminalNo = cUtilities.StringToInt(arr(0))
        m_lClerkID = cUtilities.StringToLong(arr(1))
        m_lTransNo = cUtilities.StringToLong(arr(2))
        m_lTransPos = cUtilities.StringToLong(arr(3))
        m_eTrackType = cUtilities.StringToInt(arr(4))
        m_lTrackOffset = cUtilities.StringToLong(arr(5))
        m_dSaleTotal = cUtilities.StringToDouble(arr(6))
        m_dtDate = ReplyDate(arr(7))
        m_szTrackName = arr(8)
        m_szTransGUID = arr(9)
        m_lMainMediaNo = cUtilities.StringToLong(arr(10))
        m_dDiscount = cUtilities.StringToDouble(arr(11))
        m_szFileName = arr(12)
    End Sub
End Class
