Imports System
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Collections.Generic
Imports mivoTo.nordebex.objects.Status
Imports System.Web
Imports System.Net.Http

Namespace Controllers
    ''' <summary>
    ''' Offer replies are read and posted through DATservice, behind the same UserName/Token check
    ''' used elsewhere. When the check fails, its message is returned with 400.
    ''' </summary>
    Public Class OfferreplyController
        Inherits ApiController

        ' GET: api/Offerreply
        Function GetValues()
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")

            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim system As New DATservice
                ' GET returns the whole list from nordebexOfferreply with 202. No filtering by the
                ' calling user happens in this action.
                Dim replay As List(Of Offerreply) = system.nordebexOfferreply
                Return Me.Request.CreateResponse(Of List(Of Offerreply))(Net.HttpStatusCode.Accepted, replay)
            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If
        End Function

        ' GET: api/Offerreply/5
        Function GetValue(ByVal id As Integer) As String
            Return "value"
        End Function

        ' POST: api/Offerreply
        Function PostValue(<FromBody()> ByVal value As Offerreply)
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")

            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim system As New DATservice
                ' The string DATOfferreply returns decides the status code. Numeric text such as
                ' "42" is returned with 202; anything else, for example an error message, is
                ' returned as the 400 body.
                Dim replay = system.DATOfferreply(value)
                ' IsNumeric also accepts text like " 12 " or "1.5", so those get 202 as well. An
                ' empty string or Nothing gives False and so leads to 400.
                If IsNumeric(replay) Then
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.Accepted, replay)

                Else
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, replay)

                End If
            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If


        End Function

        ' PUT: api/Offerreply/5
        Sub PutValue(ByVal id As Integer, <FromBody()> ByVal value As String)
        End Sub

        ' DELETE: api/Offerreply/5
        Sub DeleteValue(ByVal id As Integer)
        End Sub
    End Class
End Namespace
