''' <summary>
''' Defines numbered enumerations only: cImages.eImageType numbers eleven image kinds from 0 to 10,
''' and cPrinters.eHandShake numbers the serial handshakes None, DSR and CTS.
''' </summary>
Public Class cImages
    Public Enum eImageType
        BootImage = 0
        KeyboardImage = 1
        Notes = 2
        TablePlan = 3
        ScreenSaver = 4
        RearDisplay = 5
        Logo = 6
        ReceiptImages = 7
        KioskImage = 8
        KioskScreenSaver = 9
        BiometricTemplates = 10
    End Enum
End Class

Public Class cPrinters
    Public Enum eHandShake
        None = 0
        DSR = 1
        CTS = 2
    End Enum
End Class
