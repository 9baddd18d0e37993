Imports System.Data
Imports System.Globalization

''' <summary>
''' A hospitality table whose records travel one line each: the values of Columns in that order,
''' joined by MSG_FLD_DELIM (the TrackInfoReply of the table's record class). The first column is
''' the record's key.
''' </summary>
Public MustInherit Class cHospitalityTable
    Inherits cRecordset

    ''' <summary>How dates are written in a record's line.</summary>
    Public Const DATE_FORMAT As String = "yyyy-MM-dd HH:mm:ss"

    Protected MustOverride ReadOnly Property Columns() As String()

    ''' <summary>The lines of the rows that szWhere (with its @pN values) picks, joined by LF.</summary>
    Protected Function ReplyLines(ByVal szWhere As String, ByVal ParamArray arrValues() As Object) As String
        Dim arrLines As New List(Of String)
        For Each objRow As DataRow In RunSQL("SELECT " & String.Join(",", Columns) & " FROM " & TableName & " WHERE " & szWhere, True, arrValues).Rows
            arrLines.Add(String.Join(MSG_FLD_DELIM, Array.ConvertAll(objRow.ItemArray, Function(objValue) If(TypeOf objValue Is Date, CDate(objValue).ToString(DATE_FORMAT, CultureInfo.InvariantCulture), Convert.ToString(objValue)))))
        Next
        Return String.Join(vbLf, arrLines)
    End Function

    ''' <summary>
    ''' Writes a record's line over the row with its key; when bAdd, a line whose key no row has is
    ''' added. False when no row was written (GetLastError tells why).
    ''' </summary>
    Public Function SaveLine(ByVal szLine As String, ByVal bAdd As Boolean) As Boolean
        Dim arrValues() As Object = szLine.Split(MSG_FLD_DELIM)
        Dim arrSets As New List(Of String)
        Dim arrParams As New List(Of String)
        For i As Integer = 0 To Columns.Length - 1
            If i > 0 Then arrSets.Add(Columns(i) & "=@p" & i)
            arrParams.Add("@p" & i)
        Next
        Try
            If ChangeRows("UPDATE " & TableName & " SET " & String.Join(",", arrSets) & " WHERE " & Columns(0) & "=@p0", arrValues) > 0 Then Return True
            If bAdd AndAlso ChangeRows("INSERT INTO " & TableName & " (" & String.Join(",", Columns) & ") VALUES (" & String.Join(",", arrParams) & ")", arrValues) > 0 Then Return True
            GetLastError().Description = "Record Not Found"
        Catch ex As Exception
            GetLastError().Description = ex.Message
        End Try
        Return False
    End Function

    ''' <summary>Runs an UPDATE, INSERT or DELETE with @pN values; the number of rows it changed.</summary>
    Protected Shared Function ChangeRows(ByVal szSQL As String, ByVal ParamArray arrValues() As Object) As Long
        Return Convert.ToInt64(RunSQL(szSQL & ";SELECT changes()", True, arrValues).Rows(0)(0))
    End Function

End Class

''' <summary>Table reservations; a table or status of 0 in a list request means any.</summary>
Public Class cReservations
    Inherits cHospitalityTable

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "Reservations"
        End Get
    End Property

    Protected Overrides ReadOnly Property Columns() As String()
        Get
            Return {"ID", "TableNo", "Status", "Name", "Covers", "BookingTime"}
        End Get
    End Property

    Public Function GetList(ByVal lTableNo As Long, ByVal lStatus As Long) As String
        Return ReplyLines("(@p0=0 OR TableNo=@p0) AND (@p1=0 OR Status=@p1) ORDER BY BookingTime", lTableNo, lStatus)
    End Function

    Public Function Delete(ByVal lID As Long) As Boolean
        Return ChangeRows("DELETE FROM Reservations WHERE ID=@p0", lID) > 0
    End Function

    ''' <summary>Removes the reservations of one status from a table.</summary>
    Public Function RemoveType(ByVal lTableNo As Long, ByVal lStatus As Long) As Boolean
        Return ChangeRows("DELETE FROM Reservations WHERE TableNo=@p0 AND Status=@p1", lTableNo, lStatus) > 0
    End Function

End Class

Public Class cReservationRec
    Public Enum eStatus
        None = 0
        Booked = 1
        Seated = 2
    End Enum
    Public m_lDataBaseID As Long
    Public m_lTableNo As Long
    Public m_eStatus As eStatus
    Public m_szName As String = String.Empty
    Public m_iCovers As Integer
    Public m_dtBookingTime As Date

    ''' <summary>The record as one line of a GetReservations reply; DecodeString reads it back.</summary>
    Public ReadOnly Property ReplyString() As String
        Get
            Return String.Join(MSG_FLD_DELIM, {CStr(m_lDataBaseID), CStr(m_lTableNo), CStr(CInt(m_eStatus)), m_szName, CStr(m_iCovers), m_dtBookingTime.ToString(cHospitalityTable.DATE_FORMAT, CultureInfo.InvariantCulture)})
        End Get
    End Property

    Public Sub DecodeString(ByVal szRow As String)
        Dim arrFields() As String = szRow.Split(MSG_FLD_DELIM)
        m_lDataBaseID = cUtilities.StringToLong(arrFields(0))
        m_lTableNo = cUtilities.StringToLong(arrFields(1))
        m_eStatus = CType(cUtilities.StringToInt(arrFields(2)), eStatus)
        m_szName = arrFields(3)
        m_iCovers = cUtilities.StringToInt(arrFields(4))
        Date.TryParse(arrFields(5), CultureInfo.InvariantCulture, DateTimeStyles.None, m_dtBookingTime)
    End Sub
End Class

''' <summary>The waiting list for tables, by area; an entry's SMS status tells whether it was called.</summary>
Public Class cWaitingList
    Inherits cHospitalityTable

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "WaitingList"
        End Get
    End Property

    Protected Overrides ReadOnly Property Columns() As String()
        Get
            Return {"GUID", "AreaNo", "Name", "Covers", "PhoneNo", "SMSStatus", "TimeAdded"}
        End Get
    End Property

    Public Function GetList(ByVal iAreaNo As Integer) As String
        Return ReplyLines("AreaNo=@p0 ORDER BY TimeAdded", iAreaNo)
    End Function

    Public Function Remove(ByVal szGUID As String) As Boolean
        Return ChangeRows("DELETE FROM WaitingList WHERE GUID=@p0", szGUID) > 0
    End Function

    Public Function SetSMSStatus(ByVal szGUID As String, ByVal lStatus As Long) As Boolean
        Return ChangeRows("UPDATE WaitingList SET SMSStatus=@p1 WHERE GUID=@p0", szGUID, lStatus) > 0
    End Function

    Public Class cWaitingListRec
        Public Enum eSMSStatus
            None = 0
            Sent = 1
        End Enum
        Public m_szGUID As String = String.Empty
        Public m_iAreaNo As Integer
        Public m_szName As String = String.Empty
        Public m_iCovers As Integer
        Public m_szPhoneNo As String = String.Empty
        Public m_eSMSStatus As eSMSStatus
        Public m_dtTimeAdded As Date

        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return String.Join(MSG_FLD_DELIM, {m_szGUID, CStr(m_iAreaNo), m_szName, CStr(m_iCovers), m_szPhoneNo, CStr(CInt(m_eSMSStatus)), m_dtTimeAdded.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)})
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Dim arrFields() As String = szRow.Split(MSG_FLD_DELIM)
            m_szGUID = arrFields(0)
            m_iAreaNo = cUtilities.StringToInt(arrFields(1))
            m_szName = arrFields(2)
            m_iCovers = cUtilities.StringToInt(arrFields(3))
            m_szPhoneNo = arrFields(4)
            m_eSMSStatus = CType(cUtilities.StringToInt(arrFields(5)), eSMSStatus)
            Date.TryParse(arrFields(6), CultureInfo.InvariantCulture, DateTimeStyles.None, m_dtTimeAdded)
        End Sub
    End Class
End Class

''' <summary>Orders placed at a kiosk, for the tills to take on.</summary>
Public Class cKioskOrders
    Inherits cHospitalityTable

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "KioskOrders"
        End Get
    End Property

    Protected Overrides ReadOnly Property Columns() As String()
        Get
            Return {"KioskOrderRef", "KioskID", "Status", "OrderTime"}
        End Get
    End Property

    Public Function GetList() As String
        Return ReplyLines("1=1 ORDER BY OrderTime")
    End Function

    Public Class cKioskOrdersRec
        Public m_szKioskOrderRef As String = String.Empty
        Public m_szKioskID As String = String.Empty
        Public m_iStatus As Integer
        Public m_dtOrderTime As Date

        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return String.Join(MSG_FLD_DELIM, {m_szKioskOrderRef, m_szKioskID, CStr(m_iStatus), m_dtOrderTime.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)})
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Dim arrFields() As String = szRow.Split(MSG_FLD_DELIM)
            m_szKioskOrderRef = arrFields(0)
            m_szKioskID = arrFields(1)
            m_iStatus = cUtilities.StringToInt(arrFields(2))
            Date.TryParse(arrFields(3), CultureInfo.InvariantCulture, DateTimeStyles.None, m_dtOrderTime)
        End Sub
    End Class
End Class

''' <summary>Bookings of the PlayLink activity-booking system and their check-ins; a status of 0 in a list request means any.</summary>
Public Class cPlayLinkBookingsHead
    Inherits cHospitalityTable

    Public Enum eStatus
        None = 0
        Booked = 1
        CheckedIn = 2
    End Enum

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "PlayLinkBookingsHead"
        End Get
    End Property

    Protected Overrides ReadOnly Property Columns() As String()
        Get
            Return {"BookingRef", "Name", "Guests", "Status", "CheckInTime"}
        End Get
    End Property

    Public Function GetList(ByVal lStatus As Long) As String
        Return ReplyLines("(@p0=0 OR Status=@p0) ORDER BY CheckInTime", lStatus)
    End Function

    Public Class cPlayLinkBookingsHeadRec
        Public m_szBookingRef As String = String.Empty
        Public m_szName As String = String.Empty
        Public m_iGuests As Integer
        Public m_eStatus As eStatus
        Public m_dtCheckInTime As Date
        ''' <summary>The till the booking was read from; not sent.</summary>
        Public m_objOnEcr As cECRRec

        Public ReadOnly Property SendString() As String
            Get
                Return String.Join(MSG_FLD_DELIM, {m_szBookingRef, m_szName, CStr(m_iGuests), CStr(CInt(m_eStatus)), m_dtCheckInTime.ToString(DATE_FORMAT, CultureInfo.InvariantCulture)})
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Dim arrFields() As String = szRow.Split(MSG_FLD_DELIM)
            m_szBookingRef = arrFields(0)
            m_szName = arrFields(1)
            m_iGuests = cUtilities.StringToInt(arrFields(2))
            m_eStatus = CType(cUtilities.StringToInt(arrFields(3)), eStatus)
            Date.TryParse(arrFields(4), CultureInfo.InvariantCulture, DateTimeStyles.None, m_dtCheckInTime)
        End Sub
    End Class
End Class

''' <summary>The lines of the orders from the Steltronic bowling system.</summary>
Public Class cSteltronicOrdersDet
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "SteltronicOrdersDet"
        End Get
    End Property

    Public Class cSteltronicOrdersDetRec
        Public Enum eLineType
            All = 0
            Game = 1
        End Enum
    End Class
End Class

''' <summary>
''' The orders from the Steltronic bowling system, by table offset (lane); 0 or an empty order
''' number in a list request means any, a line type keeps the orders with such a line.
''' </summary>
Public Class cSteltronicOrdersHead
    Inherits cHospitalityTable

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "SteltronicOrdersHead"
        End Get
    End Property

    Protected Overrides ReadOnly Property Columns() As String()
        Get
            Return {"OrderNo", "Offset", "StatusCode", "OrderTime"}
        End Get
    End Property

    Public Function GetList(ByVal lOffset As Long, ByVal lLineType As Long, ByVal lStatusCode As Long, ByVal szOrderNo As String) As String
        Return ReplyLines("(@p0=0 OR Offset=@p0) AND (@p1=0 OR OrderNo IN (SELECT OrderNo FROM SteltronicOrdersDet WHERE LineType=@p1)) AND (@p2=0 OR StatusCode=@p2) AND (@p3='' OR OrderNo=@p3) ORDER BY OrderTime", lOffset, lLineType, lStatusCode, szOrderNo)
    End Function

    Public Class cSteltronicOrdersHeadRec
        Public Enum eStatusCode
            All = 0
            Open = 1
            Paid = 2
        End Enum
        Public m_szOrderNo As String = String.Empty
        Public m_lOffset As Long
        Public m_eStatusCode As eStatusCode
        Public m_dtOrderTime As Date

        Public Sub DecodeTrackInfoReply(ByVal szRow As String)
            Dim arrFields() As String = szRow.Split(MSG_FLD_DELIM)
            m_szOrderNo = arrFields(0)
            m_lOffset = cUtilities.StringToLong(arrFields(1))
            m_eStatusCode = CType(cUtilities.StringToInt(arrFields(2)), eStatusCode)
            Date.TryParse(arrFields(3), CultureInfo.InvariantCulture, DateTimeStyles.None, m_dtOrderTime)
        End Sub
    End Class
End Class

''' <summary>A charge to post to a hotel room (to one guest's folio, or 0 to let the hotel ask).</summary>
Public Class cPostToRoomData
    Public m_szRoomNo As String = String.Empty
    Public m_iGuestNo As Integer
    Public m_dAmount As Decimal

    ''' <summary>The charge as the PostRoomInfo job sends it; DecodeDataString reads it back.</summary>
    Public ReadOnly Property DataString() As String
        Get
            Return m_szRoomNo & ASCII.US & m_iGuestNo & ASCII.US & m_dAmount.ToString(CultureInfo.InvariantCulture)
        End Get
    End Property

    Public Sub DecodeDataString(ByVal szData As String)
        Dim arrFields() As String = szData.Split(ASCII.US)
        m_szRoomNo = arrFields(0)
        m_iGuestNo = cUtilities.StringToInt(arrFields(1))
        Decimal.TryParse(arrFields(2), NumberStyles.Any, CultureInfo.InvariantCulture, m_dAmount)
    End Sub
End Class
