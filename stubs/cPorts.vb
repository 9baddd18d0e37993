' Stand-ins for the printer ports that a till owns and cannot be had here: USB, LPT, OPOS and Windows
' printers (devices). Written in full by the printing issue.
Public Class cUSB
    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Throw New NotImplementedException("Ports: cUSB")
        End Get
    End Property
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Throw New NotImplementedException("Ports: cUSB")
        End Get
    End Property
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Throw New NotImplementedException("Ports: cUSB")
        End Get
    End Property
    Public ReadOnly Property PortName() As String
        Get
            Throw New NotImplementedException("Ports: cUSB")
        End Get
    End Property
    Public Sub ClosePort()
        Throw New NotImplementedException("Ports: cUSB")
    End Sub
    Public Function Read(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Integer
        Throw New NotImplementedException("Ports: cUSB")
    End Function
    Public Function Write(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Boolean
        Throw New NotImplementedException("Ports: cUSB")
    End Function
End Class

Public Class cLPT
    Public ReadOnly Property CTSHolding() As Boolean
        Get
            Throw New NotImplementedException("Ports: cLPT")
        End Get
    End Property
    Public ReadOnly Property DsrHolding() As Boolean
        Get
            Throw New NotImplementedException("Ports: cLPT")
        End Get
    End Property
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Throw New NotImplementedException("Ports: cLPT")
        End Get
    End Property
    Public ReadOnly Property PortName() As String
        Get
            Throw New NotImplementedException("Ports: cLPT")
        End Get
    End Property
    Public Sub ClosePort()
        Throw New NotImplementedException("Ports: cLPT")
    End Sub
    Public Function Read(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer) As Integer
        Throw New NotImplementedException("Ports: cLPT")
    End Function
    Public Sub Write(ByVal arrBuffer() As Byte, ByVal iOffset As Integer, ByVal iCount As Integer)
        Throw New NotImplementedException("Ports: cLPT")
    End Sub
End Class

Public Class cOpos
    Public ReadOnly Property ISOpen() As Boolean
        Get
            Throw New NotImplementedException("Ports: cOpos")
        End Get
    End Property
    Public ReadOnly Property PortName() As String
        Get
            Throw New NotImplementedException("Ports: cOpos")
        End Get
    End Property
    Public Sub ClosePort()
        Throw New NotImplementedException("Ports: cOpos")
    End Sub
End Class

Public Class cWindowsPrinting
    Public ReadOnly Property ISOpen() As Boolean
        Get
            Throw New NotImplementedException("Ports: cWindowsPrinting")
        End Get
    End Property
    Public ReadOnly Property PortName() As String
        Get
            Throw New NotImplementedException("Ports: cWindowsPrinting")
        End Get
    End Property
    Public Sub ClosePort()
        Throw New NotImplementedException("Ports: cWindowsPrinting")
    End Sub
End Class
