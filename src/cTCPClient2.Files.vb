' Moves files between this program and a remote terminal: uploading single files, images, themes
' and biometric templates, downloading program data, images and named files, and requesting
' deletes and a pending-sales count. Every operation opens with InitJob, which sends a job type
' and a header string and returns the terminal's first reply, where field 0 or the data string is
' "1" on success. Uploads then stream the file with SendFileStream and wait for a closing reply
' from GetReply. Downloads send an empty packet with SendData and then give GetReply a local
' FileStream and the expected length. Status text and progress go to WinForms controls through
' UpdateControlText and UpdateProgressBar, which marshal onto the control's thread, and failed
' uploads sleep the calling thread before returning.
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Windows.Forms
Imports EposDatabase

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Shorter pause in milliseconds used after a failed upload once an earlier failure in the same
    ''' run has already waited 2000 ms.
    ''' </summary>
    Private Const NOBYTES_DELAY_TIME As Integer = 100
    ''' <summary>
    ''' Timeout in seconds given to InitJob and GetReply by every method here, except the first
    ''' request in GetProgram, which uses the caller's own timeout.
    ''' </summary>
    Private Const RECIEVE_TIMEOUT_SECONDS As Int32 = 30
#Region "IRC"
    ''' <summary>
    ''' Uploads an already open stream into szDestSubFolder on the terminal and returns True when
    ''' the terminal reports the file stored, or already present when bOnlyCopyIfFileDoesNotExist is
    ''' passed along. objProgBar is handed to SendFileStream for progress.
    ''' </summary>
    Public Function SendFile(ByVal fs As IO.FileStream, ByVal objProgBar As ProgressBar, ByVal szDestSubFolder As String, _
                             ByVal bOnlyCopyIfFileDoesNotExist As Boolean) As Boolean
        Dim objRec As cTCPDataBuffer2
        Dim objAck As cTCPDataBuffer2 = Nothing
        Dim bGoodSend As Boolean = False
        ' -1 marks a length that could not be read; a zero-length file still passes the check
        ' below and is sent.
        Dim iFileLength As Int64 = -1

        If (fs Is Nothing) Then Return False

        ' Reading Length throws for a disposed stream or one that cannot seek. That case becomes a
        ' False return here instead of an exception reaching the caller.
        Try
            iFileLength = fs.Length
        Catch ex As Exception
            iFileLength = -1
        End Try
        If iFileLength <= -1 Then Return False

        ' Only the name part goes to the terminal. The local folder of fs is dropped, and
        ' szDestSubFolder picks the target.
        Dim szFileName As String = IO.Path.GetFileName(fs.Name)
        ' Header fields are joined with commas as name, length, subfolder, flag. For example,
        ' "menu.dat" of 5120 bytes, subfolder "Data" and True give "menu.dat,5120,Data,True". The
        ' Boolean is written as the text "True" or "False".
        objRec = InitJob(cTCPServer2.IRCJobTypes.SendFile, szFileName & "," & fs.Length & "," & szDestSubFolder & "," _
                         & bOnlyCopyIfFileDoesNotExist, RECIEVE_TIMEOUT_SECONDS)
        ' A transport failure on the header reply ends the job with False before any bytes are
        ' streamed.
        If objRec.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then Return False
        ' The terminal's answer picks the path. "2" skips the transfer and counts as success, "1"
        ' asks for the bytes, and "0" or any other text leaves the result False.
        Select Case objRec.DataString
            Case "2" ' = File already exists so don't download it
                bGoodSend = True
            Case "1"
                ' Exit Function returns the default False. A failed stream send therefore reports
                ' failure without waiting for the closing reply.
                If Not SendFileStream(fs, objProgBar) Then Exit Function
                'send the file
                objAck = GetReply(RECIEVE_TIMEOUT_SECONDS)
                ' After the last byte the terminal sends a second reply. Only a good status whose
                ' data is exactly "1" counts as a completed upload.
                If objAck.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK AndAlso objAck.DataString = "1"c Then
                    bGoodSend = True
                End If
            ' A "0" reply is a refusal. It falls through with bGoodSend still False, and no bytes
            ' are sent.
            Case "0"

        End Select
        Return bGoodSend

    End Function

    Public Function DeleteFile(ByVal szFileName As String, ByVal objProgBar As ProgressBar, ByVal szDestSubFolder As String) As Boolean
        Dim objRec As cTCPDataBuffer2
        Dim bDeleted As Boolean = False

        ' Header is "name,subfolder". The reply carries a single flag, and the method returns True
        ' only when the status is good and the data is "1".
        objRec = InitJob(cTCPServer2.IRCJobTypes.DeleteFile, szFileName & "," & szDestSubFolder, RECIEVE_TIMEOUT_SECONDS)
        If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK AndAlso objRec.DataString = "1"c Then
            bDeleted = True
        End If

        Return bDeleted
    End Function

    ''' <summary>
    ''' Downloads the program data selected by szData into the local file szFileName. Returns that
    ''' same path on success and an empty string on any failure, so callers test the result for
    ''' emptiness rather than a Boolean.
    ''' </summary>
    Public Function GetProgram(ByVal iEcrNo As Integer, ByVal szData As String, ByVal iTimeOutSeconds As Int32, ByVal szFileName As String) As String
        Dim fs As IO.FileStream = Nothing
        Dim objRec As cTCPDataBuffer2
        Dim lFileLength As Int64 = 0
        Dim szErrMsg As String

        ' The local file is opened for writing before anything is asked of the terminal. If it
        ' cannot be opened, no job is started at all.
        fs = cUtilities.CreateFileStream(szFileName)

        If fs IsNot Nothing Then
            ' Only this first request uses the caller's iTimeOutSeconds; the body transfer below
            ' uses RECIEVE_TIMEOUT_SECONDS.
            objRec = InitJob(cTCPServer2.IRCJobTypes.GetProgramData, szData, iTimeOutSeconds)
            If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                ' Field 0 of the reply is the result flag. Field 2 is the byte count the terminal
                ' is about to send, read into lFileLength.
                If objRec(0) = "1" Then ' On Success
                    lFileLength = objRec.GetDataArrayValue(2)
                    ' An empty packet goes out between the header reply and the body. If that send
                    ' fails, the body is never read and the result is empty.
                    If SendData("") Then
                        ' This GetReply overload receives the body into fs, with lFileLength as
                        ' the expected size. Its status alone decides whether the download counts
                        ' as good.
                        objRec = Me.GetReply(fs, lFileLength, RECIEVE_TIMEOUT_SECONDS)
                        If objRec.Status <> cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            szFileName = ""
                        End If
                    Else
                        szFileName = ""
                    End If
                Else
                    szFileName = "" 'Failure reply

                End If
            Else
                szFileName = ""
            End If
            ' The stream is closed on every path that opened it, whether the transfer worked or
            ' not.
            cUtilities.CloseFileStream(fs)
        Else
            szErrMsg = "Cannot Open File: " & szFileName
            szFileName = ""
        End If

        Return szFileName
    End Function
    '*************************************************************************
    '*
    '*	PROCEDURE	:	Public Function DeleteALLImages()
    '*
    '*	Delete All images on remote terminal
    '*
    '*************************************************************************
    Public Function DeleteALLImages(ByVal EnumImageType As cImages.eImageType) As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bGoodDelete As Boolean = False

        ' The image type is the whole header. A good reply whose data is "1" means the terminal
        ' reports that type deleted.
        objReply = Me.InitJob(cTCPServer2.IRCJobTypes.DeleteALLImages, EnumImageType, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK AndAlso objReply.DataString = "1"c Then
            bGoodDelete = True
        End If

        Return bGoodDelete
    End Function

    '*************************************************************************
    '*
    '*	PROCEDURE	:	Public Function SendSingleImage()
    '*
    '*************************************************************************
    Public Function SendSingleImage(ByVal ImageType As cImages.eImageType, ByVal szFile As String) As Boolean
        Dim objInitRet As cTCPDataBuffer2
        Dim objResultRet As cTCPDataBuffer2
        Dim iImageType As Int64 = ImageType
        Dim szErr As String = ""
        Dim szLogicName As String = ""
        Dim szFileName As String = ""
        Dim fs As IO.FileStream
        Dim iFileLength As Int64      ' Send the Size
        Dim bGoodSend As Boolean = False
        Dim szActualMessage As String = ""
        Dim szUpdateMessage As String = ""
        Dim szSendMessage As String = ""


        ' A missing file returns False at once, with no request and no pause. SendImage instead
        ' pauses 2000 ms when its file cannot be opened.
        If IO.File.Exists(szFile) = False Then Return False
        szErr = ""

        fs = EposDatabase.cUtilities.OpenFileStream(szFile)
        If fs IsNot Nothing Then
            iFileLength = fs.Length
            szFileName = IO.Path.GetFileName(szFile)

            ' Header is "type,name,length" with the numeric type copied into iImageType. For
            ' example, a type whose value is 4 and "logo.bmp" of 2048 bytes give
            ' "4,logo.bmp,2048".
            objInitRet = Me.InitJob(cTCPServer2.IRCJobTypes.SendImage, iImageType & "," & szFileName & "," & iFileLength, RECIEVE_TIMEOUT_SECONDS)
            If objInitRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                ' Any first reply other than "1" is a refusal, and field 1 then carries the
                ' terminal's reason text.
                Select Case objInitRet(0)
                    Case "1"
                        ' Nothing is passed for the progress bar, so this upload shows no
                        ' progress.
                        If SendFileStream(fs, Nothing) Then
                            'send the file
                            objResultRet = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If objResultRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                ' The closing reply uses the same layout: field 0 "1" is success,
                                ' otherwise field 1 holds the reason.
                                Select Case objResultRet(0)
                                    Case "1"c
                                        bGoodSend = True
                                    Case Else
                                        szErr = objResultRet(1)
                                End Select
                            Else
                                szErr = objResultRet.Status.ToString
                            End If
                        End If

                    Case Else
                        szErr = objInitRet(1)
                End Select

            Else
                szErr = objInitRet.Status.ToString
            End If

            ' The stream is closed after the reply is handled, so the local file stays open for
            ' the whole exchange.
            cUtilities.CloseFileStream(fs)
        End If

        Return bGoodSend
    End Function


    '*************************************************************************
    '*
    '*	PROCEDURE	:	Public Function SendImage()
    '*
    '*************************************************************************
    Public Function SendImage(ByVal ImageType As cImages.eImageType, ByVal szFile As String, ByVal objToEcr As cECRRec) As Boolean
        Dim objInitRet As cTCPDataBuffer2
        Dim objResultRet As cTCPDataBuffer2 = Nothing
        Dim iImageType As Long = ImageType
        Dim szErr As String = ""
        Dim szLogicName As String = ""
        Dim szFileName As String = ""
        Dim fs As IO.FileStream
        Dim iFileLength As Long      ' Send the Size
        Dim bGoodSend As Boolean = False
        Dim szActualMessage As String = ""
        Dim szUpdateMessage As String = ""
        Dim szSendMessage As String = ""

        ' Milliseconds the calling thread sleeps before returning after a failure, including when
        ' the file cannot be opened at all.
        Dim iFailPauseMs As Integer = 2000

        ' Only the file name, not its local folder, goes into the header.
        szFileName = IO.Path.GetFileName(szFile)
        szErr = ""

        ' Unlike SendSingleImage, there is no existence check first; an unopenable file goes
        ' straight to the failure pause.
        fs = cUtilities.OpenFileStream(szFile)
        If fs IsNot Nothing Then
            iFileLength = fs.Length
            ' Same "type,name,length" header as SendSingleImage, with the numeric image type
            ' first.
            objInitRet = Me.InitJob(cTCPServer2.IRCJobTypes.SendImage, iImageType & "," & szFileName & "," & iFileLength, RECIEVE_TIMEOUT_SECONDS)

            If objInitRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                Select Case objInitRet(0)
                    Case "1"
                        ' If SendFileStream fails, no closing reply is read and szErr stays empty,
                        ' but bGoodSend stays False and the pause below still runs.
                        If SendFileStream(fs, Nothing) Then
                            'send the file
                            objResultRet = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If objResultRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                Select Case objResultRet(0)
                                    Case "1"c
                                        bGoodSend = True
                                        iFailPauseMs = 2000
                                    Case Else
                                        szErr = objResultRet(1)
                                End Select
                            Else
                                szErr = objResultRet.Status.ToString
                            End If
                        End If

                    Case Else
                        szErr = objInitRet(1)
                End Select

            Else
                szErr = objInitRet.Status.ToString
            End If

            If Not bGoodSend Then
                ' iFailPauseMs is local, so within one call a failure always pauses 2000 ms. The
                ' reassignment below has no later reader.
                Threading.Thread.Sleep(iFailPauseMs)
                iFailPauseMs = NOBYTES_DELAY_TIME
            End If
            ' The sleep runs before this close, so a failed upload keeps the local file open for
            ' the extra 2000 ms.
            cUtilities.CloseFileStream(fs)
        Else
            ' An unopenable file waits the same 2000 ms as a refused or broken transfer, so
            ' callers see one delay for every failure.
            Threading.Thread.Sleep(iFailPauseMs)
            iFailPauseMs = NOBYTES_DELAY_TIME
        End If

        Return bGoodSend
    End Function

    ''' <summary>
    ''' Uploads one theme file with the same three-stage exchange and failure pause as SendImage.
    ''' The header holds no type field, only the name and the length.
    ''' </summary>
    Public Function SendTheme(ByVal szFile As String, ByVal objToEcr As cECRRec) As Boolean
        Dim objInitRet As cTCPDataBuffer2
        Dim objResultRet As cTCPDataBuffer2 = Nothing
        Dim szFileName As String = ""
        Dim fs As IO.FileStream
        Dim iFileLength As Long      ' Send the Size
        Dim bGoodSend As Boolean = False
        Dim iFailPauseMs As Integer = 2000
        Dim szErrMsg As String = ""
        szFileName = IO.Path.GetFileName(szFile)
        fs = cUtilities.OpenFileStream(szFile)

        If fs IsNot Nothing Then
            iFileLength = fs.Length
            ' Header is "name,length". For example, "blue.zip" of 40960 bytes gives
            ' "blue.zip,40960".
            objInitRet = Me.InitJob(cTCPServer2.IRCJobTypes.SendTheme, szFileName & "," & iFileLength, RECIEVE_TIMEOUT_SECONDS)

            If objInitRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                Select Case objInitRet(0)
                    Case "1"
                        ' A failed stream send skips the closing reply and leaves szErrMsg empty.
                        ' bGoodSend stays False.
                        If SendFileStream(fs, Nothing) Then
                            'send the file
                            objResultRet = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If objResultRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                Select Case objResultRet(0)
                                    Case "1"c
                                        bGoodSend = True
                                        iFailPauseMs = 2000
                                    Case Else
                                        szErrMsg = objResultRet(1)
                                End Select
                            Else
                                szErrMsg = objResultRet.Status.ToString
                            End If
                        End If

                    Case Else
                        szErrMsg = objInitRet(1)
                End Select

            Else
                szErrMsg = objInitRet.Status.ToString
            End If

            ' Any failure, whether transport status, refusal, or a bad closing reply, sleeps 2000
            ' ms before the stream is closed.
            If Not bGoodSend Then
                Threading.Thread.Sleep(iFailPauseMs)
                iFailPauseMs = NOBYTES_DELAY_TIME
            End If
            cUtilities.CloseFileStream(fs)
        Else
            Threading.Thread.Sleep(iFailPauseMs)
            iFailPauseMs = NOBYTES_DELAY_TIME
        End If

        Return bGoodSend
    End Function

    ''' <summary>
    ''' Uploads every eligible file in the local folder for ImageType, one InitJob, SendFileStream
    ''' and GetReply exchange per file, and reports each step in lblMessage. The result reflects
    ''' only the last eligible file tried, because bGoodSend is reset before each one.
    ''' </summary>
    Public Function SendImages(ByVal ImageType As cImages.eImageType, ByVal lblMessage As Control, ByVal objToEcr As cECRRec) As Boolean
        Dim objInitRet As cTCPDataBuffer2
        Dim objResultRet As cTCPDataBuffer2 = Nothing
        Dim iImageType As Long = ImageType
        Dim szFolder As String = ""
        Dim szExt As String = "*.*"
        Dim szFiles() As String
        Dim szFile As String = ""
        Dim szFileName As String = ""
        Dim iFileLength As Long      ' Send the Size
        Dim bIsImage As Boolean
        Dim bGoodSend As Boolean = False
        Dim szErr As String = ""
        Dim szActualMessage As String = ""
        Dim szUpdateMessage As String = ""
        Dim szSendMessage As String = ""
        Dim szExtension As String = ""
        Dim iFailCount As Int32
        Dim iFailPauseMs As Integer = 2000

        ' Maps the image type to its local folder under m_szAppPath. BootImage uses the
        ' application folder itself and only names matching "scrnsave*.*". A type not listed
        ' leaves szFolder empty, and Directory.Exists on an empty string is False, so the method
        ' returns False.
        Select Case ImageType
            Case cImages.eImageType.BootImage
                szFolder = m_szAppPath
                szExt = "scrnsave*.*"
            Case cImages.eImageType.KioskImage
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "Kiosk" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.KioskScreenSaver
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "KioskScreenSaver" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.KeyboardImage
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "Keyboard" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.Notes
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "PluNotes" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.BiometricTemplates
                szFolder = m_szAppPath & "BioTemplates" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.TablePlan
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "TablePlan" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.ScreenSaver
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "ScreenSaver" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.RearDisplay
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "RearDisplay" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.Logo
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "PrinterLogo" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.ReceiptImages
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "ReceiptImages" & IO.Path.DirectorySeparatorChar
        End Select

        szFile = ""
        szFileName = ""
        szErr = ""
        bIsImage = False
        szExtension = ""
        iFailCount = 0

        If IO.Directory.Exists(szFolder) = False Then Return False
        ' Each entry is later opened and passed to GetFileName, so entries are treated as file
        ' paths. A Nothing result ends the method with False.
        szFiles = EposDatabase.cUtilities.GetFilesEx(szFolder, szExt)
        If szFiles Is Nothing Then Return False
        For Each szFile In szFiles
            ' Lower-casing makes the match case-insensitive; for example, "LOGO.JPG" gives ".jpg".
            ' A file with no extension gets an empty string and is skipped.
            szExtension = IO.Path.GetExtension(szFile).ToLower
            Select Case szExtension
                Case ".bmp", ".jpg", ".jpeg"
                    bIsImage = True

                    'Biometric Stuff
                Case ".bin"
                    ' The template types .bin, .xml and .dat are sent only for BiometricTemplates;
                    ' in any other folder they are skipped.
                    If ImageType = cImages.eImageType.BiometricTemplates Then
                        bIsImage = True
                    End If
                Case ".xml"
                    If ImageType = cImages.eImageType.BiometricTemplates Then
                        bIsImage = True
                    End If
                Case ".dat"
                    If ImageType = cImages.eImageType.BiometricTemplates Then
                        bIsImage = True
                    End If

                ' These types are accepted for every image type, as are .bmp, .jpg and .jpeg
                ' above.
                Case ".png", ".gif", ".mp4"
                    bIsImage = True
                Case Else
                    bIsImage = False
            End Select
            If bIsImage Then
                szFileName = IO.Path.GetFileName(szFile)
                szErr = ""
                ' Reset for each file, so after the loop bGoodSend describes only the last
                ' eligible file. With A sent and then B failed the method returns False, and a
                ' folder with no eligible files also returns False.
                bGoodSend = False

                Dim fs As IO.FileStream

                szActualMessage = "Sending " & szFileName & vbCrLf & "To: " & objToEcr.FormattedDescription

                fs = EposDatabase.cUtilities.OpenFileStream(szFile)
                If fs IsNot Nothing Then
                    iFileLength = fs.Length
                    ' The label is set before InitJob, so it names the file in flight while the
                    ' call blocks. objToEcr is used only for its description in these messages.
                    UpdateControlText(lblMessage, szActualMessage)
                    objInitRet = Me.InitJob(cTCPServer2.IRCJobTypes.SendImage, iImageType & "," & szFileName & "," & iFileLength, RECIEVE_TIMEOUT_SECONDS)

                    If objInitRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Select Case objInitRet(0)
                            Case "1"
                                If SendFileStream(fs, Nothing) Then
                                    'send the file
                                    objResultRet = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                                    If objResultRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                        Select Case objResultRet(0)
                                            Case "1"c
                                                bGoodSend = True
                                                UpdateControlText(lblMessage, szFileName & " Sent OK")
                                                iFailPauseMs = 2000
                                            Case Else
                                                szErr = objResultRet(1)
                                        End Select
                                    Else
                                        szErr = objResultRet.Status.ToString
                                    End If
                                Else
                                    ' Unlike the single-file methods, a failed stream send gets
                                    ' its own reason text here for the label.
                                    szErr = "Failed To Send Data To Terminal"
                                End If

                            Case Else
                                szErr = objInitRet(1)
                        End Select

                    Else
                        szErr = objInitRet.Status.ToString
                    End If

                    If Not bGoodSend Then
                        ' The failure message shows the full local path szFile plus the reason,
                        ' not just the file name.
                        UpdateControlText(lblMessage, "Failed To Send " & szFile & vbCrLf & szErr & vbCrLf & "To: " & objToEcr.FormattedDescription)
                        Threading.Thread.Sleep(iFailPauseMs)
                        ' iFailPauseMs is the pause in milliseconds. After a success it
                        ' is 2000, after a failure NOBYTES_DELAY_TIME. For example, files A fail,
                        ' B fail, C succeed, D fail gives pauses of 2000 ms, 100 ms, none, then
                        ' 2000 ms. Only the first failure in a run waits long.
                        iFailPauseMs = NOBYTES_DELAY_TIME
                    End If
                    ' The stream is closed after the pause, so each file is released before the
                    ' next one is opened.
                    cUtilities.CloseFileStream(fs)
                Else
                    ' A file that cannot be opened joins the same pause sequence as a refused
                    ' transfer, but its message carries no reason text.
                    UpdateControlText(lblMessage, "Failed To Send " & szFile & vbCrLf & "To: " & objToEcr.FormattedDescription)
                    Threading.Thread.Sleep(iFailPauseMs)
                    iFailPauseMs = NOBYTES_DELAY_TIME
                End If

            End If
        Next
        szFiles = Nothing
        Return bGoodSend
    End Function
    ''' <summary>
    ''' Same per-file exchange as SendImages, fixed to the BioTemplates folder and to .xml, .bin and
    ''' .dat files, always sent with the BiometricTemplates type code. The result again reflects
    ''' only the last eligible file.
    ''' </summary>
    Public Function SendBiometricTemplates(ByVal lblMessage As Control, ByVal objToEcr As cECRRec) As Boolean
        Dim objInitRet As cTCPDataBuffer2
        Dim objResultRet As cTCPDataBuffer2 = Nothing
        Dim iImageType As Int64 = cImages.eImageType.BiometricTemplates
        Dim szFolder As String = m_szAppPath & "BioTemplates" & IO.Path.DirectorySeparatorChar
        Dim szExt As String = "*.*"
        Dim szFiles() As String
        Dim szFile As String = ""
        Dim szFileName As String = ""
        Dim iFileLength As Int64      ' Send the Size
        Dim bIsImage As Boolean
        Dim bGoodSend As Boolean = False
        Dim szErr As String = ""
        Dim szActualMessage As String = ""
        Dim szUpdateMessage As String = ""
        Dim szSendMessage As String = ""
        Dim szExtension As String = ""
        Dim iFailCount As Int32
        Dim iFailPauseMs As Integer = 2000

        szFile = ""
        szFileName = ""
        szErr = ""
        bIsImage = False
        szExtension = ""
        iFailCount = 0

        If IO.Directory.Exists(szFolder) = False Then Return False
        szFiles = EposDatabase.cUtilities.GetFilesEx(szFolder, szExt)
        If szFiles Is Nothing Then Return False
        For Each szFile In szFiles
            szExtension = IO.Path.GetExtension(szFile).ToLower
            ' Unlike SendImages called with BiometricTemplates, image extensions such as .bmp or
            ' .png are skipped here.
            Select Case szExtension
                Case ".xml"
                    bIsImage = True
                Case ".bin"
                    bIsImage = True
                Case ".dat"
                    bIsImage = True
                Case Else
                    bIsImage = False
            End Select
            If bIsImage Then
                szFileName = IO.Path.GetFileName(szFile)
                szErr = ""
                ' Reset for each file, so a success followed by a failure returns False.
                bGoodSend = False

                Dim fs As IO.FileStream

                szActualMessage = "Sending " & IO.Path.GetFileName(szFile) & vbCrLf & "To: " & objToEcr.FormattedDescription
                fs = EposDatabase.cUtilities.OpenFileStream(szFile)
                If fs IsNot Nothing Then
                    iFileLength = fs.Length
                    UpdateControlText(lblMessage, szActualMessage)
                    objInitRet = Me.InitJob(cTCPServer2.IRCJobTypes.SendImage, iImageType & "," & szFileName & "," & iFileLength, RECIEVE_TIMEOUT_SECONDS)

                    If objInitRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                        Select Case objInitRet(0)
                            Case "1"
                                If SendFileStream(fs, Nothing) Then
                                    'send the file
                                    objResultRet = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                                    If objResultRet.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                        Select Case objResultRet(0)
                                            Case "1"c
                                                bGoodSend = True
                                                UpdateControlText(lblMessage, szFileName & " Sent OK")
                                                iFailPauseMs = 2000
                                            Case Else
                                                szErr = objResultRet(1)
                                        End Select
                                    Else
                                        szErr = objResultRet.Status.ToString
                                    End If
                                Else
                                    szErr = "Failed To Send Data To Terminal"
                                End If

                            Case Else
                                szErr = objInitRet(1)
                        End Select

                    Else
                        szErr = objInitRet.Status.ToString
                    End If

                    If Not bGoodSend Then
                        UpdateControlText(lblMessage, "Failed To Send " & szFile & vbCrLf & szErr & vbCrLf & "To: " & objToEcr.FormattedDescription)
                        ' The first failure in a run waits 2000 ms and later ones
                        ' NOBYTES_DELAY_TIME, until a success sets 2000 again.
                        Threading.Thread.Sleep(iFailPauseMs)
                        iFailPauseMs = NOBYTES_DELAY_TIME
                    End If
                    cUtilities.CloseFileStream(fs)
                Else
                    UpdateControlText(lblMessage, "Failed To Send " & szFile & vbCrLf & "To: " & objToEcr.FormattedDescription)
                    Threading.Thread.Sleep(iFailPauseMs)
                    iFailPauseMs = NOBYTES_DELAY_TIME
                End If

            End If
        Next
        szFiles = Nothing
        Return bGoodSend
    End Function
    '*************************************************************************
    '*
    '*	FUNCTION	:	PendingSalesFilesCount()
    '*
    '*************************************************************************
    Public Function PendingSalesFilesCount(ByVal iLoopTimes As Integer) As Int64
        Dim objRec As cTCPDataBuffer2
        Dim iCount As Int64 = 0

        ' iLoopTimes is passed through to the terminal as the whole header.
        objRec = Me.InitJob(cTCPServer2.IRCJobTypes.PendingSalesFilesCount, iLoopTimes, RECIEVE_TIMEOUT_SECONDS)


        If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            ' CLng accepts only a numeric reply; text such as "abc" raises InvalidCastException
            ' out of this method. A failed status returns 0, the same value as an empty count.
            iCount = CLng(objRec.DataString)
        End If

        Return iCount
    End Function
    ''' <summary>
    ''' The signature matches UpdateControlText, so the method can hand itself to Invoke.
    ''' </summary>
    Private Delegate Sub DelegateUpdateControlText(ByVal objControl As Control, ByVal szText As String)
    ''' <summary>
    ''' Sets a control's text from any thread and does nothing for a Nothing control. Off the UI
    ''' thread it calls itself through Invoke, which waits until the UI thread runs the else branch.
    ''' Exceptions from Invoke are swallowed, so a failed label update never stops a transfer.
    ''' </summary>
    Private Sub UpdateControlText(ByVal objControl As Control, ByVal szText As String)
        If objControl IsNot Nothing Then
            If objControl.InvokeRequired Then
                Dim del As DelegateUpdateControlText
                del = AddressOf Me.UpdateControlText
                Try
                    objControl.Invoke(del, New Object() {objControl, szText})
                Catch ex As Exception

                End Try
            Else
                objControl.Text = szText
                ' Update repaints at once. The transfer methods block and sleep the calling
                ' thread, so when that is the UI thread the text would otherwise not show until
                ' later.
                objControl.Update()
            End If
        End If

    End Sub
    Private Delegate Sub DelegateUpdateProgressBar(ByVal objControl As ProgressBar, ByVal iVal As Integer)
    ''' <summary>
    ''' Uses the same self-invoking pattern for a progress bar. A value of 0 starts a new run by
    ''' resetting the range to 0 through 100 and showing the bar, so callers pass percentages. On
    ''' the UI-thread path, a value outside the range makes the Value setter throw
    ''' ArgumentOutOfRangeException.
    ''' </summary>
    Private Sub UpdateProgressBar(ByVal objControl As ProgressBar, ByVal iVal As Integer)
        If objControl IsNot Nothing Then
            If objControl.InvokeRequired Then
                Dim del As DelegateUpdateProgressBar
                del = AddressOf Me.UpdateProgressBar
                Try
                    objControl.Invoke(del, New Object() {objControl, iVal})
                Catch ex As Exception

                End Try
            Else
                If iVal = 0 Then
                    objControl.Maximum = 100
                    objControl.Minimum = 0
                    objControl.Visible = True
                End If
                objControl.Value = iVal
                objControl.Update()
            End If
        End If

    End Sub


    ''' <summary>
    ''' Makes the local folder for ImageType match the terminal. It fetches the terminal's file
    ''' list, downloads each listed name into the folder, then deletes local files that were not
    ''' listed. Returns True when any step failed and False when all succeeded or the local listing
    ''' was Nothing.
    ''' </summary>
    Public Function GetImages(ByVal ImageType As cImages.eImageType, ByVal lblMessage As Control, ByVal bDeleteOldImages As Boolean) As Boolean
        Dim fs As IO.FileStream = Nothing
        Dim objRec As cTCPDataBuffer2
        Dim bSuccess As Boolean = True
        Dim szErrMsg As String = ""
        Dim iImageType As Long = ImageType
        Dim bHadError As Boolean
        Dim lFileLength As Int64 = 0
        'Lets get a list of files on the Local Terminal
        Dim szFolder As String = ""
        Dim szFiles() As String
        Dim szFileExt As String = "*.*"
        Dim iExisting As Integer
        ' Same folder mapping as SendImages. BootImage again uses the application folder and the
        ' "scrnsave*.*" pattern.
        Select Case ImageType
            Case cImages.eImageType.KeyboardImage
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "Keyboard" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.Notes
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "PluNotes" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.BiometricTemplates
                szFolder = m_szAppPath & "BioTemplates" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.TablePlan
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "TablePlan" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.ScreenSaver
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "ScreenSaver" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.RearDisplay
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "RearDisplay" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.Logo
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "PrinterLogo" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.ReceiptImages
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "ReceiptImages" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.KioskImage
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "Kiosk" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.KioskScreenSaver
                szFolder = m_szAppPath & "Images" & IO.Path.DirectorySeparatorChar & "KioskScreenSaver" & IO.Path.DirectorySeparatorChar
            Case cImages.eImageType.BootImage
                szFolder = m_szAppPath
                szFileExt = "scrnsave*.*"
        End Select

        ' The folder is created first so the downloads below have a target.
        cUtilities.CreateFolder(szFolder)
        szFiles = EposDatabase.cUtilities.GetFilesEx(szFolder, szFileExt)
        ' With no local listing the whole sync is skipped and the method returns False, the value
        ' that means no error.
        If szFiles IsNot Nothing Then
            ' A good reply's DataArray is the list of file names the terminal holds for this type.
            objRec = InitJob(cTCPServer2.IRCJobTypes.GetImagesList, iImageType, RECIEVE_TIMEOUT_SECONDS)
            If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                If objRec.DataArray IsNot Nothing Then
                    ' For Each evaluates objRec.DataArray once. Reassigning objRec to each
                    ' GetImage reply below does not change the names being walked.
                    For Each szItem As String In objRec.DataArray
                        If szItem IsNot Nothing Then
                            ' Empty names and names failing IsPlainFileName are skipped entirely.
                            ' Such a name also leaves any matching local entry in szFiles, so that
                            ' local file is still in line for deletion.
                            If szItem.Length > 0 AndAlso IsPlainFileName(szItem) Then
                                If szFiles IsNot Nothing Then
                                    ' Blanking the first case-insensitive match marks that local
                                    ' file as kept; for example, local "Logo.BMP" matches listed
                                    ' "logo.bmp". The file is still downloaded again below.
                                    For iExisting = 0 To szFiles.Length - 1
                                        If IO.Path.GetFileName(szFiles(iExisting)).ToLower = szItem.ToLower Then
                                            szFiles(iExisting) = ""
                                            Exit For
                                        End If
                                    Next
                                End If

                                szErrMsg = ""
                                UpdateControlText(lblMessage, "Getting Image: " & szItem)
                                ' Header is "type,name". Field 0 of the reply is the flag and
                                ' field 2 the byte count.
                                objRec = InitJob(cTCPServer2.IRCJobTypes.GetImage, iImageType & "," & szItem, RECIEVE_TIMEOUT_SECONDS)
                                If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                    If objRec.DataArray IsNot Nothing Then
                                        If objRec(0) = "1" Then

                                            ' Open The File
                                            lFileLength = objRec.GetDataArrayValue(2)
                                            ' The target is the folder plus the listed name, so a
                                            ' kept local file is written from the terminal's copy.
                                            fs = cUtilities.CreateFileStream(szFolder & szItem)
                                            If fs IsNot Nothing Then
                                                If SendData("") Then
                                                    objRec = Me.GetReply(fs, lFileLength, RECIEVE_TIMEOUT_SECONDS)
                                                    If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                                                        bSuccess = True
                                                    Else
                                                        bSuccess = False
                                                        szErrMsg = "No Response From Terminal"
                                                        bHadError = True
                                                    End If
                                                Else
                                                    bSuccess = False
                                                    szErrMsg = "Failed To Send Data To Terminal"
                                                    bHadError = True
                                                End If
                                                cUtilities.CloseFileStream(fs)
                                            Else

                                                szErrMsg = "Cannot Open File: " & szFolder & szItem
                                                bSuccess = False
                                                bHadError = True
                                            End If
                                        Else
                                            szErrMsg = "Cannot Open File On Remote Terminal"
                                            bSuccess = False
                                            bHadError = True
                                        End If
                                        If bSuccess Then
                                            UpdateControlText(lblMessage, "Got " & szItem & " OK")
                                        Else
                                            UpdateControlText(lblMessage, szErrMsg)
                                            ' A failure keeps its message on screen for 2000 ms
                                            ' before the loop is left.
                                            System.Threading.Thread.Sleep(2000)
                                        End If
                                        If bSuccess = False Then
                                            ' This leaves the outer loop at the first failed
                                            ' fetch, so the remaining names are not fetched and,
                                            ' because bHadError is set, nothing is deleted.
                                            Exit For
                                        End If
                                    Else
                                        ' A good status with no data array counts as an error but
                                        ' does not stop the loop.
                                        bHadError = True

                                    End If
                                Else
                                    ' A transport failure on one GetImage moves on to the next
                                    ' name, while still blocking the deletion pass.
                                    bHadError = True

                                End If

                            End If
                        End If
                    Next
                End If
            Else
                ' If the list request itself fails, nothing is fetched and bHadError blocks the
                ' deletion pass.
                bHadError = True

            End If

            ' Not Sent, Lets Remove Files (not for BootImage)
            If ImageType <> cImages.eImageType.BootImage Then

                ' Entries still non-empty in szFiles were not on the terminal's list, so deleting
                ' them makes the folder match the terminal. This only runs when no step set
                ' bHadError, so a failed listing or a failed transfer never deletes local
                ' files. BootImage is left out because its folder is the application root.
                If bHadError = False AndAlso szFiles IsNot Nothing Then
                    For iExisting = 0 To szFiles.Length - 1
                        ' Entries blanked during matching have length 0 and are skipped here.
                        If szFiles(iExisting).Length > 0 Then
                            cUtilities.DeleteFile(szFiles(iExisting))
                        End If
                    Next
                End If
            End If
        End If
        ' True here means at least one step failed; False means the sync finished or never
        ' started.
        Return bHadError
    End Function

    ''' <summary>
    ''' Downloads szGetFileName from the folder szFolderFromEposRoot on the terminal into
    ''' szLocalFile. Returns True only after a good header reply with "1", a successful empty send,
    ''' and a good body reply.
    ''' </summary>
    Public Function GetFile(ByVal szGetFileName As String, ByVal szFolderFromEposRoot As String, ByVal szLocalFile As String) As Boolean
        Dim fs As IO.FileStream = Nothing
        Dim objRec As cTCPDataBuffer2
        Dim bSuccess As Boolean = False
        Dim szErrMsg As String = ""
        Dim lFileLength As Int64 = 0

        ' File and folder are separated by vbStxChar, not a comma, so the terminal must split on
        ' vbStxChar to read them.
        objRec = InitJob(cTCPServer2.IRCJobTypes.GetFile, szGetFileName & vbStxChar & szFolderFromEposRoot, RECIEVE_TIMEOUT_SECONDS)
        If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            ' Field 2 of the reply is the byte count later handed to GetReply with the local
            ' stream.
            If objRec(0) = "1" Then

                ' Open The File
                lFileLength = objRec.GetDataArrayValue(2)
                ' The local file is opened only after the terminal agrees, so a refused request
                ' never opens szLocalFile.
                fs = cUtilities.CreateFileStream(szLocalFile)
                If fs IsNot Nothing Then
                    If SendData("") Then
                        objRec = Me.GetReply(fs, lFileLength, RECIEVE_TIMEOUT_SECONDS)
                        If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            bSuccess = True
                        Else
                            bSuccess = False
                        End If
                    Else
                        bSuccess = False
                    End If
                    ' Closed whether or not the body arrived; a failed body transfer returns False
                    ' after the close.
                    cUtilities.CloseFileStream(fs)
                Else
                    szErrMsg = "Cannot Open File: " & szLocalFile
                    bSuccess = False
                End If
            Else
                bSuccess = False
            End If
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Same download sequence as GetFile, but the header is the file name alone and the job type is
    ''' GetMasterTrackFile.
    ''' </summary>
    Public Function GetMasterTrackFile(ByVal szGetFileName As String, ByVal szLocalFile As String) As Boolean
        Dim fs As IO.FileStream = Nothing
        Dim objRec As cTCPDataBuffer2
        Dim bSuccess As Boolean = False
        Dim szErrMsg As String = ""
        Dim lFileLength As Int64 = 0

        ' A transport failure here leaves bSuccess at its initial False, and szLocalFile is not
        ' opened.
        objRec = InitJob(cTCPServer2.IRCJobTypes.GetMasterTrackFile, szGetFileName, RECIEVE_TIMEOUT_SECONDS)
        If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
            If objRec(0) = "1" Then

                ' Open The File
                lFileLength = objRec.GetDataArrayValue(2)
                fs = cUtilities.CreateFileStream(szLocalFile)
                If fs IsNot Nothing Then
                    If SendData("") Then
                        objRec = Me.GetReply(fs, lFileLength, RECIEVE_TIMEOUT_SECONDS)
                        If objRec.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then
                            bSuccess = True
                        Else
                            bSuccess = False
                        End If
                    Else
                        bSuccess = False
                    End If
                    cUtilities.CloseFileStream(fs)
                Else
                    szErrMsg = "Cannot Open File: " & szLocalFile
                    bSuccess = False
                End If
            Else
                bSuccess = False
            End If
        End If

        Return bSuccess
    End Function
#End Region
End Class
