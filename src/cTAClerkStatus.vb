Imports EposDatabase
''' <summary>
''' Keeps one status record per clerk for the whole process and can push a status change to the
''' other online ECRs.
''' </summary>
Public Class cTAClerkStatus

    ''' <summary>
    ''' Keyed by clerk ID as a boxed Long. Every read and write of this table in the shown code
    ''' happens inside SyncLock m_objLock, so both public methods can be called from several
    ''' threads.
    ''' </summary>
    Private Shared m_arrClerkStatus As New Hashtable
    Private Shared m_objLock As New Object

    ''' <summary>
    ''' Returns the clerk's stored record, or creates and stores a logged-off one on first request,
    ''' so later calls and SetClerkStatus share that same instance. Errors inside the lock are
    ''' swallowed.
    ''' </summary>
    Public Shared Function GetClerkStatus(ByVal lClerkID As Long) As cTAClerkStatusRec

        Dim objRet As cTAClerkStatusRec = Nothing
        SyncLock m_objLock
            Try
                If m_arrClerkStatus.ContainsKey(lClerkID) Then
                    objRet = m_arrClerkStatus.Item(lClerkID)
                Else
                    objRet = New cTAClerkStatusRec(lClerkID)
                    m_arrClerkStatus.Add(lClerkID, objRet)
                End If
            Catch ex As Exception
            End Try
        End SyncLock
        Return objRet
    End Function

    ''' <summary>
    ''' Updates the record under the lock. Only when bBroadCastSetting is True does it start a
    ''' background send, and that happens after the lock is released, so network work never holds up
    ''' other users of the table.
    ''' </summary>
    Public Shared Sub SetClerkStatus(ByVal szAppPath As String, ByVal lClerkID As Long, ByVal eStatus As cTAClerkStatusRec.eStatus, ByVal bBroadCastSetting As Boolean, ByVal objThisEcr As cECRRec)
        Dim objRet As cTAClerkStatusRec
        SyncLock m_objLock
            Try
                If m_arrClerkStatus.ContainsKey(lClerkID) Then
                    objRet = m_arrClerkStatus.Item(lClerkID)
                Else
                    objRet = New cTAClerkStatusRec(lClerkID)
                    m_arrClerkStatus.Add(lClerkID, objRet)
                End If
                objRet.Status = eStatus
                ' CheckLogon compares the date part of this stamp with today, so a status set
                ' yesterday stops counting.
                objRet.LastSet = Date.Now
            Catch ex As Exception
            End Try
        End SyncLock

        If bBroadCastSetting Then
            Dim objSendStatus As New cSendStatus(szAppPath, lClerkID, eStatus, objThisEcr)
            objSendStatus.Start()
        End If
    End Sub

    Class cSendStatus

        Dim m_lClerkID As Long
        Dim m_eStatus As cTAClerkStatusRec.eStatus
        Dim m_objThisEcr As cECRRec
        Dim m_szAppPath As String
        ''' <summary>
        ''' Shared by every cSendStatus, so two broadcasts never run at the same time; a later
        ''' status change waits for the earlier one to finish.
        ''' </summary>
        Private Shared m_objStatusLock As New Object

        Public Sub Start()
            Dim thd As New Threading.Thread(AddressOf DoProcess)
            thd.Name = "TAClerkStatusSendStatus"
            thd.Priority = Threading.ThreadPriority.Lowest
            thd.Start()
        End Sub

        Private Sub DoProcess()
            'Use locks to ensure only one thread is running this code at a time
            SyncLock m_objStatusLock
                Try
                    'Build a list of online ECR's
                    Dim fil As New EposDatabase.cIRCFile
                    Dim objCache As Hashtable = fil.GetCache(True)
                    If objCache IsNot Nothing Then
                        Dim objEcr As cECRRec
                        ' One sender serves the whole loop. Its payload is the clerk ID, a line
                        ' feed, then the status number: clerk 42 logging on sends "42" & vbLf &
                        ' "1".
                        Dim objSender As New cUDPSender(m_szAppPath, cUDPSender.eIRCJobTypes.eSetTALogonStatus, m_lClerkID.ToString & vbLf & CInt(m_eStatus), m_objThisEcr, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.UseWanIPForTCP), 11000, 12000)
                        Try
                            For Each x As DictionaryEntry In objCache
                                objEcr = x.Value
                                If objEcr IsNot Nothing Then
                                    If objEcr.OnLine Then
                                        'Don't send to the one we are connected to
                                        If m_objThisEcr.EcrNo <> objEcr.EcrNo Then
                                            objSender.RunJob(objEcr)
                                        End If
                                    End If
                                End If
                            Next
                        Finally
                            ' Runs even when RunJob throws, so the socket is closed before the
                            ' error reaches the outer Catch.
                            objSender.CloseSocket()
                        End Try
                    End If
                    fil.Close()
                Catch ex As System.Exception
                    ' Logged rather than rethrown, because an unhandled exception on this
                    ' background thread would end the process.
                    cLog.Log(m_szAppPath, cLog.eLogType.SCOT, "TAClerkStatus SendStatus Error: " & ex.Message)
                End Try
            End SyncLock
        End Sub

        ''' <summary>
        ''' objThisEcr must not be Nothing, because DoProcess reads its EcrNo for each online ECR to
        ''' skip the sender.
        ''' </summary>
        Public Sub New(ByVal szAppPath As String, ByVal lClerkID As Long, ByVal eStatus As cTAClerkStatusRec.eStatus, ByVal objThisEcr As cECRRec)
            m_lClerkID = lClerkID
            m_eStatus = eStatus
            m_objThisEcr = objThisEcr
            m_szAppPath = szAppPath
        End Sub

    End Class

    Class cTAClerkStatusRec
        ''' <summary>
        ''' These numeric values are what the broadcast payload carries.
        ''' </summary>
        Enum eStatus
            eLoggedOff = 0
            eLoggedOn = 1
            eError = 2
        End Enum

        Private m_eStatus As eStatus = eStatus.eLoggedOff
        Private m_lClerkID As Long
        Private m_dtLastSet As DateTime

        Public Property LastSet() As DateTime
            Get
                Return m_dtLastSet
            End Get
            Set(ByVal Value As DateTime)
                m_dtLastSet = Value
            End Set
        End Property

        ''' <summary>
        ''' True when the clerk should be asked to log on, either because the status was last set
        ''' before today or because it is eLoggedOff. Example: logged on at 23:50 yesterday gives
        ''' True at 00:05 today, while eLoggedOn or eError set today gives False.
        ''' </summary>
        Public ReadOnly Property CheckLogon() As Boolean
            Get
                ' A new record's LastSet is DateTime.MinValue, so it passes this test until a
                ' status is first set.
                If LastSet.Date < DateTime.Now.Date Then
                    Return True
                End If

                Select Case m_eStatus
                    Case eStatus.eLoggedOff : Return True
                    Case Else : Return False 'dont keep asking for the clerk to logon
                End Select
            End Get
        End Property

        Public Property Status() As eStatus
            Get
                Return m_eStatus
            End Get
            Set(ByVal Value As eStatus)
                m_eStatus = Value
            End Set
        End Property

        Public ReadOnly Property ClerkID() As Long
            Get
                Return m_lClerkID
            End Get
        End Property

        Public Sub New(ByVal lClerkID As Long)
            m_lClerkID = lClerkID
        End Sub
    End Class

End Class
