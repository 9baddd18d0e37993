' Keeps backup copies of track files in step between this till and the other online EJV terminals
' on its VLAN, found through the IRC table. A cSendRemoveBackupTrack is built with the app path, a
' track file name and an optional target EcrNo, and one of its Start methods runs the matching
' worker on a new below-normal-priority thread. The three workers share one static lock, so across
' all instances only one job at a time stages, sends or deletes files in BackupToSend. Every peer
' gets its own cTCPClient2 that is disconnected after use. Any exception ends the job silently.
' cIncWait gives a sleep that grows by 100 ms on each call.
Imports EposDatabase
Imports System.Threading
Imports System.Net.Sockets
Imports System.IO

''' <summary>
''' After Reset, successive Wait calls sleep 100, 200, 300 ms and so on; Thread.Sleep takes
''' milliseconds.
''' </summary>
Public Class cIncWait
    ''' <summary>
    ''' The constructor calls Reset, so the zero start value is never used for a sleep.
    ''' </summary>
    Private m_iWaitTime As Int32 = 0

    Public Sub Reset()
        ' Puts the delay back to its starting 100 ms, so the next Wait sleeps 100 ms.
        m_iWaitTime = 100
    End Sub

    Public Sub New()
        Reset()
    End Sub

    Public Sub Wait()
        Thread.Sleep(m_iWaitTime)
        ' There is no upper bound: after n calls since Reset the next sleep is 100*(n+1) ms.
        m_iWaitTime = m_iWaitTime + 100
    End Sub
End Class

''' <summary>
''' Each instance carries one job's parameters. The worker methods read only its fields and the
''' shared lock, so one instance can be started more than once.
''' </summary>
Public Class cSendRemoveBackupTrack
    Private m_szAppPath As String
    Private m_szFile As String
    ''' <summary>
    ''' Zero or less means every row in IRC is considered. A positive value adds a WHERE EcrNo
    ''' filter, so only that terminal is contacted.
    ''' </summary>
    Private m_iOnlyForEcrNo As Int64 = 0
    ''' <summary>
    ''' Shared, so it spans all instances. Each worker holds it for its whole run, which stops
    ''' ReSync clearing BackupToSend while SendbackupTrack is staging or sending a file there.
    ''' </summary>
    Private Shared m_BackupSendLock As New Object  ' Manage traffic for BackupToSend folder
    ''' <summary>
    ''' Asks each matching peer to drop its backup of m_szFile. No local file is read or deleted
    ''' here.
    ''' </summary>
    Private Sub RemoveBackupTrack()
        SyncLock (m_BackupSendLock)
            Try
                Dim adoIRC As New cIRCFile
                Dim IRCRec As New EposDatabase.cECRRec


                ' The VLan and own-EcrNo checks need gblThisEcr, so without it no peer is
                ' contacted.
                If (Not gblThisEcr Is Nothing) Then
                    Dim tcpClient As cTCPClient2
                    Dim szWhere As String = String.Empty

                    If (m_iOnlyForEcrNo > 0) Then
                        ' The Int64 is concatenated straight into the SQL. For example, 7 gives
                        ' "Select * From IRC WHERE EcrNo=7".
                        szWhere = " WHERE EcrNo=" & m_iOnlyForEcrNo
                    End If
                    If (adoIRC.Open("Select * From IRC" & szWhere, True)) Then
                        Do While (Not adoIRC.EOF)
                            ' The same IRCRec object is reloaded from every row rather than
                            ' created per row.
                            IRCRec.InitFromIRCDatabase(adoIRC)
                            If (IRCRec.Platform = EposDatabase.cECRRec.eNumPlatform.EJV) Then
                                ' Only on EJv Platform
                                If (IRCRec.VLan = gblThisEcr.VLan) Then
                                    If (IRCRec.OnLine) Then
                                        ' Skips this till's own row so it never connects to
                                        ' itself.
                                        If (Not IRCRec.EcrNo = gblThisEcr.EcrNo) Then
                                            tcpClient = New cTCPClient2(m_szAppPath, gblThisEcr)
                                            If (tcpClient.Connect(IRCRec, 16000)) Then
                                                tcpClient.RemoveBackupTrack(m_szFile)
                                            End If
                                            ' Disconnect runs whether or not Connect succeeded.
                                            tcpClient.Disconnect()
                                            tcpClient = Nothing
                                        End If
                                    End If
                                End If
                            End If
                            adoIRC.MoveNext()
                        Loop
                    End If
                    ' Close is skipped when an exception leaves the Try early.
                    adoIRC.Close()
                End If

            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    Private Sub SendbackupTrack()
        SyncLock (m_BackupSendLock)
            Try
                ' Paths are built by plain concatenation onto m_szAppPath, so the app path must
                ' already end in a directory separator.
                If (System.IO.File.Exists(m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & m_szFile & ".Bin")) Then
                    If (cUtilities.CopyFile(m_szAppPath & "TrackMaster" & IO.Path.DirectorySeparatorChar & m_szFile & ".Bin",
                                         m_szAppPath & "BackupToSend" & IO.Path.DirectorySeparatorChar & m_szFile & ".Bin")) Then
                        Dim szBackupTrack = m_szAppPath & "BackupToSend" & IO.Path.DirectorySeparatorChar & m_szFile & ".Bin"

                        Dim adoIRC As New cIRCFile
                        Dim IRCRec As New EposDatabase.cECRRec

                        If (Not gblThisEcr Is Nothing) Then
                            Dim tcpClient As cTCPClient2
                            ' Checked again after the copy, so a copy reported as good but absent
                            ' sends nothing and deletes nothing.
                            If (System.IO.File.Exists(szBackupTrack)) Then
                                Dim szWhere As String = String.Empty

                                If (m_iOnlyForEcrNo > 0) Then
                                    szWhere = " WHERE EcrNo=" & m_iOnlyForEcrNo
                                End If
                                If (adoIRC.Open("Select * From IRC" & szWhere, True)) Then
                                    Do While (Not adoIRC.EOF)
                                        IRCRec.InitFromIRCDatabase(adoIRC)
                                        If (IRCRec.Platform = EposDatabase.cECRRec.eNumPlatform.EJV) Then
                                            If (IRCRec.VLan = gblThisEcr.VLan) Then
                                                If (IRCRec.OnLine) Then
                                                    If (Not IRCRec.EcrNo = gblThisEcr.EcrNo) Then
                                                        tcpClient = New cTCPClient2(m_szAppPath, gblThisEcr)
                                                        If (tcpClient.Connect(IRCRec, 16000)) Then
                                                            tcpClient.SendBackupTrack(m_szFile)
                                                        End If
                                                        tcpClient.Disconnect()
                                                        tcpClient = Nothing
                                                    End If
                                                End If
                                            End If
                                        End If
                                        adoIRC.MoveNext()
                                    Loop
                                End If
                                ' The staged copy is deleted after the peer loop however many
                                ' peers received it. If an exception interrupts the loop, the copy
                                ' stays until ReSync next clears the folder.
                                adoIRC.Close()
                                ' Finished with the file - Delete it
                                cUtilities.DeleteFile(szBackupTrack)
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Loads this till's own record from the terminal config. A master pushes its shared tracks to
    ''' the peers after telling each to clear its backups. A non-master pulls every track from one
    ''' online master into TrackMasterBackup.
    ''' </summary>
    Private Sub ReSync()
        SyncLock (m_BackupSendLock)
            Try
                'Check if ECR is Master

                Dim objThisEcr As EposDatabase.cECRRec = Nothing
                Dim adoConfig As New EposDatabase.cTerminalConfig
                Dim bDoResync As Boolean = True
                If (adoConfig.Open("Select * From " & adoConfig.TableName, True)) Then
                    If (Not adoConfig.EOF) Then
                        adoConfig.LoadEcrRec(m_szAppPath, objThisEcr)
                    End If
                End If
                adoConfig.Close()


                If (Not objThisEcr Is Nothing) Then
                    bDoResync = True
                    ' A resync aimed at this till's own EcrNo
                    ' does nothing. If no terminal config row loads, nothing is done either.
                    If (m_iOnlyForEcrNo > 0) Then
                        If (m_iOnlyForEcrNo = objThisEcr.EcrNo) Then
                            bDoResync = False
                        End If

                    End If
                    ' The first step on both the master and non-master paths deletes every *.Bin
                    ' in BackupToSend, so copies left by interrupted sends are not picked up here.
                    If (bDoResync) Then

                        '' Clean BackupToSend directory

                        cUtilities.DeleteFilesFromFolder(m_szAppPath & "BackupToSend", "*.Bin", 0)


                        Dim adoIRC As New cIRCFile
                        Dim IRCRec As New EposDatabase.cECRRec
                        Dim adoTrackMaster As New EposDatabase.cTrackingMaster

                        Dim trackFile As String

                        Dim szWhere As String = String.Empty
                        Dim szBackupFile As String


                        Dim bOk As Boolean

                        ' Holds only names whose copy into BackupToSend succeeded. Just these are
                        ' sent and later deleted.
                        Dim arrMasterTracks As New ArrayList

                        ' The master path sends only TrackingMaster rows that are neither backups
                        ' nor local tracks.
                        If (objThisEcr.IsMaster) Then
                            ' Build list of files to send
                            If (adoTrackMaster.Open("Select * From TrackingMaster Where IsBackup = 0 AND LocalTrack = 0", True)) Then
                                Do While Not adoTrackMaster.EOF()
                                    trackFile = adoTrackMaster.StringValue("TrackFileName")
                                    ' Rows with an empty file name are skipped.
                                    If (trackFile.Length > 0) Then
                                        ' copy file down to backup to Send Folder
                                        szBackupFile = m_szAppPath & "BackupToSend" & IO.Path.DirectorySeparatorChar & trackFile & ".Bin"
                                        ' A missing source file counts the same as a failed copy:
                                        ' the track is left out of the list.
                                        If (System.IO.File.Exists((m_szAppPath + "TrackMaster" + IO.Path.DirectorySeparatorChar + trackFile + ".Bin"))) Then
                                            bOk = cUtilities.CopyFile(m_szAppPath + "TrackMaster" + IO.Path.DirectorySeparatorChar + trackFile + ".Bin", szBackupFile)
                                        Else
                                            bOk = False
                                        End If
                                        If (bOk) Then
                                            arrMasterTracks.Add(trackFile)
                                        End If

                                    End If
                                    adoTrackMaster.MoveNext()
                                Loop
                            End If
                            adoTrackMaster.Close()
                            ' With nothing staged, no peer is contacted, so peers also keep their
                            ' existing backup tracks.
                            If (arrMasterTracks.Count > 0) Then

                                ' The filter applies to the peers contacted, not to the tracks
                                ' chosen. A targeted resync still sends every staged track to that
                                ' one terminal.
                                If (m_iOnlyForEcrNo > 0) Then
                                    szWhere = " WHERE EcrNo=" & m_iOnlyForEcrNo
                                End If
                                If (adoIRC.Open("Select * From IRC" & szWhere, True)) Then
                                    Do While (Not adoIRC.EOF)
                                        IRCRec.InitFromIRCDatabase(adoIRC)
                                        ' Peer selection matches the other workers, except that
                                        ' objThisEcr from the config is compared instead of
                                        ' gblThisEcr.
                                        If (IRCRec.Platform = EposDatabase.cECRRec.eNumPlatform.EJV) Then
                                            ' This to stop problems with DB IsMaster flag being incorrect (when tech ECRs added without a central update)
                                            If (IRCRec.VLan = objThisEcr.VLan) Then
                                                If (IRCRec.OnLine) Then
                                                    If (Not IRCRec.EcrNo = objThisEcr.EcrNo) Then
                                                        Dim tcpClient As New cTCPClient2(m_szAppPath, objThisEcr)
                                                        If (tcpClient.Connect(IRCRec, 16000)) Then
                                                            ' A peer gets tracks only after its
                                                            ' RemoveAllBackupTracks job returns PACKETOK. For
                                                            ' example, with three staged tracks and two online
                                                            ' peers where one rejects the job, only the other
                                                            ' peer receives the three files.
                                                            If (tcpClient.InitJob(cTCPServer2.IRCJobTypes.RemoveAllBackupTracks, String.Empty, 30).Status = cTCPDataBuffer2.enumStatusTypes.PACKETOK) Then
                                                                For Each tr As String In arrMasterTracks
                                                                    szBackupFile = m_szAppPath & "BackupToSend" & IO.Path.DirectorySeparatorChar & tr & ".Bin"
                                                                    ' Checked per track and per peer, so a file that has
                                                                    ' disappeared from BackupToSend is skipped rather
                                                                    ' than failing the send.
                                                                    If (System.IO.File.Exists((szBackupFile))) Then
                                                                        tcpClient.SendBackupTrack(tr)
                                                                    End If
                                                                Next

                                                            End If
                                                        End If

                                                        tcpClient.Disconnect()
                                                        tcpClient = Nothing
                                                    End If
                                                End If
                                            End If
                                        End If
                                        adoIRC.MoveNext()
                                    Loop
                                End If
                                adoIRC.Close()
                                adoIRC = Nothing


                                ' Finished with the files - Delete them
                                For Each tr As String In arrMasterTracks
                                    ' The staged copies are deleted once, after every peer has
                                    ' been tried, because all peers are sent the same files.
                                    szBackupFile = m_szAppPath & "BackupToSend" & IO.Path.DirectorySeparatorChar & tr & ".Bin"
                                    Call cUtilities.DeleteFile(szBackupFile)
                                Next

                            End If
                        Else
                            ' get master backup files from focreign master EcR
                            If (m_iOnlyForEcrNo < 1) Then
                                ' Runs only for an untargeted resync. A targeted resync on a
                                ' non-master just clears BackupToSend. bDone makes later master
                                ' rows be read but ignored once one master has connected.
                                Dim bDone As Boolean = False
                                If (adoIRC.Open("Select * From IRC Where IsMaster=1", True)) Then
                                    Do While (Not adoIRC.EOF)
                                        If (Not bDone) Then
                                            IRCRec.InitFromIRCDatabase(adoIRC)
                                            If (IRCRec.Platform = EposDatabase.cECRRec.eNumPlatform.EJV) Then
                                                If (IRCRec.VLan = objThisEcr.VLan) Then
                                                    If (IRCRec.OnLine) Then
                                                        If (Not IRCRec.EcrNo = objThisEcr.EcrNo) Then
                                                            Dim tcpClient As New cTCPClient2(m_szAppPath, objThisEcr)
                                                            If (tcpClient.Connect(IRCRec, 16000)) Then
                                                                ' If non master is going to become master We need these tracks or we will start from scratch and loose payouts 
                                                                ' Clear this kpers backup tracks otherwise resync becomes very large after shutdown and power up

                                                                adoTrackMaster.DeleteBackupTracks(m_szAppPath)
                                                                ' Local backup tracks are already deleted at this
                                                                ' point, so afterwards this till holds only the
                                                                ' tracks downloaded below.
                                                                Dim arrTracks As Collection = tcpClient.GetMasterTracksList

                                                                If (Not arrTracks Is Nothing) Then

                                                                    For Each trk As cTrackMasterRec In arrTracks
                                                                        If (Not (trk Is Nothing)) Then
                                                                            Dim szTrackBackup As String = m_szAppPath & "TrackMasterBackup" & IO.Path.DirectorySeparatorChar & trk.m_szFileName & ".Bin"
                                                                            ' A file name from the remote list is used only if
                                                                            ' its full path stays inside TrackMasterBackup. A
                                                                            ' name whose ".." parts resolve elsewhere is
                                                                            ' skipped.
                                                                            If (IsInsideFolder(m_szAppPath & "TrackMasterBackup", szTrackBackup)) Then
                                                                                ' A track is registered with AddBackupTrack only
                                                                                ' when its download reports success.
                                                                                If (tcpClient.GetMasterTrackFile(trk.m_szFileName, szTrackBackup)) Then
                                                                                    adoTrackMaster.AddBackupTrack((szTrackBackup))
                                                                                End If
                                                                            End If

                                                                        End If
                                                                    Next
                                                                End If
                                                                ' Set as soon as Connect succeeds, even if the list
                                                                ' was Nothing or every download failed. No other
                                                                ' master is tried after that.
                                                                bDone = True  ' Just get fro ne master ecr ( although there shouldn't be as Central updates none master when it thinks its down)
                                                            End If
                                                            tcpClient.Disconnect()
                                                            tcpClient = Nothing
                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                        adoIRC.MoveNext()
                                    Loop
                                End If
                                ' Also reached when the Open failed, so Close is called on an
                                ' unopened cIRCFile.
                                adoIRC.Close()
                            End If
                        End If
                    End If
                End If
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Resolves both paths with Path.GetFullPath and tests whether the target starts with the
    ''' folder, ignoring case. Any exception, such as from an invalid path, returns False.
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal szFolder As String, ByVal szPath As String) As Boolean
        Try
            Dim szBase As String = Path.GetFullPath(szFolder)
            ' The trailing separator stops a sibling folder from passing. Without it,
            ' "C:\App\TrackMasterBackupX\a.Bin" would start with "C:\App\TrackMasterBackup".
            If (Not szBase.EndsWith(Path.DirectorySeparatorChar.ToString())) Then
                szBase = szBase & Path.DirectorySeparatorChar
            End If
            Return Path.GetFullPath(szPath).StartsWith(szBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Each call starts a new thread. Because IsBackground is left at its default, the thread is a
    ''' foreground thread and keeps the process alive until it finishes. A failure to start is
    ''' ignored.
    ''' </summary>
    Public Sub StartSendBackupTrack()
        Dim aThread As New Thread(AddressOf SendbackupTrack)
        aThread.Name = "StartSendBackupTrack"

        aThread.Priority = System.Threading.ThreadPriority.BelowNormal
        Try
            aThread.Start()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Calls made while another job holds the shared lock just wait on it, so resyncs queue behind
    ''' sends and removes.
    ''' </summary>
    Public Sub StartResync()
        Dim aThread As New System.Threading.Thread(AddressOf Me.ReSync)
        aThread.Name = "StartResync"
        aThread.Priority = System.Threading.ThreadPriority.BelowNormal
        Try
            aThread.Start()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The remove job needs m_szFile. A resync ignores it.
    ''' </summary>
    Public Sub StartRemoveBackupTrack()
        Dim aThread As New System.Threading.Thread(AddressOf Me.RemoveBackupTrack)
        aThread.Name = "StartRemoveBackupTrack"
        aThread.Priority = System.Threading.ThreadPriority.BelowNormal
        Try
            aThread.Start()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Nothing is validated. szAppPath needs a trailing separator, and iOnlyForEcr of zero or less
    ''' means all terminals.
    ''' </summary>
    Public Sub New(ByVal szAppPath As String, _
                   ByVal szFile As String, _
                   ByVal iOnlyForEcr As Int64)
        m_szAppPath = szAppPath
        m_szFile = szFile
        m_iOnlyForEcrNo = iOnlyForEcr
    End Sub


End Class
