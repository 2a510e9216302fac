Imports System
Imports System.Web.Http
Imports System.Web.Http.Description
Imports mivoTo.nordebex.objects.Token
Imports System.Net.Http

Namespace Controllers
    ''' <summary>
    ''' Tokens are issued here through TokenHent. POST is the only working action, and it needs no
    ''' UserName/Token headers, since it is where a token is obtained.
    ''' </summary>
    Public Class TokenController
        Inherits ApiController

        ' GET: api/Token
        Function GetValues(<FromBody()> ByVal value As nordebex.objects.Token.Request) As String
            Return ""

        End Function

        ' GET: api/Token/5
        Function GetValue(ByVal id As Integer) As String
            Return "value"
        End Function

        ' POST: api/Token
        Function PostValue(<FromBody()> ByVal value As nordebex.objects.Token.Class1)
            Dim system As New TokenHent()
            ' Tokennr signals a failed login by returning Nothing. Any other replay object is sent
            ' with 202. The fixed 400 message does not say which credential was wrong.
            Dim replay As nordebex.objects.Token.replay = system.Tokennr(value)
            If replay Is Nothing Then
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, "Username or Password wrong")
            Else
                Return Me.Request.CreateResponse(Of nordebex.objects.Token.replay)(Net.HttpStatusCode.Accepted, replay)

            End If

        End Function

        ' PUT: api/Token/5
        Sub PutValue(ByVal id As Integer, <FromBody()> ByVal value As String)
        End Sub

        ' DELETE: api/Token/5
        Sub DeleteValue(ByVal id As Integer)
        End Sub
    End Class
End Namespace
