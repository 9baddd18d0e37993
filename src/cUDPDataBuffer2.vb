Option Strict On
Option Explicit On 

Imports EposDatabase

Public Class cUDPDataBuffer2
	''' <summary>
	''' The last byte of every complete packet must equal this value, and AddData checks it before
	''' it accepts a packet.
	''' </summary>
	Public Const ENDMARKER As Integer = 255
	''' <summary>
	''' Used as an offset: the header spans indices 0 to SEPERATOR, so data starts at SEPERATOR + 1.
	''' Also used as the byte count that must be exceeded before the length field is read.
	''' </summary>
	Public Const SEPERATOR As Integer = 10
	''' <summary>
	''' Raw bytes gathered across datagrams. Byte 0 is the job code, byte 1 the ECR number, byte 2
	''' the VLan, bytes 3 to 10 the total packet length as an Int64, then the data, then ENDMARKER.
	''' </summary>
	Private m_arrPacket() As Byte
	Private m_arrData() As Byte

	''' <summary>
	''' Total packet length read from the header. A value of -1 means not yet read and 0 means the
	''' read failed; neither lets a packet complete.
	''' </summary>
	Private m_lBytesExpected As Long
	Private m_bPacketComplete As Boolean
	Private m_szStringData As String

	Private m_ReplyArray() As String
	Private m_iFromEcr As Integer
	Private m_szEcrName As String
	Private m_eJobCode As cUDPSender.eIRCJobTypes

	Private m_eStatus As enumStatusTypes

	Private m_szFromIP As String
	Private m_lFromVLan As Long

	Private m_enc As System.Text.ASCIIEncoding

	''' <summary>
	''' Returns the buffer to its freshly constructed state so it can collect a new packet; the
	''' ASCII encoder is kept.
	''' </summary>
	Public Sub Reset()

		m_arrPacket = Nothing
		m_lBytesExpected = -1
		m_bPacketComplete = False
		m_iFromEcr = -1
		m_eJobCode = cUDPSender.eIRCJobTypes.eIRCNoJobSpecified
		m_szEcrName = String.Empty
		m_szStringData = String.Empty
		m_arrData = Nothing
		m_ReplyArray = Nothing
		m_eStatus = enumStatusTypes.PACKETOK
		m_szFromIP = String.Empty
		m_lFromVLan = 0
	End Sub

	Public Property IPAddress() As String
		Get
			Return m_szFromIP
		End Get
		Set(value As String)
			m_szFromIP = value
		End Set
	End Property

	Public Property VLan() As Long
		Get
			Return m_lFromVLan
		End Get
		Set(value As Long)
			m_lFromVLan = value
		End Set
	End Property

	Public Property Status() As enumStatusTypes
		Get
			Return m_eStatus
		End Get
		Set(value As enumStatusTypes)
			m_eStatus = value
		End Set
	End Property

	Public ReadOnly Property DataArray() As String()
		Get
			Return m_ReplyArray
		End Get
	End Property

	''' <summary>
	''' Default indexer. An index outside the reply array, or an array that is still Nothing before
	''' completion, gives an empty string instead of an exception.
	''' </summary>
	Default Public ReadOnly Property DataArray_String(ByVal iIndex As Integer) As String
		Get
			Dim szRec As String

			szRec = String.Empty
			Try
				szRec = DataArray(iIndex)
			Catch ex As Exception
			End Try

			If szRec Is Nothing Then
				Return String.Empty
			Else
				Return szRec
			End If
		End Get
	End Property

	''' <summary>
	''' Uses the same guarded lookup as the default indexer, so a bad index passes an empty string
	''' to the cUtilities conversion.
	''' </summary>
	Public ReadOnly Property DataArray_Bool(ByVal iIndex As Integer) As Boolean
		Get
			Dim szRec As String = String.Empty

			Try
				szRec = DataArray(iIndex)
			Catch ex As Exception
			End Try

			Return cUtilities.StringToBool(szRec)
		End Get
	End Property

	Public ReadOnly Property DataArray_Long(ByVal iIndex As Integer) As Long
		Get
			Dim szRec As String = String.Empty

			Try
				szRec = DataArray(iIndex)
			Catch ex As Exception
			End Try

			Return cUtilities.StringToLong(szRec)
		End Get
	End Property

	Public ReadOnly Property DataArray_Int(ByVal iIndex As Integer) As Integer
		Get
			Dim szRec As String = String.Empty

			Try
				szRec = DataArray(iIndex)
			Catch ex As Exception
			End Try

			Return cUtilities.StringToInt(szRec)
		End Get
	End Property

	Public ReadOnly Property DataArray_Double(ByVal iIndex As Integer) As Double
		Get
			Dim szRec As String = String.Empty

			Try
				szRec = DataArray(iIndex)
			Catch ex As Exception
			End Try

			Return cUtilities.StringToDouble(szRec)
		End Get
	End Property

	Public ReadOnly Property DataString() As String
		Get
			If m_szStringData Is Nothing Then Return String.Empty
			Return m_szStringData
		End Get
	End Property

	Public ReadOnly Property JobCode() As cUDPSender.eIRCJobTypes
		Get
			Return m_eJobCode
		End Get
	End Property

	Public ReadOnly Property FromEcr() As Integer
		Get
			Return m_iFromEcr
		End Get
	End Property

	Public ReadOnly Property EcrName() As String
		Get
			Return m_szEcrName
		End Get
	End Property

	Public ReadOnly Property PacketComplete() As Boolean
		Get
			Return m_bPacketComplete
		End Get
	End Property

	''' <summary>
	''' Appends one received datagram. A packet may arrive over several calls and is parsed only
	''' when the gathered length exactly equals the length stated in its header.
	''' </summary>
	Public Sub AddData(ByVal arrBytes() As Byte)
		If arrBytes Is Nothing Then
			Exit Sub
		End If

		' The first chunk is kept as the caller's own array, not a copy; later chunks grow a new
		' array through ReDim Preserve.
		If m_arrPacket Is Nothing Then
			m_arrPacket = arrBytes
		Else
			Dim lCur As Long = m_arrPacket.Length
			Dim lNew As Long

			' The new upper bound is old length plus added length minus one, e.g. 6 held bytes
			' plus 8 new bytes gives bounds 0 to 13.
			lNew = m_arrPacket.Length + arrBytes.Length - 1
			ReDim Preserve m_arrPacket(0 To CInt(lNew))
			Array.Copy(arrBytes, 0, m_arrPacket, lCur, arrBytes.Length)
		End If

		' Reading the Int64 at offset 3 needs 11 bytes, so the length is read once more than
		' SEPERATOR bytes are held. A failed read stores 0, which blocks completion.
		If m_lBytesExpected = -1 AndAlso m_arrPacket.Length > SEPERATOR Then
			Try
				m_lBytesExpected = BitConverter.ToInt64(m_arrPacket, 3)
			Catch ex As Exception
				m_lBytesExpected = 0
			End Try
		End If

		' A packet of exactly the expected size that is too short or lacks the end marker is left
		' incomplete with its data cleared.
		If m_arrPacket.Length = m_lBytesExpected And m_lBytesExpected <> 0 Then
			If m_arrPacket.Length > (SEPERATOR + 1) Then
				If m_arrPacket(m_arrPacket.Length - 1) = ENDMARKER Then
					m_bPacketComplete = True
					' Data length is the total minus 12 (11 header bytes and the end marker); e.g.
					' a 14 byte packet yields 2 data bytes copied from index 11.
					ReDim m_arrData(0 To m_arrPacket.Length - SEPERATOR - 3)
					Array.Copy(m_arrPacket, SEPERATOR + 1, m_arrData, 0, m_arrData.Length)
					' ASCII decoding turns bytes above 127 into question marks; the text is then
					' split on line feeds into the DataArray fields.
					m_szStringData = m_enc.GetString(m_arrData, 0, m_arrData.Length)
					m_ReplyArray = Split(m_szStringData, vbLf)
					m_eStatus = enumStatusTypes.PACKETOK

					' Header bytes are read only on completion, so JobCode, FromEcr and VLan keep
					' their defaults for partial packets; FromEcr and VLan range from 0 to 255.
					m_eJobCode = CType(m_arrPacket(0), cUDPSender.eIRCJobTypes)
					m_iFromEcr = m_arrPacket(1)
					m_lFromVLan = m_arrPacket(2)
				Else
					m_bPacketComplete = False
					m_szStringData = ""
					m_arrData = Nothing
				End If
			Else
				m_bPacketComplete = False
				m_szStringData = ""
				m_arrData = Nothing
			End If
		End If
	End Sub

	Public ReadOnly Property DataBytes() As Byte()
		Get
			Return m_arrData
		End Get
	End Property

	Public ReadOnly Property DataLength() As Long
		Get
			If m_arrData Is Nothing Then Return 0
			Return m_arrData.Length
		End Get
	End Property

	Public Sub New()
		m_szStringData = String.Empty
		m_iFromEcr = -1
		m_szEcrName = String.Empty
		m_eJobCode = cUDPSender.eIRCJobTypes.eIRCNoJobSpecified
		m_szFromIP = String.Empty
		m_enc = New System.Text.ASCIIEncoding()
		m_lBytesExpected = -1
		m_bPacketComplete = False
	End Sub

	Public Enum enumStatusTypes
		PACKETOK
		TIMEOUT
		EXCEPTION
		NOTCONNECTED
	End Enum
End Class
