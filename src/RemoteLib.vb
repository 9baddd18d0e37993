' Answers remote callers with this terminal's description and raises LibCalled on each call so the
' hosting code can log or show it. Inheriting MarshalByRefObject lets remote callers reach the
' object through a proxy, so the event is raised where the object lives.
Option Strict On
Option Explicit On

Imports EposDatabase

Public Class RemoteLib
  Inherits MarshalByRefObject

  Public Event LibCalled(ByVal sender As Object, ByVal e As RemoteLibEventArgs)

  Public Function HelloWorld() As String
    RaiseEvent LibCalled(Me, New RemoteLibEventArgs("Call HelloWorld "))

    ' When the global terminal record is not set, the reply is the literal text "Nothing" rather
    ' than a null string.
    If gblThisEcr IsNot Nothing Then
      HelloWorld = gblThisEcr.FormattedDescriptionWithIP
    Else
      HelloWorld = "Nothing"
    End If

  End Function

  Public Sub HelloWorldMethod()
    Dim szMessage As String
    If gblThisEcr IsNot Nothing Then
      szMessage = gblThisEcr.FormattedDescriptionWithIP
    Else
      szMessage = "Call HelloWorldMethod "
    End If

    RaiseEvent LibCalled(Me, New RemoteLibEventArgs(szMessage & " "))


  End Sub

  Public Class RemoteLibEventArgs
    Inherits EventArgs
    Private m_szMessage As String

    '=====================================================================
    Public ReadOnly Property Message() As String
      '=====================================================================
      Get
        ' Gives an empty string instead of Nothing when constructed with Nothing.
        If m_szMessage Is Nothing Then
          Message = String.Empty
        Else
          Message = m_szMessage
        End If
      End Get
    End Property

    '=====================================================================
    Public Sub New(ByVal Message As String)
      '=====================================================================
      m_szMessage = Message
    End Sub
  End Class

End Class
