' Stand-ins for the printer ports that a till owns and that cannot be had here: a USB printer (cUSB),
' a parallel port (cLPT), an OPOS printer (cOpos) and a Windows spooler printer (cWindowsPrinting).
' Each is a printer whose paper is a file: the bytes sent to it are added to
' <app folder>/Printers/<port name>.prn, and it answers the ESC/POS status query DLE EOT n
' (16, 4, n) with the status byte of a printer that has paper and its cover shut.

''' <summary>The printer behind each stand-in port: opened when made, ready while open.</summary>
Public MustInherit Class cPrinterStandIn
    Private m_szPortName As String
    Private m_fs As IO.FileStream
    Private m_arrLast(2) As Byte
    Private m_arrStatus As New Queue(Of Byte)

    ''' <summary>Throws as a port that cannot be opened does when its file cannot be made.</summary>
    Protected Sub New(ByVal szAppPath As String, ByVal szPortName As String)
        Dim szFolder As String = IO.Path.Combine(szAppPath, "Printers")
        IO.Directory.CreateDirectory(szFolder)
        m_fs = New IO.FileStream(IO.Path.Combine(szFolder, szPortName & ".prn"), IO.FileMode.Append, IO.FileAccess.Write, IO.FileShare.Read)
        m_szPortName = szPortName
    End Sub

    Public ReadOnly Property PortName() As String
        Get
            Return m_szPortName
        End Get
    End Property

    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return m_fs IsNot Nothing
        End Get
    End Property

    ''' <summary>The printer takes data whenever it is open.</summary>
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Return IsOpen
        End Get
    End Property

    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Return IsOpen
        End Get
    End Property

    ''' <summary>Prints the bytes; each DLE EOT n among them queues the status byte that Read gives.</summary>
    Public Function Write(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Boolean
        If m_fs Is Nothing Then Throw New InvalidOperationException("Port Not Open: " & m_szPortName)
        m_fs.Write(arrBuffer, iOffset, iCount)
        m_fs.Flush()
        For i As Integer = iOffset To iOffset + iCount - 1
            m_arrLast(0) = m_arrLast(1)
            m_arrLast(1) = m_arrLast(2)
            m_arrLast(2) = arrBuffer(i)
            ' Bits 1 and 4 are always set; no paper-end, cover-open or error bit is.
            If m_arrLast(0) = 16 AndAlso m_arrLast(1) = 4 AndAlso m_arrLast(2) >= 1 AndAlso m_arrLast(2) <= 4 Then m_arrStatus.Enqueue(&H12)
        Next
        Return True
    End Function

    ''' <summary>Reads the status bytes that the printer answered; 0 when none waits.</summary>
    Public Function Read(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Integer
        Dim iRead As Integer = 0
        Do While iRead < iCount AndAlso m_arrStatus.Count > 0
            arrBuffer(iOffset + iRead) = m_arrStatus.Dequeue()
            iRead += 1
        Loop
        Return iRead
    End Function

    Public Sub ClosePort()
        If m_fs IsNot Nothing Then m_fs.Close()
        m_fs = Nothing
    End Sub
End Class

Public Class cUSB
    Inherits cPrinterStandIn
    Public Sub New(ByVal szAppPath As String, ByVal szPortName As String)
        MyBase.New(szAppPath, szPortName)
    End Sub
End Class

Public Class cLPT
    Inherits cPrinterStandIn
    Public Sub New(ByVal szAppPath As String, ByVal szPortName As String)
        MyBase.New(szAppPath, szPortName)
    End Sub
End Class

Public Class cOpos
    Inherits cPrinterStandIn
    Public Sub New(ByVal szAppPath As String, ByVal szPortName As String)
        MyBase.New(szAppPath, szPortName)
    End Sub
End Class

Public Class cWindowsPrinting
    Inherits cPrinterStandIn
    Public Sub New(ByVal szAppPath As String, ByVal szPortName As String)
        MyBase.New(szAppPath, szPortName)
    End Sub
End Class
