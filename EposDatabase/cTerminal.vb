''' <summary>One till of the network: this till's configuration row or a row of the IRC table.</summary>
Public Class cECRRec

    Public Enum eNumPlatform
        EJV = 0
        eWindows = 1
        IrcBinary = 2
    End Enum

    ''' <summary>
    ''' Each value is a bit position in Flags2, not a mask: Flag2 shifts 1 left by it, so
    ''' DatawatchPriorityHigh (0) tests the lowest bit.
    ''' </summary>
    Public Enum eFlags2
        DatawatchPriorityHigh = 0
    End Enum

    Public EcrNo As Integer
    Public Description As String = String.Empty
    Public IPAddress As String = String.Empty
    Public BroadcastAddress As String = String.Empty
    Public VLan As Integer
    Public IsMaster As Boolean
    Public Platform As eNumPlatform
    Public EcrLocation As Long
    Public LicenceNo As Long
    Public OnLine As Boolean
    Public HostName As String = String.Empty
    Public SendSalesToTerminal As Integer
    ''' <summary>
    ''' Bit set read by Flag2. TCPSendString leaves it out, so InitFromEcrRec copies it separately.
    ''' </summary>
    Public Flags2 As Long
    Public NetWorkInterface As String = String.Empty
    Public MultiAddressesDetected As Boolean
    ''' <summary>
    ''' Sent and read back by TCPSendString and DecodePacket, but InitFromIRCDatabase does not load
    ''' it. Its text form keeps whole seconds only.
    ''' </summary>
    Public LastTableStoredTime As Date

    Public Sub New()
    End Sub

    Public ReadOnly Property PlatFormString() As String
        Get
            Return Platform.ToString()
        End Get
    End Property

    Public ReadOnly Property FormattedDescription() As String
        Get
            ' For example, till 3 described as "Bar" gives "3 - Bar".
            Return EcrNo & " - " & Description
        End Get
    End Property

    Public ReadOnly Property FormattedDescriptionWithIP() As String
        Get
            Return FormattedDescription & " (" & IPAddress & ")"
        End Get
    End Property

    Public Function Flag2(ByVal eFlag As eFlags2) As Boolean
        ' For example, Flags2 = 5 (binary 101) and flag 0 give mask 1, and 5 And 1 = 1, so the
        ' result is True. Flag 1 gives mask 2, and 5 And 2 = 0, so the result is False.
        Return (Flags2 And (1L << CInt(eFlag))) <> 0
    End Function

    ''' <summary>
    ''' The copy passes through the wire form, so it holds what a receiving till would decode, plus
    ''' the three fields that InitFromEcrRec adds.
    ''' </summary>
    Public Function CreateCopy() As cECRRec
        Dim objCopy As New cECRRec
        objCopy.InitFromEcrRec(Me)
        Return objCopy
    End Function

    Public Function EcrMatch(ByVal objOther As cECRRec) As Boolean
        ' Only the till number is compared. A Nothing argument gives False.
        Return objOther IsNot Nothing AndAlso objOther.EcrNo = EcrNo
    End Function

    Public Sub InitFromEcrRec(ByVal objOther As cECRRec)
        ' Round-trips objOther through its own send string. The three lines after it copy the
        ' fields that the wire form does not carry.
        DecodePacket(objOther.TCPSendString().Split(ControlChars.Lf))
        Flags2 = objOther.Flags2
        NetWorkInterface = objOther.NetWorkInterface
        MultiAddressesDetected = objOther.MultiAddressesDetected
    End Sub

    ''' <summary>Loads the fields from the current row of a terminal table (IRC or TerminalConfig).</summary>
    Public Sub InitFromIRCDatabase(ByVal objIRC As cRecordset)
        ' Reads the recordset's current row, so the caller must first position it, for example
        ' with a successful Find. LastTableStoredTime and MultiAddressesDetected keep their
        ' values.
        EcrNo = CInt(objIRC.LongValue("EcrNo"))
        Description = objIRC.StringValue("Description")
        IPAddress = objIRC.StringValue("IPAddress")
        BroadcastAddress = objIRC.StringValue("BroadcastAddress")
        VLan = CInt(objIRC.LongValue("VLan"))
        IsMaster = objIRC.BoolValue("IsMaster")
        Platform = CType(objIRC.LongValue("Platform"), eNumPlatform)
        EcrLocation = objIRC.LongValue("EcrLocation")
        LicenceNo = objIRC.LongValue("LicenceNo")
        OnLine = objIRC.BoolValue("OnLine")
        HostName = objIRC.StringValue("HostName")
        SendSalesToTerminal = CInt(objIRC.LongValue("SendSalesToTerminal"))
        Flags2 = objIRC.LongValue("Flags2")
        NetWorkInterface = objIRC.StringValue("NetWorkInterface")
    End Sub

    ''' <summary>This till as LF-separated fields for the IRC replies; DecodePacket reads it back.</summary>
    Public Function TCPSendString() As String
        ' The 13 fields are in the order that DecodePacket reads them, by index 0 to 12. Adding or
        ' moving a field means changing both methods.
        Return String.Join(vbLf, New String() {CStr(EcrNo), Description, IPAddress, BroadcastAddress, CStr(VLan),
                           CStr(IsMaster), CStr(CInt(Platform)), CStr(EcrLocation), CStr(LicenceNo), CStr(OnLine),
                           HostName, CStr(SendSalesToTerminal), LastTableStoredTime.ToString("yyyy-MM-dd HH:mm:ss")})
    End Function

    Public Sub DecodePacket(ByVal arrData() As String)
        ' Missing or short input returns at once and leaves every field unchanged.
        If arrData Is Nothing OrElse arrData.Length < 13 Then Return
        EcrNo = cUtilities.StringToInt(arrData(0))
        Description = arrData(1)
        IPAddress = arrData(2)
        BroadcastAddress = arrData(3)
        VLan = cUtilities.StringToInt(arrData(4))
        IsMaster = cUtilities.StringToBool(arrData(5))
        Platform = CType(cUtilities.StringToInt(arrData(6)), eNumPlatform)
        EcrLocation = cUtilities.StringToLong(arrData(7))
        LicenceNo = cUtilities.StringToLong(arrData(8))
        OnLine = cUtilities.StringToBool(arrData(9))
        HostName = arrData(10)
        SendSalesToTerminal = cUtilities.StringToInt(arrData(11))
        ' When parsing fails, TryParse sets LastTableStoredTime to Date.MinValue rather than
        ' keeping the old value.
        Date.TryParse(arrData(12), LastTableStoredTime)
    End Sub

End Class

''' <summary>This till's configuration: only ever one row in this table.</summary>
Public Class cTerminalConfig
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TerminalConfig"
        End Get
    End Property

    ''' <summary>
    ''' An empty szWhere opens the whole table. True only when at least one row is current, which
    ''' LoadEcrRec needs.
    ''' </summary>
    Public Function Find(ByVal szWhere As String, ByVal bReadOnly As Boolean) As Boolean
        Dim szSQL As String = "Select * From " & TableName
        If szWhere <> String.Empty Then szSQL &= " Where " & szWhere
        Return Open(szSQL, bReadOnly) AndAlso Not EOF
    End Function

    Public Sub LoadEcrRec(ByVal szAppPath As String, ByRef objEcr As cECRRec)
        ' objEcr is ByRef, so a record created here reaches the caller.
        If objEcr Is Nothing Then objEcr = New cECRRec
        objEcr.InitFromIRCDatabase(Me)
    End Sub

End Class

''' <summary>The IRC table: every till of the network.</summary>
Public Class cIRCFile
    Inherits cRecordset

    Public Const IRC_SENDREC_TIMEOUT_MS As Integer = 5000

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "IRC"
        End Get
    End Property

    Public Function Find() As Boolean
        Return Open("Select * From IRC Order By EcrNo", True)
    End Function

    ''' <summary>The tills of the IRC table keyed by till number; only those on line unless bAll.</summary>
    Private Function ReadCache(ByVal bAll As Boolean) As Hashtable
        ' Rereads the table on every call, with nothing kept between calls. Keys are the Integer
        ' till numbers, so a later row with a repeated EcrNo replaces the earlier one.
        Dim hshEcrs As New Hashtable
        If Find() Then
            Do While Not EOF
                Dim objEcr As New cECRRec
                objEcr.InitFromIRCDatabase(Me)
                If bAll OrElse objEcr.OnLine Then hshEcrs(objEcr.EcrNo) = objEcr
                MoveNext()
            Loop
        End If
        ' Closes the recordset even when Find fails, so an empty table gives an empty Hashtable.
        Close()
        Return hshEcrs
    End Function

    Public Function GetCache(ByVal bRefresh As Boolean) As Hashtable
        ' bRefresh does not change the result. Only tills whose OnLine is set are returned.
        Return ReadCache(False)
    End Function

    Public Function GetAllIRCCache(ByVal bRefresh As Boolean) As Hashtable
        Return ReadCache(True)
    End Function

    Public Function FindCache(ByVal iEcrNo As Integer) As cECRRec
        ' Looks in every till, on line or not. A till number absent from the table gives Nothing.
        Return CType(ReadCache(True)(iEcrNo), cECRRec)
    End Function

    Public Shared Sub TakeOffLine(ByVal objEcr As cECRRec)
        ' Updates both the table row and the passed record, so callers that hold objEcr see it off
        ' line without rereading.
        RunSQL("UPDATE IRC SET OnLine=0 WHERE EcrNo=@p0", False, objEcr.EcrNo)
        objEcr.OnLine = False
    End Sub

End Class
