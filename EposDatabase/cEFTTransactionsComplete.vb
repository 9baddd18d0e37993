''' <summary>Final values of completed EFT (card) transactions, one row per EFT reference.</summary>
Public Class cEFTTransactionsComplete
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "EFTTransactionsComplete"
        End Get
    End Property

    ''' <summary>Records the final value of szEFTRef (again, when it is there already) with the time; False on a database error.</summary>
    Public Function AddFinal(ByVal szEFTRef As String, ByVal dFinalValue As Decimal) As Boolean
        If OpenWith("SELECT * FROM EFTTransactionsComplete WHERE EFTRef=@p0", szEFTRef) AndAlso Not EOF Then
            Edit()
        Else
            AddNew()
            Fields("EFTRef") = szEFTRef
        End If
        Fields("FinalValue") = dFinalValue
        Fields("TimeCompleted") = Date.Now
        Return Update()
    End Function
End Class
