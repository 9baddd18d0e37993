''' <summary>One line of a transaction, as cUDPSender.SendSales broadcasts it to the other tills.</summary>
Public Class cTransItem

    Public Enum eLineTypes
        Sale = 0
    End Enum

    Public LineType As eLineTypes
    Public PluNo As Long
    Public Description As String = String.Empty
    Public Qty As Double
    Public Value As Decimal

    ''' <summary>The line as LF-separated fields: line type, PLU, description, quantity, value.</summary>
    Public Function SalesString() As String
        Return String.Join(vbLf, New String() {CStr(CInt(LineType)), CStr(PluNo), Description, CStr(Qty), CStr(Value)})
    End Function

End Class
