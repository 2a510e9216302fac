Imports System
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Collections.Generic
Imports mivoTo.nordebex.objects
Imports System.Web
Imports System.Net.Http


Namespace Controllers
    ''' <summary>
    ''' A status keyed by id is read and updated through DATservice behind the header check. POST
    ''' and DELETE have empty bodies.
    ''' </summary>
    Public Class statusController
        Inherits ApiController

        ' GET: api/status
        Function GetValues() As IEnumerable(Of String)
            Return {"missing idnumber"}
        End Function


        ' GET: api/status/5
        Function GetValue(ByVal id As Integer, <FromBody()> ByVal value As String)
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")
            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim system As New DATservice
                ' The integer id from the route goes straight to nordebexStatus. Its string is
                ' returned with 202 whatever it contains.
                Dim replay As String = system.nordebexStatus(id)
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.Accepted, replay)
            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If

        End Function

        ' POST: api/status
        Sub PostValue(<FromBody()> ByVal value As String)
        End Sub

        ' PUT: api/status/5
        Function PutValue(ByVal id As String, <FromBody()> ByVal value As nordebex.objects.Status.Class1)
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")
            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim system As New DATservice
                ' PUT takes the id as a string, while GET takes an integer. DATStatus must return
                ' exactly "OK" for a 202 response; any other text becomes the 400 body.
                Dim replay As String = system.DATStatus(id, value)
                If replay = "OK" Then
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.Accepted, replay)

                Else
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, replay)

                End If
            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If


        End Function

        ' DELETE: api/status/5
        Sub DeleteValue(ByVal id As Integer)
        End Sub
    End Class
End Namespace
