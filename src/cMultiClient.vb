' Sends the same job to many terminals at once and collects the results. Run builds the address
' list, by default hosts .1 to .254 on the local subnet that matches the given till address. It
' starts one cMultiClientSession per distinct address, each connecting on its own thread to port
' 16000 and running the job. It then polls every 300 ms until all sessions finish, the overall
' timeout passes or Abort is called. OnScanStart fires as each session is created, OnScanComplete
' once per finished session, and AllComplete at the end, while Run blocks its caller throughout.
Option Strict On
Option Explicit On

Imports System.Net
Imports System.Threading
Imports EposDatabase.cECRRec

Public Class cMultiClient
  Private m_szAppPath As String
  Private m_objThisEcr As EposDatabase.cECRRec
  Private m_objRes As cTCPDataBuffer2
  Private m_eJobCode As cTCPServer2.IRCJobTypes
  Private m_szData As String
  ''' <summary>
  ''' Set by Abort, typically from another thread; Run checks it after each 300 ms sleep.
  ''' </summary>
  Private m_bAbort As Boolean = False
  Private m_iTimeOut As Integer
  ''' <summary>
  ''' Records only a failure to work out the address range; per-session failures are reported
  ''' through each session's HasError and ErrorMsg.
  ''' </summary>
  Private m_bError As Boolean
  Private m_szError As String


  Public Event OnScanStart(ByVal sender As Object, ByVal e As ScanEventArgs)
  Public Event OnScanComplete(ByVal sender As Object, ByVal e As ScanEventArgs)
  Public Event AllComplete(ByVal sender As Object, ByVal bError As Boolean, ByVal szError As String)

  '================================================================================================
  Public ReadOnly Property ErrorMsg() As String
    '================================================================================================
    Get
      If m_szError Is Nothing Then
        ErrorMsg = String.Empty
      Else
        ErrorMsg = m_szError
      End If
    End Get
  End Property

  '================================================================================================
  Public ReadOnly Property HasError() As Boolean
    '================================================================================================
    Get
      HasError = m_bError
    End Get
  End Property

  Public Sub Abort()
    m_bAbort = True
  End Sub

  '================================================================================================
  Public Sub New(ByVal szAppPath As String,
                 ByVal objThisEcr As EposDatabase.cECRRec,
                 ByVal eJobCode As cTCPServer2.IRCJobTypes,
                 ByVal szData As String,
                 ByVal iTimeOut As Integer)
    '================================================================================================
    m_szAppPath = szAppPath
    m_objThisEcr = objThisEcr
    m_eJobCode = eJobCode
    m_iTimeOut = iTimeOut
    m_szData = szData
    m_bAbort = False
  End Sub

  Public Class ScanEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' The session the event concerns; handlers read its IPAddress, Result, HasError and ErrorMsg.
    ''' </summary>
    Public m_objClient As cMultiClientSession

    '================================================================================================
    Public Sub New(objClient As cMultiClientSession)
      '================================================================================================
      m_objClient = objClient
    End Sub


  End Class

  '===================================================================
  ' All Request Timeout
  '===================================================================
  Public Sub Run(arrIPAddresses As ArrayList, iAllRequestTimeout As Integer, szTillIP As String)
    '===================================================================
    Dim arrStart() As String
    Dim bIPMatch As Boolean
    Dim arrLocals As IPAddress()
    Dim szLocalIP As String
    Dim iPass1 As Integer
    Dim iPass2 As Integer
    Dim arrLocal() As String
    Dim szBestMatch As String = String.Empty

    'OPTIONALLY PASS IP LIST IN or set it here
    If arrIPAddresses Is Nothing Then
      ' A Nothing list is replaced, while an empty list from the caller is filled in place, since
      ' the ArrayList is shared by reference.
      arrIPAddresses = New ArrayList
    End If

    'IF NO IP LIST GIVEN THIS AUTOMATICALLY CREATES ONE 1.2.3 + 254 addresses
    If arrIPAddresses.Count = 0 Then
      ' The first three octets of szTillIP are compared with each local address.
      arrStart = szTillIP.Split(CChar("."))

      ' Resolving this machine's own host name lists its local addresses, which may include IPv6
      ' ones.
      arrLocals = System.Net.Dns.GetHostEntry(Dns.GetHostName()).AddressList

      szLocalIP = ""
      bIPMatch = False

      For iPass1 = 0 To arrLocals.GetUpperBound(0)

        arrLocal = arrLocals(iPass1).ToString.Split(CChar("."))

        ' Only four-part addresses are compared, so IPv6 entries, which do not split into four
        ' parts on '.', take the other branch.
        If arrLocal.Length = 4 Then
          If (arrStart.Length = 4) Then
            If arrStart(0) = arrLocal(0) AndAlso arrStart(1) = arrLocal(1) AndAlso arrStart(2) = arrLocal(2) Then
              bIPMatch = True
            End If
          End If

          If bIPMatch = True Then
            szLocalIP = szLocalIP & arrLocal(0) & "."
            szLocalIP = szLocalIP & arrLocal(1) & "."
            szLocalIP = szLocalIP & arrLocal(2) & "."
            ' Stops at the first matching local address.
            Exit For
          Else
            szBestMatch = szLocalIP
          End If
        Else
          szLocalIP = ""
        End If
      Next

      If bIPMatch = False Then
        szLocalIP = szBestMatch
      End If


      If szLocalIP.Length > 0 Then
        For iPass2 = 1 To 254
          arrIPAddresses.Add(szLocalIP & iPass2.ToString)
        Next
      Else
        ' With no prefix nothing is scanned, and AllComplete reports this error.
        m_bError = True
        m_szError = "Failed To Get Start IP Address"
      End If
    End If


    If m_bError = False Then
      Dim dtDue As DateTime
      Dim hshIPSessions As New Hashtable

      For Each szIPAddress As String In arrIPAddresses
        ' Duplicate addresses are skipped so each address gets one session.
        If hshIPSessions.ContainsKey(szIPAddress) = False Then
          Dim objClient As New cMultiClientSession

          hshIPSessions.Add(szIPAddress, objClient)
          ' Raised before Start so handlers see the session before its thread begins.
          RaiseEvent OnScanStart(Me, New ScanEventArgs(objClient))

          objClient.Start(m_szAppPath, m_objThisEcr, m_eJobCode, m_szData, m_iTimeOut, szIPAddress)
        End If
      Next

      ' The overall deadline starts after every session has been launched; with 30 seconds,
      ' polling ends about 30 seconds later, plus up to one 300 ms sleep.
      dtDue = DateTime.Now.AddSeconds(iAllRequestTimeout)

      ' Holds addresses already reported complete, so OnScanComplete fires once per session even
      ' though each pass re-examines all sessions.
      Dim hshRaisedComplete As New Hashtable

      Do Until DateTime.Now >= dtDue

        Dim bAllDone As Boolean = True

        For Each objIPEntry As DictionaryEntry In hshIPSessions
          Dim objClientSession As cMultiClientSession = CType(objIPEntry.Value, cMultiClientSession)

          If objClientSession.IsComplete = False Then
            bAllDone = False
          Else
            If hshRaisedComplete.Contains(objClientSession.IPAddress) Then

            Else
              hshRaisedComplete.Add(objClientSession.IPAddress, Nothing)
              RaiseEvent OnScanComplete(Me, New ScanEventArgs(objClientSession))
            End If
          End If
        Next

        If bAllDone = True Then
          Exit Do
        End If

        Thread.Sleep(300)

        ' Abort is noticed after the sleep, so Run returns up to about 300 ms after it is called;
        ' sessions still running are not stopped, and their completion is not reported.
        If m_bAbort Then
          Exit Do
        End If
      Loop

    End If


    ' Raised on every path, including a deadline or abort that left sessions unfinished.
    RaiseEvent AllComplete(Me, m_bError, m_szError)

  End Sub

  ''' <summary>
  ''' One job to one address on a thread of its own; the thread is created with the object, so each
  ''' session runs once.
  ''' </summary>
  Public Class cMultiClientSession
    ''' <summary>
    ''' A Thread may only be started once; a second Start throws ThreadStateException.
    ''' </summary>
    Private m_objThread As New Thread(AddressOf DoComms)
    Private m_szAppPath As String
    Private m_objThisEcr As EposDatabase.cECRRec
    Private m_objRes As cTCPDataBuffer2
    Private m_eJobCode As cTCPServer2.IRCJobTypes
    Private m_szData As String
    Private m_iTimeOut As Integer
    Private m_szIPAddress As String
    Private m_bError As Boolean
    Private m_szError As String
    ''' <summary>
    ''' Set last in DoComms, after Result and the error fields, so a poller that sees True can then
    ''' read them.
    ''' </summary>
    Private m_bIsComplete As Boolean
    '================================================================================================
    Public ReadOnly Property JobCode() As cTCPServer2.IRCJobTypes
      '================================================================================================
      Get
        JobCode = m_eJobCode
      End Get
    End Property

    '================================================================================================
    Public ReadOnly Property Result() As cTCPDataBuffer2
      '================================================================================================
      Get
        Result = m_objRes
      End Get
    End Property

    '================================================================================================
    Public ReadOnly Property ErrorMsg() As String
      '================================================================================================
      Get
        If m_szError Is Nothing Then
          ErrorMsg = String.Empty
        Else
          ErrorMsg = m_szError
        End If
      End Get
    End Property

    '================================================================================================
    Public ReadOnly Property HasError() As Boolean
      '================================================================================================
      Get
        HasError = m_bError
      End Get
    End Property

    '================================================================================================
    Public ReadOnly Property IPAddress() As String
      '================================================================================================
      Get
        If m_szIPAddress Is Nothing Then
          IPAddress = String.Empty
        Else
          IPAddress = m_szIPAddress
        End If
      End Get
    End Property

    '================================================================================================
    Public ReadOnly Property IsComplete() As Boolean
      '================================================================================================
      Get
        IsComplete = m_bIsComplete
      End Get
    End Property

    '================================================================================================
    Public Sub Start(ByVal szAppPath As String,
                 ByVal objThisEcr As EposDatabase.cECRRec,
                 ByVal eJobCode As cTCPServer2.IRCJobTypes,
                 ByVal szData As String,
                 ByVal iTimeOut As Integer,
                 ByVal szIPAddress As String)
      '================================================================================================
      m_szAppPath = szAppPath
      m_objThisEcr = objThisEcr
      m_eJobCode = eJobCode
      m_iTimeOut = iTimeOut
      m_szData = szData
      m_szIPAddress = szIPAddress
      ' Runs DoComms on the new thread and returns immediately.
      m_objThread.Start()
    End Sub

    '================================================================================================
    Private Sub DoComms()
      '================================================================================================
      Dim objClient As New cTCPClient2(m_szAppPath, m_objThisEcr)
      ' Every terminal is contacted on port 16000.
      If objClient.Connect(m_szIPAddress, 16000) = True Then
        m_objRes = objClient.InitJob(m_eJobCode, m_szData, m_iTimeOut)
        ' Any status other than PACKETOK counts as a failure, and the message is taken from the
        ' result buffer.
        If m_objRes.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
          m_bError = True
          m_szError = m_objRes.ErrorMessage
        End If
      Else
        m_bError = True
        m_szError = "Failed To Connect To " & m_szIPAddress
      End If

      ' Disconnects whether or not the connect or the job succeeded.
      objClient.Disconnect()
      objClient = Nothing
      m_bIsComplete = True
    End Sub

  End Class

End Class
