Option Explicit On

Imports System
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports EposDatabase

Public Class cUDPSession
	Private m_objRemoteEndPoint As IPEndPoint
	Private m_szAppPath As String = String.Empty
	Private m_Buffer() As Byte
	''' <summary>
	''' Unbound client used only for replies, so they leave from a system-chosen port and go to the
	''' requester's source endpoint.
	''' </summary>
	Private m_UDPClient As New UdpClient
	Private m_eCurrentJob As cUDPSender.eIRCJobTypes
	Public Const ENDMARKER As Integer = 255
	Public Const SEPERATOR As Integer = 10
	''' <summary>
	''' Filled by cUDPServer.ReceiveMessages through AddData; DoWork reads the completed request
	''' from it.
	''' </summary>
	Public m_DataRecieved As cUDPDataBuffer2
	Private m_objThisEcr As cECRRec


	Private m_objThread As System.Threading.Thread = Nothing

	''' <summary>
	''' Runs DoWork on a new thread so the listen thread is not held up while the reply is built and
	''' sent.
	''' </summary>
	Public Sub Start()
		m_objThread = New Thread(AddressOf Me.DoWork)
		m_objThread.Name = "UDPSession Start"
		m_objThread.Start()
	End Sub

	''' <summary>
	''' Answers one completed request according to its job code; job codes not listed here get no
	''' reply.
	''' </summary>
	Public Sub DoWork()
		Dim lTillNo As Long

		m_eCurrentJob = m_DataRecieved.JobCode

		Select Case m_eCurrentJob
			Case cUDPSender.eIRCJobTypes.eFindTerminal
				lTillNo = 0
				' The request text must parse as a whole number. Anything else leaves 0 and no
				' reply is sent, so only the terminal whose number matches answers.
				If m_DataRecieved.DataString.Length > 0 Then
					Try
						lTillNo = CLng(m_DataRecieved.DataString)
					Catch exS As Exception
						lTillNo = 0
					End Try

				End If

				If lTillNo > 0 AndAlso Not m_objThisEcr Is Nothing AndAlso m_objThisEcr.EcrNo = lTillNo Then
					SendReply(m_objThisEcr.TCPSendString())
				End If
			Case cUDPSender.eIRCJobTypes.eIRCInit
				Dim objTRacking As New cTrackingMaster

				If Not m_objThisEcr Is Nothing Then
					' Refreshes the stored-time value from the tracking table before the record is
					' serialised into the reply.
					m_objThisEcr.LastTableStoredTime = objTRacking.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
					SendReply(m_objThisEcr.TCPSendString())
				End If
			Case cUDPSender.eIRCJobTypes.eBroadCastConfigChange

				Dim objTRacking As New cTrackingMaster

				If Not m_objThisEcr Is Nothing Then
					m_objThisEcr.LastTableStoredTime = objTRacking.MaxTime("TimeLastStored", "LocalTrack=0 AND IsBackup=0")
					SendReply(m_objThisEcr.TCPSendString())
				End If
			Case cUDPSender.eIRCJobTypes.eGetTerminals
				If Not m_objThisEcr Is Nothing Then
					SendReply(m_objThisEcr.TCPSendString())
				End If
			Case cUDPSender.eIRCJobTypes.eIRCBackupHasBacomeMaster
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eIRCSetExchRate
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eLocalRecache
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eSetSessionNo
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eSendMessage
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eReadBioTemplates
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eReadBackgroundImages
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eRemoteLogoffClerk
				SendReply("OK")
			Case cUDPSender.eIRCJobTypes.eGetVLans
				If Not m_objThisEcr Is Nothing Then
					' VLan is converted to its decimal text implicitly, since this file does not
					' turn on Option Strict.
					SendReply(m_objThisEcr.VLan)
				End If
		End Select
	End Sub

	Private Function SendReply(ByVal szData As String) As Boolean
		Return SendReply(m_eCurrentJob, szData)
	End Function

	''' <summary>
	''' Builds a packet in the layout cUDPDataBuffer2.AddData parses: job code, ECR number, VLan, 8
	''' byte total length, data, then ENDMARKER.
	''' </summary>
	Public Function SendReply(ByVal eCurrentJob As cUDPSender.eIRCJobTypes, ByVal szData As String) As Boolean
		Dim arrData() As Byte
		Dim lenJustData, iTotalLength As Long
		Dim lenBytesLen As Long = 8
		Dim lenHeaderData As Long = 3
		Dim arrBytesLen() As Byte
		Dim arrToSend() As Byte

		If szData Is Nothing Then szData = ""
		arrData = cTCPServer2.ConvertStringToByteArray(szData)

		lenJustData = arrData.Length

		arrBytesLen = New Byte(0 To lenBytesLen - 1) {}
		' The total counts every byte: 3 header bytes, 8 length bytes, the data and the end
		' marker. For example, 2 data bytes give 14, with the marker at index 13.
		iTotalLength = lenHeaderData + lenBytesLen + lenJustData + 1
		' BitConverter uses the machine byte order, matching BitConverter.ToInt64 at offset 3 in
		' the receiving buffer.
		arrBytesLen = BitConverter.GetBytes(iTotalLength)

		ReDim arrToSend(0 To iTotalLength - 1)
		arrToSend(0) = CByte(eCurrentJob)
		' Without a terminal record, bytes 1 and 2 stay 0, and a VLan of 0 passes the receiving
		' server's VLan check.
		If Not m_objThisEcr Is Nothing Then
			' Numbers above 255 go as 255, as cUDPSender.CreateSendBuff sends them.
			arrToSend(1) = CByte(Math.Min(m_objThisEcr.EcrNo, ENDMARKER))
			arrToSend(2) = CByte(Math.Min(m_objThisEcr.VLan, ENDMARKER))
		End If
		Array.Copy(arrBytesLen, 0, arrToSend, lenHeaderData, arrBytesLen.Length)
		Array.Copy(arrData, 0, arrToSend, lenBytesLen + lenHeaderData, lenJustData)
		arrToSend(iTotalLength - 1) = ENDMARKER

		Dim lSend As Long = 0
		cLog.Log(m_szAppPath, cLog.eLogType.UDPData_Deail, "Sending Reply To: " & m_objRemoteEndPoint.Address.ToString & " DATA: " & szData & " JOB: " & eCurrentJob)
		' Each Send call passes the whole datagram; an exception or a non-positive count is logged
		' and makes the method return False.
		While lSend < arrToSend.Length
			Dim iSent As Integer

			Try
				iSent = m_UDPClient.Send(arrToSend, arrToSend.Length, m_objRemoteEndPoint)
			Catch ex As Exception
				cLog.Log(m_szAppPath, cLog.eLogType.UDPData_Deail, "SendReply EX: " & ex.Message)
				Return False
			End Try

			If iSent > 0 Then
				lSend += iSent
			Else
				cLog.Log(m_szAppPath, cLog.eLogType.UDPData_Deail, "SendReply Err Sent = " & iSent)
				Return False
			End If
		End While

		cLog.Log(m_szAppPath, cLog.eLogType.UDPData_Deail, "Out SendReply OK")
		Return True
	End Function

	''' <summary>
	''' Releases the reply socket; errors on close are ignored.
	''' </summary>
	Public Sub Close()
		Try
			m_UDPClient.Close()
		Catch ex As Exception
		End Try
	End Sub

	Public Sub New(ByVal szAppPath As String, ByVal objIPEndPoint As IPEndPoint, ByVal objThisEcr As cECRRec)
		m_objRemoteEndPoint = objIPEndPoint
		m_objThisEcr = objThisEcr
		m_DataRecieved = New cUDPDataBuffer2
		m_szAppPath = szAppPath
	End Sub
End Class
