' Stand-in for the till program's report engine, which makes the X and Z reports a till prints and
' files: it writes each report asked for as a heading and that report's lines from ReportTotals, and
' records each report that another till marks complete.
Public Class cReportEngine

    ''' <summary>Every report marked complete, as "till,report", oldest first.</summary>
    Public Shared ReadOnly Completed As New List(Of String)

    ''' <summary>
    ''' Writes the reports in szReports, each ended by Chr(3) and naming its report number (e.g.
    ''' "R01"), for till iEcrNo and a business date into szFileName; False when it cannot be written.
    ''' </summary>
    Public Shared Function MakeReportFile(ByVal szFileName As String, ByVal iEcrNo As Integer, ByVal dtBusDate As Date, ByVal szReports As String) As Boolean
        Dim sb As New Text.StringBuilder
        For Each szReport As String In szReports.Split(ChrW(3))
            If szReport = String.Empty Then Continue For
            sb.Append(szReport & " Till " & iEcrNo & " " & dtBusDate.ToString("dd/MM/yyyy") & vbLf)
            sb.Append(New cReportTotals().ReportLines(CInt(Val(New String(szReport.Where(AddressOf Char.IsDigit).ToArray()))), dtBusDate))
        Next
        Try
            IO.File.WriteAllText(szFileName, sb.ToString(), Text.Encoding.Default)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function CompleteReport(ByVal iEcrNo As Integer, ByVal szReport As String) As Boolean
        SyncLock Completed
            Completed.Add(iEcrNo & "," & szReport)
        End SyncLock
        Return True
    End Function

End Class
