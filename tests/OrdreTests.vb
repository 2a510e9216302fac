Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Orders come from two sources: ExternData rows joined to tbl_repairOrder, and LorvaNo pakkeliste
''' rows joined to the service order and the shop in CUSTTABLE. A partner fetches them through GET
''' api/ordre.
''' </summary>
Public Class OrdreTests
    <Fact>
    Public Sub OrderHandOutGivesBothSourcesOnce()
        Dim partner = Site.Login()
        Dim extern = Site.NewNumber(), lorva = Site.NewNumber()
        ' An order whose repair order is not there yet waits, and holds back no other order.
        Site.Sql("INSERT INTO ExternData (Ordrenummer, Vendernr, dato) VALUES (@p0, 'Extern', @p1)", Site.NewNumber(), #2026-12-01#)
        ' The remark and comma-separated accessories given here reappear in the handed-out order.
        Site.Sql("INSERT INTO ExternData (Ordrenummer, Vendernr, dato, Remark, Producent, Model, Nokiaprod, Tilbehør) VALUES (@p0, 'Extern', @p1, 'Dropped!', 'Nokia', 'N8', 'Phone', 'Charger, Case')", extern, #2026-12-01#)
        ' The repair order's fault text holds a comma and an exclamation mark, which the expected
        ' DefectDescription no longer has.
        Site.Sql("INSERT INTO tbl_repairOrder (Ordrenummer, aftalenr, Fejlbeskrivelse, ImeiInd, Forsikring, Selvrisiko, Policenr, Forsikringselskab, EjerNavn, BetalingsForm, Butik, Levertil, LeverTilAdresse, LeverTilPost, LeverTilBy, ButikEmail)
                  VALUES (@p0, 'lorvaNo', 'Screen, broken!', '351111', 1, '500', 'POL1', 'Tryg', 'Ole', 'G', 'Shop A', 'Ship B', 'Vej 2', '8000', 'Aarhus', 'shop@a.dk')", extern)
        ' The pakkeliste row is keyed by the bare number, while the shop's order number is "B"
        ' plus that number.
        Site.Sql("INSERT INTO tbl_LorvaNo_pakkeliste (Ordrenummer, ButikOrdreNummer, Levertil, dato) VALUES (@p0, @p1, 'Melteno Micro Services GmbH', @p2)", lorva, "B" & lorva, #2026-12-02#)
        ' FromScCode is "SC" plus the number, which is the OSSNUMBER of the CUSTTABLE row seeded
        ' next. That row supplies ShopInfo.
        Site.Sql("INSERT INTO LorvaNo_Serivceorder (CustomerOrderNumber, CustFaultDescription, OrderDate, PurchaseDate, ImeiNumber, ObjectName, BrandName, ModelCode, OrderType, INSURANCE_CASE_NO, Name, FromScCode)
                  VALUES (@p0, 'No power', @p1, @p2, '352222', 'Phone', 'Nokia', 'N9', 'Insurance', 'IC9', 'Eva', @p3)", lorva, #2026-12-02#, #2026-02-01#, "SC" & lorva)
        Site.Sql("INSERT INTO CUSTTABLE (OSSNUMBER, NAME, ADDRESS1, ZIPCITY, EMAIL) VALUES (@p0, 'Shop C', 'Gade 3', '2100 Kbh', 'c@c.dk')", "SC" & lorva)

        Dim answer = Site.Send("GET", "ordre", headers:=partner)
        Assert.Equal(HttpStatusCode.OK, answer.Status)
        ' The body is an array whose first element is a JSON string of the orders, so it is parsed
        ' twice.
        Dim orders = JArray.Parse(JArray.Parse(answer.Body)(0).ToString())
        ' Exactly two orders are expected, in this order. The seeded ExternData row without a
        ' repair order is not among them.
        Assert.Equal({extern, "B" & lorva}, orders.Select(Function(o) o("OrderInfo")("CustomerOrderNumber").ToString()))
        Dim first = orders(0)
        Assert.Equal("lorvaNo", first("HeaderInfo")("ProjectName").ToString())
        ' Commas and exclamation marks are expected to be stripped. The fault text and the remark
        ' are joined by CRLF.
        Assert.Equal("Screen broken" & vbCrLf & "Dropped", first("OrderInfo")("DefectDescription").ToString())
        ' The accessories are split on the comma with no trimming, so the second keeps its leading
        ' space.
        Assert.Equal({"Charger", " Case"}, first("ProdInfo")("Accessories").Select(Function(a) a("Type").ToString()))
        Assert.Equal("POL1", first("Insurance")("InsuranceNr").ToString())
        Assert.Equal("True", first("OwnerInfo")("Warranty").ToString())
        Assert.Equal(JTokenType.Null, first("OwnerInfo")("PurchaseDate").Type)
        Assert.Equal("Ship B", first("ShiptoInfo")("Name").ToString())
        Assert.Equal("shop@a.dk", first("ShiptoInfo")("EmailAddress").ToString())
        Dim second = orders(1)
        ' The order from the second source carries the fixed DebitorNumber D40505.
        Assert.Equal("D40505", second("HeaderInfo")("DebitorNumber").ToString())
        Assert.Equal("IC9", second("Insurance")("InsuranceNr").ToString())
        Assert.Equal("Nokia|N9|Phone", String.Join("|", {"Manufacturer", "ModelCode", "ObjectName"}.Select(Function(k) second("ProdInfo")(k).ToString())))
        Assert.Equal("Shop C", second("ShopInfo")("Name").ToString())
        ' ShopInfo.OrderNo is the bare number, while CustomerOrderNumber above is the "B"-prefixed
        ' one.
        Assert.Equal(lorva, second("ShopInfo")("OrderNo").ToString())

        ' A second fetch gives an array holding the string "[]". Each order is handed out once
        ' only.
        Assert.Equal("[""[]""]", Site.Send("GET", "ordre", headers:=partner).Body)
    End Sub

    ''' <summary>
    ''' Builds a complete order body. The Insurance fields are empty strings, and Warranty is "Y".
    ''' </summary>
    Private Function Order(number As String) As Object
        Return New With {.Request = New With {
            .HeaderInfo = New With {.DebitorNumber = "D1", .ProjectName = "nordebex"},
            .OrderInfo = New With {.CustomerOrderNumber = number, .OrderDate = #2026-12-01#, .DefectDescription = "No sound", .DefectCode = "A1"},
            .ProdInfo = New With {.ModelCode = "M1", .ObjectName = "Phone", .Manufacturer = "Nokia", .ImeiNumber = "351", .SerialNumber = "S1", .LockCode = "0000",
                                  .Accessories = {New With {.Type = "Charger"}, New With {.Type = "Case"}}},
            .Insurance = New With {.InsuranceNr = "", .Name = "", .EmailAddress = "", .PreApprovedAmount = "", .Deductible = ""},
            .OwnerInfo = New With {.Name = "Ole", .Address = "Vej 1", .PostalCode = "8000", .City = "Aarhus", .TelephoneNr = "12", .EmailAddress = "o@o.dk", .Warranty = "Y", .DeliveryMethod = "1"},
            .ShopInfo = New With {.OrderNo = "S9", .Name = "Shop", .Address = "Gade 1", .PostalCode = "2100", .City = "Kbh", .TelephoneNr = "34", .EmailAddress = "s@s.dk"},
            .ShipToInfo = New With {.Name = "Ole", .Address = "Vej 1", .PostalCode = "8000", .City = "Aarhus", .TelephoneNr = "12", .EmailAddress = "o@o.dk"},
            .GeneralInfo = "Handle with care"}}
    End Function

    <Fact>
    Public Sub OrderSubmissionStoresOrderAndGivesItsId()
        Dim partner = Site.Login()
        Dim number = Site.NewNumber()
        Dim answer = Site.Send("POST", "ordre", Order(number), partner)
        ' A stored order answers 201 Created, and its body is the id of the new tbl_oss_upload_ftp
        ' row.
        Assert.Equal(HttpStatusCode.Created, answer.Status)
        Dim id = JToken.Parse(answer.Body).ToString()
        ' The accessories are expected to be joined with "-", Warranty "Y" to be stored as True,
        ' and OSSKundenr to be OSS0097. The query matches the id and the customer order number
        ' together.
        Assert.Equal("Charger-Case|True|True|OSS0097", Site.Sql("SELECT Tilbehor || '|' || Garanti || '|' || Returslutkunde || '|' || OSSKundenr FROM tbl_oss_upload_ftp WHERE id = @p0 AND Kundeordrenr = @p1", id, number))
    End Sub

    <Fact>
    Public Sub OrderSubmissionRefusesKnownNumberAndMissingField()
        Dim partner = Site.Login()
        Dim number = Site.NewNumber()
        ' A DAT_service_ordre row with this number makes the post be refused with "is created".
        Site.Sql("INSERT INTO DAT_service_ordre (CustomerOrderNumber) VALUES (@p0)", number)
        Dim answer = Site.Send("POST", "ordre", Order(number), partner)
        Assert.Equal("is created", Site.Refusal(answer))

        Dim incomplete = JObject.FromObject(Order(Site.NewNumber()))
        ' Parent.Remove drops the whole GeneralInfo property, key included, not just its value.
        incomplete("Request")("GeneralInfo").Parent.Remove()
        answer = Site.Send("POST", "ordre", incomplete, partner)
        Assert.StartsWith("Error ", Site.Refusal(answer))
    End Sub

    <Fact>
    Public Sub TechnicianLookupListsUsersAboveLevelZero()
        ' A level-2 user is expected in the list, and a level-0 user is expected to be left out.
        Site.Sql("INSERT INTO Bruger (Initialer, Navn, Niveau) VALUES ('ZZB', 'Bo', 2), ('ZZA', 'Al', 0)")
        ' teknikeropslag is called in process with the database's connection string, and it
        ' returns JSON text.
        Dim technicians = JArray.Parse(New mivoTo.opstartserviceordre().teknikeropslag(Site.Database))
        Assert.Contains(technicians, Function(t) t("Initialer").ToString() = "ZZB" AndAlso t("Navn").ToString() = "Bo")
        Assert.DoesNotContain(technicians, Function(t) t("Initialer").ToString() = "ZZA")
    End Sub
End Class
