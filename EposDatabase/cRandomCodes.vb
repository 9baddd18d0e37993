Imports System.Data

''' <summary>
''' The RandomCodes table: the codes of each type handed out so far. A code is not handed out
''' again until its type is reset. The master's sessions draw one at a time (m_objRandomCodeLock).
''' </summary>
Public Class cRandomCodes
    Inherits cRecordset

    Private Shared ReadOnly m_objRandom As New Random

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "RandomCodes"
        End Get
    End Property

    ''' <summary>
    ''' iCount codes of szType drawn at random from iMin to iMax among those not handed out yet, and
    ''' kept as handed out; Nothing when fewer than iCount are left.
    ''' </summary>
    Public Function Issue(ByVal iCount As Integer, ByVal iMin As Integer, ByVal iMax As Integer, ByVal szType As String) As List(Of Long)
        Dim hshUsed As New HashSet(Of Long)
        For Each objRow As DataRow In RunSQL("SELECT Code FROM RandomCodes WHERE CodeType=@p0 AND Code BETWEEN @p1 AND @p2", True, szType, iMin, iMax).Rows
            hshUsed.Add(Convert.ToInt64(objRow(0)))
        Next
        If CLng(iMax) - iMin + 1 - hshUsed.Count < iCount Then Return Nothing
        Dim arrCodes As New List(Of Long)
        Do While arrCodes.Count < iCount
            Dim lCode As Long = iMin + CLng(Math.Floor(m_objRandom.NextDouble() * (CLng(iMax) - iMin + 1)))
            If hshUsed.Add(lCode) Then
                RunSQL("INSERT INTO RandomCodes (CodeType, Code) VALUES (@p0, @p1)", False, szType, lCode)
                arrCodes.Add(lCode)
            End If
        Loop
        Return arrCodes
    End Function

    ''' <summary>Makes every code of szType free to be handed out again.</summary>
    Public Sub Reset(ByVal szType As String)
        RunSQL("DELETE FROM RandomCodes WHERE CodeType=@p0", False, szType)
    End Sub
End Class
