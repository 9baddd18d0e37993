Imports System.Data
Imports Mono.Data.Sqlite

''' <summary>
''' Base recordset: an ADO-style cursor over one SQLite database file. Open runs a SELECT and keeps
''' its rows; Edit/AddNew, Fields and Update write the current row back by its ID column.
''' Every table of Schema.sql has an ID INTEGER PRIMARY KEY column.
''' </summary>
Public Class cRecordset

    ''' <summary>
    ''' GetLastError hands out this same object every time, so callers such as AddMessage write
    ''' their own Description into it.
    ''' </summary>
    Public Class cRecordsetError
        Public Description As String = String.Empty
    End Class

    ''' <summary>The database file that the till program sets before it uses any table.</summary>
    Public Shared DatabaseFile As String = String.Empty

    ''' <summary>
    ''' All RunSQL calls in the process go through this one lock, whichever recordset makes them.
    ''' </summary>
    Private Shared ReadOnly m_objDBLock As New Object
    ''' <summary>
    ''' The file whose schema script has already run; setting DatabaseFile to another file makes the
    ''' next connection run the script again.
    ''' </summary>
    Private Shared m_szSchemaDoneFor As String = String.Empty

    ''' <summary>
    ''' Rows loaded by OpenWith. The value is Nothing before any open and after Close, and EOF
    ''' treats that as the end.
    ''' </summary>
    Private m_objTable As DataTable
    ''' <summary>
    ''' Index of the current row. Close and OpenWith reset it to 0, which is the first row.
    ''' </summary>
    Private m_iPos As Integer
    ''' <summary>
    ''' Field values set since Edit or AddNew, keyed without regard to case. Nothing means no edit
    ''' is pending, and then Update returns True without writing.
    ''' </summary>
    Private m_objEditValues As Dictionary(Of String, Object)
    ''' <summary>
    ''' Chooses INSERT (AddNew) over UPDATE (Edit) in Update.
    ''' </summary>
    Private m_bAdding As Boolean
    Private m_objLastError As New cRecordsetError

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Update builds its SQL from this name, so any subclass that writes rows must override it.
    ''' </summary>
    Public Overridable ReadOnly Property TableName() As String
        Get
            Return String.Empty
        End Get
    End Property

    ''' <summary>Opens a connection, creating the tables of Schema.sql the first time a file is used.</summary>
    Protected Shared Function OpenConnection() As SqliteConnection
        ' A new connection is opened for each command and disposed by RunSQL when the command is
        ' done.
        Dim objConn As New SqliteConnection("Data Source=" & DatabaseFile & ";Version=3;Default Timeout=30")
        objConn.Open()
        ' The script runs on the first connection to each newly set file, including a file that
        ' already holds the tables, so it must succeed there too.
        If m_szSchemaDoneFor <> DatabaseFile Then
            ' The resource name must match the embedded Schema.sql. If the stream is Nothing, the
            ' StreamReader throws and no connection is returned.
            Using objStream = GetType(cRecordset).Assembly.GetManifestResourceStream("EposDatabase.Schema.sql"),
                  objReader As New IO.StreamReader(objStream)
                Using objCmd As New SqliteCommand(objReader.ReadToEnd(), objConn)
                    objCmd.ExecuteNonQuery()
                End Using
            End Using
            ' This is set only after the script succeeds, so a failed script is tried again on the
            ' next connection.
            m_szSchemaDoneFor = DatabaseFile
        End If
        Return objConn
    End Function

    ''' <summary>Runs a command with @p0, @p1 ... parameters; returns the rows of a query or Nothing.</summary>
    Protected Shared Function RunSQL(ByVal szSQL As String, ByVal bQuery As Boolean, ByVal ParamArray arrValues() As Object) As DataTable
        SyncLock m_objDBLock
            Using objConn = OpenConnection(), objCmd As New SqliteCommand(szSQL, objConn)
                For i As Integer = 0 To arrValues.Length - 1
                    ' Parameters are bound by position: RunSQL("… A=@p0 AND B=@p1", True, 5,
                    ' Nothing) binds @p0 to 5 and @p1 to NULL.
                    objCmd.Parameters.AddWithValue("@p" & i, If(arrValues(i), DBNull.Value))
                Next
                ' A statement run with bQuery False returns Nothing. ChangeRows passes True so
                ' that it can read changes().
                If Not bQuery Then
                    objCmd.ExecuteNonQuery()
                    Return Nothing
                End If
                Dim objTable As New DataTable
                Using objReader = objCmd.ExecuteReader()
                    ' All rows are loaded before the connection is disposed, so the returned table
                    ' stays usable.
                    objTable.Load(objReader)
                End Using
                Return objTable
            End Using
        End SyncLock
    End Function

    ''' <summary>Runs a SELECT with parameters and positions on its first row; False on a database error.</summary>
    Protected Function OpenWith(ByVal szSQL As String, ByVal ParamArray arrValues() As Object) As Boolean
        ' Closing first means a failed query leaves no old rows: EOF is then True and Fields
        ' returns Nothing.
        Close()
        Try
            m_objTable = RunSQL(szSQL, True, arrValues)
            Return True
        Catch ex As Exception
            m_objLastError.Description = ex.Message
            Return False
        End Try
    End Function

    Public Function Open(ByVal szSQL As String, ByVal bReadOnly As Boolean) As Boolean
        ' Runs szSQL without parameters through OpenWith, with the same close-first and error
        ' rules.
        Return OpenWith(szSQL)
    End Function

    Public Function Execute(ByVal szSQL As String, ByVal bFlag As Boolean) As Boolean
        ' Runs a statement without parameters. Errors go to GetLastError instead of being thrown.
        Try
            RunSQL(szSQL, False)
            Return True
        Catch ex As Exception
            m_objLastError.Description = ex.Message
            Return False
        End Try
    End Function

    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_objTable Is Nothing OrElse m_iPos >= m_objTable.Rows.Count
        End Get
    End Property

    Public ReadOnly Property RecordCount() As Integer
        Get
            If m_objTable Is Nothing Then Return 0
            Return m_objTable.Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        ' There is no bounds check. Past the last row EOF becomes True and Fields reads return
        ' Nothing.
        m_iPos += 1
    End Sub

    Public Sub Close()
        m_objTable = Nothing
        m_iPos = 0
        ' Closing also drops any pending Edit or AddNew values.
        m_objEditValues = Nothing
        m_bAdding = False
    End Sub

    Public Sub Edit()
        ' Starting an edit discards any values set earlier that were never passed to Update.
        m_objEditValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        m_bAdding = False
    End Sub

    Public Sub AddNew()
        m_objEditValues = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        m_bAdding = True
    End Sub

    Public Property Fields(ByVal szFieldName As String) As Object
        Get
            ' Pending values shadow the loaded row, so a field reads back its new value even
            ' before Update.
            If m_objEditValues IsNot Nothing AndAlso m_objEditValues.ContainsKey(szFieldName) Then
                Return m_objEditValues(szFieldName)
            End If
            If EOF Then Return Nothing
            Dim objValue As Object = m_objTable.Rows(m_iPos)(szFieldName)
            ' NULL becomes Nothing, which LongValue, StringValue and DateValue turn into 0, an
            ' empty string and Date.MinValue.
            If objValue Is DBNull.Value Then Return Nothing
            Return objValue
        End Get
        Set(ByVal value As Object)
            ' Setting a field without calling Edit or AddNew first starts an Edit, which means an
            ' UPDATE of the current row.
            If m_objEditValues Is Nothing Then Edit()
            ' Enums are stored as Int64, so ControlTypes.TrackingNo is written as 6.
            If TypeOf value Is [Enum] Then value = Convert.ToInt64(value)
            m_objEditValues(szFieldName) = value
        End Set
    End Property

    ''' <summary>Writes the row started by AddNew (INSERT) or Edit (UPDATE of the current row's ID).</summary>
    Public Function Update() As Boolean
        If m_objEditValues Is Nothing Then Return True
        ' A Dictionary enumerates its Keys and Values in the same order, so name i is paired with
        ' value i as @pi.
        Dim arrNames As New List(Of String)(m_objEditValues.Keys)
        Dim arrValues As New List(Of Object)(m_objEditValues.Values)
        Dim szSQL As String
        Try
            If m_bAdding Then
                Dim arrParams As New List(Of String)
                For i As Integer = 0 To arrNames.Count - 1
                    arrParams.Add("@p" & i)
                Next
                ' For example, AddNew, then ControlType=6 and Value=1, gives INSERT INTO Control
                ' (ControlType,Value) VALUES (@p0,@p1).
                szSQL = "INSERT INTO " & TableName & " (" & String.Join(",", arrNames) & ") VALUES (" & String.Join(",", arrParams) & ")"
            Else
                ' An UPDATE needs a current row to take its ID from.
                If EOF Then
                    m_objLastError.Description = "No current record"
                    Return False
                End If
                Dim arrSets As New List(Of String)
                For i As Integer = 0 To arrNames.Count - 1
                    arrSets.Add(arrNames(i) & "=@p" & i)
                Next
                ' The ID is appended as the last parameter, so with two fields the clause is WHERE
                ' ID=@p2. The opened SELECT must include the ID column.
                arrValues.Add(m_objTable.Rows(m_iPos)("ID"))
                szSQL = "UPDATE " & TableName & " SET " & String.Join(",", arrSets) & " WHERE ID=@p" & arrNames.Count
            End If
            RunSQL(szSQL, False, arrValues.ToArray())
            ' After an UPDATE the loaded row is refreshed, so later reads match what was stored.
            ' Fields that are not in the SELECT are written but not cached.
            If Not m_bAdding Then
                For i As Integer = 0 To arrNames.Count - 1
                    If m_objTable.Columns.Contains(arrNames(i)) Then
                        ' Columns loaded from a reader may be read-only; this is cleared so the
                        ' row can be overwritten.
                        m_objTable.Columns(arrNames(i)).ReadOnly = False
                        m_objTable.Rows(m_iPos)(arrNames(i)) = If(arrValues(i), DBNull.Value)
                    End If
                Next
            End If
            ' After an INSERT the cursor does not move and the new row's ID is not read.
            m_objEditValues = Nothing
            m_bAdding = False
            Return True
        Catch ex As Exception
            ' On failure the pending values are kept, so a caller can call Update again or Close.
            m_objLastError.Description = ex.Message
            Return False
        End Try
    End Function

    Public Function GetLastError() As cRecordsetError
        Return m_objLastError
    End Function

    Public Function LongValue(ByVal szFieldName As String) As Long
        Dim objValue As Object = Fields(szFieldName)
        If objValue Is Nothing Then Return 0
        ' Booleans count as 1 or 0. Other values go through Convert.ToInt64, which throws on text
        ' that is not a number.
        If TypeOf objValue Is Boolean Then Return If(CBool(objValue), 1, 0)
        Return Convert.ToInt64(objValue)
    End Function

    Public Function StringValue(ByVal szFieldName As String) As String
        Dim objValue As Object = Fields(szFieldName)
        If objValue Is Nothing Then Return String.Empty
        Return Convert.ToString(objValue)
    End Function

    Public Function BoolValue(ByVal szFieldName As String) As Boolean
        Return LongValue(szFieldName) <> 0
    End Function

    Public Function DateValue(ByVal szFieldName As String) As Date
        Dim objValue As Object = Fields(szFieldName)
        ' NULL reads as Date.MinValue.
        If objValue Is Nothing Then Return Date.MinValue
        Return Convert.ToDateTime(objValue)
    End Function

    ''' <summary>Splits a number into its 16 low bits, bBit1 being the lowest.</summary>
    Public Shared Sub ConvertDecimalToFlag(ByVal lValue As ULong, ByRef bBit1 As Boolean, ByRef bBit2 As Boolean, ByRef bBit3 As Boolean, ByRef bBit4 As Boolean, ByRef bBit5 As Boolean, ByRef bBit6 As Boolean, ByRef bBit7 As Boolean, ByRef bBit8 As Boolean, ByRef bBit9 As Boolean, ByRef bBit10 As Boolean, ByRef bBit11 As Boolean, ByRef bBit12 As Boolean, ByRef bBit13 As Boolean, ByRef bBit14 As Boolean, ByRef bBit15 As Boolean, ByRef bBit16 As Boolean)
        ' For example, lValue=5 sets bBit1 and bBit3 and clears the rest. Bits above the sixteenth
        ' are ignored.
        bBit1 = (lValue And 1UL) <> 0 : bBit2 = (lValue And 2UL) <> 0
        bBit3 = (lValue And 4UL) <> 0 : bBit4 = (lValue And 8UL) <> 0
        bBit5 = (lValue And 16UL) <> 0 : bBit6 = (lValue And 32UL) <> 0
        bBit7 = (lValue And 64UL) <> 0 : bBit8 = (lValue And 128UL) <> 0
        bBit9 = (lValue And 256UL) <> 0 : bBit10 = (lValue And 512UL) <> 0
        bBit11 = (lValue And 1024UL) <> 0 : bBit12 = (lValue And 2048UL) <> 0
        bBit13 = (lValue And 4096UL) <> 0 : bBit14 = (lValue And 8192UL) <> 0
        bBit15 = (lValue And 16384UL) <> 0 : bBit16 = (lValue And 32768UL) <> 0
    End Sub

End Class
