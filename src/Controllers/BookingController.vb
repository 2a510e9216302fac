Imports System.Web.Http
Imports mivoTo.nordebex.objects

Namespace Controllers
    ''' <summary>
    ''' Web API controller reached as api/Booking through the default route. Only the POST action
    ''' does any work; the other actions return fixed strings or nothing.
    ''' </summary>
    Public Class BookingController
        Inherits ApiController

        ' GET: api/Booking
        Function GetValues(<FromBody()> ByVal value As Booking.Request) As String
            Return ""
        End Function

        ' GET: api/Booking/5
        Function GetValue(ByVal id As Integer) As String
            Return "value"
        End Function

        ' POST: api/Booking
        Function PostValue(<FromBody()> ByVal value As Booking.Request) As String
            Dim system As New nordebex.objects.Bookingsystem()

            ' The posted request goes to a new Bookingsystem instance, and its string result
            ' becomes the response body. No UserName/Token header check is made before this call.
            Return system.Bookingslot(value)
        End Function

        ' PUT: api/Booking/5
        Sub PutValue(ByVal id As Integer, <FromBody()> ByVal value As String)
        End Sub

        ' DELETE: api/Booking/5
        Sub DeleteValue(ByVal id As Integer)
        End Sub
    End Class
End Namespace
