Imports EposDatabase
Imports System.IO
Imports System.Windows.Forms

Partial Public Class cTCPSession

    Public Enum eNumPrinterPaperStatus
        eUnknown = 0
        eOK = 1
        ePaperLow = 2
        ePaperOut = 3
        eCoverOpen = 4
    End Enum

    Public Delegate Sub OnDisconnectEventHandler(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Delegate Sub OnKioskOrderUpdatedEventHandler(ByVal sender As Object, ByVal e As cTCPServer2.KioskOrderUpdatedEventArgs)
    Public Delegate Sub OnPacketsRecievedEventHandler(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Delegate Sub OnRecacheEventHandler(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Delegate Sub OnTrackUpdatedEventHandler(ByVal sender As Object, ByVal e As cTCPServer2.TrackUpdatedEventArgs)
    Public Delegate Sub StatusEventHandler(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)


    ' Track or Bill Updated Event

    ' Clerk Status Lock

#Region "Open Track Proc"
    ''' <summary>
    ''' Answers a till's request to open a bill. Reply codes are 1 for locked or error, 2 for
    ''' opened, 3 for several matching bills and 4 for no such bill. Every reply except 3 first runs
    ''' UpDateONEcr.
    ''' </summary>
    Private Sub OpenTrackProc(ByVal DataBuffer As EposComms.cTCPDataBuffer2)
        Dim szReply As String = String.Empty
        Dim lReplyTrackInUseECR As Long = 0
        Dim lReplyTrackLockedToClerk As Long = 0
        Dim lReplyTrackLockedOnThisTill As Long = 0
        Dim bFound As Boolean = False
        Dim bMultiTracks As Boolean = False
        Dim bNoTrackHere As Boolean = False
        Dim bEscOnNoBill As Boolean
        Dim bIgnoreClerkNextPickup As Boolean
        Dim lThisEcr As Integer
        Dim bPrevious As Boolean
        Dim lCurrentOffset As Long
        Dim eTrackType As EposDatabase.cTransaction.eTrackType
        Dim bCreateIfMissing As Boolean
        Dim bTraining As Boolean
        Dim bServer As Boolean
        Dim lLockToClerk As Long = 0
        Dim szSeats As String = String.Empty
        Dim szTrackDesc As String = String.Empty
        Dim lBillNo As Long
        Dim lClerkNo As Long
        Dim bFloatInOnly As Boolean
        Dim bContinueOnError As Boolean = False
        Dim lItemCount As Long = 0
        Dim lEFTLockedByECR As Integer = 0
        Dim szTrackFileName As String = String.Empty
        Dim szLockedTrackFileName As String = String.Empty
        Dim bNewTrack As Boolean = False
        Dim szError As String = String.Empty
        Dim szPrevTransGUID As String = String.Empty
        Dim lManageQueueCourseNumber As Long
        Dim lNextPickupClerk As Long

        ' Split Packet Into Fields
        Dim szParams() As String = DataBuffer.JobData.Split(ChrW(&H1F))
        ' Fields are split on the unit separator (0x1F). Fifteen are required. Fields 16 and 17
        ' are optional and fall back to an empty previous bill GUID and a course number of 0.
        If szParams.Length < 15 Then
            szError = "Invalid Packet Length (" & CStr(szParams.Length) & ")"
            bContinueOnError = True
        Else

            ' lThisEcr
            Try
                lThisEcr = CInt(szParams(0))
            Catch ex As Exception
                ' Every failing field overwrites szError, so only the last failure in field order
                ' is reported.
                szError = "OpenTrack Field 1 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' lClerkNo
            Try
                lClerkNo = CLng(szParams(1))
            Catch ex As Exception
                szError = "OpenTrack Field 2 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' eTrackType
            Try
                ' Any integer is accepted here. Nothing checks that it names a defined track type.
                eTrackType = CInt(szParams(2))
            Catch ex As Exception
                szError = "OpenTrack Field 3 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' lCurrentOffset
            Try
                lCurrentOffset = CLng(szParams(3))
            Catch ex As Exception
                szError = "OpenTrack Field 4 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' lBillNo
            Try
                lBillNo = CLng(szParams(4))
            Catch ex As Exception
                szError = "OpenTrack Field 5 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' bCreateIfMissing
            Try
                ' CBool accepts "True", "False" or a numeric string, where "0" is False and any
                ' other number is True. Anything else throws and is reported as a field error.
                bCreateIfMissing = CBool(szParams(5))
            Catch ex As Exception
                szError = "OpenTrack Field 6 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' bPrevious
            Try
                bPrevious = CBool(szParams(6))
            Catch ex As Exception
                szError = "OpenTrack Field 7 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' bTraining
            Try
                bTraining = CBool(szParams(7))
            Catch ex As Exception
                szError = "OpenTrack Field 8 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' bFloatInOnly
            Try
                bFloatInOnly = CBool(szParams(8))
            Catch ex As Exception
                szError = "OpenTrack Field 9 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' bEscOnNoBill
            Try
                bEscOnNoBill = CBool(szParams(9))
            Catch ex As Exception
                szError = "OpenTrack Field 10 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' Till Is Not IrcBinary (Not Used Here)
            Try
                bServer = CBool(szParams(10))
            Catch ex As Exception
                szError = "OpenTrack Field 11 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' Get Seats Aloocated
            Try
                szSeats = szParams(11)
            Catch ex As Exception
                szError = "OpenTrack Field 12 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' Get Track Desc
            Try
                szTrackDesc = szParams(12)
            Catch ex As Exception
                szError = "OpenTrack Field 13 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' Get Lock To Clerk
            Try
                lLockToClerk = CLng(szParams(13))
            Catch ex As Exception
                szError = "OpenTrack Field 14 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' Ignore Clerk Next Pickup
            Try
                bIgnoreClerkNextPickup = CBool(szParams(14))
            Catch ex As Exception
                szError = "OpenTrack Field 15 Error: " & ex.Message
                bContinueOnError = True
            End Try

            ' Previous Transaction GUID
            Try
                szPrevTransGUID = szParams(15)
            Catch ex As Exception
                szPrevTransGUID = String.Empty
            End Try

            ' Manage Queue Number
            Try
                lManageQueueCourseNumber = CLng(szParams(16))
            Catch ex As Exception
                lManageQueueCourseNumber = 0
            End Try

        End If

        szTrackFileName = String.Empty
        If Not bContinueOnError Then

            ' If Not Dealing With Table No Point In Going Any Further
            If eTrackType = eTrackType.eclerk Then
                ' Other threads update the shared clerk status table under this lock, so it is
                ' held for the whole scan.
                SyncLock m_ClerkStatusLock
                    For Each de As DictionaryEntry In cTCPServer2.gblClerkStatus

                        ' Skip Any Clerk With OnBreak Or Stopped 
                        Dim oTerminalStatus As cTCPServer2.cClerkStatus
                        oTerminalStatus = CType(de.Value, cTCPServer2.cClerkStatus)
                        If Not oTerminalStatus Is Nothing Then

                            ' Clerk No
                            If oTerminalStatus.Clerk = lCurrentOffset Then

                                ' Check ECR NOT This One
                                If oTerminalStatus.Ecr <> m_iEcrNo Then

                                    ' If Float In Only Check Clerk Is Logged On For That Location/Terminal
                                    If bFloatInOnly Then
                                        If oTerminalStatus.Location = lThisEcr Then
                                            lReplyTrackInUseECR = oTerminalStatus.Ecr                   ' Ecr
                                            szError = "Clerk Logged on at Terminal: " & lReplyTrackInUseECR
                                            Exit For
                                        End If

                                        ' If Not Float In Only Then We Can Load From Any Location
                                    Else
                                        lReplyTrackInUseECR = oTerminalStatus.Ecr                   ' Ecr
                                        szError = "Clerk Logged on at Terminal: " & lReplyTrackInUseECR
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    Next
                End SyncLock
            End If

            ' Any Errors Detected, Send Reply
        Else

            ' If We Want Status Events, Send Status Event
            If m_bWantStatusEvents Then
                RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, szError))
            End If
        End If

        ' Are We Sending A Reply
        Dim cDB As New cTrackingMaster
        ' Errors reaching here come only from parsing or the clerk check. Reply 1 has five fields
        ' here, while the later error reply has seven, so the till must accept both.
        If szError.Length > 0 Then

            ' Update Database - Removed Locking
            cDB.UpDateONEcr(szPrevTransGUID, m_iEcrNo)

            ' Send Data
            SendReply("1" & ControlChars.Lf &
                      lReplyTrackInUseECR & ControlChars.Lf &
                      lReplyTrackLockedOnThisTill & ControlChars.Lf &
                      szError & ControlChars.Lf &
                      lReplyTrackLockedToClerk)

            ' Send Status Event
            RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent Reply: " & szError))
            Return
        End If

        ' Send Status Event
        Dim szTrackDescription As String
        Select Case eTrackType
            Case eTrackType.etab
                szTrackDescription = "Tab " & lCurrentOffset
            Case eTrackType.eclerk
                szTrackDescription = "Clerk " & lCurrentOffset
            Case eTrackType.etable
                szTrackDescription = "Table " & lCurrentOffset
            Case Else
                szTrackDescription = "Track " & lCurrentOffset
        End Select
        If m_bWantStatusEvents Then
            RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrackProc Location: " & lThisEcr & " TrackType: " & CInt(eTrackType) & " CurrentOffset: " & lCurrentOffset & " BillNo: " & lBillNo & " SuspendedSale: " & bPrevious & " Training: " & bTraining & " FloatInLocationOnly: " & bFloatInOnly))
        End If

        ' Try To Open Existing Track
        If lBillNo > -1 Then
            Dim cFind As cTrackingMaster.cFindTrackResult = cDB.FindTrack(False, lThisEcr, eTrackType, lCurrentOffset, lBillNo, False, bPrevious, bTraining, bFloatInOnly, False)
            If cFind.m_bFound Then

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrackProc Found With CurrentBillNo Count: " & cDB.RecordCount))
                End If

                ' Get Ecr Track Is Open On
                lReplyTrackInUseECR = cDB.TrackInUse(m_iEcrNo, 0)

                ' Get Clerk Track Is Locked To
                lReplyTrackLockedToClerk = cDB.TrackLockedToClerk(lClerkNo, lLockToClerk)

                ' Item Count
                lItemCount = cDB.LongValue("ItemCount")

                ' Locked to ECR
                lEFTLockedByECR = cDB.LongValue("EFTLockedByECR")

                ' TrackFile Name
                szLockedTrackFileName = cDB.StringValue("TrackFileName")

                ' Track Type
                Dim eFoundTrackType As EposDatabase.cTransaction.eTrackType = CType(cDB.LongValue("TrackType"), EposDatabase.cTransaction.eTrackType)

                ' Clerk For Next Pickup
                Dim lClerkForNextPickup As Long = cDB.LongValue("ClerkForNextPickup")

                ' Check ECR EFTLockedByECR - Physical 
                If lEFTLockedByECR > 0 Then
                    szError = szTrackDescription & " Is EFT Locked On Ecr: " & lEFTLockedByECR
                End If

                ' Set Track Found Flag
                bFound = True

                ' If Error Return Bill Lock Detail
                If szError.Length = 0 Then

                    ' Is It On Another ECR
                    If lReplyTrackInUseECR > 0 Then

                        ' Is It Logged Onto Another ECR
                        szError = szTrackDescription & " Is Open On Terminal: " & lReplyTrackInUseECR

                    Else

                        ' Bodge To Stop Kitchen Show Screen Remaining Locked On One Table
                        If eFoundTrackType <> EposDatabase.cTransaction.eTrackType.eclerk AndAlso
                       lClerkForNextPickup > 0 AndAlso lClerkNo > 0 AndAlso lClerkForNextPickup <> lClerkNo Then
                            lReplyTrackLockedToClerk = lClerkForNextPickup
                        End If

                        ' Is It Locked To A Clerk
                        If lReplyTrackLockedToClerk > 0 Then
                            szError = szTrackDescription & " Is Locked To Clerk: " & lReplyTrackLockedToClerk
                            ' This holds the clerk number, not a terminal number, and is sent in
                            ' the lock-on-this-till field of reply 1.
                            lReplyTrackLockedOnThisTill = lReplyTrackLockedToClerk
                        Else

                            ' Return Track File Name For Transfer
                            szTrackFileName = cDB.StringValue("TrackFileName")
                        End If
                    End If
                End If

                ' No Track Found
            Else

                ' Not Locked To ECR
                lReplyTrackInUseECR = 0

                ' Create New Track
                If bEscOnNoBill Then

                    ' Create New Track
                    Dim cNewTrack As New EposDatabase.cTransaction(eTrackType, lCurrentOffset, lClerkNo, m_iEcrNo, bTraining, lThisEcr, False, 0)
                    ' m_szAppPath must end with a separator. The stored and replied file name is
                    ' the GUID alone, and the folder and ".Bin" are added again when the file is
                    ' opened, so both places must build the path the same way.
                    Dim szNewTrackFile As String = m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & cNewTrack.TransactionGUID & ".Bin"

                    ' Set Originating Ecr In New Track
                    If Not cGlobal.gblThisEcr Is Nothing Then
                        cNewTrack.CreatedOnMasterTerminal = cGlobal.gblThisEcr.EcrNo
                    End If

                    ' Set Bill No In New Track
                    cNewTrack.BillNo = lBillNo

                    ' Serialise New Track
                    Dim szSerialiseError As String = String.Empty
                    ' Serialize returns a value above zero on success. The file must exist before
                    ' the open below, which fails otherwise.
                    If cNewTrack.Serialize(szNewTrackFile, szSerialiseError) > 0 Then
                        szTrackFileName = cNewTrack.TransactionGUID
                        bNewTrack = True

                        ' Failed To Create New Track
                    Else
                        szError = "Failed to serialize Track " & szSerialiseError
                    End If

                Else

                    ' Type Not Train Room, Create Error
                    szError = szTrackDescription & " Does Not Exist"

                    ' Await Re-Caching, And Send Back To Client For Cache Update 
                    bNoTrackHere = True

                End If
            End If

        Else

            ' Initialise Find Track Result
            Dim cFindResult As New cTrackingMaster.cFindTrackResult

            ' No Bill Open - Allowed Ed Tab Open With No Bill
            'Move This Clerk's Last Pickup To Top Of List
            If Not bIgnoreClerkNextPickup Then
                If eTrackType = EposDatabase.cTransaction.eTrackType.eclerk Then
                    lNextPickupClerk = lCurrentOffset
                End If
            Else
                lNextPickupClerk = 0
            End If


            If lNextPickupClerk > 0 Then
                ' Try To Find First Clerk Track To Pick Up For Her
                ' Only Applies When Trying To Open Clarks Bill
                cFindResult = cDB.FindNextPickupForClerkTrack(False, lThisEcr, bPrevious, bTraining, bFloatInOnly, lNextPickupClerk)

                ' If Found Send Event Here, Otherwise We Looked For It Then Changed Mind And Ownt Look 
                If cFindResult.m_bFound Then
                    ' If We Want Status Events, Send Status Event
                    If m_bWantStatusEvents Then
                        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrackProc Found With ClerkForNextPickup Count: " & cDB.RecordCount))
                    End If
                End If

            End If

            ' If no pickup bill is found, a normal search by offset runs with bill number -1.
            If Not cFindResult.m_bFound Then

                ' The recordset is closed before it is reused for the next query.
                cDB.Close()
                'Run Search To Find Next Ready For Pickup Owned By A Clerk Which Logged Here (For Picking Up - Does Not Include Tables)
                cFindResult = cDB.FindTrack(False, lThisEcr, eTrackType, lCurrentOffset, -1, False, bPrevious, bTraining, bFloatInOnly, False)

                ' If We Want Status Events, Send Status Event
                If cFindResult.m_bFound Then
                    ' If We Want Status Events, Send Status Event
                    If m_bWantStatusEvents Then
                        RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrackProc Found With FindTrack Normal Count: " & cDB.RecordCount))
                    End If

                End If
            End If


            If cFindResult.m_bFound Then

                ' Is Record Set Multi Track
                If cDB.RecordCount = 1 Then

                    ' Item Count
                    lItemCount = cDB.LongValue("ItemCount")

                    ' Get Ecr Track Is Open On
                    lReplyTrackInUseECR = cDB.TrackInUse(m_iEcrNo, lNextPickupClerk)

                    ' Get Clerk Track Is Locked To
                    lReplyTrackLockedToClerk = cDB.TrackLockedToClerk(lClerkNo, lLockToClerk)

                    ' Locked to ECR
                    lEFTLockedByECR = cDB.LongValue("EFTLockedByECR")

                    ' TrackFile Name
                    szLockedTrackFileName = cDB.StringValue("TrackFileName")

                    ' Track Type
                    Dim eFoundTrackType As EposDatabase.cTransaction.eTrackType = CType(cDB.LongValue("TrackType"), EposDatabase.cTransaction.eTrackType)

                    ' Clerk For Next Pickup
                    Dim lClerkForNextPickup As Long = cDB.LongValue("ClerkForNextPickup")

                    ' Check ECR EFTLockedByECR Virtual
                    If lEFTLockedByECR > 0 Then
                        szError = szTrackDescription & " Is EFT Locked On Ecr: " & lEFTLockedByECR
                    End If

                    ' Set Track Found Flag
                    bFound = True

                    ' If Error Return Bill Lock Detail
                    If szError.Length = 0 Then

                        ' Is It On Another ECR
                        If lReplyTrackInUseECR > 0 Then

                            ' Is It Logged Onto Another ECR
                            szError = szTrackDescription & " Is Open On Terminal: " & lReplyTrackInUseECR

                        Else

                            'Bodge To Stop Kitchen Show Screen Remaining Locked On One Table
                            If eFoundTrackType <> EposDatabase.cTransaction.eTrackType.eclerk AndAlso
                                lClerkForNextPickup > 0 AndAlso lClerkNo > 0 AndAlso lClerkForNextPickup <> lClerkNo Then
                                lReplyTrackLockedToClerk = lClerkForNextPickup
                            End If

                            ' Is It Locked To A Clerk
                            If lReplyTrackLockedToClerk > 0 Then
                                lReplyTrackLockedOnThisTill = lReplyTrackLockedToClerk
                                szError = szTrackDescription & " Is Locked To Clerk: " & lReplyTrackLockedToClerk
                            Else

                                ' Return Track File Name For Transfer
                                szTrackFileName = cDB.StringValue("TrackFileName")
                            End If
                        End If
                    End If

                    ' Multi Track Yet To Be Analysed
                Else

                    ' Set Multi Track Flag
                    bMultiTracks = True

                    ' Create Multi Track Record Set Reply
                    Do While Not cDB.EOF
                        ' szError carries the list of bills back to the till. Because it is not
                        ' empty, the file open and database update below are skipped and reply 3
                        ' is sent.
                        szError &= cDB.ReplyString(m_iThisEcrNo)
                        cDB.MoveNext()
                    Loop

                End If

            Else

                ' Not Locked To ECR
                lReplyTrackInUseECR = 0

                ' Set Create Flag
                If bEscOnNoBill Then

                    ' Create New Track
                    Dim cNewTrack As New EposDatabase.cTransaction(eTrackType, lCurrentOffset, lClerkNo, m_iEcrNo, bTraining, lThisEcr, False, 0)
                    Dim szNewTrackFile As String = m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & cNewTrack.TransactionGUID & ".Bin"

                    ' New Track Flag
                    bNewTrack = True

                    ' Set Bill No
                    If bCreateIfMissing Then
                        ' A new bill number is used only when bCreateIfMissing is set. Otherwise
                        ' lBillNo stays at -1 and is stored as 0 below.
                        cNewTrack.BillNo = NextOrderNo(cControl.ControlTypes.eBill, True, lManageQueueCourseNumber)
                        lBillNo = cNewTrack.BillNo
                    End If

                    ' Set Originating Ecr In New Track
                    If Not cGlobal.gblThisEcr Is Nothing Then
                        cNewTrack.CreatedOnMasterTerminal = cGlobal.gblThisEcr.EcrNo
                    End If

                    ' Set Track Name
                    cNewTrack.TrackName = szTrackDesc

                    ' Serialise New Track
                    Dim szSerialiseError As String = String.Empty
                    If cNewTrack.Serialize(szNewTrackFile, szSerialiseError) > 0 Then
                        szTrackFileName = cNewTrack.TransactionGUID

                        ' Failed To Create New Track
                    Else
                        szError = "Failed to serialize Track " & szSerialiseError
                    End If

                Else

                    ' Type Not Train Room, Create Error
                    szError = szTrackDescription & " Does Not Exist"

                    ' Await Re-Caching, And Send Back To Client For Cache Update 
                    bNoTrackHere = True
                End If
            End If
        End If

        ' Open Track File
        Dim lSize As Long
        ' On success the stream stays open in m_fs after this method returns. Its length is sent
        ' to the till as the file size.
        If szError.Length = 0 Then
            Dim szFileName As String = m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & szTrackFileName & ".Bin"
            m_fs = EposDatabase.cUtilities.OpenFileStream(szFileName)
            If Not m_fs Is Nothing Then
                lSize = m_fs.Length
                szError = String.Empty
            Else
                lSize = -1
                szError = "Failed To Open File: " & System.IO.Path.GetFileName(szFileName) & " On TrackMaster"
            End If
        End If

        ' Are We Sending A Reply
        If szError.Length = 0 Then
            ' Edit acts on the record the find left current, so no Close or other query may run
            ' between the find and here.
            If bFound Then
                cDB.Edit()
            Else
                cDB.AddNew()
                cDB.Fields("Offset") = lCurrentOffset                                   ' Code
                cDB.Fields("TrackType") = eTrackType
                cDB.Fields("TrackFileName") = szTrackFileName                           ' PathName
                cDB.Fields("TimeCreated") = Date.Now                                    ' Time Created
                cDB.Fields("TimeLastStored") = Date.Now                                 ' Time Stored
                ' An unprinted bill gets a fixed date of 1 January 1900 rather than an empty
                ' value.
                cDB.Fields("TimeBillPrinted") = New Date(1900, 1, 1)                    ' Time Bill Printed
                cDB.Fields("SubTotal") = 0                                              ' Amount
                cDB.Fields("ClerkLastUsed") = lClerkNo                                  ' Clerk Used
                cDB.Fields("ItemCount") = 0                                             ' Item Count
                cDB.Fields("IsBackup") = False                                          ' Backup
                cDB.Fields("LocalTrack") = False                                        ' Local Track
                cDB.Fields("Location") = lThisEcr
                cDB.Fields("SaleSuspend") = bPrevious                                   ' Suspended Sale
                cDB.Fields("Training") = bTraining                                      ' Training
                cDB.Fields("Engineer") = False                                          ' Engineer Bill
                cDB.Fields("SeatsAssigned") = szSeats                                   ' Seats Assigned
                cDB.Fields("TrackDesc") = szTrackDesc                                   ' Track Description
                cDB.Fields("LockedToClerk") = lLockToClerk                              ' Locked To Clerk
                cDB.Fields("EFTLockedByECR") = 0                                        ' Locked By ECR
                cDB.Fields("CourseStatus") = 0                                          ' Course Status
                cDB.Fields("TotalJournalItems") = 0                                     ' Total Journal Items
                cDB.Fields("LastEcrStored") = 0                                         ' Last Ecr Stored On
                cDB.Fields("FirstClerkSoldItem") = 0                                    ' First Clerk Sold Item
                cDB.Fields("OrderKPStatus") = 0                                         ' Order KP Status
                ' A request with no bill (-1) is stored with bill number 0.
                If lBillNo = -1 Then
                    lBillNo = 0
                End If
                cDB.Fields("BillNo") = lBillNo                                          ' Bill No Is Open On
                cDB.Fields("Covers") = 0
            End If
            ' This applies to both new and existing records. Setting OnEcr marks the bill as held
            ' by this terminal, and clearing ClerkForNextPickup releases any pickup hold once the
            ' bill is opened.
            cDB.Fields("OnEcr") = m_iEcrNo
            cDB.Fields("ClerkForNextPickup") = 0
            If Not cDB.Update Then
                szError = "Cannot Update Database On Trackmaster" & vbCrLf & cDB.GetLastError().Description
            Else

                ' Track Update
                OnTrackUpdate(m_iEcrNo, szTrackFileName, m_eCurrentJob)
            End If
        End If

        ' Close RecordSet
        cDB.Close()

        ' Is There An Error
        If szError.Length = 0 Then
            Dim bCheckNewTrackForClerkSuspend As Boolean = False

            If eTrackType = eTrackType.eclerk Then

                If Not bPrevious Then
                    ' This looks for a suspended bill belonging to the same clerk, with the
                    ' suspended argument forced to True. A match is sent to the till as the fourth
                    ' field of reply 2.
                    If cDB.FindTrack(False, lThisEcr, eTrackType, lCurrentOffset, -1, False, True, bTraining, bFloatInOnly, True).m_bFound Then
                        bCheckNewTrackForClerkSuspend = True
                    End If
                    cDB.Close()
                End If

                'store against this terminal (lThisEcr) - if you the full log on time you have been here,so not just pickups/sales 
                SetClerkLock(lThisEcr, lCurrentOffset)

            End If


            ' Send Reply With No Lock
            SendReply("2" & ControlChars.Lf &
                      szTrackFileName & ControlChars.Lf &
                      lSize & ControlChars.Lf &
                      bCheckNewTrackForClerkSuspend & ControlChars.Lf &
                      bNewTrack & ControlChars.Lf &
                      lItemCount)

            ' If We Want Status Events, Send Status Event
            If m_bWantStatusEvents Then
                RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Opened TrackFile Type=" & CInt(eTrackType) & " Offset=" & lCurrentOffset & " Size: " & lSize & " TrackFound: " & bFound & " NewTrack: " & bNewTrack))
            End If

            ' Are We Sending An Error Reply
        Else

            ' Close TrackFile
            EposDatabase.cUtilities.CloseFileStream(m_fs)

            ' Don't Know The Bill
            If bNoTrackHere Then

                ' Update Database - Removed Locking
                cDB.UpDateONEcr(szPrevTransGUID, m_iEcrNo)

                ' Locked On Another Till
                SendReply("4" & ControlChars.Lf & lReplyTrackInUseECR & ControlChars.Lf & szError)

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent Reply For No Track Here"))
                End If

                ' Multi Tracks Found
            ElseIf bMultiTracks Then

                SendReply("3" & ControlChars.Lf & lReplyTrackInUseECR & ControlChars.Lf & szError)

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent Reply For Multi Bills"))
                End If

                ' No Other Error Detected
            Else

                ' Update Database - Removed Locking
                cDB.UpDateONEcr(szPrevTransGUID, m_iEcrNo)

                ' Error Reply
                szReply = "1" & ControlChars.Lf &
                            lReplyTrackInUseECR & ControlChars.Lf &
                            lReplyTrackLockedOnThisTill & ControlChars.Lf &
                            szError & ControlChars.Lf &
                            lReplyTrackLockedToClerk & ControlChars.Lf &
                            lEFTLockedByECR & ControlChars.Lf &
                            szLockedTrackFileName

                ' Send Data
                SendReply(szReply)

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Sent Reply: " & szError))
                End If
            End If
        End If

    End Sub
#End Region

#Region "Release Track Lock Proc"
    ''' <summary>
    ''' Clears this terminal's hold on one bill. Rows held by other terminals are left alone because
    ''' the WHERE clause also matches ONECR against this terminal.
    ''' </summary>
    Private Sub ReleaseTrackLock(ByVal szTrackGUID As String)

        ' Claim this lock, to ensure that the same Track is not changed by two Threads at the same time.
        SyncLock m_TrackUpdateLock
            Dim cDB As New cTrackingMaster

            ' Update Database
            If CType(cDB, EposDatabase.cRecordset).Execute("UPDATE TrackingMaster SET ONECR = 0 WHERE ONECR = " & m_iEcrNo & " AND TrackFileName='" & Replace(szTrackGUID, "'", "''") & "'", True) Then

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrack Execute Track Unlock OK"))
                End If

                ' Update Failed
            Else

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrack Failed To Execute Track Unlock: " & CType(cDB, EposDatabase.cRecordset).GetLastError().Description))
                End If
            End If
            cDB = Nothing

            ' Track Update
            OnTrackUpdate(m_iEcrNo, szTrackGUID, m_eCurrentJob)

        End SyncLock

        ' Release This Object
        SetClerkLock(0, 0) 'Clear Ecr/Location That Might Be Left By Floatin Tracks

    End Sub
#End Region

#Region "Bill Jobs"
    ''' <summary>
    ''' OpenTrack: OpenTrackProc answers. When it left the bill's file open, the file follows the
    ''' till's go-ahead and the till's answer, "1" when it read the bill, is sent back to it; on any
    ''' other answer this till's hold on the bill is let go again.
    ''' </summary>
    Private Sub OpenTrackJob(ByVal objBuffer As cTCPDataBuffer2)
        OpenTrackProc(objBuffer)
        If m_fs Is Nothing Then Return
        Dim szTrackGUID As String = Path.GetFileNameWithoutExtension(m_fs.Name)
        Dim objAck As New cTCPDataBuffer2(Nothing, -1)
        If SendTrackFile() Then GetClientPacket(objAck, m_iJobPacketNo)
        If objAck.DataString <> "1" Then ReleaseTrackLock(szTrackGUID)
        SendReply(objAck.DataString)
    End Sub

    ''' <summary>
    ''' GetTrackForUpdate ("clerk US GUID US"), answered as OpenTrack is: 4 when the master has no
    ''' such bill, 1 and the lock when an EFT payment, another till or another clerk holds it, else
    ''' 2 and the file's size. The bill is then held by this till and its file follows the go-ahead.
    ''' </summary>
    Private Sub GetTrackForUpdateProc(ByVal objBuffer As cTCPDataBuffer2)
        Dim szParams() As String = (objBuffer.JobData & ASCII.US).Split(ASCII.US)
        Dim szTrackGUID As String = szParams(1)
        Dim cDB As New cTrackingMaster
        Dim szError As String = String.Empty
        SyncLock m_TrackUpdateLock
            If Not cDB.FindTrackByGUID(szTrackGUID).m_bFound Then
                SendReply("4" & ControlChars.Lf & "0" & ControlChars.Lf & "Track " & szTrackGUID & " Does Not Exist")
                Return
            End If
            Dim lInUseECR As Long = cDB.TrackInUse(m_iEcrNo, 0)
            Dim lLockedToClerk As Long = cDB.TrackLockedToClerk(cUtilities.StringToLong(szParams(0)), 0)
            Dim lEFTLockedByECR As Long = cDB.LongValue("EFTLockedByECR")
            If lEFTLockedByECR > 0 Then
                szError = "Track Is EFT Locked On Ecr: " & lEFTLockedByECR
            ElseIf lInUseECR > 0 Then
                szError = "Track Is Open On Terminal: " & lInUseECR
            ElseIf lLockedToClerk > 0 Then
                szError = "Track Is Locked To Clerk: " & lLockedToClerk
            Else
                szError = HoldTrack(cDB, szTrackGUID)
            End If
            If szError.Length > 0 Then
                SendReply("1" & ControlChars.Lf & lInUseECR & ControlChars.Lf & lLockedToClerk & ControlChars.Lf & szError & ControlChars.Lf & lLockedToClerk & ControlChars.Lf & lEFTLockedByECR & ControlChars.Lf & szTrackGUID)
                Return
            End If
        End SyncLock
        If SendReply("2" & ControlChars.Lf & szTrackGUID & ControlChars.Lf & m_fs.Length & ControlChars.Lf & False & ControlChars.Lf & False & ControlChars.Lf & cDB.LongValue("ItemCount")) Then SendTrackFile()
    End Sub

    ''' <summary>
    ''' Opens the bill's file into m_fs and marks the current row as held by this till; the error, or
    ''' an empty string.
    ''' </summary>
    Private Function HoldTrack(ByVal cDB As cTrackingMaster, ByVal szTrackGUID As String) As String
        m_fs = cUtilities.OpenFileStream(TrackFile(szTrackGUID))
        If m_fs Is Nothing Then Return "Failed To Open File: " & szTrackGUID & ".Bin On TrackMaster"
        cDB.Edit()
        cDB.Fields("OnEcr") = m_iEcrNo
        If Not cDB.Update() Then
            cUtilities.CloseFileStream(m_fs)
            Return "Cannot Update Database On Trackmaster"
        End If
        OnTrackUpdate(m_iEcrNo, szTrackGUID, m_eCurrentJob)
        Return String.Empty
    End Function

    ''' <summary>
    ''' Stores a bill that a till sends back after its cTrackSendData header (SendTrackToMaster,
    ''' UpdateTrackInfo, StoreTrackAfterUpdate, MakeTrackNextTableOrTab). Answers "2" when another
    ''' till holds the bill, else "1" (and the next free table or tab number when re-filing), takes
    ''' the file into TrackMaster, writes the bill's row as held by this till and answers "1". The
    ''' hold is let go when the header asks (BillRelease, ReleaseTrackLock) and after
    ''' StoreTrackAfterUpdate, which ends a GetTrackForUpdate; ClerkToRelease lets go this till's
    ''' clerk. "0" answers a failure.
    ''' </summary>
    Private Sub StoreTrackProc(ByVal objBuffer As cTCPDataBuffer2)
        Dim objInfo As New cTrackSendData
        Dim cDB As New cTrackingMaster
        Dim bNextTableOrTab As Boolean = (m_eCurrentJob = cTCPServer2.IRCJobTypes.MakeTrackNextTableOrTab)
        If Not objInfo.DecodeString(objBuffer.JobData) Then
            SendReply("0")
            Return
        End If
        Dim szFileName As String = TrackFile(objInfo.TransactionGUID)
        Dim bFound As Boolean = cDB.FindTrackByGUID(objInfo.TransactionGUID).m_bFound
        If bFound AndAlso cDB.TrackInUse(m_iEcrNo, 0) > 0 Then
            SendReply("2")
            Return
        End If
        If bNextTableOrTab Then objInfo.Offset = NextTabTableSequenceNo(objInfo.TrackType)
        If (bNextTableOrTab AndAlso objInfo.Offset = 0) OrElse Not ReceiveTrackFile(szFileName, objInfo.FileSize, "1" & If(bNextTableOrTab, ControlChars.Lf & objInfo.Offset, "")) Then
            SendReply("0")
            Return
        End If
        If bNextTableOrTab Then
            Dim objTrans As cTransaction = cTransaction.Deserialize(szFileName, True)
            If objTrans IsNot Nothing Then
                objTrans.TrackType = objInfo.TrackType
                objTrans.Offset = objInfo.Offset
                objTrans.Serialize(szFileName, String.Empty)
            End If
        End If
        If bFound Then
            cDB.Edit()
        Else
            cDB.AddNew()
            cDB.Fields("TrackFileName") = objInfo.TransactionGUID
            cDB.Fields("TimeCreated") = Date.Now
            cDB.Fields("TimeBillPrinted") = New Date(1900, 1, 1)
        End If
        cDB.Fields("TrackType") = objInfo.TrackType
        cDB.Fields("Offset") = objInfo.Offset
        cDB.Fields("BillNo") = objInfo.BillNo
        cDB.Fields("TrackDesc") = objInfo.TrackName
        cDB.Fields("Location") = objInfo.Location
        cDB.Fields("SaleSuspend") = objInfo.SuspendedSale
        cDB.Fields("Training") = objInfo.Training
        cDB.Fields("ClerkLastUsed") = objInfo.CurrentClerk
        cDB.Fields("FirstClerkSoldItem") = objInfo.FirstClerkSoldItem
        cDB.Fields("LocalTrack") = objInfo.LocalTrack
        If m_eCurrentJob = cTCPServer2.IRCJobTypes.SendTrackToMaster Then cDB.Fields("CourseStatus") = objInfo.CourseStatus
        cDB.Fields("LastEcrStored") = m_iEcrNo
        cDB.Fields("TimeLastStored") = Date.Now
        cDB.Fields("OnEcr") = m_iEcrNo
        If Not cDB.Update() Then
            SendReply("0")
            Return
        End If
        If objInfo.ClerkToRelease > 0 Then SetClerkLock(0, 0)
        If objInfo.BillRelease OrElse objInfo.ReleaseTrackLock OrElse m_eCurrentJob = cTCPServer2.IRCJobTypes.StoreTrackAfterUpdate Then
            ReleaseTrackLock(objInfo.TransactionGUID)
        Else
            OnTrackUpdate(m_iEcrNo, objInfo.TransactionGUID, m_eCurrentJob)
        End If
        SendReply("1")
    End Sub

    ''' <summary>
    ''' GetTrackFile, GetKioskTrackFile and GetTrackFileForBillPrint: "1", the GUID and the size of
    ''' a bill's file, which follows the go-ahead, or "0" and the reason. The bill is not taken,
    ''' except for a bill print whose second line (the lock) is 1: the bill must then be free or
    ''' held by this till, and this till holds it.
    ''' </summary>
    Private Sub SendTrackCopy(ByVal objBuffer As cTCPDataBuffer2)
        Dim szTrackGUID As String = objBuffer.JobData
        Dim szError As String = String.Empty
        If m_eCurrentJob = cTCPServer2.IRCJobTypes.GetTrackFileForBillPrint AndAlso objBuffer(6) = "1" Then
            SyncLock m_TrackUpdateLock
                Dim cDB As New cTrackingMaster
                If Not cDB.FindTrackByGUID(szTrackGUID).m_bFound Then
                    szError = "Track " & szTrackGUID & " Does Not Exist"
                ElseIf cDB.TrackInUse(m_iEcrNo, 0) > 0 Then
                    szError = "Track Is Open On Terminal: " & cDB.TrackInUse(m_iEcrNo, 0)
                Else
                    szError = HoldTrack(cDB, szTrackGUID)
                End If
            End SyncLock
        Else
            m_fs = cUtilities.OpenFileStream(TrackFile(szTrackGUID))
            If m_fs Is Nothing Then szError = "Failed To Open File: " & szTrackGUID & ".Bin On TrackMaster"
        End If
        If szError.Length > 0 Then
            SendReply("0" & ControlChars.Lf & szError)
        ElseIf SendReply("1" & ControlChars.Lf & szTrackGUID & ControlChars.Lf & m_fs.Length) Then
            SendTrackFile()
        End If
    End Sub

    ''' <summary>The path of a bill's file on this master: TrackMaster/&lt;GUID&gt;.Bin.</summary>
    Private Function TrackFile(ByVal szTrackGUID As String) As String
        Return Path.Combine(m_szAppPath, "TrackMaster", szTrackGUID & ".Bin")
    End Function

    ''' <summary>Waits for the till's go-ahead (an empty packet), then streams m_fs to it raw.</summary>
    Private Function SendTrackFile() As Boolean
        Dim objGoAhead As New cTCPDataBuffer2(Nothing, -1)
        GetClientPacket(objGoAhead, m_iJobPacketNo)
        If objGoAhead.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK Then Return SendFileReply(False)
        cUtilities.CloseFileStream(m_fs)
        Return False
    End Function

    ''' <summary>
    ''' Answers szGoAhead, then takes lSize raw bytes from the till into szFileName through a .tmp
    ''' file beside it, so a broken transfer leaves the file as it was.
    ''' </summary>
    Private Function ReceiveTrackFile(ByVal szFileName As String, ByVal lSize As Long, ByVal szGoAhead As String) As Boolean
        Dim szTempFile As String = szFileName & ".tmp"
        Dim fs As FileStream = cUtilities.CreateFileStream(szTempFile)
        If fs Is Nothing OrElse Not SendReply(szGoAhead) Then
            cUtilities.CloseFileStream(fs)
            Return False
        End If
        Dim objFile As New cTCPDataBuffer2(fs, lSize)
        GetClientPacket(objFile, m_iJobPacketNo)
        cUtilities.CloseFileStream(fs)
        If objFile.Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK AndAlso objFile.BytesRecieved = lSize AndAlso cUtilities.MoveFileEx(szTempFile, szFileName) Then Return True
        cUtilities.DeleteFile(szTempFile)
        Return False
    End Function
#End Region

#Region "Backup Bills"
    ''' <summary>
    ''' SendTrackToBackup ("GUID,size,offset"; the offset is always 0): answers "1", takes the
    ''' master's bill into TrackMasterBackup/&lt;GUID&gt;.Bin, files it as a backup row and answers
    ''' "1", or "0" on a failure.
    ''' </summary>
    Private Sub ReceiveBackupTrack(ByVal arrParams() As String)
        Dim szFileName As String = Path.Combine(m_szAppPath, "TrackMasterBackup", arrParams(0) & ".Bin")
        If ReceiveTrackFile(szFileName, cUtilities.StringToLong(arrParams(1)), "1") Then
            Call New cTrackingMaster().AddBackupTrack(szFileName)
            SendReply("1")
        Else
            SendReply("0")
        End If
    End Sub

    ''' <summary>GetMasterTracksList: the master's own bills (not backup, not local), one row each.</summary>
    Private Sub SendMasterTracksList()
        Dim cDB As New cTrackingMaster
        Dim szReply As String = String.Empty
        If cDB.Open("Select * From TrackingMaster Where IsBackup = 0 AND LocalTrack = 0", True) Then
            Do While Not cDB.EOF
                szReply &= cDB.ReplyString(m_iThisEcrNo)
                cDB.MoveNext()
            Loop
        End If
        cDB.Close()
        SendReply(szReply)
    End Sub
#End Region

End Class
