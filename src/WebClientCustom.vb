Imports System.Net
Public Class WebClientCustom
    Inherits WebClient

    Private timeout As Integer
    Sub New(timeout As Integer)
        Me.timeout = timeout
    End Sub

    ''' <summary>
    ''' Applies the constructor's timeout, in milliseconds, to every request this client creates.
    ''' </summary>
    Protected Overrides Function GetWebRequest(address As Uri) As WebRequest
        Dim w As WebRequest = MyBase.GetWebRequest(address)
        w.Timeout = timeout
        Return w
    End Function
End Class
