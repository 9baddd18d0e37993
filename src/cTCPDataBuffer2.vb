''' <summary>
''' Collects the bytes of one framed message from a socket, either into memory or straight into a
''' file, and decodes the finished frame. Callers pass each received chunk to AddData and then read
''' PacketComplete and Status. Once a frame is complete they use DataString, DataArray, the default
''' indexer and the init fields. A frame is one type byte, then an 8-byte Int64 giving the total
''' frame length (header included), then the payload, then one ENDMARKER byte, so the payload is the
''' total minus 10 bytes. Reset clears the decoded results and counters so the same instance can
''' take another frame.
''' </summary>
Public Class cTCPDataBuffer2
    'Holds IRC Comms of Large Data Blocks - Used for serverto server comms.
    Enum enumStatusTypes
        PACKETOK
        TIMEOUT
        EXCEPTION
        NOTCONNECTED
        SESSIONTERMINATED
        PACKETOVERLOAD
        FAILEDTOSEND
    End Enum

    ''' <summary>
    ''' PacketType derives this from the first frame byte; POS and KV init packets both map to
    ''' eInitPacket.
    ''' </summary>
    Enum ePacketType
        eNormal
        eInitPacket
        ePingBack
        eDisconnect
    End Enum


    Private m_arrPacket() As Byte 'Holds the Packet As It comes in over the socket.
    Private m_arrData() As Byte 'Holds extracted data Parts.
    Private m_arrTemp() As Byte 'holds data before we know how long the packet is.
    ''' <summary>
    ''' -1 means the 9-byte header has not been read yet, and AddData keeps buffering into m_arrTemp
    ''' until it has.
    ''' </summary>
    Private m_lBytesExpected As Long 'Stores how many bytes of data a packet of received data is
    Private m_bPacketComplete As Boolean 'stores whether we have had enough to read yet.
    Private m_szStringData As String 'Holds data as string.
    Private m_iFromEcr As Integer = -1 'holds from Ecr on inital filter.
    Private m_szEcrName As String = String.Empty
    Private m_eJobCode As cTCPServer2.IRCJobTypes = cTCPServer2.IRCJobTypes.NoJobSpecified
    Private m_eKVJobCode As cTCPServer2.IRCKV2JobTypes = cTCPServer2.IRCKV2JobTypes.NoJobSpecified
    Private m_eStatus As enumStatusTypes
    Private m_szJobData As String 'header for storing any data from a notification colect after opening a tcp socket
    Private m_lFromVLan As Long 'to be used in conjunction with notification collect
    Private m_lBytesRecieved As Long
    Private m_szError As String = String.Empty

    'File handle for reading straight to disk (usefull for large transfers).
    Private m_fs As System.IO.FileStream

    Private m_lBlockNo As Long 'Holds total no of blocks read for reconstruction.

    'Largest packet a header may declare; a larger one is refused before anything is allocated.
    Private Const MAX_PACKET_BYTES As Long = 64 * 1024 * 1024

    ''' <summary>
    ''' Checked in this order, so a ping-back type byte wins. Every branch reads m_arrPacket(0), so
    ''' this can only be called after a header has allocated the packet buffer.
    ''' </summary>
    Public ReadOnly Property PacketType() As ePacketType
        Get
            If isPingBack Then
                Return ePacketType.ePingBack
            ElseIf isDisconnectPacket Then
                Return ePacketType.eDisconnect
            ElseIf isPosInitPacket Then
                Return ePacketType.eInitPacket
            ElseIf isKVInitPacket Then
                Return ePacketType.eInitPacket
            Else
                Return ePacketType.eNormal
            End If
        End Get
    End Property

    ''' <summary>
    ''' Puts m_lBytesExpected back to -1, so the next AddData reads a fresh header, and sets Status
    ''' to TIMEOUT until a frame completes.
    ''' </summary>
    Public Sub Reset()
        m_arrPacket = Nothing
        m_lBytesExpected = -1
        m_bPacketComplete = False
        m_iFromEcr = -1
        m_szEcrName = String.Empty
        m_szStringData = String.Empty
        If Not m_ArrszData Is Nothing Then
            ' The string array keeps its length with every element set to Nothing, so DataArray
            ' still returns an array after Reset.
            Array.Clear(m_ArrszData, 0, m_ArrszData.Length)
        End If
        If Not m_arrData Is Nothing Then
            Array.Clear(m_arrData, 0, m_arrData.Length)
            m_arrData = Nothing
        End If
        If Not m_arrTemp Is Nothing Then
            Array.Clear(m_arrTemp, 0, m_arrTemp.Length)
            m_arrTemp = Nothing
        End If
        m_szJobData = String.Empty
        m_eJobCode = cTCPServer2.IRCJobTypes.NoJobSpecified
        m_eKVJobCode = cTCPServer2.IRCKV2JobTypes.NoJobSpecified
        m_szError = String.Empty
        m_eStatus = enumStatusTypes.TIMEOUT
        m_lFromVLan = 0
        m_lBytesRecieved = 0
        m_lBlockNo = 0
        ' Closes any file this buffer was writing, which ends that transfer.
        If m_fs IsNot Nothing Then
            EposDatabase.cUtilities.CloseFileStream(m_fs)
        End If
    End Sub

    Public ReadOnly Property ErrorMessage() As String
        Get
            Select Case m_eStatus
                ' Returns the captured exception message when one was recorded, otherwise a
                ' generic word.
                Case enumStatusTypes.EXCEPTION : If m_szError IsNot Nothing AndAlso m_szError.Length > 0 Then Return m_szError Else Return "Exception"
                Case enumStatusTypes.NOTCONNECTED : Return "Not Connected"
                Case enumStatusTypes.PACKETOK : Return String.Empty
                Case enumStatusTypes.PACKETOVERLOAD : Return "Packet Error"
                Case enumStatusTypes.SESSIONTERMINATED : Return "Session Ended"
                Case enumStatusTypes.TIMEOUT : Return "Timeout"
                Case enumStatusTypes.FAILEDTOSEND : Return "Failed To Send Data"
            End Select
            Return "Unknown Error"
        End Get
    End Property

    Public Property VLan() As Long
        Get
            Return m_lFromVLan
        End Get
        Set(ByVal Value As Long)
            m_lFromVLan = Value
        End Set
    End Property

    Public Property Status() As enumStatusTypes
        Get
            Return m_eStatus
        End Get
        Set(ByVal Value As enumStatusTypes)
            m_eStatus = Value
        End Set
    End Property

    Public ReadOnly Property JobData() As String
        Get
            If m_szJobData Is Nothing Then m_szJobData = String.Empty
            Return m_szJobData
        End Get
    End Property

    ''' <summary>
    ''' Default property, so buffer(2) gives the third line-feed field. An index past the end, or a
    ''' negative one, gives an empty string instead of throwing. After Reset the element itself can
    ''' be Nothing.
    ''' </summary>
    Default Public ReadOnly Property GetDataArray(ByVal iPos As Integer) As String
        Get
            Dim szRet As String = String.Empty
            If Not m_ArrszData Is Nothing AndAlso iPos < m_ArrszData.Length Then
                Try
                    szRet = m_ArrszData(iPos)
                Catch ex As Exception
                End Try
            End If

            Return szRet
        End Get
    End Property

    ''' <summary>
    ''' Parses the field with Val, which reads the leading number and stops at the first other
    ''' character: "42 items" gives 42, while "abc" or a missing field gives 0.
    ''' </summary>
    Public ReadOnly Property GetDataArrayValue(ByVal iPos As Integer) As Long
        Get
            Dim szRet As String = String.Empty
            Dim lRet As Long = 0
            If Not m_ArrszData Is Nothing Then
                Try
                    szRet = m_ArrszData(iPos)
                Catch ex As Exception
                End Try
            End If
            If szRet IsNot Nothing AndAlso szRet.Length > 0 Then
                Try
                    lRet = Val(szRet)
                Catch ex As Exception
                End Try
            End If
            Return lRet
        End Get
    End Property


    ''' <summary>
    ''' The payload split on line feeds; it is filled only when a frame completes in memory.
    ''' </summary>
    Private m_ArrszData() As String 'Array of strings data elements.
    Public ReadOnly Property DataArray() As String()
        Get
            Return m_ArrszData
        End Get
    End Property

    Public ReadOnly Property DataString() As String
        Get
            If m_szStringData Is Nothing Then m_szStringData = String.Empty
            Return m_szStringData
        End Get
    End Property

    Public ReadOnly Property JobCode() As cTCPServer2.IRCJobTypes
        Get
            Return m_eJobCode
        End Get
    End Property

    ''' <summary>
    ''' Keeps the KV job code's numeric value but types it as IRCJobTypes, so compare it with
    ''' IRCKV2JobTypes values.
    ''' </summary>
    Public ReadOnly Property KVJobCode() As cTCPServer2.IRCJobTypes
        Get
            Return CType(m_eKVJobCode, cTCPServer2.IRCJobTypes)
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

    Public ReadOnly Property isPingBack() As Boolean
        Get
            If m_arrPacket(0) = cTCPServer2.PacketTypes.PINGBACK Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property isPosInitPacket() As Boolean
        Get
            ' Uses And, so both the type byte and the string search are evaluated, and the marker
            ' text may appear anywhere in the payload, not only in field 0.
            If m_arrPacket(0) = cTCPServer2.PacketTypes.INITJOB And m_szStringData.IndexOf("INITJOB") > -1 Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property isKVInitPacket() As Boolean
        Get
            If m_arrPacket(0) = cTCPServer2.PacketTypes.INITJOB And m_szStringData.IndexOf("INKVJOB") > -1 Then Return True
            Return False
        End Get
    End Property

    Public ReadOnly Property BytesRecieved() As Long
        Get
            Return m_lBytesRecieved
        End Get
    End Property

    Public ReadOnly Property isDisconnectPacket() As Boolean
        Get
            If m_arrPacket(0) = cTCPServer2.PacketTypes.DISCONNECT Then Return True
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Appends the first lBytesToAdd bytes of arrToAdd to arrMain, creating arrMain when it is
    ''' Nothing. Each call reallocates and copies the whole array: 4 bytes then 5 bytes leaves a
    ''' 9-byte array.
    ''' </summary>
    Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
        Dim lEnd As Long
        If Not arrMain Is Nothing Then
            lEnd = arrMain.Length
            ReDim Preserve arrMain(lEnd + lBytesToAdd - 1)
        Else
            ReDim arrMain(lBytesToAdd - 1)
        End If
        ' lEnd stays 0 when arrMain was Nothing, so the copy starts at the front.
        Array.Copy(arrToAdd, 0, arrMain, lEnd, lBytesToAdd)
    End Sub

    Public ReadOnly Property IsFileStream() As Boolean
        Get
            If m_fs Is Nothing Then Return False
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Takes one received chunk. Until the header is known, bytes gather in m_arrTemp. After that
    ''' they go into m_arrPacket or the file stream, and once the count equals the header's total
    ''' the frame is checked and decoded.
    ''' </summary>
    Public Sub AddData(ByVal arrBytes() As Byte, ByVal iBytesToAdd As Integer)
        Dim lOvershoot As Long
        If Not arrBytes Is Nothing Then
            'Set the number of bytes we expect to recieve the first time around.
            If m_lBytesExpected = -1 Then
                AddToArray(arrBytes, m_arrTemp, iBytesToAdd)
                If m_arrTemp.Length >= 9 Then
                    Try
                        ' Bytes 1 to 8 hold the total frame length as an Int64 in the machine's
                        ' byte order; byte 0 is the packet type.
                        m_lBytesExpected = BitConverter.ToInt64(m_arrTemp, 1)
                    Catch ex As Exception
                        m_lBytesExpected = -1
                    End Try
                End If

                If m_lBytesExpected > -1 Then
                    'The packet starts with every byte held so far, the header included.
                    arrBytes = m_arrTemp
                    iBytesToAdd = m_arrTemp.Length
                    ' Restarts at zero because earlier partial-header calls only counted their
                    ' bytes without keeping them outside m_arrTemp.
                    m_lBytesRecieved = 0
                    m_arrTemp = Nothing
                    If m_fs Is Nothing Then
                        If m_arrPacket Is Nothing Then
                            ' On refusal, m_lBytesExpected goes back to -1, so the next chunk is
                            ' read as the start of a new header.
                            If m_lBytesExpected > MAX_PACKET_BYTES Then
                                m_eStatus = enumStatusTypes.PACKETOVERLOAD
                                m_lBytesExpected = -1
                                arrBytes = Nothing
                            Else
                                Try
                                    ' Sized for the whole frame, header included. An allocation
                                    ' failure drops the chunk just as the size limit does, but
                                    ' leaves Status unchanged.
                                    ReDim m_arrPacket(m_lBytesExpected - 1)
                                Catch ex As Exception
                                    m_lBytesExpected = -1
                                    arrBytes = Nothing
                                End Try
                            End If
                        End If
                    End If
                End If
            End If

            If Not arrBytes Is Nothing Then
                If m_fs Is Nothing Then
                    If Not m_arrPacket Is Nothing Then
                        'Add the bytes to the array
                        If m_lBytesRecieved + iBytesToAdd <= m_arrPacket.Length Then
                            ' Example: with 20 bytes expected and 15 held, a 5-byte chunk lands at
                            ' index 15 and completes the frame, while an 8-byte chunk would not
                            ' fit and is only counted.
                            Array.Copy(arrBytes, 0, m_arrPacket, m_lBytesRecieved, iBytesToAdd)
                            m_lBytesRecieved += iBytesToAdd
                        Else
                            'Counted without being kept, so the overload below is flagged.
                            m_lBytesRecieved += iBytesToAdd
                        End If
                    Else
                        ' Reached while the header is still incomplete. The chunk is already in
                        ' m_arrTemp, so it is only counted here, and that count is discarded once
                        ' the header is read.
                        m_lBytesRecieved += iBytesToAdd
                    End If
                Else
                    'We have overshot a little if the packet size matches the blocksize
                    If m_lBytesRecieved + iBytesToAdd > m_lBytesExpected Then
                        ' Trims the chunk so the file gets exactly the expected bytes: with 1000
                        ' expected, 900 written and a 256-byte chunk, the overshoot is 156 and 100
                        ' bytes are written.
                        lOvershoot = ((m_lBytesRecieved + iBytesToAdd) - m_lBytesExpected)
                        iBytesToAdd -= lOvershoot
                    End If
                    If iBytesToAdd > 0 Then
                        Try
                            ' On a failed write the count is not advanced, the chunk is lost, and
                            ' Status carries EXCEPTION with the message.
                            m_fs.Write(arrBytes, 0, iBytesToAdd)
                            m_lBytesRecieved += iBytesToAdd
                        Catch ex As Exception
                            'Couldn't write to file.
                            m_szError = ex.Message
                            m_eStatus = enumStatusTypes.EXCEPTION
                        End Try
                    End If
                End If

                'We at least have an expected no of bytes
                If m_lBytesExpected <> -1 Then
                    'if we have too many bytes then trigger an overload
                    If m_lBytesRecieved > m_lBytesExpected Then
                        ' Only the in-memory path can get here, because file writes are trimmed to
                        ' the expected count. BlockCount is not advanced for this chunk.
                        m_eStatus = enumStatusTypes.PACKETOVERLOAD
                        Return
                        'if we have the exact amount extract the data if we can.
                    ElseIf m_lBytesRecieved = m_lBytesExpected Then
                        If m_fs Is Nothing Then
                            'actually check to see if we have an end marker.
                            If m_arrPacket.Length >= 9 Then
                                ' Framing check: at least 9 bytes and a final byte equal to
                                ' ENDMARKER. Otherwise the frame stays incomplete and Status keeps
                                ' its earlier value.
                                If m_arrPacket(m_arrPacket.Length - 1) = cTCPServer2.ENDMARKER Then
                                    m_bPacketComplete = True
                                    ' The payload is the frame minus 10 control bytes (type,
                                    ' 8-byte length, end marker). A 15-byte frame gives 5 payload
                                    ' bytes, taken from indices 9 to 13.
                                    ReDim m_arrData(m_arrPacket.Length - 11)

                                    'Extract the data (do not copy the control bytes).
                                    Array.Copy(m_arrPacket, 9, m_arrData, 0, m_arrData.Length)

                                    'Create a string version.
                                    m_szStringData = System.Text.Encoding.Default.GetString(m_arrData, 0, m_arrData.Length)

                                    ' Set before the split and field extraction so that any of
                                    ' those steps can still downgrade it to EXCEPTION.
                                    m_eStatus = enumStatusTypes.PACKETOK

                                    'return the data Split into an array for quick access
                                    Try
                                        ' Splits on line feed only, so a payload using CR LF pairs
                                        ' keeps the CR at the end of each field.
                                        m_ArrszData = Split(m_szStringData, vbLf)
                                    Catch ex As Exception
                                        m_eStatus = enumStatusTypes.EXCEPTION
                                    End Try

                                    ' Init payload layout: field 0 holds the marker, then the
                                    ' from-ECR number, ECR name, VLan, job code and job data. A
                                    ' missing field raises an index error, so that field takes its
                                    ' default and Status becomes EXCEPTION, while fields read
                                    ' earlier keep their values.
                                    If isPosInitPacket Then
                                        'extract any other data
                                        Try
                                            ' Val gives 0 for non-numeric text instead of
                                            ' throwing.
                                            m_iFromEcr = Val(m_ArrszData(1))
                                        Catch ex As Exception
                                            m_iFromEcr = 0
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_szEcrName = m_ArrszData(2)
                                        Catch ex As Exception
                                            m_szEcrName = String.Empty
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_lFromVLan = Val(m_ArrszData(3))
                                        Catch ex As Exception
                                            m_lFromVLan = 0
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            ' The text is converted implicitly to the enum, so it
                                            ' must be numeric; anything else throws and falls back
                                            ' to NoJobSpecified.
                                            m_eJobCode = m_ArrszData(4)
                                        Catch ex As Exception
                                            m_eJobCode = cTCPServer2.IRCJobTypes.NoJobSpecified
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_szJobData = m_ArrszData(5)
                                        Catch ex As Exception
                                            m_szJobData = String.Empty
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                    End If
                                    ' Same field layout as the POS init packet, but the job code
                                    ' is stored as an IRCKV2JobTypes value.
                                    If isKVInitPacket Then
                                        'extract any other data
                                        Try
                                            m_iFromEcr = Val(m_ArrszData(1))
                                        Catch ex As Exception
                                            m_iFromEcr = 0
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_szEcrName = m_ArrszData(2)
                                        Catch ex As Exception
                                            m_szEcrName = String.Empty
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_lFromVLan = Val(m_ArrszData(3))
                                        Catch ex As Exception
                                            m_lFromVLan = 0
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_eKVJobCode = m_ArrszData(4)
                                        Catch ex As Exception
                                            m_eKVJobCode = cTCPServer2.IRCKV2JobTypes.NoJobSpecified
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                        Try
                                            m_szJobData = m_ArrszData(5)
                                        Catch ex As Exception
                                            m_szJobData = String.Empty
                                            m_eStatus = enumStatusTypes.EXCEPTION
                                        End Try
                                    End If
                                Else
                                    m_bPacketComplete = False
                                    m_szStringData = String.Empty
                                    m_arrData = Nothing
                                End If
                            Else
                                m_bPacketComplete = False
                                m_szStringData = String.Empty
                                m_arrData = Nothing
                            End If
                        Else
                            'This is a file transfer but we have all of the data now. return a packetok
                            m_bPacketComplete = True
                            m_eStatus = enumStatusTypes.PACKETOK
                        End If
                    End If
                End If
                ' Counts every call whose chunk got past the header stage, partial-header calls
                ' included. Chunks refused by the size limit or cut off by the overload return are
                ' not counted.
                m_lBlockNo += 1
            End If
        End If
    End Sub

    ReadOnly Property BlockCount() As Long
        Get
            Return m_lBlockNo
        End Get
    End Property

    ''' <summary>
    ''' Payload bytes without header or end marker; Nothing until a frame completes in memory.
    ''' </summary>
    Public ReadOnly Property DataBytes() As Byte()
        Get
            Return m_arrData
        End Get
    End Property

    Public ReadOnly Property DataLength() As Long
        Get
            If m_arrData Is Nothing Then Return 0
            Return (m_arrData.Length)
        End Get
    End Property

    ''' <summary>
    ''' With lExpectedBytes of -1, the first 9 bytes are read as a header. Any other value skips
    ''' header parsing and counts received bytes against that value. Passing a FileStream sends the
    ''' bytes to that file instead of memory.
    ''' </summary>
    Public Sub New(ByVal fs As System.IO.FileStream, ByVal lExpectedBytes As Long)
        'Holds IRC Comms of Large Data Blocks - USed for serverto server comms.
        Reset()
        m_lBytesExpected = lExpectedBytes
        m_bPacketComplete = False
        m_fs = fs
    End Sub
End Class
