''' <summary>
''' Accepts TCP connections on a port across all local addresses, wraps each accepted socket in a
''' cSimpleTCPClient and a cSimpleTCPSession, and re-raises their events as this server's Status,
''' OnDisconnect and OnPacketsRecieved events. StartServer stores the framing options, builds or
''' rebuilds the listener, and stops any earlier run. It then starts a background thread running
''' DoListen, which blocks in AcceptTcpClient until StopServer clears m_bRunning and stops the
''' listener. m_bRunning is the flag shared between the calling thread and the listen thread. The
''' shared cSimpleTCPSession.AbortSessions flag is set by StopServer and cleared by StartServer
''' before the listener starts.
''' </summary>
Public Class cSimpleTCPServer

	''' <summary>
	''' Serves as the listen thread's loop condition and is written from the calling thread; it
	''' becomes true only after the listener has started.
	''' </summary>
	Private m_bRunning As Boolean
	Private m_iPort As Integer
	Private m_Listener As System.Net.Sockets.TcpListener
	Private m_ListenThread As System.Threading.Thread
	''' <summary>
	''' The marker bytes and loop flag are passed unchanged to every new session's Start; these
	''' defaults match StartServer's optional defaults.
	''' </summary>
	Private m_bLoopUntilDisconnect As Boolean
	Private m_bEndMarker As Byte = 10
	Private m_bStartMarker As Byte = 0
	Public Event Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	Public Event OnConnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	Public Event OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	Public Event OnPacketsRecieved(ByVal sender As Object, ByVal e As TCPServerEventArgs)
	''' <summary>
	''' Returns true only when both the listener and the listen thread started. If constructing the
	''' listener throws, m_Listener stays Nothing and the result is False.
	''' </summary>
	Public Function StartServer(ByVal iPort As Integer, ByVal szAppPath As String, _
							  Optional ByVal bLoopUntilDisconnect As Boolean = False, _
							  Optional ByVal bEndMarker As Byte = 10, Optional bStartMarker As Byte = 0) As Boolean
		m_iPort = iPort
		m_bLoopUntilDisconnect = bLoopUntilDisconnect
		m_bEndMarker = bEndMarker
		m_bStartMarker = bStartMarker
		' The listener is built on the first call and again when the port changes; the old one is
		' stopped first.
		If Not m_Listener Is Nothing AndAlso CType(m_Listener.LocalEndpoint, System.Net.IPEndPoint).Port <> m_iPort Then
			Call StopServer()
			m_Listener = Nothing
		End If
		If m_Listener Is Nothing Then
			Try
				m_Listener = New System.Net.Sockets.TcpListener(System.Net.IPAddress.Any, m_iPort)
			Catch ex As Exception
				m_Listener = Nothing
			End Try
		End If
		If Not m_Listener Is Nothing Then
			' This call joins any earlier listen thread before a new one starts. It also raises
			' its two Status events even when nothing was running.
			Call StopServer()
			' Cleared after StopServer has set it, so sessions accepted by the new thread are not
			' told to abort.
			cSimpleTCPSession.AbortSessions = False
			' Status events from here carry the caller's thread id, not the listen thread's.
			Dim lThreadID As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId
			Try
				m_Listener.Start()
				m_bRunning = True
			Catch ex As Exception
				RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, String.Empty, "Cannot Start Server", True, Nothing))
				m_bRunning = False
			End Try
			If m_bRunning Then
				m_ListenThread = New System.Threading.Thread(AddressOf DoListen)
				m_ListenThread.Name = "TCP Listen Thread"
				Try
					m_ListenThread.Start()
				Catch ex As Exception
					m_ListenThread = Nothing
					RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, String.Empty, "Listen Thread Start Failed: " & ex.Message, True, Nothing))
				End Try
				If Not m_ListenThread Is Nothing Then
					RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, String.Empty, "Server Started On Port: " & iPort, False, Nothing))
				Else
					' StopServer stops the listener and resets m_bRunning, so a failed thread
					' start makes the function return False.
					StopServer()
				End If
			End If
		End If
		Return m_bRunning
	End Function
	''' <summary>
	''' Encoding.Default depends on the runtime and machine, so non-ASCII characters may encode
	''' differently between hosts.
	''' </summary>
	Public Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
		Return System.Text.Encoding.Default.GetBytes(stringToConvert)
	End Function
	''' <summary>
	''' Runs on m_ListenThread and accepts one client per pass until m_bRunning is false.
	''' </summary>
	Private Sub DoListen()

		Try
			Do While m_bRunning
				Dim objClientRaw As System.Net.Sockets.TcpClient

				' StopServer's m_Listener.Stop makes the blocked AcceptTcpClient throw. With
				' m_bRunning already false the loop exits; an exception while still running is
				' ignored and the accept is retried.
				Try
					objClientRaw = m_Listener.AcceptTcpClient
				Catch ex As Exception
					If Not m_bRunning Then
						objClientRaw = Nothing
						Exit Do
					Else
						objClientRaw = Nothing
					End If
				End Try
				If Not objClientRaw Is Nothing Then
					' Handlers attached here are removed again in Client_OnDisconnect and
					' Session_OnDisconnect.
					Dim objClient As New cSimpleTCPClient(objClientRaw)
					AddHandler objClient.OnSendData, AddressOf Client_OnSendData
					AddHandler objClient.OnRecieveData, AddressOf Client_OnRecieveData
					AddHandler objClient.OnDisconnect, AddressOf Client_OnDisconnect
					Dim Session As New cSimpleTCPSession(objClient)
					AddHandler Session.OnDisconnect, AddressOf Session_OnDisconnect
					AddHandler Session.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
					AddHandler Session.Status, AddressOf Session_Status
					' A failing Session.Start is swallowed so one bad connection does not end the
					' accept loop.
					Try
						Session.Start(m_bLoopUntilDisconnect, m_bEndMarker, m_bStartMarker)
					Catch ex As Exception
					End Try
				End If
			Loop
		Catch ex As System.Threading.ThreadAbortException
		End Try
	End Sub
	''' <summary>
	''' Detaches the three handlers added in DoListen before forwarding, so the session's later
	''' events no longer reach this server.
	''' </summary>
	Private Sub Session_OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
		Dim objSession As cSimpleTCPSession = CType(sender, cSimpleTCPSession)
		RemoveHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
		RemoveHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
		RemoveHandler objSession.Status, AddressOf Session_Status
		RaiseEvent OnDisconnect(sender, e)
	End Sub
	Private Sub Client_OnSendData(ByVal sender As Object, ByVal e As TCPServerEventArgs)
		RaiseEvent Status(sender, e)
	End Sub

	Public Sub Client_OnRecieveData(ByVal sender As Object, ByVal e As TCPServerEventArgs)
		RaiseEvent Status(sender, e)

	End Sub

	''' <summary>
	''' A client's disconnect is forwarded as Status; the server's OnDisconnect event is raised only
	''' from the session's disconnect.
	''' </summary>
	Public Sub Client_OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)

		RaiseEvent Status(sender, e)
		Dim objClient As cSimpleTCPClient = CType(sender, cSimpleTCPClient)
		RemoveHandler objClient.OnSendData, AddressOf Client_OnSendData
		RemoveHandler objClient.OnRecieveData, AddressOf Client_OnRecieveData
		RemoveHandler objClient.OnDisconnect, AddressOf Client_OnDisconnect

	End Sub

	Private Sub Session_OnPacketsRecieved(ByVal sender As Object, ByVal e As TCPServerEventArgs)
		RaiseEvent OnPacketsRecieved(sender, e)
	End Sub

	Private Sub Session_Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
		RaiseEvent Status(sender, e)
	End Sub

	''' <summary>
	''' m_bRunning is cleared before the listener stops, so the listen thread sees false when
	''' AcceptTcpClient throws and leaves its loop. Returns True in every case.
	''' </summary>
	Public Function StopServer() As Boolean
		m_bRunning = False

		RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, String.Empty, "Trying To Stop Server", False, Nothing))
		cSimpleTCPSession.AbortSessions = True
		If Not m_Listener Is Nothing Then
			m_Listener.Stop()

			' Polls every 50 ms while the listener's socket still reports Connected.
			Do While m_Listener.Server.Connected
				System.Threading.Thread.Sleep(50)
			Loop
		End If
		If Not m_ListenThread Is Nothing Then
			' The listen thread ends here, so a restart cannot find it still looping.
			m_ListenThread.Join()
			m_ListenThread = Nothing
		End If
		m_bRunning = False
		RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, String.Empty, "Server Stopped", False, Nothing))
		Return True
	End Function
	''' <summary>
	''' Carries one event's thread id, client address, message, error flag and received bytes.
	''' </summary>
	Public Class TCPServerEventArgs
		Inherits EventArgs
		Private m_lThreadID As Long
		Private m_arrBytesRecieved As Byte()
		Private m_szMessage As String = String.Empty
		Private m_objclient As cSimpleTCPClient
		Private m_szClientIP As String = String.Empty
		Private m_bError As Boolean
		Private m_szReplyData As String
		Public Property BytesRecieved() As Byte()
			Get
				Return m_arrBytesRecieved
			End Get
			Set(value As Byte())
				m_arrBytesRecieved = value
			End Set
		End Property
		''' <summary>
		''' Writable, so a handler can place a reply here; it reads as an empty string when unset.
		''' </summary>
		Public Property ReplyData() As String
			Get
				If m_szReplyData Is Nothing Then
					Return String.Empty
				Else
					Return m_szReplyData
				End If
			End Get
			Set(value As String)
				m_szReplyData = value
			End Set
		End Property
		Public ReadOnly Property IsError() As Boolean
			Get
				Return m_bError
			End Get
		End Property
		Public ReadOnly Property Client As cSimpleTCPClient
			Get
				Return m_objclient
			End Get
		End Property

		Public ReadOnly Property ThreadID() As Long
			Get
				Return m_lThreadID
			End Get
		End Property

		''' <summary>
		''' Reads as an empty string when the constructor received Nothing for the address.
		''' </summary>
		Public ReadOnly Property ClientIP() As String
			Get
				If m_szClientIP Is Nothing Then
					Return String.Empty
				Else
					Return m_szClientIP
				End If
			End Get
		End Property
		Public ReadOnly Property Message() As String
			Get
				If m_szMessage Is Nothing Then
					Return Nothing
				Else
					Return m_szMessage
				End If
			End Get
		End Property
		Public Sub New(ByVal lThreadID As Long, ByVal szClientIP As String, ByVal szMessage As String, ByVal bError As Boolean, ByVal arrBytesRecieved As Byte())
			m_lThreadID = lThreadID
			m_szClientIP = szClientIP
			m_szMessage = szMessage
			m_bError = bError
			m_arrBytesRecieved = arrBytesRecieved
		End Sub
	End Class
End Class
