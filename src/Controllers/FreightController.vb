Imports System
Imports System.Web.Http
Imports System.Web.Http.Description
Imports System.Collections.Generic
Imports mivoTo.nordebex.objects
Imports System.Web
Imports System.Net.Http

Namespace Controllers
    ''' <summary>
    ''' Each working action reads the UserName, Token and Mime headers and passes the first two to
    ''' TjekToken. Freight is called only when TjekToken returns exactly "OK". Any other result
    ''' string is sent back unchanged as the body of a 400 response.
    ''' </summary>
    Public Class FreightController
        Inherits ApiController

        ' GET: api/Freight
        Function GetValues() As IEnumerable(Of String)
            ' Without an id no lookup is made, and this fixed message is returned with the default
            ' 200 status.
            Return {"missing idnumber"}
        End Function


        ' GET: api/Freight/5
        Function GetValue(ByVal id As String)
            ' Headers are read from HttpContext.Current, and a header the client did not send
            ' comes back as Nothing. That Nothing is passed on to TjekToken as it is.
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")
            Dim mymime As String = HttpContext.Current.Request.Headers("Mime")

            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim replay As New nordebex.objects.FragtClass.PN()
                Dim fragt As New Freight()
                ' Mime picks the export format. Only the value "png" gives an image; a missing
                ' header, an empty value or anything else such as "pdf" falls through to PDF.
                If mymime = "png" Then
                    replay = fragt.Postnordreprint(id, Stimulsoft.Report.StiExportFormat.ImagePng)

                Else
                    replay = fragt.Postnordreprint(id, Stimulsoft.Report.StiExportFormat.Pdf)

                End If

                ' Success is reported as 202 Accepted and carries the PN object returned by the
                ' reprint.
                Return Me.Request.CreateResponse(Of nordebex.objects.FragtClass.PN)(Net.HttpStatusCode.Accepted, replay)
            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If

        End Function

        ' POST: api/Freight
        Public Function PostValue(<FromBody()> ByVal value As nordebex.objects.FragtClass.Request)
            Dim brugerid As String = HttpContext.Current.Request.Headers("UserName")
            Dim token As String = HttpContext.Current.Request.Headers("Token")
            Dim mymime As String = HttpContext.Current.Request.Headers("Mime")

            Dim token1 As New TokenHent()
            Dim tjek = token1.TjekToken(brugerid, token)
            If tjek = "OK" Then
                Dim fragt As New Freight()
                Dim replay As New nordebex.objects.FragtClass.PN

                ' The carrier is chosen by matching fragtfirma against "GLS" and "POSTNORD". The
                ' GLS path ignores the Mime header; only the POSTNORD path passes a format.
                If value.fragtfirma = "GLS" Then
                    replay = fragt.GLS(value)

                ElseIf value.fragtfirma = "POSTNORD" Then
                    If mymime = "png" Then
                        replay = fragt.Postnord(value, Stimulsoft.Report.StiExportFormat.ImagePng)

                    Else
                        replay = fragt.Postnord(value, Stimulsoft.Report.StiExportFormat.Pdf)

                    End If

                Else
                    ' An unknown carrier returns 400 before any label call is made. The Freight
                    ' and PN objects created above are simply dropped.
                    Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, "unknown fragtfirma")
                End If

                Return Me.Request.CreateResponse(Of nordebex.objects.FragtClass.PN)(Net.HttpStatusCode.Accepted, replay)
            Else
                Return Me.Request.CreateResponse(Of String)(Net.HttpStatusCode.BadRequest, tjek)
            End If

        End Function

        ' PUT: api/Freight/5
        Function PutValue(ByVal id As String, <FromBody()> ByVal value As nordebex.objects.Status.Class1)
            Return ""
        End Function

        ' DELETE: api/Freight/5
        Sub DeleteValue(ByVal id As Integer)
        End Sub
    End Class
End Namespace
