Imports System.Net
Imports System.Text
Imports System.Threading
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Each test logs in a fresh partner and books through api/Freight. It then checks the reply's pnnr
''' and base64 label against the PakkeNummer row the site stored for that number.
''' </summary>
Public Class FreightTests
    ''' <summary>
    ''' Every call draws a new random ordrenr, so bookings from different tests do not meet on one
    ''' order. The department defaults to empty text, which still sends the key; a test that wants
    ''' it absent removes it from the JSON.
    ''' </summary>
    Private Function Booking(carrier As String, erhverv As String, Optional afdeling As String = "") As Object
        Return New With {.fragtfirma = carrier, .erhverv = erhverv, .omdeling = "True", .Modtager = "Hans Hansen", .ModtagerStreet = "Gade 2",
            .ModtagerZip = "2100", .ModtagerCity = "Kbh", .ModtagerEmail = "h@h.dk", .ModtagerMobil = "12345678", .Afsender = "Ole", .AfsenderStreet = "Vej 1",
            .AfsenderZip = "8000", .AfsenderCity = "Aarhus", .AfsenderEmail = "o@o.dk", .AfsenderMobil = "87654321", .kundenr = "K1", .Afdeling = afdeling,
            .Tekniker = "TK", .akuttype = "N", .ordrenr = Site.NewNumber()}
    End Function

    ''' <summary>
    ''' Labels are decoded as code page 1252, the encoding the report stub writes PDFs in. PDF text
    ''' operands sit inside parentheses, so assertions search for "(text)" in the decoded string.
    ''' </summary>
    Private Function Label(reply As JObject) As String
        Return Encoding.GetEncoding(1252).GetString(Convert.FromBase64String(reply("label").ToString()))
    End Function

    <Fact>
    Public Sub GlsBookingFromBackEndStoresParcelAndGivesLabel()
        Dim partner = Site.Login()
        Site.Sql("INSERT INTO GLS_Login (GLSType, UserName, Password, Customerid, Contactid) VALUES ('LorvaNo', 'u', 'p', 'c', 'k')")
        Site.Sql("INSERT INTO Afdeling (AfdelingsKode, AfdelingsNavn, AfdelingsAdresse, Afdelingspost, AfdelingsBy) VALUES ('A7', 'Aarhus', 'Vej 7', '8000', 'Aarhus')")
        ' The department code A7 in the booking matches the Afdeling row seeded just before. A
        ' successful booking answers 202 Accepted, not 200.
        Dim answer = Site.Send("POST", "Freight", Booking("GLS", "Pakke", "A7"), partner)
        Assert.Equal(HttpStatusCode.Accepted, answer.Status)
        Dim reply = JObject.Parse(answer.Body)
        Assert.StartsWith("%PDF", Label(reply))
        Assert.Contains("(Hans Hansen)", Label(reply))
        ' Columns are joined with || so that one scalar query checks three values. The sender's
        ' name is expected in Sendt_fra and the sender's mobile in SMSnr.
        Assert.Equal("A7|Ole|87654321", Site.Sql("SELECT Afding || '|' || Sendt_fra || '|' || SMSnr FROM PakkeNummer WHERE pakkenr = @p0", reply("pnnr").ToString()))
    End Sub

    <Fact>
    Public Sub GlsReturnPickUpStoresParcel()
        Dim partner = Site.Login()
        Site.Sql("INSERT INTO GLS_Login (GLSType, UserName, Password, Customerid, Contactid) VALUES ('LorvaNo', 'u', 'p', 'c', 'k')")
        Dim reply = JObject.Parse(Site.Send("POST", "Freight", Booking("GLS", "Return Pick Up"), partner).Body)
        ' The erhverv value "Return Pick Up" is expected to be stored unchanged as Post_type.
        Assert.Equal("Return Pick Up", Site.Sql("SELECT Post_type FROM PakkeNummer WHERE pakkenr = @p0", reply("pnnr").ToString()))
    End Sub

    <Fact>
    Public Sub PostNordBookingGivesSsccNumberAndPdfOrPngLabel()
        Dim partner = Site.Login()
        Dim reply = JObject.Parse(Site.Send("POST", "Freight", Booking("POSTNORD", "MyPack Collect"), partner).Body)
        Dim number = reply("pnnr").ToString()
        ' The number is checked by shape only: the fixed 15-digit prefix plus five digits, 20
        ' digits in all.
        Assert.Matches("^000571223900000\d{5}$", number)
        ' Characters at indices 2 to 18 (17 digits) go through the site's own check-digit routine,
        ' and the result must equal the last character. The final digit is therefore a check over
        ' the 17 before it, skipping the leading two.
        Assert.Equal(CStr(New mivoTo.Freight().SSCC_CheckCiffer(number.Substring(2, 17))), number.Substring(19))
        Assert.StartsWith("%PDF", Label(reply))
        Assert.Contains("(" & number & ")", Label(reply))
        ' Although the booking asked for MyPack Collect, the row is expected to hold MyPack Home,
        ' with SMS type EM and the receiver's e-mail in SMSnr.
        Assert.Equal("MyPack Home|EM|h@h.dk", Site.Sql("SELECT Post_type || '|' || SMS || '|' || SMSnr FROM PakkeNummer WHERE pakkenr = @p0", number))

        ' A Mime header of png on the same partner's headers switches the label format. The first
        ' four bytes checked below are the PNG file signature.
        partner.Add("Mime", "png")
        Dim png = Convert.FromBase64String(JObject.Parse(Site.Send("POST", "Freight", Booking("POSTNORD", "Pakke"), partner).Body)("label").ToString())
        Assert.Equal({&H89, &H50, &H4E, &H47}, png.Take(4).Select(Function(b) CInt(b)))
    End Sub

    <Fact>
    Public Sub PostNordReturnPickUpGivesNumberWithoutLabel()
        Dim partner = Site.Login()
        ' Tekniker, Afdeling and ModtagerEmail are removed from the JSON altogether rather than
        ' blanked. The query below then expects NULL in tek, Afding and Email.
        Dim request = JObject.FromObject(Booking("POSTNORD", "Return Pick Up"))
        request.Remove("Tekniker")
        request.Remove("Afdeling")
        request.Remove("ModtagerEmail")
        Dim reply = JObject.Parse(Site.Send("POST", "Freight", request, partner).Body)
        ' A return pickup is answered with a number and a label that is JSON null. Without an
        ' e-mail, its SMS type is expected to be ZMS.
        Assert.Equal(JTokenType.Null, reply("label").Type)
        Assert.Equal("Return Pick Up|ZMS", Site.Sql("SELECT Post_type || '|' || SMS FROM PakkeNummer WHERE pakkenr = @p0 AND tek IS NULL AND Afding IS NULL AND Email IS NULL", reply("pnnr").ToString()))
    End Sub

    <Fact>
    Public Sub PostNordBookingsMadeAtOnceGetNumbersOfTheirOwn()
        Dim partner = Site.Login()
        Dim requests = {Booking("POSTNORD", "Return Pick Up"), Booking("POSTNORD", "Return Pick Up")}
        Dim answers As Task(Of String)()
        ' While the test holds the database's write lock, both bookings get as far as their first write.
        Using con As New SqliteConnection(Site.Database), hold As New SqliteCommand("BEGIN IMMEDIATE", con)
            con.Open()
            hold.ExecuteNonQuery()
            ' Both requests start while the lock is held. The 2-second sleep lets each reach its
            ' first write and block there, and End Using then releases the lock so that their
            ' number allocations run side by side.
            answers = requests.Select(Function(r) Task.Run(Function() Site.Send("POST", "Freight", r, partner).Body)).ToArray()
            Thread.Sleep(2000)
        End Using
        ' Reading .Result waits for both replies. Two distinct pnnr values mean that neither
        ' booking reused the other's number.
        Assert.Equal(2, answers.Select(Function(a) JObject.Parse(a.Result)("pnnr").ToString()).Distinct().Count())
    End Sub

    <Fact>
    Public Sub LabelReprintRendersStoredParcelAgain()
        Dim partner = Site.Login()
        Dim number = JObject.Parse(Site.Send("POST", "Freight", Booking("POSTNORD", "MyPack Collect"), partner).Body)("pnnr").ToString()
        ' GET Freight/{number} rebuilds the label from the stored row. It answers 202, like the
        ' booking itself.
        Dim answer = Site.Send("GET", "Freight/" & number, headers:=partner)
        Assert.Equal(HttpStatusCode.Accepted, answer.Status)
        Dim label = Me.Label(JObject.Parse(answer.Body))
        Assert.Contains("(" & number & ")", label)
        Assert.Contains("(PostNord MyPack Home)", label)
        Assert.Contains("(Service 63  Z 17)", label)
        ' Without a number, the answer is a JSON array holding the text "missing idnumber".
        Assert.Equal("[""missing idnumber""]", Site.Send("GET", "Freight", headers:=partner).Body)
    End Sub

    <Fact>
    Public Sub SsccCheckDigitTopsWeightedSumUpToTen()
        Dim freight As New mivoTo.Freight()
        ' The expected digits fit weights 3 and 1 alternating from the first digit. Here
        ' 0·3+5·1+7·3+1·1+2·3+2·1+3·3+9·1+…+1·1+2·3+3·1+4·3 = 75, and topping that up to 80 gives
        ' 5.
        Assert.Equal("5", freight.SSCC_CheckCiffer("05712239000001234"))
        ' Here 1·3+7·1 = 10 is already a multiple of ten, so the digit is 0, not 10.
        Assert.Equal("0", freight.SSCC_CheckCiffer("17000000000000000"))
    End Sub
End Class
