Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

''' <summary>
''' A bill (track): the serialisable transaction kept as TrackMaster/&lt;GUID&gt;.Bin on the master
''' till and copied to the till that opens it. The .Bin form is the BinaryFormatter image of this
''' object, so every till must run the same EposDatabase.
''' </summary>
<Serializable>
Public Class cTransaction

    Public Enum eTrackType
        eClerk = 0
        eTable = 1
        eTab = 2
        TrackingNo = 3
        Table = eTable
        Tab = eTab
    End Enum

    Public Enum eManualJournalTypes
        SupervisorLogout = 1
    End Enum

    Public BillNo As Long
    Public CreatedOnMasterTerminal As Integer
    Public FirstClerkSoldItem As Long
    Public Location As Long
    Public Offset As Long
    Public SuspendedSale As Boolean
    Public TrackName As String = String.Empty
    Public TrackType As eTrackType
    Public TrainingTrack As Boolean
    Public TransactionGUID As String = String.Empty

    ' The clerk who opened the bill and the till it was opened for, kept with the bill.
    Private m_lClerkNo As Long
    Private m_iEcrNo As Integer

    ''' <summary>
    ''' A new empty bill with a fresh GUID. Every caller passes False and 0 for bFlag and iValue,
    ''' whose meaning is not known; they are not kept.
    ''' </summary>
    Public Sub New(ByVal eType As eTrackType, ByVal lOffset As Long, ByVal lClerkNo As Long, ByVal iEcrNo As Integer, ByVal bTraining As Boolean, ByVal iLocation As Integer, ByVal bFlag As Boolean, ByVal iValue As Integer)
        TrackType = eType
        Offset = lOffset
        m_lClerkNo = lClerkNo
        m_iEcrNo = iEcrNo
        TrainingTrack = bTraining
        Location = iLocation
        TransactionGUID = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads a bill from its .Bin file; Nothing with szError set when it cannot. bFlag is True when
    ''' a till loads the bill to change it and False for a copy; both read the same.
    ''' </summary>
    Public Shared Function Deserialize(ByVal szFileName As String, ByVal bFlag As Boolean, Optional ByRef szError As String = "") As cTransaction
        Try
            Using fs As New FileStream(szFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
                Return CType(New BinaryFormatter().Deserialize(fs), cTransaction)
            End Using
        Catch ex As Exception
            szError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>Writes the bill to a .Bin file; its size on success, 0 with szError set on failure.</summary>
    Public Function Serialize(ByVal szFileName As String, ByRef szError As String) As Integer
        Using ms As New MemoryStream
            If Serialize(ms, szError) = 0 Then Return 0
            Try
                File.WriteAllBytes(szFileName, ms.ToArray())
                Return CInt(ms.Length)
            Catch ex As Exception
                szError = ex.Message
                Return 0
            End Try
        End Using
    End Function

    ''' <summary>Writes the bill into ms; the stream's length on success, 0 with szError set on failure.</summary>
    Public Function Serialize(ByVal ms As MemoryStream, ByRef szError As String) As Integer
        Try
            Call New BinaryFormatter().Serialize(ms, Me)
            Return CInt(ms.Length)
        Catch ex As Exception
            szError = ex.Message
            Return 0
        End Try
    End Function

End Class
