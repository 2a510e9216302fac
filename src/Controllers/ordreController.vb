Imports System
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Collections.Generic
Imports mivoTo.nordebex.objects
Imports System.Web
Imports mivoTo.nordebex.objects.ordreopret
Imports System.Net.Http
Imports Newtonsoft.Json


Namespace Controllers
    ''' <summary>
    ''' Orders are listed and created through DATservice, after the UserName/Token header check. The
    ''' PUT, DELETE and id-based GET actions do nothing.
    ''' </summary>
    Public Class ordreController
        Inherits ApiController

        ' GET: api/ordre
        Function GetValues()
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")

            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim system As New DATservice
                Dim replay As List(Of ordreopret.Request) = system.GetOrder()

                ' The list is serialized to JSON here and placed in a one-element string array,
                ' which the formatter serializes again. Clients therefore receive something like
                ' ["[{...}]"], with the orders as a JSON string inside an array.
                Return {JsonConvert.SerializeObject(replay)}

            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If

        End Function

        ' GET: api/ordre/5
        Function GetValue(ByVal id As Integer, <FromBody()> ByVal value As String) As String
            Return ""
        End Function

        ' POST: api/ordre
        Public Function PostValue(<FromBody()> ByVal value As nordebex.objects.ordre.Class1)
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")
            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim system As New DATservice
                Dim replay = system.PostOrdre(value)

                ' A numeric result from PostOrdre is returned with 201 Created, while Offerreply
                ' uses 202. Any non-numeric text is returned as the 400 body.
                If IsNumeric(replay) Then
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.Created, replay)
                Else
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, replay)

                End If

            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If


        End Function

        ' PUT: api/ordre/5
        Sub PutValue(ByVal id As String, <FromBody()> ByVal value As String)
        End Sub

        ' DELETE: api/ordre/5
        Sub DeleteValue(ByVal id As Integer)
        End Sub
    End Class
End Namespace
