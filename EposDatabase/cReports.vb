Imports System.Data
Imports System.Globalization
Imports System.IO

''' <summary>
''' Rows sent between tills as text: one row a line (LF), its fields split by ASCII.US, numbers and
''' dates in the invariant culture.
''' </summary>
Friend Module modReplyRows
    Friend Function RowsToReply(ByVal objRows As DataTable) As String
        Dim sb As New Text.StringBuilder
        For Each objRow As DataRow In objRows.Rows
            sb.Append(String.Join(ASCII.US, objRow.ItemArray.Select(Function(o) Convert.ToString(o, CultureInfo.InvariantCulture))) & vbLf)
        Next
        Return sb.ToString()
    End Function

    Friend Function ReplyDate(ByVal szField As String) As Date
        Return Convert.ToDateTime(szField, CultureInfo.InvariantCulture)
    End Function
End Module

''' <summary>The electronic journal: manual entries, one a line, in Journal/yyyyMMdd.jnl under the app folder.</summary>
Public Class cJournalFile

    Private Shared ReadOnly m_objLock As New Object

    ''' <summary>
    ''' Appends "time,till,entry type,text" to today's journal file; False when it cannot be written.
    ''' A manual entry keeps none of the later arguments (obj5 to n12).
    ''' </summary>
    Public Shared Function AddJournalEntry(ByVal szAppPath As String, ByVal szText As String, ByVal eType As cTransaction.eManualJournalTypes, ByVal objEcr As cECRRec, ByVal obj5 As Object, ByVal obj6 As Object, ByVal b7 As Boolean, ByVal n8 As Integer, ByVal n9 As Integer, ByVal obj10 As Object, ByVal n11 As Integer, ByVal n12 As Integer) As Boolean
        Dim szFolder As String = Path.Combine(szAppPath, "Journal")
        Dim iEcrNo As Integer = If(objEcr Is Nothing, 0, objEcr.EcrNo)
        SyncLock m_objLock
            cUtilities.CreateFolder(szFolder)
            Dim sw As StreamWriter = cUtilities.OpenStreamWriter(Path.Combine(szFolder, Date.Now.ToString("yyyyMMdd") & ".jnl"), True, True)
            If sw Is Nothing Then Return False
            sw.WriteLine(Date.Now.ToString("dd/MM/yyyy HH:mm:ss") & "," & iEcrNo & "," & eType.ToString() & "," & szText)
            cUtilities.CloseStreamWriter(sw)
        End SyncLock
        Return True
    End Function
End Class

''' <summary>
''' The ReportTotals table: this till's running report totals, a row per report line and business
''' date, kept until the report is cleared.
''' </summary>
Public Class cReportTotals
    Inherits cRecordset

    ''' <summary>Report numbers, sent as numbers (report "R01" is 1).</summary>
    Public Enum eNumReports
        None = 0
        Financial = 1
        CashDeclaration = 2
    End Enum

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "ReportTotals"
        End Get
    End Property

    ''' <summary>The lines of a report for one business date as rows "description,quantity,value".</summary>
    Public Function ReportLines(ByVal eReport As eNumReports, ByVal dtBusDate As Date) As String
        Return RowsToReply(RunSQL("SELECT Description, Quantity, Value FROM ReportTotals WHERE ReportNo=@p0 AND date(BusDate)=@p1 ORDER BY ID", True, CInt(eReport), dtBusDate.ToString("yyyy-MM-dd")))
    End Function

    ''' <summary>The value of a report over every business date not yet cleared.</summary>
    Public Function ReportTotal(ByVal eReport As eNumReports) As Double
        Return Convert.ToDouble(RunSQL("SELECT TOTAL(Value) FROM ReportTotals WHERE ReportNo=@p0", True, CInt(eReport)).Rows(0)(0))
    End Function

    ''' <summary>Clears a report's lines of every business date.</summary>
    Public Function ClearReport(ByVal eReport As eNumReports) As Boolean
        Try
            RunSQL("DELETE FROM ReportTotals WHERE ReportNo=@p0", False, CInt(eReport))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>The EndOfSession table: the end-of-session markers that tills record on the master.</summary>
Public Class cEndOfSession
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "EndOfSession"
        End Get
    End Property
End Class
