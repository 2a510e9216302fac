Namespace nordebex.objects
Public Class Bookingsystem
    Public Function Bookingslot(ByVal value As Booking.Request) As String

        Dim Fradato As Date = value.Fradato
        Dim tildato As Date = value.tildato
        Dim Afdeling As Integer = value.Afdeling

        Return ""


    End Function

End Class
End Namespace
