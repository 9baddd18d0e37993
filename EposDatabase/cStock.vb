''' <summary>The PluStock table: the stock countdown of each PLU kept on this till.</summary>
Public Class cPluStockRec
    Inherits cRecordset

    Public Enum eNumCountDownType
        None = 0
    End Enum

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "PluStock"
        End Get
    End Property

    ''' <summary>
    ''' Writes the stock file that GetPluStock downloads, a row per PLU: "offset,countdown on,no sale
    ''' below zero,quantity,countdown type,last updated". The count of rows, -1 when it cannot be
    ''' written; no file is made for none.
    ''' </summary>
    Public Function WriteStockFile(ByVal szFileName As String) As Integer
        Try
            Dim objRows As Data.DataTable = RunSQL("SELECT PluOffset, EnableCountDown, ProhibitBelowZero, CountDownQty, CountDownType, LastUpdated FROM PluStock ORDER BY PluOffset", True)
            If objRows.Rows.Count > 0 Then IO.File.WriteAllText(szFileName, RowsToReply(objRows), Text.Encoding.Default)
            Return objRows.Rows.Count
        Catch ex As Exception
            Return -1
        End Try
    End Function
End Class

''' <summary>The WastageBookHead table: the wastage booked on this till until it is collected and reset.</summary>
Public Class cWastageBookHead
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "WastageBookHead"
        End Get
    End Property

    ''' <summary>The wastage book (GetWastageBook), a row for each entry as cWastageBookHeadRec reads it.</summary>
    Public Function BookReply() As String
        Return RowsToReply(RunSQL("SELECT ID, WasteDate, ClerkID, Description, ItemCount, TotalValue FROM WastageBookHead ORDER BY ID", True))
    End Function

    ''' <summary>Resets the book (ResetWastage): removes the entries whose IDs szIDS lists, split by commas.</summary>
    Public Function Reset(ByVal szIDS As String) As Boolean
        Try
            For Each szID As String In szIDS.Split(","c)
                RunSQL("DELETE FROM WastageBookHead WHERE ID=@p0", False, cUtilities.StringToLong(szID))
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>One entry of the wastage book.</summary>
    Public Class cWastageBookHeadRec
        Public m_lID As Long
        Public m_dtWasteDate As Date
        Public m_lClerkID As Long
        Public m_szDescription As String = String.Empty
        Public m_lItemCount As Long
        Public m_dTotalValue As Double

        ''' <summary>Reads a row of BookReply.</summary>
        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Dim arr() As String = szRow.Split(ASCII.US)
            m_lID = cUtilities.StringToLong(arr(0))
            m_dtWasteDate = ReplyDate(arr(1))
            m_lClerkID = cUtilities.StringToLong(arr(2))
            m_szDescription = arr(3)
            m_lItemCount = cUtilities.StringToLong(arr(4))
            m_dTotalValue = cUtilities.StringToDouble(arr(5))
        End Sub
    End Class
End Class
