' Stand-in for messages to another program of the till system (the back office): each message is
' recorded, and counts as delivered.
Public Class cSendMessage

    Public Enum eApplication
        Sysazo = 1
    End Enum

    Public Structure SENDMESSAGE_RESULT
        Public bCommOK As Boolean
        Public iResult As Integer
    End Structure

    ''' <summary>Every message sent, as "application,message", oldest first.</summary>
    Public Shared ReadOnly Sent As New List(Of String)

    Public Function SendMessage(ByVal eApp As eApplication, ByVal szMessage As String) As SENDMESSAGE_RESULT
        Dim objResult As SENDMESSAGE_RESULT
        SyncLock Sent
            Sent.Add(eApp.ToString() & "," & szMessage)
            objResult.iResult = Sent.Count
        End SyncLock
        objResult.bCommOK = True
        Return objResult
    End Function

End Class
