''' <summary>
''' The ClerkMessages table on the master: the message files kept for each clerk (SendClerkMsgFile),
''' each in its folder under the app folder, until DeleteClerkMessages removes them.
''' </summary>
Public Class cClerkMessages
    Inherits cRecordset

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "ClerkMessages"
        End Get
    End Property

    ''' <summary>Records a message file received for a clerk, in place of an earlier row for the same file.</summary>
    Public Function AddMessage(ByVal objMsg As cClerkMsgRec, ByVal szFolder As String, ByVal bHasRead As Boolean, ByVal bFromStockNet As Boolean) As Boolean
        Try
            RunSQL("DELETE FROM ClerkMessages WHERE ClerkNo=@p0 AND FileName=@p1", False, objMsg.m_lClerkNo, objMsg.m_szFileName)
            RunSQL("INSERT INTO ClerkMessages (ClerkNo, FileName, Folder, HasRead, FromStockNet) VALUES (@p0, @p1, @p2, @p3, @p4)", False, objMsg.m_lClerkNo, objMsg.m_szFileName, szFolder, bHasRead, bFromStockNet)
            Return True
        Catch ex As Exception
            GetLastError().Description = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Deletes the clerk's message file and its row; True when both are gone.</summary>
    Public Function DeleteMessage(ByVal szAppPath As String, ByVal objMsg As cClerkMsgRec) As Boolean
        Try
            For Each objRow As DataRow In RunSQL("SELECT Folder FROM ClerkMessages WHERE ClerkNo=@p0 AND FileName=@p1", True, objMsg.m_lClerkNo, objMsg.m_szFileName).Rows
                If Not cUtilities.DeleteFile(IO.Path.Combine(szAppPath, CStr(objRow(0)), objMsg.m_szFileName)) Then Return False
            Next
            RunSQL("DELETE FROM ClerkMessages WHERE ClerkNo=@p0 AND FileName=@p1", False, objMsg.m_lClerkNo, objMsg.m_szFileName)
            Return True
        Catch ex As Exception
            GetLastError().Description = ex.Message
            Return False
        End Try
    End Function

End Class
