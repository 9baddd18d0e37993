' Provides three helpers for waiting on sockets and time. cTCPTimeoutConnect starts an
' asynchronous connect and blocks on an AutoResetEvent until the completion callback or
' AbortConnection signals it, giving up after a limited number of seconds. cWaitBytes is an
' invisible modal form: ShowDialog keeps the calling thread pumping messages while a worker thread
' polls the socket for readable bytes until they arrive or a timeout passes, then closes the form
' on the UI thread. cWaitTimer works out a due time from a seconds or minutes value and reports
' when it has passed.
Imports EposDatabase
Imports System.Threading
Imports System.Net.Sockets
Imports System.Net
Imports EposDatabase.cLog

''' <summary>
''' Meant for one connect per instance: Connect closes the wait handle when it finishes, so a second
''' Connect fails at WaitOne and ends up reported as a timeout.
''' </summary>
Public Class cTCPTimeoutConnect
  Private m_objSocket As Socket = Nothing
  Private m_iTimeoutSeconds As Integer = 0
  ''' <summary>
  ''' Signalled by the connect callback or by AbortConnection; Connect waits on it and closes it
  ''' before returning.
  ''' </summary>
  Private m_objWaitHandle As AutoResetEvent
  Private m_bConnected As Boolean
  ''' <summary>
  ''' Set by Connect once its wait has expired, so a late callback does not signal the handle that
  ''' Connect has already closed.
  ''' </summary>
  Private m_bTimeout As Boolean
  Private m_szError As String = String.Empty
  Private m_szIP As String = String.Empty
  Private m_iPort As Integer = 0

  '=====================================================================
  Public Sub AbortConnection()
    '=====================================================================
    If m_objWaitHandle IsNot Nothing Then
      ' Wakes a Connect blocked in WaitOne so it returns early with whatever m_bConnected holds;
      ' if the handle is already closed, the exception is swallowed.
      Try
        m_objWaitHandle.Set()
      Catch ex As Exception

      End Try
    End If

  End Sub

  '=====================================================================
  Public ReadOnly Property ErrorMsg() As String
    '=====================================================================
    Get
      If m_szError Is Nothing Then
        ErrorMsg = String.Empty
      Else
        ErrorMsg = m_szError
      End If
    End Get
  End Property

  '=====================================================================
  Public Sub New(ByRef objSocket As Socket, _
                 ByVal iTimeoutSeconds As Integer, _
                 ByVal szIP As String, _
                 ByVal iPort As Integer)
    '=====================================================================
    'NB socket MUST be in a closed state when passed in

    If objSocket Is Nothing Then
      ' With no socket supplied, creates an IPv4 TCP stream socket. Because the parameter is
      ' ByRef, the caller's variable receives the new socket, or Nothing if creation failed, with
      ' the reason kept in m_szError.
      Try
        objSocket = New Socket(AddressFamily.InterNetwork, _
                               SocketType.Stream, ProtocolType.Tcp)
      Catch ex As Exception
        m_szError = ex.Message
        objSocket = Nothing
      End Try
    End If

    m_objSocket = objSocket
    m_szIP = szIP
    m_iPort = iPort
    m_iTimeoutSeconds = iTimeoutSeconds
    m_bConnected = False
    ' Starts non-signalled so Connect blocks until the callback or AbortConnection sets it.
    m_objWaitHandle = New AutoResetEvent(False)
    If m_szError Is Nothing Then m_szError = String.Empty

    ' Out-of-range timeouts are replaced rather than clamped to the nearest limit: 0 becomes 3
    ' seconds and 500 becomes 5, while any value from 1 to 200 is kept.
    If (m_iTimeoutSeconds < 1) Then
      m_iTimeoutSeconds = 3
    End If

    If (m_iTimeoutSeconds > 200) Then
      m_iTimeoutSeconds = 5
    End If
  End Sub

  '=====================================================================
  Private Function SocketConnected(ByRef objSocket As Socket) As Boolean
    '=====================================================================
    Dim bResult As Boolean = False

    If objSocket IsNot Nothing Then
      Try
        ' Connected reflects the state as of the last socket operation; an exception, such as from
        ' a disposed socket, is treated as not connected.
        bResult = objSocket.Connected
      Catch ex As Exception
        bResult = False
      End Try
    End If

    Return bResult

  End Function

  ' Close a Socket connection and release all associated resources.
  '=====================================================================
  Public Sub CloseSocket(ByRef objSocket As Socket)
    '=====================================================================
    If objSocket IsNot Nothing Then
      ' Shutdown is only attempted on a connected socket; Close runs either way, and all errors
      ' are ignored.
      If SocketConnected(objSocket) = True Then
        Try
          objSocket.Shutdown(SocketShutdown.Both)
        Catch ex As Exception
        End Try
      End If

      Try
        objSocket.Close()
      Catch ex As Exception
      End Try

      ' Clears the caller's reference through ByRef so the closed socket is not used again.
      objSocket = Nothing
    End If
  End Sub

  '=====================================================================
  Public Function Connect() As Boolean
    '=====================================================================
    Dim objHandle As IAsyncResult = Nothing
    Dim bTimeout As Boolean
    Dim objIPEndPoint As IPEndPoint = Nothing

    If m_objSocket IsNot Nothing Then
      Try
        objIPEndPoint = New IPEndPoint(IPAddress.Parse(m_szIP), m_iPort)
      Catch ex As Exception
        objIPEndPoint = Nothing
        ' An unparsable address skips the connect entirely, so Connect returns False with the
        ' parse error in ErrorMsg and without setting m_bTimeout.
        bTimeout = True
        m_szError = "Failed To Parse IP: " & ex.Message
      End Try

      If objIPEndPoint IsNot Nothing Then
        Try
          ' The socket is passed as the async state so the callback can call EndConnect on it.
          objHandle = m_objSocket.BeginConnect(objIPEndPoint, AddressOf ConnectCompletedWithTimeout, m_objSocket)
        Catch ex As Exception
          m_szError = "BeginConnect Error: " & ex.Message
        End Try


        If objHandle IsNot Nothing Then
          Try
            ' The wait is in milliseconds, so the default 3 seconds waits 3000 ms; WaitOne returns
            ' False when that time passes without a signal.
            bTimeout = Not (m_objWaitHandle.WaitOne(m_iTimeoutSeconds * 1000, False))
          Catch ex As Exception
            bTimeout = True
            m_szError = "WaitOne Error: " & ex.Message
          End Try

          If bTimeout = False Then
            Thread.Sleep(20)
          Else
            m_szError = "TimeOut Waiting For Connecton"
            ' Flagging the timeout stops a later callback from setting the handle, which is closed
            ' just below.
            m_bTimeout = True
          End If
        End If
      End If
    End If

    '-----------------------
    If m_objWaitHandle IsNot Nothing Then
      Try
        ' Closed on every path out of Connect, which is why an instance cannot connect twice.
        m_objWaitHandle.Close()
      Catch ex As Exception
        m_szError = "CloseHandle Error: " & ex.Message
      End Try
    End If

    ' The result is whatever the callback stored; after a timeout or an early abort it is still
    ' the False set in the constructor.
    Return m_bConnected

  End Function

  '===================================================================================================
  Protected Sub ConnectCompletedWithTimeout(ByVal objAsyncResult As System.IAsyncResult)
    '===================================================================================================
    Dim objSocket As Socket

    Try
      objSocket = CType(objAsyncResult.AsyncState, System.Net.Sockets.Socket)
      If objSocket IsNot Nothing Then
        Try
          ' EndConnect raises any connect failure; the error is recorded, and Connected is still
          ' read so m_bConnected takes the socket's actual state.
          objSocket.EndConnect(objAsyncResult)
        Catch ex As Exception
          m_szError = "EndConnect Error: " & ex.Message
        End Try

        Try
          m_bConnected = objSocket.Connected
        Catch ex As Exception
          m_szError = "Connected Error: " & ex.Message
        End Try

      Else
        m_szError = "No Socket On Callback"
      End If

    Catch ex As Exception
      m_szError = "CallBack Error: " & ex.Message
    End Try
    '----------------------------------------

    If m_bTimeout = False Then
      Try
        ' Only signalled while Connect is still waiting; m_bConnected is written before this, so
        ' Connect reads the final value after waking.
        m_objWaitHandle.Set()
      Catch ex As Exception

      End Try
    End If
  End Sub

End Class



''' <summary>
''' Blocks the caller of Start until the socket has bytes to read or the timeout passes, without
''' freezing the UI, by showing itself as an invisible modal dialog that a worker thread later
''' closes.
''' </summary>
Public Class cWaitBytes
  Inherits System.Windows.Forms.Form

  ''' <summary>
  ''' Milliseconds between polls of Available and between close attempts.
  ''' </summary>
  Private Const NOBYTES_DELAY_TIME = 100
  Private m_objSocket As Socket
  Private m_bClosed As Boolean
  ''' <summary>
  ''' Replaced by the value passed to Start; 10 seconds otherwise.
  ''' </summary>
  Private m_iTimeOutSeconds As Integer = 10
  Private m_szAppPath As String = String.Empty


  '================================================================================================
  Public Sub New(szAppPath As String)
    '================================================================================================
    m_szAppPath = szAppPath
    Log(m_szAppPath, eLogType.Debug, "Start cWaitBytes")
  End Sub

  '================================================================================================
  Private ReadOnly Property Available() As Integer
    '================================================================================================
    Get
      ' Reports 0 when there is no socket or reading Available throws, so the poll just continues
      ' until the timer is due.
      If m_objSocket IsNot Nothing Then
        Try
          Available = m_objSocket.Available
        Catch ex As Exception
          Available = 0
        End Try
      Else
        Available = 0
      End If
    End Get
  End Property

  '================================================================================================
  Private Sub DoWork()
    '================================================================================================
    Dim objTimer As cTimer
    Dim iPass As Integer

    objTimer = New cTimer(m_iTimeOutSeconds)
    Log(m_szAppPath, eLogType.Debug, "Start DoWork")
    ' Polls every 100 ms; with a 10 second timeout and no data this loops about 100 times before
    ' falling through.
    Do While Me.Available < 1 AndAlso objTimer.TimerNowDue = False
      Thread.Sleep(NOBYTES_DELAY_TIME)
    Loop

    ' Tries up to five times, 100 ms apart, to close the dialog, because a failed Invoke or Close
    ' makes SafeCloseForm return False.
    For iPass = 1 To 5
      m_bClosed = SafeCloseForm()
      If m_bClosed = True Then
        Exit For
      End If

      Thread.Sleep(NOBYTES_DELAY_TIME)
    Next

    Log(m_szAppPath, eLogType.Debug, "End DoWork")

  End Sub

  Private Delegate Function DelegateCloseForm() As Boolean

  '================================================================================================
  Private Function SafeCloseForm() As Boolean
    '================================================================================================
    Dim objDelegateCloseform As DelegateCloseForm
    Dim bResult As Boolean = False

    ' When called from the worker thread, it re-invokes itself synchronously on the UI thread that
    ' owns the form and returns that call's result.
    If Me.InvokeRequired Then
      objDelegateCloseform = New DelegateCloseForm(AddressOf SafeCloseForm)
      Try
        bResult = CBool(Invoke(objDelegateCloseform))
      Catch ex As Exception

      End Try
    Else
      Log(m_szAppPath, eLogType.Debug, "Start SafeCloseForm")
      Try
        ' Closing the form ends the ShowDialog call in Start, which releases the blocked caller.
        Me.Close()
        bResult = True
      Catch ex As Exception
        Log(m_szAppPath, eLogType.Debug, "SafeCloseForm Exception: " & ex.Message)
      End Try

      Log(m_szAppPath, eLogType.Debug, "End SafeCloseForm")
    End If

    Return bResult

  End Function

  '================================================================================================
  Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
    '================================================================================================
    'DONT DRAW IT
  End Sub

  '================================================================================================
  Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    '================================================================================================
    'DONT DRAW IT
  End Sub

  '================================================================================================
  Public Sub Start(ByRef objSocket As Socket, ByVal iTimeOutSeconds As Integer)

    ' A Nothing socket makes Start return at once without showing anything.
    m_objSocket = objSocket
    If m_objSocket IsNot Nothing Then
      m_iTimeOutSeconds = iTimeOutSeconds
      ' Borderless, zero-sized and left out of the taskbar so the modal dialog cannot be seen.
      ShowInTaskbar = False
      Me.FormBorderStyle = Windows.Forms.FormBorderStyle.None
      Me.Width = 0
      Me.Height = 0

      ' Skips the dialog when data is already waiting, so the worker thread is never started in
      ' that case.
      If Me.Available < 1 Then
        Log(m_szAppPath, eLogType.Debug, "Start ShowDialog")
        Me.Visible = False
        Try
          ' ShowDialog blocks here, running a message loop, until DoWork closes the form; Load
          ' fires during it and starts the worker.
          Me.ShowDialog()
        Catch ex As Exception

        End Try
        Log(m_szAppPath, eLogType.Debug, "End ShowDialog")
      Else
        Log(m_szAppPath, eLogType.Debug, "Available Bytes")
      End If
    End If

  End Sub

  '================================================================================================
  Private Sub cWaitBytes_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    '================================================================================================
    Dim objThread As Thread

    ' Yields the rest of the current time slice before starting the worker.
    Thread.Sleep(0)

    ' The worker is started from Load so the form already exists when it tries to close it.
    objThread = New Thread(New ThreadStart(AddressOf DoWork)) With {.Name = "WaitBytes DoWork"}
    objThread.Start()
  End Sub

End Class


''' <summary>
''' Keeps a due time of now plus the timeout; setting either property restarts the countdown from
''' the current time.
''' </summary>
Public Class cWaitTimer
  Private m_iTimeOutSeconds As Integer
  Private m_dtDue As Date = DateTime.Now

  '=====================================================================
  Public Sub New(ByVal iTimeOutSeconds As Integer)
    '=====================================================================
    TimeOutSeconds = iTimeOutSeconds

  End Sub

  '=====================================================================
  Public Property TimeOutSeconds() As Integer
    '=====================================================================
    Get
      TimeOutSeconds = m_iTimeOutSeconds
    End Get

    Set(value As Integer)
      m_iTimeOutSeconds = value
      m_dtDue = DateTime.Now.AddSeconds(m_iTimeOutSeconds)
    End Set

  End Property


  '=====================================================================
  Public Property TimeOutMinutes() As Integer
    '=====================================================================
    Get
      ' The division gives a Double that CInt rounds to even, so 90 seconds gives 1.5, which
      ' becomes 2, and 150 gives 2.5, which also becomes 2.
      TimeOutMinutes = CInt(m_iTimeOutSeconds / 60)
    End Get

    Set(value As Integer)
      ' Stores minutes as seconds, so 2 minutes becomes 120 seconds.
      m_iTimeOutSeconds = value * 60
      m_dtDue = DateTime.Now.AddSeconds(m_iTimeOutSeconds)
    End Set

  End Property

  '=====================================================================
  Public ReadOnly Property TimerNowDue() As Boolean
    '=====================================================================
    Get
      Dim dtNow As Date = DateTime.Now
      Dim objSpan As TimeSpan = m_dtDue - dtNow

      If dtNow >= m_dtDue Then
        TimerNowDue = True
      ElseIf objSpan.TotalSeconds < 0 Then
        TimerNowDue = True
      ElseIf objSpan.TotalSeconds > m_iTimeOutSeconds + 2 Then
        TimerNowDue = True
      Else
        TimerNowDue = False
      End If
    End Get
  End Property


End Class
