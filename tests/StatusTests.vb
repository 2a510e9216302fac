Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Status lookups read seeded repair data through GET api/status/{id}. Status updates are written
''' through PUT and checked in the status, parts and event tables.
''' </summary>
Public Class StatusTests
    ' An order handed in under customer number id, with one status row of the given Status.
    Private Function SeedOrder(status As Integer) As String
        Dim id = Site.NewNumber(), order = "R" & id
        ' tbl_oss_upload_ftp links the customer number to the internal order "R"+id. Lookups use
        ' the customer number, and every other table uses the internal order.
        Site.Sql("INSERT INTO tbl_oss_upload_ftp (Kundeordrenr, OSSKundenr, Ordrenummer) VALUES (@p0, 'OSS0097', @p1)", id, order)
        ' The first status row is always 1 and the second takes the given Status. Their UrlsStatus
        ' values 100 and 110 are what the reply shows as StatusNo.
        Site.Sql("INSERT INTO tbl_repairOrder_status (Ordrenummer, Status, UrlsStatus, beskrivelse, status_date) VALUES (@p0, 1, '100', 'Received', '2026-12-01'), (@p0, @p1, '110', 'Offer sent', '2026-12-02')", order, status)
        Site.Sql("INSERT INTO tbl_repairOrder (Ordrenummer, Udførtarb, PakkenrUd, ImeiUd, Betalesaf, Totalpris) VALUES (@p0, 'New display', 'P77', '351111', 'Kunde', 450.5)", order)
        ' Two offer rows exist, and the lookup is expected to show "Display", the later one.
        Site.Sql("INSERT INTO Tilbud (OrderNr, Tilbudtekst) VALUES (@p0, 'Old offer'), (@p0, 'Display')", order)
        ' Each image Guid comes back as a link with a fixed base prefix.
        Site.Sql("INSERT INTO Skadebilleder (Ordrenr, Guid) VALUES (@p0, 'g1'), (@p0, 'g2')", order)
        Site.Sql("INSERT INTO Tbl_repairorder_lineparts (Ordrenummer, varenummer, varetekst, antal, Garanti) VALUES (@p0, 'LCD1', 'Display', '1', 'False')", order)
        Return id
    End Function

    <Fact>
    Public Sub StatusLookupGivesHistoryOfferImagesAndParts()
        Dim partner = Site.Login()
        ' With Status 10, the offer, its price and its images are expected in the reply.
        Dim id = SeedOrder(10)
        Dim answer = Site.Send("GET", "status/" & id, headers:=partner)
        Assert.Equal(HttpStatusCode.Accepted, answer.Status)
        Dim reply = Site.Inner(answer.Body)
        Assert.Equal({"100", "110"}, reply("Status").Select(Function(s) s("StatusNo").ToString()))
        Assert.Equal(id, reply("Status")(0)("YourOrderNo").ToString())
        Assert.Equal("New display", reply("Statusinfo")("WorkDescription").ToString())
        Assert.Equal("P77", reply("Statusinfo")("ParcelNo").ToString())
        Assert.Equal("Display", reply("Offer")("OfferDescription").ToString())
        Assert.Equal("Kunde", reply("Offer")("PayBy").ToString())
        ' Totalpris 450.5 is expected as the offer Price.
        Assert.Equal(450.5D, CDec(reply("Offer")("Price")))
        Assert.Equal({"https://billeder.example/g1", "https://billeder.example/g2"}, reply("Offer")("ImageLink").Select(Function(s) s.ToString()))
        Assert.Equal("LCD1", reply("UsedParts")(0)("partNo").ToString())
    End Sub

    <Fact>
    Public Sub StatusLookupShowsOfferOnlyAfterStatusTenAndUnknownIsEmpty()
        Dim partner = Site.Login()
        ' With Status 5 and no Totalpris, the offer description is null and no image links appear,
        ' though both image rows exist. Both status rows are still listed.
        Dim id = SeedOrder(5)
        Site.Sql("UPDATE tbl_repairOrder SET Totalpris = NULL WHERE Ordrenummer = @p0", "R" & id)
        Dim reply = Site.Inner(Site.Send("GET", "status/" & id, headers:=partner).Body)
        Assert.Equal(2, reply("Status").Count())
        Assert.Equal(JTokenType.Null, reply("Offer")("OfferDescription").Type)
        Assert.Empty(reply("Offer")("ImageLink"))
        ' An unknown customer number gives an empty object, not a 400.
        Assert.Equal("{}", JToken.Parse(Site.Send("GET", "status/1", headers:=partner).Body).ToString())
        Assert.Equal("[""missing idnumber""]", Site.Send("GET", "status", headers:=partner).Body)
    End Sub

    Private Function Update(ParamArray statuses As Object()) As Object
        Return New With {.Request = New With {
            .Status = statuses,
            .Statusinfo = New With {.WorkDescCode = "W1", .WorkDescription = "Swapped display", .ParcelNo = "P9", .OrderResult = "Repaired", .NewIMEI = "352222"},
            .Offer = New With {.Price = "300", .PayBy = "Kunde", .OfferDescription = "Display", .ImageLink = {"a", "b"}},
            .UsedParts = {New With {.partNo = "LCD1", .partDescription = "Display", .partQty = "1", .Warranty = "N"},
                          New With {.partNo = "BAT1", .partDescription = "Battery", .partQty = "1", .Warranty = "Y"}}}}
    End Function

    <Fact>
    Public Sub StatusUpdateStoresEachStatusWithItsPartsAndEvent()
        Dim partner = Site.Login()
        Dim id = Site.NewNumber()
        ' The PUT target must be an ExternData order. Without one, as for status/1 in the next
        ' test, the answer is "order not found".
        Site.Sql("INSERT INTO ExternData (Ordrenummer, Vendernr, EdiHentet) VALUES (@p0, 'Extern', 'true')", id)
        Dim answer = Site.Send("PUT", "status/" & id, Update(New With {.StatusNo = "20", .StatusDate = "2026-12-03", .StatusDescription = "Repaired", .YourOrderNo = "Y1"},
                                                              New With {.StatusNo = "30", .StatusDate = "2026-12-04", .StatusDescription = "Shipped", .YourOrderNo = "Y1"}), partner)
        Assert.Equal(HttpStatusCode.Accepted, answer.Status)
        Assert.Equal("OK", JToken.Parse(answer.Body).ToString())
        ' One status row per StatusNo, 2 in all. Each image link is stored followed by two spaces,
        ' so "a","b" becomes "a  b  ".
        Assert.Equal(2L, Site.Sql("SELECT COUNT(*) FROM DAT_service_Status WHERE Ordrenummer = @p0 AND ImageLink = 'a  b  ' AND WorkDescription = 'Swapped display'", id))
        ' Two parts on each of two statuses give 4 part rows, so the parts are stored again for
        ' every status.
        Assert.Equal(4L, Site.Sql("SELECT COUNT(*) FROM DAT_service_Status_parts p JOIN DAT_service_Status s ON s.id = p.Statusid WHERE s.Ordrenummer = @p0", id))
        ' One ExternStatus event per StatusNo. The subquery sorts them, so group_concat's order is
        ' fixed.
        Assert.Equal("20,30", Site.Sql("SELECT group_concat(EventType) FROM (SELECT EventType FROM ExternStatus WHERE Ordrenummer = @p0 ORDER BY EventType)", id))
    End Sub

    <Fact>
    Public Sub StatusUpdateRefusesUnknownOrderAndMissingField()
        Dim partner = Site.Login()
        Dim answer = Site.Send("PUT", "status/1", Update(), partner)
        Assert.Equal("order not found", Site.Refusal(answer))

        Dim id = Site.NewNumber()
        Site.Sql("INSERT INTO ExternData (Ordrenummer, Vendernr, EdiHentet) VALUES (@p0, 'Extern', 'true')", id)
        ' StatusDate is left out, which must give 400 with text beginning "Error ".
        answer = Site.Send("PUT", "status/" & id, Update(New With {.StatusNo = "20", .StatusDescription = "Repaired", .YourOrderNo = "Y1"}), partner)
        Assert.StartsWith("Error ", Site.Refusal(answer))
    End Sub
End Class
