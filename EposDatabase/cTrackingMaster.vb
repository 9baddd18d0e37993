''' <summary>
''' The TrackingMaster table: which till holds which bill (OnEcr), locks, bill numbers, backups.
''' A find leaves its rows open with the first one current, so the caller can read it, Edit and
''' Update it, or walk the rows.
''' </summary>
Public Class cTrackingMaster
    Inherits cRecordset

    ''' <summary>Whether a find matched any bill; the rows stay in the recordset.</summary>
    Public Class cFindTrackResult
        Public m_bFound As Boolean
    End Class

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "TrackingMaster"
        End Get
    End Property

    ''' <summary>
    ''' Files the bill in szTrackFile (TrackMasterBackup/&lt;GUID&gt;.Bin, a copy of a master's bill)
    ''' as its backup row (IsBackup=1) in place of an earlier one; nothing when the file is no bill.
    ''' </summary>
    Public Sub AddBackupTrack(ByVal szTrackFile As String)
        Dim objTrans As cTransaction = cTransaction.Deserialize(szTrackFile, False)
        If objTrans Is Nothing Then Return
        Dim szTrackGUID As String = IO.Path.GetFileNameWithoutExtension(szTrackFile)
        RunSQL("DELETE FROM TrackingMaster WHERE IsBackup=1 AND TrackFileName=@p0", False, szTrackGUID)
        RunSQL("INSERT INTO TrackingMaster (IsBackup, TrackFileName, TrackType, Offset, BillNo, TrackDesc, Location, SaleSuspend, Training, FirstClerkSoldItem, TimeLastStored) VALUES (1,@p0,@p1,@p2,@p3,@p4,@p5,@p6,@p7,@p8,@p9)", False,
               szTrackGUID, CInt(objTrans.TrackType), objTrans.Offset, objTrans.BillNo, objTrans.TrackName, objTrans.Location, objTrans.SuspendedSale, objTrans.TrainingTrack, objTrans.FirstClerkSoldItem, Date.Now)
    End Sub

    ''' <summary>Removes the backup row of bill szTrackGUID and its file in TrackMasterBackup.</summary>
    Public Function DeleteBackupTrack(ByVal szAppPath As String, ByVal szTrackGUID As String) As Boolean
        RunSQL("DELETE FROM TrackingMaster WHERE IsBackup=1 AND TrackFileName=@p0", False, szTrackGUID)
        Return cUtilities.DeleteFile(IO.Path.Combine(szAppPath, "TrackMasterBackup", szTrackGUID & ".Bin"))
    End Function

    ''' <summary>Removes every backup row and the bill files in TrackMasterBackup.</summary>
    Public Sub DeleteBackupTracks(ByVal szAppPath As String)
        RunSQL("DELETE FROM TrackingMaster WHERE IsBackup=1", False)
        cUtilities.DeleteFilesFromFolder(IO.Path.Combine(szAppPath, "TrackMasterBackup"), "*.Bin", 0)
    End Sub

    ''' <summary>
    ''' The oldest live bill set aside for lClerkNo to pick up next, with the suspended and training
    ''' state asked for, at iLocation only when bFloatInLocationOnly.
    ''' </summary>
    Public Function FindNextPickupForClerkTrack(ByVal bReadOnly As Boolean, ByVal iLocation As Integer, ByVal bSuspended As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal lClerkNo As Long) As cFindTrackResult
        Return Find("ClerkForNextPickup=@p0 AND SaleSuspend=@p1 AND Training=@p2" & If(bFloatInLocationOnly, " AND Location=@p3", "") & " ORDER BY TimeLastStored LIMIT 1", lClerkNo, bSuspended, bTraining, iLocation)
    End Function

    ''' <summary>
    ''' The live bills of one type and number with the suspended and training state asked for; only
    ''' bill lBillNo unless it is -1, at iLocation only when bFloatInLocationOnly. RecordCount above
    ''' 1 means several bills. bReadOnly, bFlag2 and bFlag3 do not change the search.
    ''' </summary>
    Public Function FindTrack(ByVal bReadOnly As Boolean, ByVal iLocation As Integer, ByVal eType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bFlag2 As Boolean, ByVal bSuspended As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal bFlag3 As Boolean) As cFindTrackResult
        Return Find("TrackType=@p0 AND Offset=@p1 AND SaleSuspend=@p2 AND Training=@p3" & If(lBillNo > -1, " AND BillNo=@p4", "") & If(bFloatInLocationOnly, " AND Location=@p5", "") & " ORDER BY TimeLastStored", CInt(eType), lOffset, bSuspended, bTraining, lBillNo, iLocation)
    End Function

    ''' <summary>The live bill whose file is TrackMaster/&lt;szTransGUID&gt;.Bin.</summary>
    Public Function FindTrackByGUID(ByVal szTransGUID As String) As cFindTrackResult
        Return Find("TrackFileName=@p0", szTransGUID)
    End Function

    ''' <summary>Opens the live (not backup) rows that szWhere selects.</summary>
    Private Function Find(ByVal szWhere As String, ByVal ParamArray arrValues() As Object) As cFindTrackResult
        Return FindWhere("IsBackup=0 AND " & szWhere, arrValues)
    End Function

    ''' <summary>Opens the rows, live or backup, that szWhere (@p0, @p1 ... for arrValues) selects.</summary>
    Public Function FindWhere(ByVal szWhere As String, ByVal ParamArray arrValues() As Object) As cFindTrackResult
        Dim objResult As New cFindTrackResult
        objResult.m_bFound = OpenWith("SELECT * FROM TrackingMaster WHERE " & szWhere, arrValues) AndAlso Not EOF
        Return objResult
    End Function

    ''' <summary>Deletes the live row of the bill szTransGUID; False on a database error.</summary>
    Public Function DeleteTrack(ByVal szTransGUID As String) As Boolean
        Try
            RunSQL("DELETE FROM TrackingMaster WHERE IsBackup=0 AND TrackFileName=@p0", False, szTransGUID)
            Return True
        Catch ex As Exception
            GetLastError().Description = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>The latest value of a date column over the rows that szWhere selects.</summary>
    Public Function MaxTime(ByVal szFieldName As String, ByVal szWhere As String) As Date
        Dim szSQL As String = "SELECT MAX(" & szFieldName & ") FROM TrackingMaster"
        If szWhere <> String.Empty Then szSQL &= " WHERE " & szWhere
        Dim objValue As Object = RunSQL(szSQL, True).Rows(0)(0)
        If objValue Is DBNull.Value Then Return Date.MinValue
        Return Convert.ToDateTime(objValue)
    End Function

    ''' <summary>
    ''' The current bill as one LF-ended row of the several-bills reply: file (GUID), type, number,
    ''' bill no, description, location, till it is open on, sub total, item count and the master's
    ''' till number, split by ASCII.US.
    ''' </summary>
    Public Function ReplyString(ByVal iThisEcrNo As Integer) As String
        Return String.Join(ASCII.US, New Object() {StringValue("TrackFileName"), LongValue("TrackType"), LongValue("Offset"), LongValue("BillNo"), StringValue("TrackDesc"), LongValue("Location"), LongValue("OnEcr"), StringValue("SubTotal"), LongValue("ItemCount"), iThisEcrNo}) & vbLf
    End Function

    ''' <summary>
    ''' The current bill as one row of a track info list: the ReplyString fields, then the clerk who
    ''' last used it, the clerk it is locked to, covers, suspended and training, split by ASCII.US.
    ''' </summary>
    Public Function TrackInfoReply(ByVal iThisEcrNo As Integer) As String
        Return ReplyString(iThisEcrNo).TrimEnd(ControlChars.Lf) & ASCII.US & String.Join(ASCII.US, New Object() {LongValue("ClerkLastUsed"), LongValue("LockedToClerk"), LongValue("Covers"), LongValue("SaleSuspend"), LongValue("Training")}) & vbLf
    End Function

    ''' <summary>Counts master (F,F), backup (F,T) and local (T,F) bills.</summary>
    Public Function TrackCount(ByVal bLocal As Boolean, ByVal bBackup As Boolean) As Long
        Return Convert.ToInt64(RunSQL("SELECT COUNT(*) FROM TrackingMaster WHERE LocalTrack=@p0 AND IsBackup=@p1", True, bLocal, bBackup).Rows(0)(0))
    End Function

    ''' <summary>
    ''' The till the current bill is open on, 0 when it is free or open on iThisEcrNo.
    ''' lNextPickupClerk does not change the answer.
    ''' </summary>
    Public Function TrackInUse(ByVal iThisEcrNo As Integer, ByVal lNextPickupClerk As Long) As Long
        Dim lOnEcr As Long = LongValue("OnEcr")
        Return If(lOnEcr = iThisEcrNo, 0, lOnEcr)
    End Function

    ''' <summary>
    ''' The clerk the current bill is locked to, 0 when none or lClerkNo itself. lLockToClerk, the
    ''' lock a till asks for, is written on new bills only and does not change the answer.
    ''' </summary>
    Public Function TrackLockedToClerk(ByVal lClerkNo As Long, ByVal lLockToClerk As Long) As Long
        Dim lLocked As Long = LongValue("LockedToClerk")
        Return If(lLocked = lClerkNo, 0, lLocked)
    End Function

    ''' <summary>
    ''' Puts back the hold of till iEcrNo on its previous bill (by GUID) when a till that let it go
    ''' to open another is refused, unless another till has taken it since.
    ''' </summary>
    Public Sub UpDateONEcr(ByVal szTransGUID As String, ByVal iEcrNo As Integer)
        RunSQL("UPDATE TrackingMaster SET OnEcr=@p0 WHERE TrackFileName=@p1 AND IsBackup=0 AND OnEcr=0", False, iEcrNo, szTransGUID)
    End Sub

End Class
