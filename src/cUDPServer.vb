Imports System
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Collections
Imports EposDatabase

Public Class cUDPServer
	''' <summary>
	''' Listening socket bound to the port passed to StartServer; StopServer closes it to unblock
	''' the receive loop.
	''' </summary>
	Private m_receivingUdpClient As UdpClient = Nothing
	''' <summary>
	''' Receive replaces this with the sender of each datagram, which supplies both the session key
	''' and the reply address.
	''' </summary>
	Private m_RemoteIpEndPoint As New IPEndPoint(IPAddress.Any, 0)
	Private m_ThreadReceive As System.Threading.Thread = Nothing
	Private m_szAppPath As String = String.Empty
	''' <summary>
	''' Maps a sender IP string to the cUDPSession holding its partly received packet; an entry is
	''' removed once its packet completes.
	''' </summary>
	Private m_Collection As New Hashtable
	Public Event DataRecieved(sender As Object, e As cUDPSender.UDPSenderEventArgs)
	Public Const ENDMARKER As Integer = 255
	Public Const SEPERATOR As Integer = 10
	Private m_ThisEcr As cECRRec = Nothing
	''' <summary>
	''' Loop flag for ReceiveMessages, cleared by StopServer before the socket is closed so the loop
	''' exits after the resulting receive failure.
	''' </summary>
	Private m_bRunning As Boolean = True
	Private m_objCallingForm As System.Windows.Forms.Form = Nothing
	Private Delegate Sub DelegateRaiseEvent(objRemoteIpEndPoint As IPEndPoint, objSession As cUDPSession)
	Private m_bUsePumpQue As Boolean = False

	''' <summary>
	''' First-in first-out list of completed packets used when UsePumpQue is set. The listen thread
	''' fills it and GetNextPumpQueItem drains it, both under m_objPumpLock.
	''' </summary>
	Private m_arrPumpQue As Collection = New Collection()

	Public ReadOnly Property CurrentSessions() As Long
		Get
			Return m_Collection.Count
		End Get
	End Property

	Public Property UsePumpQue() As Boolean
		Get
			Return m_bUsePumpQue
		End Get
		Set(value As Boolean)
			m_bUsePumpQue = value
		End Set
	End Property

	''' <summary>
	''' Sets up this terminal's record, either loaded through cTerminalConfig or copied from
	''' objThisEcr, then opens the socket and starts the listen thread. Returns False only if one of
	''' those steps throws; repeat calls reuse an existing socket and thread.
	''' </summary>
	Public Function StartServer(ByVal szAppPath As String, ByVal lPort As Integer, objThisEcr As cECRRec, bUsePumpQue As Boolean) As Boolean
		Dim bReturn As Boolean = True

		m_szAppPath = szAppPath
		If m_ThisEcr Is Nothing Then m_ThisEcr = New cECRRec()
		If objThisEcr Is Nothing Then
			Dim objCfg As New cTerminalConfig
			If objCfg.Find("", True) Then
				objCfg.LoadEcrRec(m_szAppPath, m_ThisEcr)
			End If
			objCfg.Close()
		Else
			' Goes through the property so the caller's record is copied into this server's own
			' instance rather than shared.
			ThisEcr = objThisEcr
		End If

		UsePumpQue = bUsePumpQue

		Try
			If m_receivingUdpClient Is Nothing Then
				m_receivingUdpClient = New UdpClient(lPort)
			End If

			If m_ThreadReceive Is Nothing Then
				m_bRunning = True
				m_ThreadReceive = New Threading.Thread(AddressOf Me.ReceiveMessages)
				m_ThreadReceive.Name = "UDP Listen Thread"
				m_ThreadReceive.Start()
			End If
		Catch ex As Exception
			bReturn = False
		End Try

		Return bReturn
	End Function

	Public Property ThisEcr() As cECRRec
		Get
			Return m_ThisEcr
		End Get
		Set(value As cECRRec)
			If m_ThisEcr Is Nothing Then
				m_ThisEcr = New cECRRec
			End If

			m_ThisEcr.InitFromEcrRec(value)
		End Set
	End Property

	''' <summary>
	''' The flag is cleared first so that the receive exception raised by Close ends the loop
	''' instead of being retried.
	''' </summary>
	Public Sub StopServer()
		m_bRunning = False
		If Not m_receivingUdpClient Is Nothing Then
			Try
				m_receivingUdpClient.Close()
			Catch ex As Exception
			End Try
			m_receivingUdpClient = Nothing
		End If
		cUtilities.AbortThread(m_ThreadReceive)
	End Sub

	''' <summary>
	''' Runs on the listen thread. Each datagram is appended to its sender's session buffer, and a
	''' packet is dispatched only when that buffer reports it complete.
	''' </summary>
	Public Sub ReceiveMessages()

		Try
			While m_bRunning
				Dim receiveBytes As Byte() = Nothing

				If Not m_receivingUdpClient Is Nothing Then
					Try
						receiveBytes = m_receivingUdpClient.Receive(m_RemoteIpEndPoint)
					Catch ex As Exception
						' A failed receive, such as after StopServer closes the socket, is treated
						' as no data, and the loop then checks m_bRunning again.
						receiveBytes = Nothing
					End Try
				Else
					receiveBytes = Nothing
				End If
				If Not receiveBytes Is Nothing Then
					Dim szFrom As String
					Dim objSession As cUDPSession
					Dim bVLAnOK As Boolean

					szFrom = m_RemoteIpEndPoint.Address.ToString
					If Not szFrom Is Nothing Then
						If m_Collection.ContainsKey(szFrom) Then
							objSession = CType(m_Collection.Item(szFrom), cUDPSession)
						Else
							objSession = New cUDPSession(m_szAppPath, m_RemoteIpEndPoint, m_ThisEcr)
							m_Collection.Add(szFrom, objSession)
						End If

						objSession.m_DataRecieved.AddData(receiveBytes)
						If objSession.m_DataRecieved.PacketComplete Then
							' A packet is accepted when its VLan byte matches this terminal's VLan
							' or is 0; SendReply emits 0 when it has no terminal record.
							If objSession.m_DataRecieved.VLan = m_ThisEcr.VLan Then
								bVLAnOK = True
							Else
								bVLAnOK = False
							End If
							If objSession.m_DataRecieved.VLan = 0 Then bVLAnOK = True

							If bVLAnOK Then
								objSession.m_DataRecieved.IPAddress = szFrom

								' The session replies on its own thread, and the same session is
								' then passed on for the event or the pump queue.
								objSession.Start()
								TriggerDataRecieved(m_RemoteIpEndPoint, objSession)

							End If
							' The session is dropped whether or not it was accepted, so the next
							' datagram from that address starts a new packet.
							m_Collection.Remove(szFrom)
						End If

						receiveBytes = New [Byte](0) {}
					End If
				End If
			End While
		Catch threadException As ThreadAbortException
		End Try
	End Sub

	''' <summary>
	''' In pump mode the packet is only queued. Otherwise, if a form is set and the caller is on
	''' another thread, Invoke marshals the call to the form's thread, waits for the handlers to
	''' finish, and re-enters this method there to raise the event.
	''' </summary>
	Private Sub TriggerDataRecieved(ByVal objRemoteIpEndPoint As IPEndPoint, ByVal objSession As cUDPSession)
		If UsePumpQue Then
			SyncLock m_objPumpLock
				Try
					m_arrPumpQue.Add(New cPumpQueItem(objRemoteIpEndPoint, objSession), Guid.NewGuid.ToString)
				Catch ex As Exception
				End Try
			End SyncLock
		Else
			If Not m_objCallingForm Is Nothing Then
				If m_objCallingForm.InvokeRequired Then
					Dim d As New DelegateRaiseEvent(AddressOf TriggerDataRecieved)

					Try
						m_objCallingForm.Invoke(d, New Object() {objRemoteIpEndPoint, objSession})
					Catch exEx As Exception
					End Try
				Else
					RaiseEvent DataRecieved(Me, New cUDPSender.UDPSenderEventArgs(m_RemoteIpEndPoint, objSession.m_DataRecieved))
				End If
			Else
				RaiseEvent DataRecieved(Me, New cUDPSender.UDPSenderEventArgs(m_RemoteIpEndPoint, objSession.m_DataRecieved))
			End If
		End If
	End Sub

	''' <summary>
	''' This lock is Shared, so every cUDPServer instance serialises its queue access on the same
	''' lock.
	''' </summary>
	Private Shared m_objPumpLock As New Object()

	''' <summary>
	''' Returns and removes the oldest queued item, found at index 1 of the one-based Collection;
	''' returns Nothing when the queue is empty.
	''' </summary>
	Public Function GetNextPumpQueItem() As cPumpQueItem
		Dim objReturn As cPumpQueItem = Nothing

		SyncLock m_objPumpLock
			Try
				If m_arrPumpQue.Count > 0 Then
					objReturn = CType(m_arrPumpQue(1), cPumpQueItem)
					m_arrPumpQue.Remove(1)
				End If
			Catch ex As Exception
			End Try
		End SyncLock

		Return objReturn
	End Function

	Public ReadOnly Property PumpQueLength() As Integer
		Get
			Return m_arrPumpQue.Count
		End Get
	End Property

	''' <summary>
	''' Drops a pending session by its IP key; unknown keys are ignored.
	''' </summary>
	Public Sub SessionEnded(ByVal szSession As String, ByVal bNormal As Boolean)
		If m_Collection.ContainsKey(szSession) Then
			Dim objSession As cUDPSession

			objSession = CType(m_Collection.Item(szSession), cUDPSession)
			m_Collection.Remove(szSession)
		End If
	End Sub

	''' <summary>
	''' With a Nothing form, DataRecieved fires on the listen thread.
	''' </summary>
	Public Sub New(ByVal objCallingForm As System.Windows.Forms.Form)
		m_objCallingForm = objCallingForm
	End Sub

       ''' <summary>
       ''' Pairs the sender endpoint with its session for consumers polling the pump queue.
       ''' </summary>
       Public Class cPumpQueItem
           Public m_objUDPSession As cUDPSession
           Public m_objEndPoint As IPEndPoint
           Public Sub New(ByVal objEndPoint As IPEndPoint, ByVal objUDPSession As cUDPSession)
               m_objEndPoint = objEndPoint
               m_objUDPSession = objUDPSession
           End Sub
       End Class
End Class
