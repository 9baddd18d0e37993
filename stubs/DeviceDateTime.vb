' Stand-in for setting the machine clock (a till sets its Windows clock to the master's): it records the
' time asked for, with its caller, and never changes this machine's clock.
Public Class DeviceDateTime

    Public Class cTimeRequest
        Public m_szAppPath As String
        Public m_dtAsked As Date
        Public m_szCaller As String
    End Class

    ''' <summary>Every time asked for, oldest first.</summary>
    Public Shared ReadOnly Requests As New List(Of cTimeRequest)

    Public Function SetDeviceTime(ByVal szAppPath As String, ByVal dtNew As Date, ByVal szCaller As String) As Boolean
        SyncLock Requests
            Requests.Add(New cTimeRequest With {.m_szAppPath = szAppPath, .m_dtAsked = dtNew, .m_szCaller = szCaller})
        End SyncLock
        cLog.Log(szAppPath, cLog.eLogType.Debug, "SetDeviceTime " & dtNew.ToString("yyyy-MM-dd HH:mm:ss") & " by " & szCaller)
        Return True
    End Function

End Class
