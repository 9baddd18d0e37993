Imports EposDatabase

''' <summary>
''' Holds this terminal's record, shared by the whole application through gblThisEcr.
''' </summary>
Public Class cGlobal

    Public Shared gblThisEcr As cECRRec = Nothing

    ''' <summary>
    ''' Saves only the IsMaster flag. Returns False when gblThisEcr is not set, no config record is
    ''' found, or the update fails.
    ''' </summary>
    Public Shared Function Update() As Boolean

        Dim rsTbl As cTerminalConfig
        Dim b As Boolean = False

        If gblThisEcr IsNot Nothing Then

            rsTbl = New cTerminalConfig

            'Find record in Terminal config - only ever one rec in this table.
            If rsTbl.Find("", False) Then
                rsTbl.Edit()
                rsTbl.Fields("IsMaster") = gblThisEcr.IsMaster
                b = rsTbl.Update

            End If
            ' Closed whether or not a record was found.
            rsTbl.Close()

        End If

        Update = b

    End Function

    ' Find another terminal
    Public Shared Function FindTerminal(szAppPath As String, iTerminalNo As Integer, objThisEcr As cECRRec) As cECRRec

        Dim objUDPSender As New cUDPSender(szAppPath, cUDPSender.eIRCJobTypes.eFindTerminal, iTerminalNo.ToString(),
                                objThisEcr, cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.WriteUdpFile),
                                11000, 12000)
        Dim objFoundEcr As cECRRec = Nothing

        ' Returns Nothing unless the job succeeds.
        If objUDPSender.RunJob(Nothing) Then

            objFoundEcr = objUDPSender.FoundTerminal

        End If

        ' The UDP socket is closed whether or not the terminal was found.
        objUDPSender.CloseSocket()

        Return objFoundEcr

    End Function


    'This global must be initialised for the app to function OK.
    'Ensure we know what this terminal ECR is
    'If there is an error message then this is returned in the szErr string
    'The routine can only fail if there is a database error.
    'It is treated as a fatal error by the calling routine, so the
    'EnsureMasterStatus function is not called if it has failed.
    Public Shared bReSyncDone As Boolean = False
    ''' <summary>
    ''' An empty config table also returns False, but leaves szErr empty. szErr is set only when the
    ''' table cannot be opened. On failure gblThisEcr stays as a new, unloaded record.
    ''' </summary>
    Public Shared Function InitThisEcr(ByVal szAppPath As String,
                                       ByRef szErr As String) As Boolean

        Dim objTerminalConfig As New cTerminalConfig
        Dim objIrcFile As New cIRCFile
        Dim bOK As Boolean = False


        ' Cleared first so a message from an earlier call never survives a successful one.
        szErr = String.Empty

        If gblThisEcr Is Nothing Then
            gblThisEcr = New cECRRec
        End If

        If objTerminalConfig.Open("Select * From " & _
                        objTerminalConfig.TableName, True) Then

            If Not objTerminalConfig.EOF Then
                ' Only the first row is loaded.
                objTerminalConfig.LoadEcrRec(szAppPath, gblThisEcr)
                bOK = True

            End If
        Else
            szErr = objTerminalConfig.GetLastError.Description
        End If

        objTerminalConfig.Close()

        Return bOK

    End Function

End Class
