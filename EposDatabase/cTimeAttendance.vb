Imports System.Globalization

''' <summary>
''' The TimeAttendance table on the master: one row per clerk logon, closed by its logoff time.
''' The TA jobs answer rows as "loggedOn,ID,clerk,job,logon,logoff,error" (see ReplyString).
''' </summary>
Public Class cTimeAttendance
    Inherits cRecordset

    Public Const TIME_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TimeAttendance"
        End Get
    End Property

    ''' <summary>Positions on the clerk's latest row; False when the clerk has none.</summary>
    Public Function FindLast(ByVal lClerkID As Long) As Boolean
        Return OpenWith("SELECT * FROM TimeAttendance WHERE ClerkID=@p0 ORDER BY ID DESC LIMIT 1", lClerkID) AndAlso Not EOF
    End Function

    Public Function FindByID(ByVal lID As Long) As Boolean
        Return OpenWith("SELECT * FROM TimeAttendance WHERE ID=@p0", lID) AndAlso Not EOF
    End Function

    ''' <summary>The current row is a logon not yet logged off, made less than dHoursTolerance hours before dtNow.</summary>
    Public Function IsLoggedOn(ByVal dtNow As Date, ByVal dHoursTolerance As Double) As Boolean
        Return Not EOF AndAlso Fields("LogoffTime") Is Nothing AndAlso DateValue("LogonTime").AddHours(dHoursTolerance) > dtNow
    End Function

    ''' <summary>Adds a logon row and positions on it.</summary>
    Public Function Logon(ByVal lClerkID As Long, ByVal lJobNo As Long, ByVal dtLogon As Date) As Boolean
        AddNew()
        Fields("ClerkID") = lClerkID
        Fields("JobNo") = lJobNo
        Fields("LogonTime") = dtLogon
        Return Update() AndAlso FindLast(lClerkID)
    End Function

    ''' <summary>Closes the current row.</summary>
    Public Function Logoff(ByVal dtLogoff As Date) As Boolean
        Edit()
        Fields("LogoffTime") = dtLogoff
        Return Update()
    End Function

    ''' <summary>Every row, one a line, oldest first; an open row counts as logged on.</summary>
    Public Function ListReply() As String
        Dim sb As New System.Text.StringBuilder
        If OpenWith("SELECT * FROM TimeAttendance ORDER BY ID") Then
            Do While Not EOF
                sb.Append(ReplyString(Fields("LogoffTime") Is Nothing, 0, String.Empty) & vbLf)
                MoveNext()
            Loop
        End If
        Close()
        Return sb.ToString
    End Function

    ''' <summary>The current row as a reply; with no current row ID is 0 and the clerk is lClerkID.</summary>
    Public Function ReplyString(ByVal bLoggedOn As Boolean, ByVal lClerkID As Long, ByVal szError As String) As String
        If Not EOF Then lClerkID = LongValue("ClerkID")
        Return cUtilities.BoolToNumber(bLoggedOn) & "," & LongValue("ID") & "," & lClerkID & "," & LongValue("JobNo") & "," & TimeString("LogonTime") & "," & TimeString("LogoffTime") & "," & szError
    End Function

    Private Function TimeString(ByVal szFieldName As String) As String
        If Fields(szFieldName) Is Nothing Then Return String.Empty
        Return DateValue(szFieldName).ToString(TIME_FORMAT, CultureInfo.InvariantCulture)
    End Function

End Class

''' <summary>A time and attendance record as the master answers it (TALogonLogoff, TAStatus, TaLogoffByID, TAList).</summary>
Public Class cTimeAttendanceRec
    ''' <summary>Set by the caller when the job failed at transport level.</summary>
    Public m_bCommsError As Boolean
    Public m_bLoggedOn As Boolean
    Public m_lID As Long
    Public m_lClerkID As Long
    Public m_lJobNo As Long
    Public m_dtLogon As Date
    ''' <summary>Date.MinValue while the clerk is not logged off.</summary>
    Public m_dtLogoff As Date
    ''' <summary>Why the master refused the job, e.g. a logoff of a clerk not logged on; empty when done.</summary>
    Public m_szError As String = String.Empty

    Public Sub DecodeReplyString(ByVal szReply As String)
        Dim arrFields() As String = szReply.Split(New Char() {","c}, 7)
        m_bLoggedOn = (arrFields(0) = "1")
        m_lID = CLng(arrFields(1))
        m_lClerkID = CLng(arrFields(2))
        m_lJobNo = CLng(arrFields(3))
        m_dtLogon = DecodeTime(arrFields(4))
        m_dtLogoff = DecodeTime(arrFields(5))
        m_szError = arrFields(6)
    End Sub

    Private Shared Function DecodeTime(ByVal szTime As String) As Date
        If szTime = String.Empty Then Return Date.MinValue
        Return Date.ParseExact(szTime, cTimeAttendance.TIME_FORMAT, CultureInfo.InvariantCulture)
    End Function
End Class
