Namespace nordebex.objects
Public Class Booking
    Public Class Class1

        ''' <summary>
        ''' Created empty, so Bookingslot can Add rows at once, and a range with no bookings still
        ''' serializes as an empty list.
        ''' </summary>
        Public Property Respons As List(Of Respons) = New List(Of Respons)()

    End Class
    Public Class Request
        Public Property Fradato As Date
        Public Property tildato As Date
        Public Property Afdeling As Integer

    End Class
    Public Class Respons

        Public Property dato As Date
        Public Property tid As Date
        Public Property antal As Integer

    End Class
End Class
End Namespace
