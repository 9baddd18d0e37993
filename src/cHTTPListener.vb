Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Linq
Imports System.Text
Imports System.Net
Imports System.Threading
Imports System.IO
Imports System.Security.Principal
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Serves HTTP or HTTPS on one port: StartServer builds and starts the listener, a background
''' thread accepts requests, each request is handed to a cWorker chosen by remote endpoint and runs
''' on its own thread, and OnData handlers fill in the reply.
''' </summary>
Public Class cHTTPListener
  Public Shared m_objLock As New Object
  Private m_objHttpListener As HttpListener
  Private m_objListenThread As Thread
  Private m_bRunning As Boolean
  Private m_sslFriendlyname As String = String.Empty
  ''' <summary>
  ''' Shared across every instance, so GetWorker calls from all listeners in the process wait on one
  ''' another.
  ''' </summary>
  Private Shared m_objWorkerLock As New Object
  ''' <summary>
  ''' Maps the remote endpoint string (address and port) to its cWorker; it is read and changed only
  ''' inside GetWorker under m_objWorkerLock.
  ''' </summary>
  Private m_arrWorkers As New Hashtable
  ''' <summary>
  ''' Raised on a worker thread once for each non-OPTIONS request, so several handlers can run at
  ''' the same time; handlers write the reply into e.
  ''' </summary>
  Public Event OnData(ByVal sender As Object, ByRef e As HttpListenerEventArgs)

#Region "SSL Certificates"
  Public Function SetupSsl(ByVal port As Integer, ByVal sslFriendlyname As String) As Boolean
    Dim bCertCreated As Boolean = False
    Dim objX509Store As X509Store = Nothing
    Dim bInstalled As Boolean = False
    Try
      ' The constructor that takes only a location uses the My store; a failure here is swallowed
      ' and the later steps decide the result.
      objX509Store = New X509Store(StoreLocation.LocalMachine)
      objX509Store.Open(OpenFlags.ReadOnly)
    Catch ex As Exception

    End Try
    If objX509Store IsNot Nothing Then
      Dim bXpSystem As Boolean = False
      ' Major version 5 selects the HttpCfg.exe tool; every other version goes through netsh.
      Select Case Environment.OSVersion.Version.Major
        Case 5
          '  xp or xp 64
          bXpSystem = True
        Case 6
      End Select
      Dim szMachineName As String = Environment.MachineName.ToUpper
      Try
        If objX509Store.Certificates IsNot Nothing Then
          Dim objEnum As X509Certificate2Enumerator = objX509Store.Certificates.GetEnumerator
          Do While objEnum.MoveNext = True
            Dim objX509Certificate2 As X509Certificate2 = objEnum.Current
            If objX509Certificate2 IsNot Nothing Then
              Dim bFriendlyNameOK As Boolean = False
              ' Friendly names match case-insensitively; an empty name lets every certificate
              ' through this test.
              If sslFriendlyname.Length > 0 Then
                If objX509Certificate2.FriendlyName IsNot Nothing AndAlso objX509Certificate2.FriendlyName.ToLower = sslFriendlyname.ToLower Then
                  bFriendlyNameOK = True
                End If
              Else
                ' aceept any certificate if a freindly name is not specified....
                bFriendlyNameOK = True
              End If
              If bFriendlyNameOK = True Then
                ' check the certificate is within date range.....
                Dim bInDate As Boolean = (DateTime.Compare(DateTime.Now, objX509Certificate2.NotAfter) <= 0 AndAlso DateTime.Compare(DateTime.Now, objX509Certificate2.NotBefore) >= 0)
                If bInDate = True Then
                  ' check this certificate is for this local machine!
                  Dim bThisMachine As Boolean = False
                  ' Substring test on the upper-cased subject: machine name WEB1 matches a subject
                  ' of CN=WEB1-SITE, and also any other subject that merely contains WEB1.
                  If objX509Certificate2.Subject.ToUpper.IndexOf(szMachineName) >= 0 Then
                    bThisMachine = True
                  End If
                  If bThisMachine = True Then
                    ' Without administrator rights no binding command is run, and the method
                    ' reports True for the first certificate that passed the checks.
                    If IsAdministrator() = True Then
                      Dim arrReturn As New ArrayList
                      Dim szHash As String = objX509Certificate2.GetCertHashString
                      If bXpSystem = True Then
                        RunDOSCommand("HttpCfg.exe", String.Format("set ssl -i 0.0.0.0:{1} -c ""MY"" -h {0}", szHash, port), Nothing, True)
                      Else
                        ' An existing binding on the same ip:port makes the add fail, so that
                        ' binding is removed first; the delete's output is not inspected.
                        RunDOSCommand("netsh.exe", "http delete sslcert ipport=0.0.0.0:" & port, Nothing, True)
                        ' Success is judged only by netsh printing the exact line checked below,
                        ' compared case-insensitively; any other output leaves bCertCreated False
                        ' and the loop moves on to the next certificate.
                        RunDOSCommand("netsh.exe", "http add sslcert ipport=0.0.0.0:" & port & " certhash=" & szHash & " appid={00000000-0000-0000-0000-000000000000}", arrReturn, True)
                        If arrReturn IsNot Nothing Then
                          For Each szText As String In arrReturn
                            If szText.ToLower = "ssl certificate successfully added" Then
                              bCertCreated = True
                              Exit For
                            End If
                          Next '  For Each szText As String In arrReturn
                        End If
                      End If
                    Else
                      '  not adminitrator, 
                      bCertCreated = True
                      Exit Do
                    End If  '  If Me.IsAdministrator = True
                  End If  '  If bThisMachine = True
                End If  '  If bInDate = True
              End If  '  If bFriendlyNameOK = True
            End If  '  If objX509Certificate2 IsNot Nothing
            ' Leaving at the first bound certificate means at most one binding is made per call.
            If bCertCreated = True Then
              '  finished - one certificate installed!
              Exit Do
            End If
          Loop
        End If  '  If objX509Store.Certificates IsNot Nothing
      Catch ex As Exception
      Finally
        ' The store is closed on every path; exceptions are swallowed, so the method returns False
        ' unless a binding already succeeded.
        If objX509Store IsNot Nothing Then
          objX509Store.Close()
        End If
      End Try
    End If
    Return bCertCreated
  End Function

  ''' <summary>
  ''' Wraps File.Exists so that any exception counts as the file not existing.
  ''' </summary>
  Public Shared Function FileExists(ByVal szFile As String) As Boolean
    Dim bExists As Boolean = False
    Try
      bExists = File.Exists(szFile)
    Catch ex As Exception
      bExists = False
    End Try
    Return bExists
  End Function

  ''' <summary>
  ''' Returns True when the name is Nothing or the file is already gone; otherwise tries up to five
  ''' deletions, sleeping 300 ms after each failure (about 1.5 s in all), and returns False if every
  ''' try fails.
  ''' </summary>
  Public Shared Function DeleteFile(ByVal szFileName As String) As Boolean
    Dim bDeleted As Boolean = False
    If szFileName IsNot Nothing Then
      If FileExists(szFileName) = True Then
        For i As Integer = 1 To 5
          Try
            File.Delete(szFileName)
            bDeleted = True
          Catch ex As Exception
            bDeleted = False
          End Try
          If bDeleted = True Then
            Exit For
          Else
            Thread.Sleep(300)
          End If
        Next
      Else
        bDeleted = True
      End If
    Else
      bDeleted = True
    End If
    Return bDeleted
  End Function

  ''' <summary>
  ''' Opens a writer with up to five attempts, 300 ms apart, optionally trying numbered variants of
  ''' the name, and returns Nothing if all attempts fail.
  ''' </summary>
  Public Shared Function OpenStreamWriter(ByRef szFileName As String, ByVal bAppendIfExists As Boolean, _
                                          ByVal bAppendTrys As Boolean) As StreamWriter
    Dim sw As StreamWriter = Nothing
    Dim szTryFileName As String = String.Empty
    For i As Integer = 1 To 5
      If i = 1 Then
        szTryFileName = szFileName
      Else
        Dim iDotPos As Integer = -1
        If bAppendTrys = True Then
          iDotPos = szFileName.IndexOf(".")
        End If
        If iDotPos <> -1 Then
          ' Example: with szFileName = "log.txt", attempt 3 gives "log" & "(3)" & ".txt" =
          ' "log(3).txt"; with bAppendTrys False, or no dot in the name, every attempt reuses the
          ' same name.
          szTryFileName = Mid(szFileName, 1, iDotPos)
          szTryFileName &= "(" & i & ")"
          szTryFileName &= System.IO.Path.GetExtension(szFileName)
        Else
          szTryFileName = szFileName
        End If
      End If
      If bAppendIfExists = False Then
        ' Overwrite mode clears the candidate first; a failed delete is not fatal, because a
        ' StreamWriter opened without append truncates the file anyway.
        DeleteFile(szTryFileName)
      Else
        Thread.Sleep(0)
      End If
      Try
        sw = New StreamWriter(szTryFileName, bAppendIfExists, System.Text.Encoding.Default)
      Catch ex As Exception
        sw = Nothing
      End Try
      If sw IsNot Nothing Then
        ' The ByRef name changes only on success, so the caller learns which numbered file was
        ' actually opened.
        szFileName = szTryFileName
        Exit For
      Else
        Thread.Sleep(300)
      End If
    Next
    Return sw
  End Function

  ''' <summary>
  ''' Closes and disposes, swallowing errors from either call, then clears the caller's variable so
  ''' the closed writer cannot be reused.
  ''' </summary>
  Public Shared Sub CloseStreamWriter(ByRef fs As StreamWriter)
    If fs IsNot Nothing Then
      Try
        fs.Close()
      Catch ex As Exception

      End Try
      Try
        fs.Dispose()
      Catch ex As Exception
      End Try
      fs = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Returns Nothing when the file is missing or when five opens, 300 ms apart, all fail.
  ''' </summary>
  Public Shared Function OpenFileStreamReader(ByVal szFileName As String) As StreamReader
    Dim sr As StreamReader = Nothing
    If FileExists(szFileName) = True Then
      For i As Integer = 1 To 5
        Try
          sr = New StreamReader(szFileName, System.Text.Encoding.Default)
        Catch ex As Exception
          sr = Nothing
        End Try
        If sr IsNot Nothing Then
          Exit For
        Else
          Thread.Sleep(300)
        End If
      Next
    End If
    Return sr
  End Function

  ''' <summary>
  ''' Any failure to read the current identity is treated as not administrator.
  ''' </summary>
  Private Shared Function IsAdministrator() As Boolean
    Dim bIsAdministrator As Boolean = False
    Try
      Dim objIdentity As WindowsIdentity = WindowsIdentity.GetCurrent
      Dim objPrincipal As WindowsPrincipal = New WindowsPrincipal(objIdentity)
      bIsAdministrator = objPrincipal.IsInRole(WindowsBuiltInRole.Administrator)
    Catch ex As Exception

    End Try
    Return bIsAdministrator
  End Function

  ''' <summary>
  ''' Runs szCmd through a temporary batch file whose standard output is redirected to a text file,
  ''' then reads that file back into arrLines, skipping empty lines.
  ''' </summary>
  Private Shared Function RunDOSCommand(ByVal szCmd As String, ByVal szParams As String, ByRef arrLines As ArrayList, _
                                        ByVal bWaitForExit As Boolean) As Boolean
    Dim rv As Boolean = True
    Dim szCurrentDrive As String = String.Empty
    Dim szOutputFile As String
    Dim szBatchFile As String
    Try
      Dim szFileName As String = System.IO.Path.GetFileNameWithoutExtension(szCmd)
      ' The files are named after the command and sit in the current directory: "netsh.exe" gives
      ' netsh_OutPut.txt and netsh_OutPut.bat, so concurrent calls for the same command share
      ' these files.
      szOutputFile = szFileName & "_OutPut.txt"
      szBatchFile = szFileName & "_OutPut.bat"
    Catch ex As Exception
      szOutputFile = "Temp_OutPut.txt"
      szBatchFile = "Temp_OutPut.bat"
    End Try
    '  tidy up
    DeleteFile(szOutputFile)
    DeleteFile(szBatchFile)
    ' A caller that passes Nothing gets a new list; an existing list is cleared so output from an
    ' earlier run never mixes with this one.
    If arrLines Is Nothing Then
      arrLines = New ArrayList
    Else
      arrLines.Clear()
    End If
    ' bAppendTrys False keeps the exact batch name, because the Shell call below runs that name.
    Dim sw As StreamWriter = OpenStreamWriter(szBatchFile, False, False)
    If sw IsNot Nothing Then
      Dim szCommand As String = szCmd
      If szParams.Length > 0 Then
        szCommand &= " " & szParams
      End If
      Try
        ' Only standard output is redirected; text the command writes to standard error is not
        ' captured.
        sw.WriteLine(szCommand & " > " & szOutputFile)
      Catch ex As Exception

      End Try
      CloseStreamWriter(sw)
    End If
    '  run the command....
    Try
      ' With bWaitForExit True, Shell blocks until the batch ends, so the output file is complete
      ' before it is read.
      Shell(szBatchFile, AppWinStyle.Hide, bWaitForExit)
    Catch ex As Exception

    End Try
    ' Without waiting, a one-second pause gives the command time to write its output; anything
    ' written later is missed.
    If bWaitForExit = False Then
      ' dont run to deletion if not waiting for the file to exit - this could run for ever....
      Thread.Sleep(1000)
    End If
    ' import the results....
    If FileExists(szOutputFile) = True Then
      Dim sr As StreamReader = OpenFileStreamReader(szOutputFile)
      If sr IsNot Nothing Then
        Dim szLine As String = String.Empty
        Do While szLine IsNot Nothing
          szLine = sr.ReadLine()
          If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
            arrLines.Add(szLine)
          End If
        Loop
        CloseStreamReader(sr)
      End If
    End If
    ' The output file stays in place here and is removed at the start of the next call for the
    ' same command.
    DeleteFile(szBatchFile)
    Return rv
  End Function

  ''' <summary>
  ''' Same close pattern as CloseStreamWriter, for readers.
  ''' </summary>
  Public Shared Sub CloseStreamReader(ByRef fs As StreamReader)
    If fs IsNot Nothing Then
      Try
        fs.Close()
      Catch ex As Exception
      End Try
      Try
        fs.Dispose()
      Catch ex As Exception
      End Try
      fs = Nothing
    End If
  End Sub
#End Region

#Region "Start Server"
  ''' <summary>
  ''' An empty or Nothing friendly name means plain HTTP; any other value selects HTTPS with the
  ''' certificate of that name.
  ''' </summary>
  Public Property Friendlyname() As String
    Get
      If m_sslFriendlyname Is Nothing Then Return String.Empty
      Return m_sslFriendlyname
    End Get
    Set(ByVal value As String)
      m_sslFriendlyname = value
    End Set
  End Property

  ''' <summary>
  ''' Result of StartServer: m_bError False with an empty m_szError means the listener and its
  ''' accept thread were started.
  ''' </summary>
  Public Class cStartResult
    Public m_bError As Boolean
    Public m_szError As String = String.Empty
    Public Sub New()
    End Sub
  End Class

  ''' <summary>
  ''' Builds a new listener for one wildcard prefix on iport, using HTTPS when Friendlyname is set,
  ''' and starts it; failures go into objRet, and bListenerStartFail is set only when Start itself
  ''' throws after the prefix was added.
  ''' </summary>
  Private Sub InitListenerProc(ByRef bListenerStartFail As Boolean, ByVal iport As Integer, ByRef objRet As cStartResult)
    bListenerStartFail = False
    objRet.m_bError = False
    objRet.m_szError = String.Empty
    m_objHttpListener = New HttpListener

    Dim szUserName As String = System.Security.Principal.WindowsIdentity.GetCurrent.Name
    Dim szHttpRoot As String = ""

    '  check the http access is set for the current user....
    If IsAdministrator() = True Then
      Dim szScheme As String
      If Friendlyname.Length > 0 Then
        szScheme = "http"
      Else
        szScheme = "https"
      End If
      RunDOSCommand("netsh.exe", "http delete urlacl url=""" & szScheme & "://*:" & iport & "/""", Nothing, True)
    End If

    If Friendlyname.Length > 0 Then
      szHttpRoot = "https"
      ' The result of the certificate binding is not checked here; the listener can start either
      ' way.
      SetupSsl(iport, Friendlyname)
      Try
        m_objHttpListener.Prefixes.Add("https://*:" & iport & "/")
      Catch ex As Exception
        objRet.m_bError = True
        objRet.m_szError = "Failed To Start HTTPS Listener On Port: " & iport & " " & ex.Message
      End Try
    Else
      szHttpRoot = "http"
      Try
        m_objHttpListener.Prefixes.Add("http://*:" & iport & "/")
      Catch ex As Exception
        objRet.m_bError = True
        objRet.m_szError = "Failed To Start HTTP Listener On Port: " & iport & " " & ex.Message
      End Try
    End If

    ' Start is skipped when the prefix could not be added, so bListenerStartFail stays False in
    ' that case.
    If objRet.m_bError = False Then
      Try
        m_objHttpListener.Start()
      Catch ex As Exception
        objRet.m_bError = True
        objRet.m_szError = "Failed To Start Listener On Port: " & iport & " " & ex.Message
        bListenerStartFail = True
      End Try
    End If

    If IsAdministrator() = True Then
      ' When running as administrator, the URL is reserved for everyone; this runs whether or not
      ' Start succeeded.
      RunDOSCommand("netsh.exe", "http add urlacl url=""" & szHttpRoot & "://*:" & iport & "/"" user=everyone", Nothing, True)
    End If
  End Sub

  ''' <summary>
  ''' Proceeds only when no listener exists, the server is not running and iport is positive; each
  ''' rejected case returns m_bError True with its own message.
  ''' </summary>
  Public Function StartServer(ByVal iport As Integer, ByVal sslFriendlyname As String) As cStartResult
    Dim objReturn As New cStartResult
    If m_objHttpListener Is Nothing Then
      m_sslFriendlyname = sslFriendlyname
      If m_bRunning = False Then
        If iport > 0 Then
          Dim bListenerStartFail As Boolean = False
          Me.InitListenerProc(bListenerStartFail, iport, objReturn)
          If objReturn.m_bError = False Then
            Try
              ' The accept thread sets m_bRunning itself when it begins, so the flag is still
              ' False for a short time after this call returns.
              m_objListenThread = New Thread(AddressOf DoWork)
              m_objListenThread.Name = "HttpListener.StartServer"
              m_objListenThread.Start()
            Catch ex As Exception
              objReturn.m_bError = True
              objReturn.m_szError = "Failed To Start Listener Thread: " & ex.Message
            End Try
          End If
          ' a failed start leaves no listener behind, so a later start can try again; a listener that never
          ' started lets go of its prefixes first, so closing it cannot take them from the listener that holds the port
          If bListenerStartFail = True Then m_objHttpListener.Prefixes.Clear()
          If objReturn.m_bError = True Then StopServer()
        Else
          objReturn.m_bError = True
          objReturn.m_szError = "Invalid Port"
        End If
      Else
        objReturn.m_bError = True
        objReturn.m_szError = "Not Running"
      End If
    Else
      objReturn.m_bError = True
      objReturn.m_szError = "No Listener"
    End If
    Return objReturn
  End Function

  ''' <summary>
  ''' Clears m_bRunning first so the accept loop exits once Stop makes the blocked GetContext
  ''' return, then closes and drops the listener and hands the accept thread to AbortThread.
  ''' </summary>
  Public Sub StopServer()
    m_bRunning = False
    If m_objHttpListener IsNot Nothing Then
      Try
        m_objHttpListener.Stop()
      Catch ex As Exception
      End Try
      Try
        m_objHttpListener.Close()
      Catch ex As Exception
      End Try
      Try
        m_objHttpListener = Nothing
      Catch ex As Exception
      End Try
    End If
    AbortThread(m_objListenThread)
  End Sub

  ''' <summary>
  ''' Polls up to five times, 100 ms apart, for the thread to leave the Running state, aborts it if
  ''' it is still Running, and clears the caller's reference either way.
  ''' </summary>
  Private Shared Sub AbortThread(ByRef objThread As Thread)
    If objThread IsNot Nothing Then
      Try
        For i As Integer = 1 To 5
          If objThread IsNot Nothing Then
            If objThread.ThreadState <> Threading.ThreadState.Running Then
              Exit For
            Else
              Threading.Thread.Sleep(100)
            End If
          End If
        Next
      Catch ex As Exception
      End Try
      If objThread IsNot Nothing Then
        Try
          If objThread.ThreadState = Threading.ThreadState.Running Then
            objThread.Abort()
          End If
        Catch ex As Exception
        End Try
        objThread = Nothing
      End If
    End If
  End Sub
#End Region

#Region "Listener"
  ''' <summary>
  ''' Passes each worker's event on to this class's OnData with the same sender, the cWorker, and
  ''' the same ByRef args, so changes made by handlers reach the worker.
  ''' </summary>
  Private Sub Worker_OnData(ByVal sender As Object, ByRef e As HttpListenerEventArgs)
    RaiseEvent OnData(sender, e)
  End Sub

  ''' <summary>
  ''' Returns the worker for this endpoint, creating and wiring it on first use, then sweeps out
  ''' every worker idle for more than five minutes, all under one lock.
  ''' </summary>
  Private Function GetWorker(ByVal szIP As String) As cWorker
    Dim objReturn As cWorker = Nothing
    SyncLock m_objWorkerLock
      If m_arrWorkers.ContainsKey(szIP) = False Then
        objReturn = New cWorker(szIP)
        m_arrWorkers.Add(szIP, objReturn)
        AddHandler objReturn.OnData, AddressOf Worker_OnData
      Else
        objReturn = DirectCast(m_arrWorkers(szIP), cWorker)
      End If
      ' The requested worker is refreshed before the sweep, so it can never be removed in the same
      ' call.
      objReturn.ResetExpire()
      ' remove inactive....
      If m_arrWorkers IsNot Nothing Then
        ' Keys are collected first and removed afterwards, because a Hashtable cannot be changed
        ' while it is being enumerated.
        Dim objItemsToRemove As New ArrayList
        Dim objEnum As IDictionaryEnumerator = m_arrWorkers.GetEnumerator
        Do While objEnum.MoveNext = True
          Dim objDic As DictionaryEntry = CType(objEnum.Current, DictionaryEntry)
          Dim objWorker As cWorker : objWorker = DirectCast(objDic.Value, cWorker)
          If objWorker.Expired = True Then
            objItemsToRemove.Add(objDic.Key)
          End If
        Loop
        If objItemsToRemove.Count > 0 Then
          For Each szKey As String In objItemsToRemove
            If m_arrWorkers.ContainsKey(szKey) = True Then
              Dim objWorker As cWorker : objWorker = DirectCast(m_arrWorkers(szKey), cWorker)
              If objWorker IsNot Nothing Then
                ' Detaching the handler drops the link from the removed worker back to this
                ' listener.
                RemoveHandler objWorker.OnData, AddressOf Worker_OnData
              End If
              m_arrWorkers.Remove(szKey)
            End If
          Next  ' For Each szKey As String In objItemsToRemove
        End If
      End If
    End SyncLock
    Return objReturn
  End Function

  ''' <summary>
  ''' Accept loop on the listener thread: GetContext blocks until the next request, and an exception
  ''' from it, such as when StopServer stops the listener, yields Nothing, so the loop just rechecks
  ''' m_bRunning.
  ''' </summary>
  Private Sub DoWork()
    m_bRunning = True
    Dim objListenerContext As HttpListenerContext
    Dim szIP As String = String.Empty
    Try
      Do While m_bRunning = True
        Try
          objListenerContext = m_objHttpListener.GetContext
        Catch ex As Exception
          objListenerContext = Nothing
        End Try
        If objListenerContext IsNot Nothing Then
          If m_bRunning = True Then
            ' The endpoint string includes the client's port, so separate connections from one
            ' host get separate workers.
            szIP = objListenerContext.Request.RemoteEndPoint.ToString
            ' Process returns as soon as it has started a thread, so this loop goes straight back
            ' to accepting.
            Me.GetWorker(szIP).Process(objListenerContext)
          End If
        End If
      Loop
    Catch ex As Exception
    End Try
  End Sub
#End Region

#Region "Class HttpListenerEventArgs"
  ''' <summary>
  ''' Carries one request to OnData handlers and their reply back: Method, URL, DataString, IP and
  ''' ContentType describe the request, while handlers set DataBits, ContentType, StatusCode and
  ''' StatusDescription for the response; every string getter returns an empty string instead of
  ''' Nothing.
  ''' </summary>
  Public Class HttpListenerEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Response body text; it is sent UTF-8 encoded.
    ''' </summary>
    Private m_szDataBits As String
    Private m_szContentType As String
    Private m_szMethod As String
    Private m_szURL As String
    Private m_szData As String
    Private m_szIP As String
    ''' <summary>
    ''' Zero means the response keeps the listener's default status.
    ''' </summary>
    Private m_iStatusCode As Integer
    Private m_szStatusDescription As String
    Private m_szUserName As String
    ''' <summary>
    ''' Filled from a Basic Authorization header; empty when the header is absent or cannot be split
    ''' into exactly a name and a password.
    ''' </summary>
    Private m_szPassword As String

    Public Property UserName() As String
      Get
        If m_szUserName Is Nothing Then Return String.Empty
        Return m_szUserName
      End Get
      Set(ByVal value As String)
        m_szUserName = value
      End Set
    End Property

    Public Property Password() As String
      Get
        If m_szPassword Is Nothing Then Return String.Empty
        Return m_szPassword
      End Get
      Set(ByVal value As String)
        m_szPassword = value
      End Set
    End Property

    Public ReadOnly Property URL() As String
      Get
        If m_szURL Is Nothing Then Return String.Empty
        Return m_szURL
      End Get
    End Property

    Public ReadOnly Property IP() As String
      Get
        If m_szIP Is Nothing Then Return String.Empty
        Return m_szIP
      End Get
    End Property

    Public Property DataBits() As String
      Get
        If m_szDataBits Is Nothing Then Return String.Empty
        Return m_szDataBits
      End Get
      Set(ByVal value As String)
        m_szDataBits = value
      End Set
    End Property

    Public Property ContentType() As String
      Get
        If m_szContentType Is Nothing Then Return String.Empty
        Return m_szContentType
      End Get
      Set(ByVal value As String)
        m_szContentType = value
      End Set
    End Property

    Public Property StatusDescription() As String
      Get
        If m_szStatusDescription Is Nothing Then Return String.Empty
        Return m_szStatusDescription
      End Get
      Set(ByVal value As String)
        m_szStatusDescription = value
      End Set
    End Property

    Public Property StatusCode() As Integer
      Get
        Return m_iStatusCode
      End Get
      Set(ByVal value As Integer)
        m_iStatusCode = value
      End Set
    End Property
    Public ReadOnly Property DataString() As String
      Get
        If m_szData Is Nothing Then Return String.Empty
        Return m_szData
      End Get
    End Property
    Public ReadOnly Property Method() As String
      Get
        If m_szMethod Is Nothing Then Return String.Empty
        Return m_szMethod
      End Get
    End Property
    ''' <summary>
    ''' The content type starts as the request's own and, unless a handler changes it, becomes the
    ''' response's content type.
    ''' </summary>
    Public Sub New(ByVal szMethod As String, ByRef szDataBits As String, ByVal szURL As String, ByVal szData As String, _
                   ByVal szIP As String, ByRef iStatusCode As Integer, ByRef szStatusDescription As String, ByVal szContentType As String)
      m_szMethod = szMethod
      m_szDataBits = szDataBits
      m_szURL = szURL
      m_szData = szData
      m_szIP = szIP
      m_iStatusCode = iStatusCode
      m_szStatusDescription = szStatusDescription
      m_szContentType = szContentType
    End Sub
  End Class
#End Region

#Region "Class cWorker"
  ''' <summary>
  ''' Handles the requests of one remote endpoint, each on a new thread, and records when it last
  ''' saw traffic so GetWorker can drop it after five idle minutes.
  ''' </summary>
  Private Class cWorker
    Public Event OnData(ByVal sender As Object, ByRef e As HttpListenerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object)
    Private m_dtLastComms As Date
    Private m_szIP As String
    Public Sub New(ByVal szIP As String)
      m_szIP = szIP
    End Sub
    Public Sub ResetExpire()
      m_dtLastComms = DateTime.Now
    End Sub
    ''' <summary>
    ''' True once more than five minutes have passed since the last ResetExpire or Process: traffic
    ''' 301 seconds ago is expired, traffic 300 seconds ago is not.
    ''' </summary>
    Public ReadOnly Property Expired() As Boolean
      Get
        If DateTime.Now.Subtract(m_dtLastComms).TotalMinutes > 5 Then
          Return True
        Else
          Return False
        End If
      End Get
    End Property

    ' each worker thread holds its own request, so the next request from the same client cannot
    ' replace the context of a thread that is still finishing
    <ThreadStatic> Private Shared m_objContext As HttpListenerContext
    ''' <summary>
    ''' Only the most recent thread is referenced here; earlier threads keep running until their
    ''' requests finish.
    ''' </summary>
    Private m_objThread As Thread
    Public Sub Process(ByVal objContext As HttpListenerContext)
      m_dtLastComms = DateTime.Now
      ' The lambda runs on the new thread, so m_objContext is set in that thread's own copy before
      ' DoWork reads it.
      m_objThread = New Thread(Sub()
                                 m_objContext = objContext
                                 DoWork()
                               End Sub)
      m_objThread.Name = "HttpListener.Worker"
      m_objThread.Start()
    End Sub

    ''' <summary>
    ''' Serves one request on its worker thread: it logs the request, takes the CORS origin and
    ''' Basic credentials from the headers, reads the body, then either answers a preflight itself
    ''' or asks OnData handlers for the reply, and always closes the response.
    ''' </summary>
    Private Sub DoWork()
      Console.WriteLine(String.Concat(New String() {m_objContext.Request.HttpMethod, " ", m_objContext.Request.RawUrl, " Http/", m_objContext.Request.ProtocolVersion.ToString()}))
      Dim szUser As String = String.Empty
      Dim szPass As String = String.Empty
      For i As Integer = 0 To m_objContext.Request.Headers.Count - 1
        If m_objContext.Request.Headers.Keys(i).ToLower = "authorization" Then
          ' The Authorization value is masked in the log so credentials are not printed.
          Console.WriteLine(m_objContext.Request.Headers.Keys(i) & "   ---    " & "*****")
        Else
          Console.WriteLine(m_objContext.Request.Headers.Keys(i) & "   ---    " & m_objContext.Request.Headers.Item(i))
        End If
        If m_objContext.Request.Headers.Keys(i).ToLower = "origin" Then
          ' Any Origin is echoed back, allowing that origin for this response.
          m_objContext.Response.Headers.Add("Access-Control-Allow-Origin", m_objContext.Request.Headers.Item(i))
        End If
        If m_objContext.Request.Headers.Keys(i).ToLower = "authorization" Then
          Dim szText As String = m_objContext.Request.Headers.Item(i)
          If szText.ToLower.StartsWith("basic ") = True Then
            ' Mid is 1-based, so this keeps the text from the sixth character, the space after
            ' "Basic", onward; Convert.FromBase64String skips white space, so the leading space
            ' does not stop decoding.
            Dim szEncoded As String = Mid(szText, 6)
            If szEncoded.Length > 0 Then
              Dim szDecoded As String = String.Empty
              Dim b64 As Byte()
              Try
                b64 = Convert.FromBase64String(szEncoded)
              Catch ex As Exception
                b64 = Nothing
              End Try
              If b64 IsNot Nothing Then
                szDecoded = System.Text.Encoding.ASCII.GetString(b64)
                If szDecoded IsNot Nothing AndAlso szDecoded.Length > 0 Then
                  ' Exactly two parts are required: "user:pw" gives user and pw, while a password
                  ' that contains a colon, as in "user:a:b", leaves both values empty.
                  Dim arr As String() = szDecoded.Split(New Char() {":"c})
                  If arr.Length = 2 Then
                    szUser = arr(0)
                    szPass = arr(1)
                  End If
                End If

              End If
            End If
          End If

        End If
      Next
      ' return data to client....
      Dim objStringBuilder As New StringBuilder

      Dim szURL As String = m_objContext.Request.RawUrl
      Dim szMethod As String = m_objContext.Request.HttpMethod.ToUpper
      Dim szContentType As String = m_objContext.Request.ContentType
      Dim objHttpListenerEventArgs As HttpListenerEventArgs = Nothing

      Dim objInputStream As System.IO.Stream = m_objContext.Request.InputStream
      Dim szBody As String = String.Empty
      ' The body is read only when a positive Content-Length is given; a request without one, such
      ' as a chunked request, gets an empty body.
      If objInputStream IsNot Nothing AndAlso m_objContext.Request.ContentLength64 > 0 Then
        Dim objBody As New MemoryStream
        Dim arrStream(4095) As Byte
        ' A read error ends the loop quietly and keeps whatever bytes had already arrived.
        Try
          Dim iCount As Integer = objInputStream.Read(arrStream, 0, arrStream.Length)
          Do While iCount > 0
            objBody.Write(arrStream, 0, iCount)
            iCount = objInputStream.Read(arrStream, 0, arrStream.Length)
          Loop
        Catch ex As Exception
        End Try
        Dim arrBody As Byte() = objBody.ToArray
        ' Decoded as UTF-8 whatever charset the request declares.
        szBody = System.Text.Encoding.UTF8.GetString(arrBody, 0, arrBody.Length)
        objBody.Dispose()
      End If
      ' Preflight requests are answered here with fixed CORS headers and an empty body, and
      ' handlers never see them.
      If szMethod = "OPTIONS" Then
        '  return the options....
        m_objContext.Response.Headers.Add("Access-Control-Allow-Headers", "X-Requested-With,Authorization,Accept,Origin,Content-Type")
        m_objContext.Response.Headers.Add("Access-Control-Allow-Methods", "GET,POST,PUT,DELETE,OPTIONS")
        m_objContext.Response.Headers.Add("Connection", "keep-alive")
        m_objContext.Response.Headers.Add("Content-Type", "text/plain")
        m_objContext.Response.Headers.Add("X-Frame-Options", "DENY")
      Else
        ' Status 0 and an empty description mean not set; handlers overwrite them through the
        ' ByRef argument.
        objHttpListenerEventArgs = New HttpListenerEventArgs(szMethod, String.Empty, szURL, szBody, m_szIP, 0, String.Empty, szContentType)
      End If

      If objHttpListenerEventArgs IsNot Nothing Then

        objHttpListenerEventArgs.UserName = szUser
        objHttpListenerEventArgs.Password = szPass
        ' Raised synchronously, so handlers must finish filling the args before the response is
        ' built below.
        RaiseEvent OnData(Me, objHttpListenerEventArgs)
        objStringBuilder.Append(objHttpListenerEventArgs.DataBits)
        Dim arrBits As Byte() = Encoding.UTF8.GetBytes(objStringBuilder.ToString)
        m_objContext.Response.ContentType = objHttpListenerEventArgs.ContentType 'contenttype
        ' The length is the UTF-8 byte count, not the character count: a reply of "é" is one
        ' character but 2 bytes.
        m_objContext.Response.ContentLength64 = arrBits.Length
        If objHttpListenerEventArgs.StatusCode <> 0 Then
          Try
            ' An invalid code makes the listener throw; the error is ignored and the default
            ' status stays.
            m_objContext.Response.StatusCode = objHttpListenerEventArgs.StatusCode
          Catch ex As Exception
          End Try
        End If
        If objHttpListenerEventArgs.StatusDescription.Length > 0 Then
          m_objContext.Response.StatusDescription = objHttpListenerEventArgs.StatusDescription
        End If
        Try
          m_objContext.Response.OutputStream.Write(arrBits, 0, arrBits.Length)
        Catch ex As Exception
        End Try
      End If
      Try
        ' Closing the output stream sends the response and ends the request, for preflight and
        ' normal requests alike.
        m_objContext.Response.OutputStream.Close()
      Catch ex As Exception
      End Try
    End Sub

  End Class
#End Region

End Class
