' Handles the replies a TCP session sends back to a connected till, and the file, clerk and
' time-and-attendance jobs that produce them. Normal replies go through CreateSendBuff, which
' frames them as a type byte, an 8-byte total length, the payload and an end marker, and are then
' written to the client socket. SendFileReply instead streams an already opened file stream
' without framing. DoFileJob routes the file jobs by m_eCurrentJob and resolves every
' till-supplied name through AppFolderPath, so it stays under m_szAppPath. Shared tables are each
' guarded by their own lock: the clerk status under m_ClerkStatusLock, time and attendance under
' m_TAUpdateLock, and the recordset map built by InitTypes under m_objTypesLock.
Option Strict On
Imports EposDatabase
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading
Imports System.Text
Imports System.IO
Imports System.Data.SqlClient


Imports System.IO.Ports


Partial Public Class cTCPSession
#Region "Configuration Section"

  ''' <summary>
  ''' Base folder for every path this session touches. CopyProgUpdate joins it to file names by
  ''' plain concatenation, so there it is expected to end with a directory separator.
  ''' </summary>
  Dim m_szAppPath As String = String.Empty
  Dim m_szClientIP As String = String.Empty

  ''' <summary>
  ''' Key into cTCPServer2.gblClerkStatus for SetClerkLock, and the till number reported in every
  ''' status event; starts at -1.
  ''' </summary>
  Dim m_iEcrNo As Integer = -1
  Dim m_szEcrName As String = String.Empty
  Dim m_lVlan As Long = 0
  Dim m_iJobPacketNo As Integer = 0

  ''' <summary>
  ''' Taken from the ECR record passed to the constructor; stays 0 when none is given.
  ''' </summary>
  Dim m_iThisEcrNo As Integer = 0
  Dim m_bHandheld As Boolean = False

  ''' <summary>
  ''' Given a new value for each session object in the constructor.
  ''' </summary>
  Dim m_szGUID As String = String.Empty
  ' In case the handheld wants to see if we are holding the communications line for total time unless we detect an error.
  Dim m_bCommsErrorTimeout As Boolean = False
  ''' <summary>
  ''' Name of the last file SendFileReply handled, set whether or not the send succeeded.
  ''' </summary>
  Dim m_szFileNameSent As String = String.Empty

  ''' <summary>
  ''' Set only after a biometric-template upload through SendImage has been fully received.
  ''' </summary>
  Dim m_bReadBioTemplates As Boolean = False

  ''' <summary>
  ''' Set only after a rear-display image upload through SendImage has been fully received.
  ''' </summary>
  Dim m_bReadBackgroundImages As Boolean = False
  Dim m_arrEposKVPackets As ArrayList = New ArrayList

#End Region

#Region "Private Methods"
  ''' <summary>
  ''' Moves the source file to the destination file
  ''' </summary>
  ''' <param name="SourceFileName"></param>
  ''' <param name="DestFileName"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Private Function MoveFileEx(ByVal SourceFileName As String, ByVal DestFileName As String) As Boolean
    ' Up to five attempts; each one deletes the destination first so File.Move cannot fail on an
    ' existing file. A failed attempt sleeps 300 ms, so a move that never succeeds takes about 1.5
    ' seconds.
    Dim lAttempts As Integer
    Dim bFailed As Boolean = False
    Dim szError As String = String.Empty
    ' A missing source is not retried, because waiting would not make it appear.
    If Not System.IO.File.Exists(SourceFileName) Then
      bFailed = True
      szError = "File: " & SourceFileName & " Does Not Exist For MoveFileEx"
      If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, szError))
    Else

      For lAttempts = 1 To 5
        bFailed = False
        ' A destination that cannot be deleted skips the move for this attempt and goes straight
        ' to the retry sleep.
        If Not cUtilities.DeleteFile(DestFileName) Then
          bFailed = True
        End If
        If Not bFailed Then
          Try
            File.Move(SourceFileName, DestFileName)
          Catch ex As Exception
            bFailed = True
            szError = ex.Message
          End Try
        End If

        If bFailed = False Then
          Exit For
        Else
          Threading.Thread.Sleep(300)
        End If

      Next

    End If
    ' The exception status is raised only when a message was captured. A run where only the delete
    ' failed leaves szError empty and raises nothing.
    If bFailed = True AndAlso szError.Length > 0 Then
      If m_bWantStatusEvents Then
        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Exception: " & szError))
      End If
    End If
    Return Not bFailed
  End Function

  ''' <summary>
  ''' An exception reads as "held", so the handshake wait loops in WritePortBytes end instead of
  ''' spinning on a port that throws.
  ''' </summary>
  Private Function DSRHolding(ByRef objPort As System.IO.Ports.SerialPort) As Boolean
    Dim bReturnValue As Boolean = True
    Try
      bReturnValue = objPort.DsrHolding
    Catch ex As Exception
      bReturnValue = True
    End Try

    Return bReturnValue
  End Function


  ''' <summary>
  ''' Same rule as DSRHolding: a failed read counts as clear to send.
  ''' </summary>
  Private Function CTSHolding(ByRef objPort As System.IO.Ports.SerialPort) As Boolean
    Dim bReturnValue As Boolean = True
    Try
      bReturnValue = objPort.CtsHolding
    Catch ex As Exception
      bReturnValue = True
    End Try

    Return bReturnValue
  End Function

  ''' <summary>
  ''' True while the serial driver still has output queued. A failed read counts as empty, which
  ''' ends the drain loop in WritePortBytes.
  ''' </summary>
  Private Function BytesToWrite(ByRef objPort As System.IO.Ports.SerialPort) As Boolean
    Dim bReturnValue As Boolean
    Dim lBytes As Integer
    Try
      lBytes = objPort.BytesToWrite
    Catch ex As Exception
      lBytes = 0
    End Try
    If lBytes > 0 Then
      bReturnValue = True
    Else
      bReturnValue = False
    End If
    Return bReturnValue
  End Function
  ''' <summary>
  ''' Writes arrBytes(lSent) through arrBytes(lSent + lBuff - 1); for example, lSent 100 and lBuff
  ''' 50 give lMax 149. A missing or closed port returns False. A Nothing array returns True with
  ''' nothing written. Each handshake or drain wait gives up after more than 10000 sleeps of at
  ''' least 1 ms, which is ten seconds or more.
  ''' </summary>
  Private Function WritePortBytes(ByRef objPort As System.IO.Ports.SerialPort, ByVal arrBytes() As Byte, ByVal lSent As Integer, ByVal lBuff As Integer, ByVal iPrinterDelay As Integer, ByVal eHandshake As EposDatabase.cPrinters.eHandShake, ByVal bSendWholePacket As Boolean) As Boolean
    Dim bReturnValue As Boolean = True
    Dim lCount As Integer = 0
    Dim bOpen As Boolean = False


    ' The IsOpen read is wrapped in its own Try so a port that throws counts as closed.
    If objPort Is Nothing Then Return False

    Try
      bOpen = objPort.IsOpen
    Catch ex As Exception
      bOpen = False
    End Try
    If bOpen = False Then Return False

    If arrBytes Is Nothing Then Return True


    Dim lMax As Integer = (lSent + lBuff - 1)
    Dim X As Integer
    ' Whole-packet mode checks the handshake once, writes the whole range in one call with one
    ' retry, then waits until the driver's output queue is empty before the printer delay.
    If bSendWholePacket = True Then
      If eHandshake = cPrinters.eHandShake.DSR Then
        If DSRHolding(objPort) = False Then
          lCount = 0
          Do While DSRHolding(objPort) = False
            Threading.Thread.Sleep(1)
            lCount = lCount + 1
            If lCount > 10000 Then
              Return False
            End If
          Loop
        End If
      End If

      If eHandshake = cPrinters.eHandShake.CTS Then
        If CTSHolding(objPort) = False Then
          lCount = 0
          Do While CTSHolding(objPort) = False
            Threading.Thread.Sleep(1)
            lCount = lCount + 1
            If lCount > 10000 Then
              Return False
            End If
          Loop
        End If
      End If

      Dim lAttempt As Integer
      For lAttempt = 1 To 2
        Try
          objPort.Write(arrBytes, lSent, lBuff)
          bReturnValue = True
        Catch ex As Exception
          bReturnValue = False
        End Try
        If bReturnValue = True Then Exit For
      Next lAttempt

      ' Draining first makes iPrinterDelay count from when the bytes have left the driver, not
      ' from when they were queued.
      If bReturnValue = True Then
        lCount = 0
        Do While BytesToWrite(objPort) = True
          Threading.Thread.Sleep(1)
          lCount = lCount + 1
          If lCount > 10000 Then
            Return False
          End If
        Loop
      End If
    Else

      ' Byte mode re-checks the handshake before every byte and retries each byte once, so a
      ' printer that drops DSR or CTS mid-packet pauses the output at that byte. With lBuff 0 the
      ' loop does not run and the result stays True.
      For X = lSent To lMax
        If eHandshake = cPrinters.eHandShake.DSR Then
          If DSRHolding(objPort) = False Then
            lCount = 0
            Do While DSRHolding(objPort) = False
              Threading.Thread.Sleep(1)
              lCount = lCount + 1
              If lCount > 10000 Then
                Return False
              End If
            Loop
          End If
        End If
        If eHandshake = cPrinters.eHandShake.CTS Then
          If CTSHolding(objPort) = False Then
            lCount = 0
            Do While CTSHolding(objPort) = False
              Threading.Thread.Sleep(1)
              lCount = lCount + 1
              If lCount > 10000 Then
                Return False
              End If
            Loop
          End If
        End If
        Dim lAttempt As Integer
        For lAttempt = 1 To 2
          Try
            objPort.Write(arrBytes, X, 1)
            bReturnValue = True
          Catch ex As Exception
            bReturnValue = False
          End Try
          If bReturnValue = True Then Exit For
        Next lAttempt


        If bReturnValue = False Then
          Exit For
        End If
      Next
    End If
    If bReturnValue = True Then
      ' The delay runs only after a fully successful write.
      System.Threading.Thread.Sleep(iPrinterDelay)
    End If
    Return bReturnValue
  End Function

  ''' <summary>
  ''' USB variant: the handshake is checked once before the whole range, and cUSB.Write's own
  ''' Boolean result decides success. There is no retry, and the first failed byte stops the run.
  ''' </summary>
  Private Function WritePortBytes(ByRef objPort As cUSB, ByVal arrBytes() As Byte, ByVal lSent As Integer, ByVal lBuff As Integer, ByVal iPrinterDelay As Integer, ByVal eHandshake As EposDatabase.cPrinters.eHandShake) As Boolean
    Dim bReturnValue As Boolean = True
    Dim lCount As Integer = 0

    If objPort Is Nothing Then
      Return False
    End If
    If objPort.IsOpen = False Then
      Return False
    End If
    If arrBytes Is Nothing Then Return True


    Dim lMax As Integer = (lSent + lBuff - 1)
    Dim X As Integer
    If eHandshake = cPrinters.eHandShake.DSR Then
      If objPort.DsrHolding = False Then
        lCount = 0
        Do While objPort.DsrHolding = False
          Threading.Thread.Sleep(1)
          lCount = lCount + 1
          If lCount > 10000 Then
            Return False
          End If
        Loop
      End If
    End If

    If eHandshake = cPrinters.eHandShake.CTS Then
      If objPort.CTSHolding = False Then
        lCount = 0
        Do While objPort.CTSHolding = False
          Threading.Thread.Sleep(1)
          lCount = lCount + 1
          If lCount > 10000 Then
            Return False
          End If
        Loop
      End If
    End If

    For X = lSent To lMax
      Try
        bReturnValue = objPort.Write(arrBytes, X, 1)
      Catch ex As Exception
        bReturnValue = False
      End Try
      If bReturnValue = False Then
        Exit For
      End If
    Next
    If bReturnValue = True Then
      System.Threading.Thread.Sleep(iPrinterDelay)
    End If
    Return bReturnValue
  End Function

  ''' <summary>
  ''' LPT variant: the handshake is checked before every byte, like serial byte mode. Only an
  ''' exception from Write counts as failure, and a failed byte is not retried.
  ''' </summary>
  Private Function WritePortBytes(ByRef objPort As cLPT, ByVal arrBytes() As Byte, ByVal lSent As Integer, ByVal lBuff As Integer, ByVal iPrinterDelay As Integer, ByVal eHandshake As EposDatabase.cPrinters.eHandShake) As Boolean
    Dim bReturnValue As Boolean = True
    Dim lCount As Integer = 0

    If objPort Is Nothing Then
      Return False
    End If
    If objPort.IsOpen = False Then
      Return False
    End If
    If arrBytes Is Nothing Then Return True


    Dim lMax As Integer = (lSent + lBuff - 1)
    Dim X As Integer

    For X = lSent To lMax
      If eHandshake = cPrinters.eHandShake.DSR Then
        If objPort.DsrHolding = False Then
          lCount = 0
          Do While objPort.DsrHolding = False
            Threading.Thread.Sleep(1)
            lCount = lCount + 1
            If lCount > 10000 Then
              Return False
            End If
          Loop
        End If
      End If

      If eHandshake = cPrinters.eHandShake.CTS Then
        If objPort.CTSHolding = False Then
          lCount = 0
          Do While objPort.CTSHolding = False
            Threading.Thread.Sleep(1)
            lCount = lCount + 1
            If lCount > 10000 Then
              Return False
            End If
          Loop
        End If
      End If


      Try
        objPort.Write(arrBytes, X, 1)
        bReturnValue = True
      Catch ex As Exception
        bReturnValue = False
      End Try
      If bReturnValue = False Then
        Exit For
      End If
    Next
    If bReturnValue = True Then
      System.Threading.Thread.Sleep(iPrinterDelay)
    End If
    Return bReturnValue
  End Function

#End Region

#Region "Public Methods"

  ''' <summary>
  ''' Sends a reply back to the TCPServer as a string
  ''' </summary>
  ''' <param name="szData"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function SendReply(ByVal szData As String) As Boolean
    ' Sends the text as one NORMAL frame. A short count or an exception counts as failure, raises
    ' a status event and is not retried.
    Dim bReturnValue As Boolean
    Dim iBytesWritten As Integer = 0
    Dim arrDataBuff() As Byte = Nothing
    Dim arrSendBuff() As Byte = Nothing

    arrDataBuff = cTCPServer2.ConvertStringToByteArray(szData)

    arrSendBuff = CreateSendBuff(arrDataBuff, cTCPServer2.PacketTypes.NORMAL)

    Try
      iBytesWritten = m_Client.Client.Send(arrSendBuff, 0, arrSendBuff.Length, SocketFlags.None)
    Catch ex As Exception
      iBytesWritten = -1
    End Try

    ' Send reports how many bytes it accepted; anything short of the whole frame is treated as a
    ' failed reply.
    If iBytesWritten = arrSendBuff.Length Then
      bReturnValue = True
    Else
      If m_bWantStatusEvents Then
        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "FAILED TO SEND " & CStr(arrSendBuff.Length) & " Bytes"))
      End If
      bReturnValue = False
    End If
    Return bReturnValue
  End Function
  'Used to send a file we have found and read in.
  ''' <summary>
  ''' Sends a reply back to the TCPServer as a file reply
  ''' </summary>
  ''' <param name="bDeleteFileAfterSend"></param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function SendFileReply(ByVal bDeleteFileAfterSend As Boolean) As Boolean
    ' Streams the bytes of the open m_fs straight to the socket, with no CreateSendBuff frame, in
    ' chunks of at most 60000 bytes. An empty file gets the framed reply "0" instead. The stream
    ' is closed on every path.
    Dim bReturnValue As Boolean = True
    Dim lTotalLength As Long = 0
    Dim lBytesToRead As Long = 60000
    ' Declared 0 To 60000, which is 60001 bytes; only the first 60000 are ever filled by a read.
    Dim arBuff(0 To CInt(lBytesToRead)) As Byte
    Dim lRead As Long
    Dim lTotalSent As Long = 0
    Dim szFileName As String = String.Empty

    Try
      szFileName = m_fs.Name
      lTotalLength = m_fs.Length
    Catch ex As Exception
      If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "SendFileReply Exception: " & ex.Message))
    End Try

    If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sending File: " & szFileName & " Length = " & CStr(lTotalLength)))

    If Not m_fs Is Nothing Then
      ' A length below 1 covers an empty file as well as a Name or Length read that failed above
      ' and left the length at 0.
      If lTotalLength < 1 Then
        bReturnValue = SendReply("0")
        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent Zero File Size Reply With Result: " & CStr(bReturnValue)))

      Else
        Do
          ReDim arBuff(0 To CInt(lBytesToRead))
          Try
            ' A read error is mapped to -1 so it leaves the loop the same way the end of the file
            ' does.
            lRead = m_fs.Read(arBuff, 0, CInt(lBytesToRead))
          Catch ex As Exception
            lRead = -1
          End Try
          If lRead <= 0 Then
            Exit Do
          End If

          ' Trims the buffer to the bytes actually read, so the last chunk is not padded. For a
          ' 130000-byte file the chunks are 60000, 60000 and 10000, and the next read returns 0.
          ReDim Preserve arBuff(0 To CInt(lRead - 1))
          Dim lThisWrite As Integer = 0
          Try
            lThisWrite = m_Client.Client.Send(arBuff, 0, arBuff.Length, SocketFlags.None)
          Catch exSend As Exception
            lThisWrite = -1
          End Try

          If lThisWrite <> arBuff.Length Then
            'File not written
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sending File Exception: Failed To Send All Bytes Sent = " & CStr(lThisWrite)))
            Exit Do
          Else
            lTotalSent += (lRead)
            If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent " & CStr(lTotalSent) & " Of " & CStr(lTotalLength)))
          End If

        Loop

        ' Success means every byte of the length read at the start was sent; a loop left early by
        ' a failed send or read leaves lTotalSent short.
        If lTotalSent < lTotalLength Then
          bReturnValue = False
        Else
          bReturnValue = True
        End If

        If bReturnValue = True Then
          If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent File: " & szFileName & " Length: " & CStr(lTotalSent) & " OK"))
        Else
          If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent File: " & szFileName & " Length: " & CStr(lTotalSent) & " FAILED"))
        End If
      End If


    Else
      If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "FILE STREAM IS NOTHING"))
    End If

    ' Closing comes before the optional delete, since Windows will not delete a file that is still
    ' held open by this stream.
    cUtilities.CloseFileStream(m_fs)

    'Delete the file as soon as it is sent.
    If bDeleteFileAfterSend = True Then
      cUtilities.DeleteFile(szFileName)
    End If

    m_szFileNameSent = szFileName

    Return bReturnValue

  End Function
  ''' <summary>
  ''' Byte-array form of SendReply: the same framing and the same all-bytes rule, but no status
  ''' event on failure.
  ''' </summary>
  Public Function SendReply(ByVal arrDataBuff() As Byte) As Boolean
    Dim bReturnValue As Boolean
    Dim arrSendBuff() As Byte = Nothing
    Dim iBytesWritten As Integer = 0

    arrSendBuff = CreateSendBuff(arrDataBuff, cTCPServer2.PacketTypes.NORMAL)

    Try
      iBytesWritten = m_Client.Client.Send(arrSendBuff, 0, arrSendBuff.Length, SocketFlags.None)
    Catch ex As Exception
      iBytesWritten = -1
    End Try

    If iBytesWritten = arrSendBuff.Length Then
      bReturnValue = True
    Else
      bReturnValue = False
    End If
    Return bReturnValue
  End Function

  ''' <summary>
  ''' Frame layout: byte 0 is the packet type, bytes 1 to 8 hold the total frame length as a 64-bit
  ''' value, then come the payload and a single end marker. For a 5-byte payload the length is
  ''' 1+8+5+1 = 15, the payload fills indices 9 to 13 and the marker sits at 14.
  ''' </summary>
  Public Shared Function CreateSendBuff(ByVal arrDataBuff() As Byte, ByVal ePktType As cTCPServer2.PacketTypes) As Byte()

    Dim lDataBuffLength As Long = arrDataBuff.Length
    Dim lHdrLength As Long = 8
    Dim lSendBuffLength As Long = 1 + lHdrLength + lDataBuffLength + 1

    Dim arrHdr(0 To CInt(lHdrLength - 1)) As Byte
    Dim arrSendBuff(0 To CInt(lSendBuffLength - 1)) As Byte

    ' BitConverter returns a new 8-byte array in the machine's byte order (little-endian on usual
    ' hardware), replacing the one allocated above.
    arrHdr = BitConverter.GetBytes(lSendBuffLength)
    arrSendBuff(0) = CByte(ePktType)
    System.Array.Copy(arrHdr, 0, arrSendBuff, 1, arrHdr.Length)
    System.Array.Copy(arrDataBuff, 0L, arrSendBuff, 1 + lHdrLength, lDataBuffLength)
    arrSendBuff(CInt(lSendBuffLength - 1)) = cTCPServer2.ENDMARKER

    Return arrSendBuff


  End Function


#End Region


  Public Sub New(ByVal szAppPath As String, _
                 ByRef objclient As TcpClient, _
                 ByVal bEnableOnPacketEvent As Boolean, _
                 ByVal bWantStatusEvents As Boolean, _
                 ByRef objThisEcr As cECRRec)

    ' The session takes over the caller's TcpClient. File comms start off, and the session gets
    ' its own GUID.
    MyBase.New()
    m_Client = objclient
    m_szAppPath = szAppPath
    m_bWantStatusEvents = bWantStatusEvents
    m_bEnableOnPacketEvent = bEnableOnPacketEvent
    m_bFileComms = False

    m_objThisEcr = objThisEcr
    m_szGUID = Guid.NewGuid.ToString

    If Not m_objThisEcr Is Nothing Then
      m_iThisEcrNo = m_objThisEcr.EcrNo
    End If

  End Sub

  ''' <summary>
  ''' Builds, once per process, a map from upper-case table name to a sample instance of each class
  ''' in EposDatabase whose direct base type is cRecordset. Deeper subclasses are not included. The
  ''' lock means one thread builds it while the others wait, then find it already built.
  ''' </summary>
  Public Shared Sub InitTypes()
    SyncLock cTCPSession.m_objTypesLock
      If cTCPSession.m_arrTablesToRecordSets Is Nothing Then
        Dim objAssy As Assembly
        Dim objTypes() As Type
        Dim objType As Type
        Dim objRecordSet As EposDatabase.cRecordset

        objAssy = Nothing
        Try
          objAssy = System.Reflection.Assembly.Load("EposDatabase")
        Catch ex As Exception
          objAssy = Nothing
        End Try
        ' If the assembly cannot be loaded or its types cannot be listed, the map stays Nothing,
        ' so a later call tries again.
        If objAssy IsNot Nothing Then
          objTypes = Nothing
          Try
            objTypes = objAssy.GetTypes
          Catch ex As Exception
            objTypes = Nothing
          End Try
          If objTypes IsNot Nothing Then
            cTCPSession.m_arrTablesToRecordSets = New Dictionary(Of String, EposDatabase.cRecordset)
            For Each objType In objTypes
              If objType.IsClass = True AndAlso objType.BaseType Is GetType(EposDatabase.cRecordset) Then
                objRecordSet = Nothing
                Try
                  ' Each class needs a parameterless constructor. One that cannot be created is
                  ' skipped rather than ending the scan.
                  objRecordSet = CType(Activator.CreateInstance(objType.UnderlyingSystemType), EposDatabase.cRecordset)
                Catch ex As Exception
                  objRecordSet = Nothing
                End Try
                If objRecordSet IsNot Nothing Then
                  If objRecordSet.TableName.Length > 0 Then
                    ' Keys are upper-cased, so lookups must upper-case the table name too. When
                    ' two classes share a table name, the first one found is kept.
                    If cTCPSession.m_arrTablesToRecordSets.ContainsKey(objRecordSet.TableName.ToUpper) = False Then
                      cTCPSession.m_arrTablesToRecordSets.Add(objRecordSet.TableName.ToUpper, objRecordSet)
                    End If
                  End If
                End If
              End If
            Next
          End If
        End If
      End If
    End SyncLock
  End Sub
  ''' <summary>
  ''' Takes the first PROGUPDATE.EXE in arrFiles (any case) and moves it into the app folder. It
  ''' returns that path, or an existing PROGUPDATE.EXE already in the app folder when none was
  ''' moved, or "" on failure. szError keeps the last failure message.
  ''' </summary>
  Private Function CopyProgUpdate(ByVal szAppPath As String, ByRef szError As String, ByVal arrFiles() As String) As String
    Dim bFailed As Boolean = False
    Dim szProgUpdateFile As String = String.Empty
    Dim szNewLocation As String = String.Empty
    Dim szFile As String
    Dim szCopyTo As String = String.Empty
    For Each szFile In arrFiles
      szCopyTo = System.IO.Path.GetFileName(szFile)
      If szCopyTo.ToUpper = "PROGUPDATE.EXE" Then
        ' The listed file has vanished, so the scan stops and the fall-back below looks in the app
        ' folder instead.
        If Not File.Exists(szFile) Then Exit For

        Dim objProg As Process
        ' Every running process whose name contains "progupdate" is killed so its executable is
        ' not held open during the move. Each Process object is disposed whether or not it
        ' matched.
        For Each objProg In Process.GetProcesses
          If objProg.ProcessName.ToLower.Contains("progupdate") Then
            Try
              objProg.Kill()
            Catch ex As Exception
              If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "CopyProgUpdate Exception: " & ex.Message))
            End Try
          End If
          objProg.Dispose()
        Next

        If Not MoveFileEx(szFile, szAppPath & szCopyTo) Then
          szError = "(1) Failed To Move File: " & szFile
          bFailed = True
        Else
          bFailed = False
          szNewLocation = szAppPath & szCopyTo
        End If

        If bFailed = False Then Exit For

        Dim lTry As Integer
        ' When the normal name cannot be replaced, the file is moved under numbered names instead.
        ' For example, progupdate.exe in the update list goes to progupdate-1.exe, then
        ' progupdate-2.exe, and so on up to -10.
        For lTry = 1 To 10
          Dim szFileOnly As String = System.IO.Path.GetFileNameWithoutExtension(szFile)
          szNewLocation = szAppPath & szFileOnly & "-" & lTry & ".exe"
          If Not MoveFileEx(szFile, szNewLocation) Then
            szError = "(" & lTry & ") Failed To Move File: " & szFile
            bFailed = True
          Else
            szError = String.Empty
            bFailed = False
            Exit For
          End If
        Next

        Exit For
      End If
    Next

    ' Array.Find gives Nothing when there is no match, and File.Exists(Nothing) is False, so that
    ' case returns "".
    If bFailed = False Then
      If szNewLocation.Length > 0 Then
        szProgUpdateFile = szNewLocation
      Else
        ' If no update file was in the list, a PROGUPDATE.EXE already in the application folder,
        ' in any case, is used.
        szProgUpdateFile = Array.Find(Directory.GetFiles(szAppPath), Function(szName) System.IO.Path.GetFileName(szName).ToUpper = "PROGUPDATE.EXE")
      End If
      If File.Exists(szProgUpdateFile) Then
        Return szProgUpdateFile
      End If
    End If

    Return String.Empty

  End Function

  ''' <summary>
  ''' Files, program data, the POS upgrade, images, biometric templates and themes (jobs 16, 38,
  ''' 45-47, 53, 54, 65, 69, 80, 100, 112), each read and answered as its cTCPClient2 method
  ''' writes and decodes it. Names from the other till resolve under the app folder (see
  ''' AppFolderPath); biometric templates and rear-display (background) images that arrive set the
  ''' flags CloseConnection reads to tell the till program.
  ''' </summary>
  Private Sub DoFileJob(ByVal szData As String)
    ' GetFile and ListFiles fields are separated by Chr(2); all other jobs here use commas.
    Dim bChr2 As Boolean = (m_eCurrentJob = cTCPServer2.IRCJobTypes.GetFile OrElse m_eCurrentJob = cTCPServer2.IRCJobTypes.ListFiles)
    Dim arrParts() As String = szData.Split(If(bChr2, Chr(2), ","c))
    ' Resizes the fields to exactly four. Fields the till left out read as Nothing instead of
    ' throwing, and any fields past the fourth are dropped.
    ReDim Preserve arrParts(3)
    ' Field 0 is parsed as an image type for every job, but only the image jobs use eType and
    ' szMask.
    Dim eType As cImages.eImageType = CType(cUtilities.StringToInt(arrParts(0)), cImages.eImageType)
    ' Boot images live in the app folder itself, so their mask keeps listing and deleting to the
    ' scrnsave files there.
    Dim szMask As String = If(eType = cImages.eImageType.BootImage, "scrnsave*.*", "*")
    Dim szFile As String
    Select Case m_eCurrentJob
      Case cTCPServer2.IRCJobTypes.SendFile
        ' name, length, destination subfolder, only copy if the file does not exist
        szFile = AppFolderPath(arrParts(2), arrParts(0))
        ' "2" tells the till the file already exists and no bytes should follow.
        If cUtilities.StringToBool(arrParts(3)) AndAlso File.Exists(szFile) Then
          SendReply("2")
        Else
          ReceiveFile(szFile, cUtilities.StringToLong(arrParts(1)))
        End If
      Case cTCPServer2.IRCJobTypes.GetFile
        ReplyWithFile(AppFolderPath(arrParts(1), arrParts(0)), False)
      Case cTCPServer2.IRCJobTypes.ListFiles
        ' ListFiles: field 0 is the folder and field 1 the mask; names are joined with Chr(2). A
        ' refused folder gives an empty reply.
        SendReply(String.Join(ChrW(2), FileNames(AppFolderPath(arrParts(0), String.Empty), arrParts(1))))
      Case cTCPServer2.IRCJobTypes.DeleteFile
        szFile = AppFolderPath(arrParts(1), arrParts(0))
        ' "0" covers both a path refused by AppFolderPath and a failed delete.
        SendReply(If(szFile.Length > 0 AndAlso cUtilities.DeleteFile(szFile), "1", "0"))
      Case cTCPServer2.IRCJobTypes.SendProgram
        ' Program files are written to the app folder itself.
        ReceiveFile(AppFolderPath(String.Empty, arrParts(0)), cUtilities.StringToLong(arrParts(1)))
      Case cTCPServer2.IRCJobTypes.GetProgramData
        ' The whole request text is the file name here, so a name containing commas still
        ' resolves.
        ReplyWithFile(AppFolderPath(String.Empty, szData), False)
      Case cTCPServer2.IRCJobTypes.SendTheme
        ReceiveFile(AppFolderPath("Themes", arrParts(0)), cUtilities.StringToLong(arrParts(1)))
      Case cTCPServer2.IRCJobTypes.DoPosUpgrade
        ' The update waiting in ProgUpdateFiles is moved into place and the updater started.
        Dim szError As String = String.Empty
        Dim arrFiles() As String = cUtilities.GetFilesEx(Path.Combine(m_szAppPath, "ProgUpdateFiles"), "*")
        ' GetFilesEx may return Nothing, which is replaced by an empty list so CopyProgUpdate can
        ' still fall back to the app folder.
        szFile = CopyProgUpdate(m_szAppPath, szError, If(arrFiles, New String() {}))
        Try
          If szFile.Length > 0 Then Process.Start(New ProcessStartInfo(szFile) With {.UseShellExecute = False, .WorkingDirectory = m_szAppPath})
        Catch ex As Exception
          szError = ex.Message
          szFile = String.Empty
        End Try
        ' Failure answers "0", a line feed and the error text. The text is empty when nothing was
        ' found to start.
        SendReply(If(szFile.Length > 0, "1", "0" & vbLf & szError))
      Case cTCPServer2.IRCJobTypes.SendImage
        ' image type, name, length
        If ReceiveFile(AppFolderPath(ImageFolder(eType), arrParts(1)), cUtilities.StringToLong(arrParts(2))) Then
          ' The flags are set only on a complete receive, so a failed upload leaves them as they
          ' were.
          If eType = cImages.eImageType.BiometricTemplates Then m_bReadBioTemplates = True
          If eType = cImages.eImageType.RearDisplay Then m_bReadBackgroundImages = True
        End If
      Case cTCPServer2.IRCJobTypes.GetImagesList
        ' Image lists are joined with line feeds, unlike ListFiles.
        SendReply(String.Join(vbLf, FileNames(AppFolderPath(ImageFolder(eType), String.Empty), szMask)))
      Case cTCPServer2.IRCJobTypes.GetImage
        ReplyWithFile(AppFolderPath(ImageFolder(eType), arrParts(1)), False)
      Case cTCPServer2.IRCJobTypes.DeleteALLImages
        szFile = AppFolderPath(ImageFolder(eType), String.Empty)
        ' The final argument 0 is passed to DeleteFilesFromFolder as given.
        SendReply(If(szFile.Length > 0 AndAlso cUtilities.DeleteFilesFromFolder(szFile, szMask, 0), "1", "0"))
    End Select
  End Sub

  ''' <summary>
  ''' The full path of szName in szFolder under the app folder, or "" when it would leave the app
  ''' folder: the rule of cTCPClient2.IsPathInAppFolder. A "\" from a Windows till counts as the
  ''' separator.
  ''' </summary>
  Private Function AppFolderPath(ByVal szFolder As String, ByVal szName As String) As String
    ' Example: with app folder C:\App, folder Images and name ..\..\x.txt, the full path is
    ' C:\x.txt. That does not start with C:\App\, so the result is "". A request for the app
    ' folder itself passes only when m_szAppPath ends with a separator, because GetFullPath keeps
    ' the trailing separator only when it is given.
    Try
      Dim szBase As String = Path.GetFullPath(m_szAppPath)
      ' The trailing separator on the base keeps a sibling such as C:\AppOther from passing the
      ' prefix test for C:\App.
      If Not szBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then szBase &= Path.DirectorySeparatorChar
      ' The Replace runs before the app folder is prepended, so only the till's parts are
      ' normalised. A rooted szName replaces everything before it in Path.Combine and is then
      ' refused by the prefix test.
      Dim szPath As String = Path.GetFullPath(Path.Combine(m_szAppPath, Path.Combine(szFolder, szName).Replace("\"c, Path.DirectorySeparatorChar)))
      ' An invalid character, or a Nothing folder from ImageFolder, makes Path throw; the catch
      ' turns that into "".
      If szPath.StartsWith(szBase, StringComparison.OrdinalIgnoreCase) Then Return szPath
    Catch ex As Exception
    End Try
    Return String.Empty
  End Function

  ''' <summary>
  ''' The folder of an image type under the app folder, the one cTCPClient2 keeps it in (boot
  ''' images sit in the app folder itself); Nothing for an unknown type.
  ''' </summary>
  Private Shared Function ImageFolder(ByVal eType As cImages.eImageType) As String
    Select Case eType
      Case cImages.eImageType.BootImage : Return String.Empty
      Case cImages.eImageType.BiometricTemplates : Return "BioTemplates"
      Case cImages.eImageType.KeyboardImage : Return Path.Combine("Images", "Keyboard")
      Case cImages.eImageType.Notes : Return Path.Combine("Images", "PluNotes")
      Case cImages.eImageType.TablePlan : Return Path.Combine("Images", "TablePlan")
      Case cImages.eImageType.ScreenSaver : Return Path.Combine("Images", "ScreenSaver")
      Case cImages.eImageType.RearDisplay : Return Path.Combine("Images", "RearDisplay")
      Case cImages.eImageType.Logo : Return Path.Combine("Images", "PrinterLogo")
      Case cImages.eImageType.ReceiptImages : Return Path.Combine("Images", "ReceiptImages")
      Case cImages.eImageType.KioskImage : Return Path.Combine("Images", "Kiosk")
      Case cImages.eImageType.KioskScreenSaver : Return Path.Combine("Images", "KioskScreenSaver")
    End Select
    ' Nothing for an unknown type makes AppFolderPath return "", so the list, get and delete jobs
    ' answer empty or "0".
    Return Nothing
  End Function

  ''' <summary>The names of the files in szFolder matching szMask; none when szFolder is "" or cannot be read.</summary>
  Private Shared Function FileNames(ByVal szFolder As String, ByVal szMask As String) As String()
    Dim arrFiles() As String = Nothing
    If szFolder.Length > 0 Then arrFiles = cUtilities.GetFilesEx(szFolder, szMask)
    If arrFiles Is Nothing Then Return New String() {}
    ' Returns names only, without their folder.
    Return Array.ConvertAll(arrFiles, Function(szPath) Path.GetFileName(szPath))
  End Function

  ''' <summary>
  ''' Takes an upload as cTCPClient2 sends it (ReceiveJobFile) and answers "1" again once the bytes
  ''' are written.
  ''' </summary>
  Private Function ReceiveFile(ByVal szFile As String, ByVal lSize As Long) As Boolean
    ' When ReceiveJobFile fails, this returns False without a further reply.
    If Not ReceiveJobFile(szFile, lSize) Then Return False
    SendReply("1")
    Return True
  End Function




  ''' <summary>
  ''' The entry for this till is created on first use. The location is always overwritten and the
  ''' clerk is set on both branches; the branch only chooses the status text.
  ''' </summary>
  Private Sub SetClerkLock(ByVal iCurrentLocation As Integer, ByVal lClerkID As Long)
    SyncLock m_ClerkStatusLock
      Dim objClerk As cTCPServer2.cClerkStatus
      If cTCPServer2.gblClerkStatus.ContainsKey(m_iEcrNo) Then
        objClerk = CType(cTCPServer2.gblClerkStatus(m_iEcrNo), cTCPServer2.cClerkStatus)
      Else
        objClerk = New cTCPServer2.cClerkStatus(m_iEcrNo)
        cTCPServer2.gblClerkStatus.Add(m_iEcrNo, objClerk)
      End If
      objClerk.Location = iCurrentLocation

      If objClerk.Clerk <> lClerkID Then
        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Locking Clerk: " & lClerkID & " - Was " & objClerk.Clerk))
        objClerk.Clerk = lClerkID
      Else
        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Locking Clerk: " & lClerkID & " - Already Locked"))
        objClerk.Clerk = lClerkID
      End If
    End SyncLock
  End Sub

  ''' <summary>
  ''' SetClerkStatus "location,clerk,loggedOn": records where the clerk is logged on for the asking
  ''' till; a logoff clears the till's entry. Any reply counts for the client.
  ''' </summary>
  Private Sub SetClerkStatus(ByVal szData As String)
    ' Fields are location, clerk and a logged-on flag. CBool, CInt and CLng throw on a malformed
    ' field, and nothing here catches it.
    Dim arrParams() As String = szData.Split(","c)
    If CBool(arrParams(2)) Then
      SetClerkLock(CInt(arrParams(0)), CLng(arrParams(1)))
    Else
      ' A logoff stores location 0 and clerk 0 in the till's entry.
      SetClerkLock(0, 0)
    End If
    SendReply("1")
  End Sub

  ''' <summary>
  ''' The time and attendance jobs, one at a time under m_TAUpdateLock; each answers cTimeAttendance
  ''' rows. TALogonLogoff "clerk,mode,hours,job,y,m,d,h,n,s" logs the clerk on or off at the till's
  ''' time (Auto or UNKNOWN turns the state over); a logon older than the hours tolerance counts as
  ''' logged off and stays open for TaLogoffByID "ID,d,m,y,h,n". TAStatus "clerk,hours" answers the
  ''' clerk's latest row, TAList every row. A refused job answers the row with its error.
  ''' </summary>
  Private Function TimeAttendanceReply(ByVal szData As String) As String
    ' A Return inside SyncLock still releases the lock, so every branch leaves m_TAUpdateLock
    ' free.
    Dim arrParams() As String = szData.Split(","c)
    Dim objTA As New cTimeAttendance
    Dim szError As String = String.Empty
    SyncLock m_TAUpdateLock
      Select Case m_eCurrentJob
        Case cTCPServer2.IRCJobTypes.TAList
          Return objTA.ListReply()
        Case cTCPServer2.IRCJobTypes.TAStatus
          objTA.FindLast(CLng(arrParams(0)))
          ' Status is judged against the server's clock; the hours tolerance is parsed with the
          ' invariant culture, so "7.5" reads the same under any server locale.
          Return objTA.ReplyString(objTA.IsLoggedOn(Date.Now, Double.Parse(arrParams(1), Globalization.CultureInfo.InvariantCulture)), CLng(arrParams(0)), szError)
        Case cTCPServer2.IRCJobTypes.TaLogoffByID
          ' A row not found, or a row that already has a LogoffTime, is refused before any write.
          If Not objTA.FindByID(CLng(arrParams(0))) OrElse objTA.Fields("LogoffTime") IsNot Nothing Then
            szError = "Clerk Not Logged On"
          ElseIf Not objTA.Logoff(New Date(CInt(arrParams(3)), CInt(arrParams(2)), CInt(arrParams(1)), CInt(arrParams(4)), CInt(arrParams(5)), 0)) Then
            szError = objTA.GetLastError().Description
          End If
          Return objTA.ReplyString(False, 0, szError)
        Case Else
          Dim lClerkID As Long = CLng(arrParams(0))
          Dim iMode As Integer = CInt(arrParams(1))
          ' Fields 4 to 9 give the till's year, month, day, hour, minute and second; this time is
          ' used both to judge the state and to stamp the change.
          Dim dtNow As New Date(CInt(arrParams(4)), CInt(arrParams(5)), CInt(arrParams(6)), CInt(arrParams(7)), CInt(arrParams(8)), CInt(arrParams(9)))
          Dim bLoggedOn As Boolean = objTA.FindLast(lClerkID) AndAlso objTA.IsLoggedOn(dtNow, Double.Parse(arrParams(2), Globalization.CultureInfo.InvariantCulture))
          ' An explicit LogOn or LogOff that matches the current state is refused. Any other mode,
          ' Auto or UNKNOWN, flips the state: a logged-on clerk is logged off, otherwise logged on
          ' with field 3 as the job.
          If bLoggedOn AndAlso iMode = cTCPClient2.eTALogonType.LogOn Then
            szError = "Clerk Already Logged On"
          ElseIf Not bLoggedOn AndAlso iMode = cTCPClient2.eTALogonType.LogOff Then
            szError = "Clerk Not Logged On"
          ElseIf Not If(bLoggedOn, objTA.Logoff(dtNow), objTA.Logon(lClerkID, CLng(arrParams(3)), dtNow)) Then
            szError = objTA.GetLastError().Description
          Else
            ' Only a successful change flips bLoggedOn, so the reply shows the new state on
            ' success and the unchanged one alongside the error.
            bLoggedOn = Not bLoggedOn
          End If
          Return objTA.ReplyString(bLoggedOn, lClerkID, szError)
      End Select
    End SyncLock
  End Function

  ''' <summary>
  ''' SendClerkMsgFile "file,size,folder,onlyIfMissing,clerk,hasRead,fromStockNet": answers "2" when
  ''' the file is there and only a missing one is wanted, else "1", takes the file's bytes into the
  ''' folder under the app folder and answers "1" once the message is kept for the clerk ("0", and
  ''' the file dropped, when not).
  ''' </summary>
  Private Sub ReceiveClerkMessageFile(ByVal szData As String)
    Dim arrParams() As String = szData.Split(","c)
    Dim lSize As Long = CLng(arrParams(1))
    ' The folder and file name from the till are joined under the app folder with Path.Combine.
    Dim szFile As String = Path.Combine(m_szAppPath, arrParams(2), arrParams(0))
    If CBool(arrParams(3)) AndAlso File.Exists(szFile) Then
      SendReply("2")
      Return
    End If
    ' When the receive fails, nothing more is sent from here.
    If Not ReceiveJobFile(szFile, lSize) Then Return
    Dim objMsg As New cClerkMsgRec With {.m_lClerkNo = CLng(arrParams(4)), .m_szFileName = arrParams(0)}
    If New cClerkMessages().AddMessage(objMsg, arrParams(2), CBool(arrParams(5)), CBool(arrParams(6))) Then
      SendReply("1")
    Else
      ' When the message record cannot be added, the received file is deleted so no file is left
      ' without a record.
      cUtilities.DeleteFile(szFile)
      SendReply("0")
    End If
  End Sub

  ''' <summary>
  ''' DeleteClerkMessages: a "clerk,file" line for each message kept for a clerk. Answers "1" when
  ''' every one is gone.
  ''' </summary>
  Private Sub DeleteClerkMessages(ByVal objBuffer As cTCPDataBuffer2)
    Dim bOK As Boolean = True
    Dim objMessages As New cClerkMessages
    ' Entries from index 5 onward are the message lines; entries with fewer than two comma fields
    ' are skipped. With no lines the reply is "1".
    For i As Integer = 5 To objBuffer.DataArray.Length - 1
      Dim arrParams() As String = objBuffer(i).Split(","c)
      If arrParams.Length > 1 Then
        ' bOK sits after AndAlso, so every delete still runs after an earlier one has failed.
        bOK = objMessages.DeleteMessage(m_szAppPath, New cClerkMsgRec With {.m_lClerkNo = CLng(arrParams(0)), .m_szFileName = arrParams(1)}) AndAlso bOK
      End If
    Next
    SendReply(If(bOK, "1", "0"))
  End Sub

End Class
