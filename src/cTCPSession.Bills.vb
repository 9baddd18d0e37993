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
        Dim iLocation As Integer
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
        Dim lMaxBillNo As Long
        Dim lNextPickupClerk As Long
        Dim lSize As Long

        ' Split Packet Into Fields
        Dim szParams() As String = DataBuffer.JobData.Split(ASCII.US)
        ' Fields are split on the unit separator (0x1F). Fifteen are required. Fields 16 and 17
        ' are optional and fall back to an empty previous bill GUID and a maximum bill number of 0.
        If szParams.Length < 15 Then
            szError = "Invalid Packet Length (" & CStr(szParams.Length) & ")"
            bContinueOnError = True
        Else

            ' iLocation
            Try
                iLocation = CInt(szParams(0))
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

            ' Maximum Bill Number
            Try
                lMaxBillNo = CLng(szParams(16))
            Catch ex As Exception
                lMaxBillNo = 0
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
                                        If oTerminalStatus.Location = iLocation Then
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
            RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrackProc Location: " & iLocation & " TrackType: " & CInt(eTrackType) & " CurrentOffset: " & lCurrentOffset & " BillNo: " & lBillNo & " SuspendedSale: " & bPrevious & " Training: " & bTraining & " FloatInLocationOnly: " & bFloatInOnly))
        End If

        ' Claim this lock from the find until OnEcr is written, so two tills cannot both pass the
        ' in-use check and open the same bill.
        SyncLock m_TrackUpdateLock
            ' Try To Open Existing Track
            If lBillNo > -1 Then
                Dim cFind As cTrackingMaster.cFindTrackResult = cDB.FindTrack(False, iLocation, eTrackType, lCurrentOffset, lBillNo, False, bPrevious, bTraining, bFloatInOnly, False)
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
                        Dim cNewTrack As New EposDatabase.cTransaction(eTrackType, lCurrentOffset, lClerkNo, m_iEcrNo, bTraining, iLocation, False, 0)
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

                        ' Set Track Name And Suspended Flag As The Row Has Them
                        cNewTrack.TrackName = szTrackDesc
                        cNewTrack.SuspendedSale = bPrevious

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
                    cFindResult = cDB.FindNextPickupForClerkTrack(False, iLocation, bPrevious, bTraining, bFloatInOnly, lNextPickupClerk)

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
                    cFindResult = cDB.FindTrack(False, iLocation, eTrackType, lCurrentOffset, -1, False, bPrevious, bTraining, bFloatInOnly, False)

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
                        Dim cNewTrack As New EposDatabase.cTransaction(eTrackType, lCurrentOffset, lClerkNo, m_iEcrNo, bTraining, iLocation, False, 0)
                        Dim szNewTrackFile As String = m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & cNewTrack.TransactionGUID & ".Bin"

                        ' New Track Flag
                        bNewTrack = True

                        ' Set Bill No
                        If bCreateIfMissing Then
                            ' A new bill number is used only when bCreateIfMissing is set. Otherwise
                            ' lBillNo stays at -1 and is stored as 0 below.
                            cNewTrack.BillNo = NextOrderNo(cControl.ControlTypes.eBill, True, lMaxBillNo)
                            lBillNo = cNewTrack.BillNo
                        End If

                        ' Set Originating Ecr In New Track
                        If Not cGlobal.gblThisEcr Is Nothing Then
                            cNewTrack.CreatedOnMasterTerminal = cGlobal.gblThisEcr.EcrNo
                        End If

                        ' Set Track Name
                        cNewTrack.TrackName = szTrackDesc
                        cNewTrack.SuspendedSale = bPrevious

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
                    cDB.Fields("Location") = iLocation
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
        End SyncLock

        ' Is There An Error
        If szError.Length = 0 Then
            Dim bCheckNewTrackForClerkSuspend As Boolean = False

            If eTrackType = eTrackType.eclerk Then

                If Not bPrevious Then
                    ' This looks for a suspended bill belonging to the same clerk, with the
                    ' suspended argument forced to True. A match is sent to the till as the fourth
                    ' field of reply 2.
                    If cDB.FindTrack(False, iLocation, eTrackType, lCurrentOffset, -1, False, True, bTraining, bFloatInOnly, True).m_bFound Then
                        bCheckNewTrackForClerkSuspend = True
                    End If
                    cDB.Close()
                End If

                'store against this terminal (iLocation) - if you the full log on time you have been here,so not just pickups/sales 
                SetClerkLock(iLocation, lCurrentOffset)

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
            If cDB.Execute("UPDATE TrackingMaster SET ONECR = 0 WHERE ONECR = " & m_iEcrNo & " AND TrackFileName='" & Replace(szTrackGUID, "'", "''") & "'", True) Then

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrack Execute Track Unlock OK"))
                End If

                ' Update Failed
            Else

                ' If We Want Status Events, Send Status Event
                If m_bWantStatusEvents Then
                    RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "OpenTrack Failed To Execute Track Unlock: " & cDB.GetLastError().Description))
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

#Region "Bill Lists, Removal And Locks"
    ''' <summary>
    ''' The answer to a bill query. TrackCount "local,backup": the count. AnySuspendedSales "location,
    ''' clerk,current GUID,training,float-in": 1 when the clerk has another suspended bill, else 0. The
    ''' lists answer one row per bill, ReplyString rows for TracksList "location,type,suspended,
    ''' training,float-in,number" (number 0: any) and OpenTracksList "location,type,number,bill no
    ''' (-1: any),float-in,True"; TrackInfoReply rows for GetTrackInfo "type US number US location US
    ''' float-in US training US engineer", GetTrackListFromTrackCard "card US training US engineer US
    ''' location US clerk, table and tab float-in" (the card is the number of a clerk, table or tab
    ''' bill) and GetBackupTracks "location" (the backup bills). Float-in keeps to the location.
    ''' </summary>
    Private Function TrackQueryReply(ByVal szData As String) As String
        Dim arrFields() As String = szData.Split(If(m_eCurrentJob = cTCPServer2.IRCJobTypes.GetTrackInfo OrElse m_eCurrentJob = cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard, ASCII.US, ","c))
        Dim LongField As Func(Of Integer, Long) = Function(i) cUtilities.StringToLong(arrFields(i))
        Dim BoolField As Func(Of Integer, Boolean) = Function(i) cUtilities.StringToBool(arrFields(i))
        Dim cDB As New cTrackingMaster
        Select Case m_eCurrentJob
            Case cTCPServer2.IRCJobTypes.TrackCount
                Return cDB.TrackCount(BoolField(0), BoolField(1)).ToString()
            Case cTCPServer2.IRCJobTypes.AnySuspendedSales
                Return If(cDB.FindWhere("IsBackup=0 AND SaleSuspend=1 AND TrackType=@p0 AND Offset=@p1 AND TrackFileName<>@p2 AND Training=@p3 AND (@p4=0 OR Location=@p5)", CInt(cTransaction.eTrackType.eClerk), LongField(1), arrFields(2), BoolField(3), BoolField(4), LongField(0)).m_bFound, "1", "0")
            Case cTCPServer2.IRCJobTypes.TracksList
                cDB.FindWhere("IsBackup=0 AND TrackType=@p1 AND SaleSuspend=@p2 AND Training=@p3 AND (@p4=0 OR Location=@p0) AND (@p5=0 OR Offset=@p5)", LongField(0), LongField(1), BoolField(2), BoolField(3), BoolField(4), LongField(5))
            Case cTCPServer2.IRCJobTypes.OpenTracksList
                cDB.FindWhere("IsBackup=0 AND TrackType=@p1 AND Offset=@p2 AND (@p3=-1 OR BillNo=@p3) AND (@p4=0 OR Location=@p0)", LongField(0), LongField(1), LongField(2), LongField(3), BoolField(4))
            Case cTCPServer2.IRCJobTypes.GetTrackInfo
                cDB.FindWhere("IsBackup=0 AND TrackType=@p0 AND Offset=@p1 AND (@p3=0 OR Location=@p2) AND Training=@p4 AND Engineer=@p5", LongField(0), LongField(1), LongField(2), BoolField(3), BoolField(4), BoolField(5))
            Case cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard
                cDB.FindWhere("IsBackup=0 AND Offset=@p0 AND Training=@p1 AND Engineer=@p2 AND TrackType IN (@p7,@p8,@p9) AND (CASE TrackType WHEN @p7 THEN @p4 WHEN @p8 THEN @p5 ELSE @p6 END=0 OR Location=@p3)", LongField(0), BoolField(1), BoolField(2), LongField(3), BoolField(4), BoolField(5), BoolField(6), CInt(cTransaction.eTrackType.eClerk), CInt(cTransaction.eTrackType.eTable), CInt(cTransaction.eTrackType.eTab))
            Case Else
                cDB.FindWhere("IsBackup=1 AND Location=@p0", LongField(0))
        End Select
        Dim szReply As String = String.Empty
        Do While Not cDB.EOF
            szReply &= If(m_eCurrentJob = cTCPServer2.IRCJobTypes.TracksList OrElse m_eCurrentJob = cTCPServer2.IRCJobTypes.OpenTracksList, cDB.ReplyString(m_iThisEcrNo), cDB.TrackInfoReply(m_iThisEcrNo))
            cDB.MoveNext()
        Loop
        Return szReply
    End Function

    ''' <summary>
    ''' A till is done with a bill: RemoveTrack "log off clerk,GUID" (RemoveTrackByName) or with
    ''' ",was local,total,EFT ref,type,number,finalise" after it (RemoveTrackFromMaster), and
    ''' SubTrackFinalized "GUID,was local,total,EFT ref,type,number,finalise,POS". The bill goes as
    ''' RemoveTrack says; once it has, the log-off flag lets go this till's clerk and an EFT
    ''' reference is recorded with the total.
    ''' </summary>
    Private Sub RemoveTrackJob(ByVal szData As String)
        Dim arrParams() As String = szData.Split(","c)
        Dim bSubTrack As Boolean = (m_eCurrentJob = cTCPServer2.IRCJobTypes.SubTrackFinalized)
        Dim iGUID As Integer = If(bSubTrack, 0, 1)
        Dim szReply As String = RemoveTrack(arrParams(iGUID), False)
        If szReply = "1" AndAlso arrParams.Length > iGUID + 3 Then HandleEFTRefComplete(arrParams(iGUID + 3), Decimal.Parse(arrParams(iGUID + 2), Globalization.CultureInfo.InvariantCulture))
        If szReply = "1" AndAlso Not bSubTrack AndAlso cUtilities.StringToBool(arrParams(0)) Then SetClerkLock(0, 0)
        SendReply(szReply)
    End Sub

    ''' <summary>
    ''' Deletes a bill's row and file and raises OnTrackUpdated: "1", or "2" when another till holds
    ''' the bill and bForce is not set, or the database error. A bill the master does not hold is gone already: "1".
    ''' </summary>
    Private Function RemoveTrack(ByVal szTrackGUID As String, ByVal bForce As Boolean) As String
        SyncLock m_TrackUpdateLock
            Dim cDB As New cTrackingMaster
            If Not bForce AndAlso cDB.FindTrackByGUID(szTrackGUID).m_bFound AndAlso cDB.TrackInUse(m_iEcrNo, 0) > 0 Then Return "2"
            If Not cDB.DeleteTrack(szTrackGUID) Then Return "Cannot Update Database On Trackmaster: " & cDB.GetLastError().Description
            cUtilities.DeleteFile(TrackFile(szTrackGUID))
        End SyncLock
        OnTrackUpdate(m_iEcrNo, szTrackGUID, m_eCurrentJob)
        Return "1"
    End Function

    ''' <summary>The GUIDs of the bills that szWhere (@p0 ... for arrValues) selects.</summary>
    Private Function TrackGUIDs(ByVal szWhere As String, ByVal ParamArray arrValues() As Object) As List(Of String)
        Dim arrGUIDs As New List(Of String)
        Dim cDB As New cTrackingMaster
        cDB.FindWhere(szWhere, arrValues)
        Do While Not cDB.EOF
            arrGUIDs.Add(cDB.StringValue("TrackFileName"))
            cDB.MoveNext()
        Loop
        Return arrGUIDs
    End Function

    ''' <summary>
    ''' MoveTrack "GUID●number●clerk": a bill that no other till holds becomes a new bill (new GUID)
    ''' at that number of its type, held by this till, and goes to it as OpenTrack sends a bill: "0",
    ''' the old GUID, the number, the kitchen printers and videos it was sent to (none here), the new
    ''' GUID and the file's size, the file following the go-ahead. Else 6 not three fields, 5 no such
    ''' bill, 4 held by another till, 3 unreadable, 7 a bill with items at that number, 2 unwritable,
    ''' 1 a database error.
    ''' </summary>
    Private Sub MoveTrackProc(ByVal arrParams() As String)
        Dim szReply As String
        SyncLock m_TrackUpdateLock
            szReply = MoveTrack(arrParams)
        End SyncLock
        If SendReply(szReply) AndAlso szReply.Length > 1 Then SendTrackFile()
    End Sub

    ''' <summary>MoveTrackProc's reply; on success m_fs holds the moved bill's file.</summary>
    Private Function MoveTrack(ByVal arrParams() As String) As String
        Dim cDB As New cTrackingMaster
        If arrParams.Length <> 3 Then Return "6"
        If Not cDB.FindTrackByGUID(arrParams(0)).m_bFound Then Return "5"
        If cDB.TrackInUse(m_iEcrNo, 0) > 0 Then Return "4"
        Dim objTrans As cTransaction = cTransaction.Deserialize(TrackFile(arrParams(0)), True)
        If objTrans Is Nothing Then Return "3"
        objTrans.Offset = cUtilities.StringToLong(arrParams(1))
        If New cTrackingMaster().FindWhere("IsBackup=0 AND TrackType=@p0 AND Offset=@p1 AND ItemCount>0 AND TrackFileName<>@p2", CInt(objTrans.TrackType), objTrans.Offset, arrParams(0)).m_bFound Then Return "7"
        objTrans.TransactionGUID = Guid.NewGuid().ToString()
        If objTrans.Serialize(TrackFile(objTrans.TransactionGUID), String.Empty) = 0 Then Return "2"
        cDB.Edit()
        cDB.Fields("TrackFileName") = objTrans.TransactionGUID
        cDB.Fields("Offset") = objTrans.Offset
        cDB.Fields("ClerkLastUsed") = cUtilities.StringToLong(arrParams(2))
        cDB.Fields("TimeLastStored") = Date.Now
        If Not cDB.Update() OrElse HoldTrack(cDB, objTrans.TransactionGUID).Length > 0 Then Return "1"
        cUtilities.DeleteFile(TrackFile(arrParams(0)))
        OnTrackUpdate(m_iEcrNo, arrParams(0), m_eCurrentJob)
        Return "0" & ControlChars.Lf & arrParams(0) & ControlChars.Lf & objTrans.Offset & ControlChars.Lf & ControlChars.Lf & ControlChars.Lf & objTrans.TransactionGUID & ControlChars.Lf & m_fs.Length
    End Function

    ''' <summary>
    ''' ChangeTransactionGUID, lines "old GUID, size, new GUID, type, number": a bill that no other
    ''' till holds is re-keyed. "1" is the go-ahead for the serialized bill, kept as the new GUID's
    ''' file; the row takes the new GUID, type and number, the old file goes and "1" ends it. Else
    ''' "0" and the reason.
    ''' </summary>
    Private Sub ChangeTransactionGUIDProc(ByVal objBuffer As cTCPDataBuffer2)
        Dim szOldGUID As String = objBuffer.JobData, szNewGUID As String = objBuffer(7)
        Dim cDB As New cTrackingMaster
        If Not cDB.FindTrackByGUID(szOldGUID).m_bFound Then
            SendReply("0" & ControlChars.Lf & "Track " & szOldGUID & " Does Not Exist")
        ElseIf cDB.TrackInUse(m_iEcrNo, 0) > 0 Then
            SendReply("0" & ControlChars.Lf & "Track Is Open On Terminal: " & cDB.TrackInUse(m_iEcrNo, 0))
        ElseIf Not ReceiveTrackFile(TrackFile(szNewGUID), cUtilities.StringToLong(objBuffer(6)), "1") Then
            SendReply("0" & ControlChars.Lf & "Failed To Receive Track " & szNewGUID)
        Else
            cDB.Edit()
            cDB.Fields("TrackFileName") = szNewGUID
            cDB.Fields("TrackType") = cUtilities.StringToInt(objBuffer(8))
            cDB.Fields("Offset") = cUtilities.StringToLong(objBuffer(9))
            cDB.Fields("TimeLastStored") = Date.Now
            If Not cDB.Update() Then
                SendReply("0" & ControlChars.Lf & "Cannot Update Database On Trackmaster")
                Return
            End If
            If szNewGUID <> szOldGUID Then cUtilities.DeleteFile(TrackFile(szOldGUID))
            OnTrackUpdate(m_iEcrNo, szNewGUID, m_eCurrentJob)
            SendReply("1")
        End If
    End Sub

    ''' <summary>
    ''' Sets one column of a live bill and raises OnTrackUpdated; the error, or an empty string. With
    ''' lClerkNo above -1 a bill locked to another clerk is refused.
    ''' </summary>
    Private Function EditTrack(ByVal szTrackGUID As String, ByVal szField As String, ByVal objValue As Object, Optional ByVal lClerkNo As Long = -1) As String
        SyncLock m_TrackUpdateLock
            Dim cDB As New cTrackingMaster
            If Not cDB.FindTrackByGUID(szTrackGUID).m_bFound Then Return "Track " & szTrackGUID & " Does Not Exist"
            If lClerkNo > -1 AndAlso cDB.TrackLockedToClerk(lClerkNo, 0) > 0 Then Return "Track Is Locked To Clerk: " & cDB.TrackLockedToClerk(lClerkNo, 0)
            Try
                ' Reading the field first keeps the name to the table's own columns.
                Dim objOld As Object = cDB.Fields(szField)
            Catch ex As Exception
                Return "No Field " & szField & " In TrackingMaster"
            End Try
            cDB.Edit()
            cDB.Fields(szField) = objValue
            If Not cDB.Update() Then Return "Cannot Update Database On Trackmaster"
        End SyncLock
        OnTrackUpdate(m_iEcrNo, szTrackGUID, m_eCurrentJob)
        Return String.Empty
    End Function

    ''' <summary>
    ''' SetTrackOwner "GUID,till": the till now holds the bill. EditClerkLock "GUID,clerk": the bill is
    ''' locked to the clerk (0: none). EditTrackingRecord, lines "GUID, value, column, clerk": the
    ''' column takes the value unless the bill is locked to another clerk. "1", else "0" and the reason.
    ''' </summary>
    Private Function EditTrackJob(ByVal objBuffer As cTCPDataBuffer2) As String
        Dim arrParams() As String = objBuffer.JobData.Split(","c)
        Dim szError As String
        Select Case m_eCurrentJob
            Case cTCPServer2.IRCJobTypes.SetTrackOwner
                szError = EditTrack(arrParams(0), "OnEcr", cUtilities.StringToInt(arrParams(1)))
            Case cTCPServer2.IRCJobTypes.EditClerkLock
                szError = EditTrack(arrParams(0), "LockedToClerk", cUtilities.StringToLong(arrParams(1)))
            Case Else
                szError = EditTrack(objBuffer.JobData, objBuffer(7), objBuffer(6), cUtilities.StringToLong(objBuffer(8)))
        End Select
        Return If(szError.Length = 0, "1", "0" & ControlChars.Lf & szError)
    End Function

    ''' <summary>
    ''' ResetAllTrackLocks "all,clerk" lets go every bill (all 1) or those this till holds, and answers
    ''' the master's clock "day,month,year,hour,minute,second,ms"; ResetAllTrackLocksForTill "till,
    ''' clerk" lets go the bills that till holds and answers "1". Each bill let go raises OnTrackUpdated.
    ''' </summary>
    Private Sub ResetTrackLocks(ByVal arrParams() As String)
        Dim bForTill As Boolean = (m_eCurrentJob = cTCPServer2.IRCJobTypes.ResetAllTrackLocksForTill)
        For Each szTrackGUID As String In TrackGUIDs("IsBackup=0 AND OnEcr<>0 AND (@p0 OR OnEcr=@p1)", Not bForTill AndAlso arrParams(0) = "1", If(bForTill, cUtilities.StringToInt(arrParams(0)), m_iEcrNo))
            EditTrack(szTrackGUID, "OnEcr", 0)
        Next
        If m_bWantStatusEvents Then RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(m_lThreadID, m_iEcrNo, m_eCurrentJob, m_szClientIP, "Track Locks Reset By Clerk: " & arrParams(1)))
        SendReply(If(bForTill, "1", ClockReply()))
    End Sub

    ''' <summary>
    ''' ResetTrackLocksForTrack "till,GUID,clerk,True|False": the till named no longer holds the bill,
    ''' and with True the bill is no longer locked to a clerk. "1".
    ''' </summary>
    Private Sub ResetTrackLocksForTrackJob(ByVal arrParams() As String)
        For Each szTrackGUID As String In TrackGUIDs("TrackFileName=@p0 AND OnEcr=@p1", arrParams(1), cUtilities.StringToInt(arrParams(0)))
            EditTrack(szTrackGUID, "OnEcr", 0)
        Next
        If cUtilities.StringToBool(arrParams(3)) Then EditTrack(arrParams(1), "LockedToClerk", 0)
        SendReply("1")
    End Sub
#End Region

End Class
