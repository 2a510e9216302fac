Namespace nordebex.objects
Public Class Bookingsystem
    ''' <summary>
    ''' Returns the grouped booking counts for one Afdeling as a JSON string of Booking.Class1, and
    ''' both Fradato and tildato are included in the range.
    ''' </summary>
    Public Function Bookingslot(ByVal value As Booking.Request) As String

        Dim Fradato As Date = value.Fradato
        Dim tildato As Date = value.tildato
        Dim Afdeling As Integer = value.Afdeling
        Dim replay As New Booking.Class1
        ' One Respons for each date and time with bookings in the department, antal being their number.
        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim ds As New DataSet
            con.Open()
            Dim cmd As New SqlCommand("SELECT dato, tid, COUNT(*) AS antal FROM Booking WHERE Afdeling = @Afdeling AND dato >= @Fradato AND dato <= @tildato GROUP BY dato, tid ORDER BY dato, tid", con)
            cmd.Parameters.AddWithValue("Afdeling", Afdeling)
            cmd.Parameters.AddWithValue("Fradato", Fradato)
            cmd.Parameters.AddWithValue("tildato", tildato)
            Dim da As New SqlDataAdapter(cmd)
            da.Fill(ds, "Booking")
            ' row is typed Object, so Item and the assignments into the Date and Integer
            ' properties are resolved late at run time. When no rows come back, Respons stays
            ' empty.
            For Each row In ds.Tables(0).Rows
                replay.Respons.Add(New Booking.Respons With {.dato = row.Item("dato"), .tid = row.Item("tid"), .antal = row.Item("antal")})
            Next
        End Using
        ' Serialization happens after the connection is disposed, and Respons keeps the query's
        ' dato, tid order.
        Return JsonConvert.SerializeObject(replay)


    End Function

End Class
End Namespace
