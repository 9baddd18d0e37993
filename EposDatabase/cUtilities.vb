Imports System.IO

''' <summary>Shared file, stream, folder, conversion and thread helpers.</summary>
Public Class cUtilities

    ''' <summary>
    ''' Any error from Abort is swallowed. Because the parameter is ByRef, the caller's variable is
    ''' set to Nothing whether the thread was alive, finished or already Nothing.
    ''' </summary>
    Public Shared Sub AbortThread(ByRef objThread As System.Threading.Thread)
        Try
            If objThread IsNot Nothing AndAlso objThread.IsAlive Then objThread.Abort()
        Catch ex As Exception
        End Try
        objThread = Nothing
    End Sub

    Public Shared Function BoolToNumber(ByVal bValue As Boolean) As Integer
        Return If(bValue, 1, 0)
    End Function

    ''' <summary>
    ''' Close errors are ignored. The caller's reference is cleared only when it held a stream.
    ''' </summary>
    Public Shared Sub CloseFileStream(ByRef fs As FileStream)
        If fs IsNot Nothing Then
            Try
                fs.Close()
            Catch ex As Exception
            End Try
            fs = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Close is not inside a Try here, so an exception from it reaches the caller before ms is
    ''' cleared.
    ''' </summary>
    Public Shared Sub CloseMemoryStream(ByRef ms As MemoryStream)
        If ms IsNot Nothing Then ms.Close()
        ms = Nothing
    End Sub

    ''' <summary>
    ''' Close flushes any buffered text before releasing the file, and an error from either step is
    ''' swallowed.
    ''' </summary>
    Public Shared Sub CloseStreamWriter(ByRef sw As StreamWriter)
        If sw IsNot Nothing Then
            Try
                sw.Close()
            Catch ex As Exception
            End Try
            sw = Nothing
        End If
    End Sub

    Public Shared Function CopyFile(ByVal szFrom As String, ByVal szTo As String) As Boolean
        Try
            ' Overwrite is True, so an existing destination is replaced. A missing source or
            ' destination folder gives False instead of an exception.
            File.Copy(szFrom, szTo, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Creates or truncates a file for writing; Nothing on failure.</summary>
    Public Shared Function CreateFileStream(ByVal szFileName As String) As FileStream
        Try
            ' FileMode.Create truncates an existing file to zero length. FileShare.Read lets other
            ' streams, such as OpenFileStream, read it meanwhile but not write it.
            Return New FileStream(szFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function CreateFolder(ByVal szFolder As String) As Boolean
        Try
            ' CreateDirectory also creates missing parent folders and succeeds when the folder
            ' already exists.
            Directory.CreateDirectory(szFolder)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>True when the file is gone afterwards, also when it never existed.</summary>
    Public Shared Function DeleteFile(ByVal szFileName As String) As Boolean
        Try
            ' A locked or read-only file makes Delete throw, and the method then returns False.
            If File.Exists(szFileName) Then File.Delete(szFileName)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Deletes the files matching szMask, only those older than iDays days when iDays > 0.</summary>
    Public Shared Function DeleteFilesFromFolder(ByVal szFolder As String, ByVal szMask As String, ByVal iDays As Integer) As Boolean
        Try
            ' A missing folder counts as nothing to delete and returns True.
            If Not Directory.Exists(szFolder) Then Return True
            For Each szFile As String In Directory.GetFiles(szFolder, szMask)
                ' With iDays 7, a file last written 8 days ago is deleted and one written 6 days
                ' ago is kept. A failure part-way returns False, but files already deleted stay
                ' deleted.
                If iDays <= 0 OrElse File.GetLastWriteTime(szFile) < Date.Now.AddDays(-iDays) Then File.Delete(szFile)
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function DeleteFolder(ByVal szFolder As String, ByVal bFlag As Boolean) As Boolean
        Try
            ' The recursive delete removes all files and subfolders. A missing folder counts as
            ' success.
            If Directory.Exists(szFolder) Then Directory.Delete(szFolder, True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Full paths of the files matching szMask, sorted by name or by creation time.</summary>
    Public Shared Function GetFiles(ByVal szFolder As String, ByVal szMask As String, ByVal eSort As clsCompareFileInfo.eSortOrder) As ArrayList
        Dim arrFiles As New ArrayList
        ' A missing folder gives an empty list, not Nothing. Errors from reading an existing
        ' folder are not caught and reach the caller.
        If Directory.Exists(szFolder) Then
            Dim arrInfo As New List(Of FileInfo)(New DirectoryInfo(szFolder).GetFiles(szMask))
            If eSort = clsCompareFileInfo.eSortOrder.DateCreated Then
                ' Ascending, so the oldest created file comes first.
                arrInfo.Sort(Function(a, b) a.CreationTime.CompareTo(b.CreationTime))
            Else
                ' The ordinal comparison is case-sensitive by character code, so "B.txt" sorts
                ' before "a.txt". Any eSort other than DateCreated lands here.
                arrInfo.Sort(Function(a, b) String.CompareOrdinal(a.Name, b.Name))
            End If
            For Each objInfo As FileInfo In arrInfo
                arrFiles.Add(objInfo.FullName)
            Next
        End If
        Return arrFiles
    End Function

    ''' <summary>Full paths of the matching files: an empty array for an empty folder, Nothing on error.</summary>
    Public Shared Function GetFilesEx(ByVal szFolder As String, ByVal szMask As String) As String()
        Try
            ' Unlike GetFiles, a missing folder gives Nothing here, and the order is whatever the
            ' file system returns.
            Return Directory.GetFiles(szFolder, szMask)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function GetFolders(ByVal szFolder As String) As ArrayList
        Dim arrFolders As New ArrayList
        ' Only immediate subfolders are listed, as full paths, not their descendants.
        If Directory.Exists(szFolder) Then arrFolders.AddRange(Directory.GetDirectories(szFolder))
        Return arrFolders
    End Function

    Public Shared Function MoveFileEx(ByVal szFrom As String, ByVal szTo As String) As Boolean
        Try
            ' File.Move throws when the destination exists, so it is deleted first. If the move
            ' then fails, the old destination is already gone and False is returned.
            If File.Exists(szTo) Then File.Delete(szTo)
            File.Move(szFrom, szTo)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>Opens an existing file for reading; Nothing on failure.</summary>
    Public Shared Function OpenFileStream(ByVal szFileName As String) As FileStream
        Try
            ' FileShare.ReadWrite allows opening a file that another stream is still writing.
            Return New FileStream(szFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function OpenStreamWriter(ByVal szFileName As String, ByVal bAppend As Boolean, ByVal bAutoFlush As Boolean) As StreamWriter
        Try
            ' bAppend False truncates an existing file, and a missing file is created either way.
            ' With AutoFlush each Write reaches the file at once.
            Dim sw As New StreamWriter(szFileName, bAppend)
            sw.AutoFlush = bAutoFlush
            Return sw
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Function ReadBytesFromFile(ByVal szFileName As String) As Byte()
        Try
            ' An empty file gives an empty array; Nothing means the read failed.
            Return File.ReadAllBytes(szFileName)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' " true " gives True after trimming. Any non-zero integer such as "1" or "-5" gives True,
    ''' while "yes", "" and Nothing give False.
    ''' </summary>
    Public Shared Function StringToBool(ByVal szValue As String) As Boolean
        If szValue Is Nothing Then Return False
        szValue = szValue.Trim()
        Dim b As Boolean
        If Boolean.TryParse(szValue, b) Then Return b
        Return StringToLong(szValue) <> 0
    End Function

    Public Shared Function StringToDouble(ByVal szValue As String) As Double
        Dim d As Double
        ' Invariant culture with NumberStyles.Any, so "1,234.5" reads as 1234.5 on every machine.
        ' Unparsable text or Nothing leaves d at 0.
        Double.TryParse(szValue, Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, d)
        Return d
    End Function

    Public Shared Function StringToInt(ByVal szValue As String) As Integer
        ' Clamps rather than overflowing: "5000000000" gives 2147483647. Text beyond Long's range
        ' already becomes 0 in StringToLong.
        Return CInt(Math.Max(Integer.MinValue, Math.Min(Integer.MaxValue, StringToLong(szValue))))
    End Function

    Public Shared Function StringToLong(ByVal szValue As String) As Long
        Dim l As Long
        ' Integer style only, so "12.5" fails and gives 0, while " 42 " gives 42.
        If szValue IsNot Nothing Then Long.TryParse(szValue.Trim(), l)
        Return l
    End Function

    Public Shared Function StringtoString(ByVal szValue As String) As String
        If szValue Is Nothing Then Return String.Empty
        Return szValue
    End Function

    ''' <summary>Memory the process uses, in MB.</summary>
    Public Shared Function UsingMemory() As Double
        ' 1048576 is 1024 × 1024 bytes. For example, 52428800 bytes gives 50.
        Return Math.Round(Process.GetCurrentProcess().WorkingSet64 / 1048576.0, 2)
    End Function

End Class

Public Class clsCompareFileInfo
    Public Enum eSortOrder
        Name = 0
        DateCreated = 1
    End Enum
End Class

''' <summary>Category log files, one per type, in the Logs folder under the app folder.</summary>
Public Class cLog

    Public Enum eLogType
        Comms
        Debug
        RevenueCalender
        SCOT
        UDPData_Deail
        vError
    End Enum

    Private Shared ReadOnly m_objLock As New Object

    ''' <summary>
    ''' The lock serialises writers within this process only. Every error, including a full disk, is
    ''' swallowed so logging never throws into the caller.
    ''' </summary>
    Public Shared Sub Log(ByVal szAppPath As String, ByVal eType As eLogType, ByVal szMessage As String)
        Try
            ' A Nothing app path puts Logs under the current directory.
            Dim szFolder As String = Path.Combine(If(szAppPath, String.Empty), "Logs")
            SyncLock m_objLock
                Directory.CreateDirectory(szFolder)
                ' The file name is the enum name, for example Comms.log.
                File.AppendAllText(Path.Combine(szFolder, eType.ToString() & ".log"), Date.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & szMessage & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub

End Class

''' <summary>Countdown timer: due once TimeOutSeconds have passed since it was last set.</summary>
Public Class cTimer

    Private m_iTimeOutSeconds As Integer
    ''' <summary>
    ''' The stopwatch runs from construction and restarts whenever TimeOutSeconds is set, including
    ''' in the constructor.
    ''' </summary>
    Private m_objWatch As Stopwatch = Stopwatch.StartNew()

    Public Sub New(ByVal iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub

    Public Property TimeOutSeconds() As Integer
        Get
            Return m_iTimeOutSeconds
        End Get
        Set(ByVal value As Integer)
            m_iTimeOutSeconds = value
            m_objWatch.Restart()
        End Set
    End Property

    Public ReadOnly Property TimerNowDue() As Boolean
        Get
            ' Stopwatch time is unaffected by wall-clock changes. A timeout of 0 or less is due
            ' immediately.
            Return m_objWatch.Elapsed.TotalSeconds >= m_iTimeOutSeconds
        End Get
    End Property

End Class

Public Class ASCII
    Public Const EOT As Char = ChrW(4)
    Public Const US As Char = ChrW(31)
End Class

Public Module modEposGlobals
    Public Const vbStxChar As Char = ChrW(2)
    ''' <summary>
    ''' Same character as ASCII.US.
    ''' </summary>
    Public Const MSG_FLD_DELIM As Char = ChrW(31)
End Module

''' <summary>Global Boolean options kept in the GlobalFlags table, cached until ReCache.</summary>
Public Class cGlobalFlags
    Inherits cRecordset

    Public Enum eFlagOptions
        WriteUdpFile = 18
        UseWanIPForTCP = 19
    End Enum

    ''' <summary>
    ''' Nothing means not loaded yet; the first GetOption after construction or ReCache fills it.
    ''' </summary>
    Private Shared m_hshOptions As Dictionary(Of Integer, Boolean)
    Private Shared ReadOnly m_objLock As New Object

    Public Overrides ReadOnly Property TableName() As String
        Get
            Return "GlobalFlags"
        End Get
    End Property

    Public Shared Function GetOption(ByVal eOption As eFlagOptions) As Boolean
        SyncLock m_objLock
            If m_hshOptions Is Nothing Then
                Dim hshOptions As New Dictionary(Of Integer, Boolean)
                For Each objRow As DataRow In RunSQL("SELECT OptionNo, Value FROM GlobalFlags", True).Rows
                    ' Any non-zero Value counts as True. If OptionNo repeats, the last row read
                    ' wins.
                    hshOptions(CInt(objRow(0))) = CLng(objRow(1)) <> 0
                Next
                m_hshOptions = hshOptions
            End If
            ' An option with no row in the table reads as False.
            Return m_hshOptions.ContainsKey(CInt(eOption)) AndAlso m_hshOptions(CInt(eOption))
        End SyncLock
    End Function

    Public Shared Sub ReCache()
        SyncLock m_objLock
            ' The next GetOption reloads the whole table.
            m_hshOptions = Nothing
        End SyncLock
    End Sub

End Class

Public Class MemoryManagement
    ''' <summary>Collects the garbage and returns freed memory.</summary>
    Public Shared Sub FlushAllMemory()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' The second collection reclaims objects whose finalizers ran during the wait.
        GC.Collect()
    End Sub
End Class

Public Class NativeMethods
    ''' <summary>Sounds the beep; False where the console cannot.</summary>
    Public Shared Function BeepAPI(ByVal iFrequencyHz As Integer, ByVal iDurationMs As Integer) As Boolean
        Try
            ' Any exception from the console beep becomes False rather than reaching the caller.
            Console.Beep(iFrequencyHz, iDurationMs)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>User-visible text; this library keeps its texts in English.</summary>
Public Class cUsrTxt
    Public Shared Function Txt(ByVal szText As String) As String
        ' Returns the text unchanged.
        Return szText
    End Function
End Class
