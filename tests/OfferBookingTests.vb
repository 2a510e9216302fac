Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Offer replies are posted and read back by a logged-in partner. Booking slots are fetched from
''' api/Booking without any login headers.
''' </summary>
Public Class OfferBookingTests
    <Fact>
    Public Sub OfferRepliesAreStoredAndReadBack()
        Dim partner = Site.Login()
        ' A comment unique to this run lets the read-back filter out replies left by other tests.
        Dim comment = "reply " & Site.NewNumber()
        Dim first = Site.Send("POST", "Offerreply", New With {.Offerreply = "Yes", .Price = "450", .DateTime = #2026-12-05 10:30:00#, .Comment = comment}, partner)
        Assert.Equal(HttpStatusCode.Accepted, first.Status)
        Dim second = Site.Send("POST", "Offerreply", New With {.Offerreply = "No", .Price = "0", .DateTime = #2026-12-06#, .Comment = comment}, partner)
        ' Each post answers with a number, and the second must exceed the first: numbers grow in
        ' posting order.
        Assert.True(CLng(JToken.Parse(second.Body)) > CLng(JToken.Parse(first.Body)))

        Dim answer = Site.Send("GET", "Offerreply", headers:=partner)
        Assert.Equal(HttpStatusCode.Accepted, answer.Status)
        Dim replies = JArray.Parse(answer.Body).Where(Function(r) r("Comment").ToString() = comment).ToList()
        ' Both replies come back in the order they were posted.
        Assert.Equal({"Yes", "No"}, replies.Select(Function(r) r("Offerreply").ToString()))
        Assert.Equal(#2026-12-05 10:30:00#, CDate(replies(0)("DateTime")))
        Assert.Equal("450", replies(0)("Price").ToString())
    End Sub

    <Fact>
    Public Sub OfferReplyWithFieldLeftOutIsRefused()
        ' DateTime and Comment are left out, which must give 400 with text beginning "Error ".
        Dim answer = Site.Send("POST", "Offerreply", New With {.Offerreply = "Yes", .Price = "450"}, Site.Login())
        Assert.StartsWith("Error ", Site.Refusal(answer))
    End Sub

    <Fact>
    Public Sub BookingSlotsCountDepartmentsBookingsWithinDates()
        ' Of the six rows, only department 7 between 10 and 11 December counts. The department-8
        ' row and the 20 December row fall outside.
        Site.Sql("INSERT INTO Booking (Afdeling, dato, tid) VALUES (7, @p0, @p1), (7, @p0, @p1), (7, @p0, @p2), (7, @p3, @p4), (8, @p0, @p1), (7, @p5, @p6)",
                 #2026-12-10#, #2026-12-10 09:00:00#, #2026-12-10 10:00:00#, #2026-12-11#, #2026-12-11 09:00:00#, #2026-12-20#, #2026-12-20 09:00:00#)
        Dim answer = Site.Send("POST", "Booking", New With {.Fradato = #2026-12-10#, .tildato = #2026-12-11#, .Afdeling = 7})
        Assert.Equal(HttpStatusCode.OK, answer.Status)
        ' This action answers 200, not 202. Its body is a JSON string holding JSON, hence Inner.
        Dim slots = Site.Inner(answer.Body)("Respons")
        Assert.Equal({#2026-12-10 09:00:00#, #2026-12-10 10:00:00#, #2026-12-11 09:00:00#}, slots.Select(Function(s) CDate(s("tid"))))
        Assert.Equal({#2026-12-10#, #2026-12-10#, #2026-12-11#}, slots.Select(Function(s) CDate(s("dato"))))
        ' Two rows share 10 December 09:00, so the counts per date and time are 2, 1, 1, ordered
        ' by time.
        Assert.Equal({2, 1, 1}, slots.Select(Function(s) CInt(s("antal"))))
    End Sub
End Class
