Imports System.IO

Public Class cClerkRec
    Public ClerkID As Long
    Public EngineerClerk As Boolean
End Class

Public Class cClerkMsgRec
    Public m_lClerkNo As Long
    ''' <summary>
    ''' Starts as an empty string rather than Nothing until a caller sets it.
    ''' </summary>
    Public m_szFileName As String = String.Empty
End Class
