Imports System.IO

Public Class cTransItem
    Public Enum eLineTypes
        Sale = 0
    End Enum
    Public LineType As eLineTypes
End Class

Public Class cClerkRec
    Public ClerkID As Long
    Public EngineerClerk As Boolean
End Class

Public Class cClerkMsgRec
    Public m_lClerkNo As Long
    Public m_szFileName As String = String.Empty
End Class
