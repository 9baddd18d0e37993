''' <summary>
''' The Control table: one row per counter (ControlType) holding the last number handed out for
''' bills, orders, tabs, tables and tracking numbers.
''' </summary>
Public Class cControl
    Inherits cRecordset

    Public Enum ControlTypes
        eBill = 1
        DirectOrderNo = 2
        TabOrderNo = 3
        TabSequenceNo = 4
        TableSequenceNo = 5
        TrackingNo = 6
    End Enum

    Public Class cResetVal
        Public m_bRet As Boolean
        Public m_lResetVal As Long
    End Class

    ''' <summary>Draws are taken one at a time across every cControl in the process.</summary>
    Private Shared ReadOnly m_objNumberLock As New Object

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "Control"
        End Get
    End Property

    ''' <summary>The counter's next number (1 for a counter never used); 0 when it cannot be stored.</summary>
    Public Function NextNumber(ByVal eType As ControlTypes) As Long
        Return NextNumber(eType, 0)
    End Function

    ''' <summary>As NextNumber, starting again at 1 after lMaxNo when lMaxNo is above 0.</summary>
    Public Function NextNumber(ByVal eType As ControlTypes, ByVal lMaxNo As Long) As Long
        SyncLock m_objNumberLock
            Dim lNext As Long = 1
            If OpenWith("SELECT * FROM Control WHERE ControlType=@p0", CInt(eType)) AndAlso Not EOF Then
                lNext = LongValue("Value") + 1
                Edit()
            Else
                AddNew()
                Fields("ControlType") = CInt(eType)
            End If
            If lMaxNo > 0 AndAlso lNext > lMaxNo Then lNext = 1
            Fields("Value") = lNext
            If Not Update() Then lNext = 0
            Close()
            Return lNext
        End SyncLock
    End Function

    ''' <summary>Sets the counter back to 0, so the next number is 1; m_lResetVal is that 0.</summary>
    Public Function Reset(ByVal eType As ControlTypes) As cResetVal
        Dim objResult As New cResetVal
        SyncLock m_objNumberLock
            Try
                RunSQL("UPDATE Control SET Value=0 WHERE ControlType=@p0", False, CInt(eType))
                objResult.m_bRet = True
            Catch ex As Exception
                objResult.m_bRet = False
            End Try
        End SyncLock
        Return objResult
    End Function
End Class
