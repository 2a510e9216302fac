Imports System.Net
Imports Newtonsoft.Json.Linq
Imports Xunit

Public Class TokenTests
    <Fact>
    Public Sub LogInGivesTokenAndWrongPasswordIsRefused()
        ' Seeds a user row straight into the table so the login call below has matching
        ' credentials.
        Site.Sql("INSERT INTO DAT_Service_UserName (UserName, Password) VALUES ('anna', 'right')")
        Dim ok = Site.Send("POST", "Token", New With {.Request = New With {.UserName = "anna", .Password = "right"}})
        ' A successful login is expected to answer 202 Accepted, not 200.
        Assert.Equal(HttpStatusCode.Accepted, ok.Status)
        Dim reply = JObject.Parse(ok.Body)
        ' Expects the key as spelled here, with the expiry two days after today at midnight.
        Assert.Contains("""Expexpires"":""" & Today.AddDays(2).ToString("yyyy-MM-dd") & "T00:00:00""", ok.Body)
        ' The returned token must be stored exactly once for that user.
        Assert.Equal(1L, Site.Sql("SELECT COUNT(*) FROM DAT_Service_Token WHERE UserName = 'anna' AND Token = @p0", reply("Token").ToString()))

        Dim wrong = Site.Send("POST", "Token", New With {.Request = New With {.UserName = "anna", .Password = "wrong"}})
        Assert.Equal("Username or Password wrong", Site.Refusal(wrong))
    End Sub

    <Fact>
    Public Sub ProtectedCallRefusesWrongAndExpiredToken()
        Dim partner = Site.Login()
        ' Keeps the real user name but swaps the token, so only the token check can refuse.
        Dim wrong As New Dictionary(Of String, String) From {{"UserName", partner("UserName")}, {"Token", "not-a-token"}}
        Dim answer = Site.Send("GET", "ordre", headers:=wrong)
        Assert.Equal("Error Token", Site.Refusal(answer))

        ' Moving the expiry to yesterday makes an otherwise valid token stale, which must give a
        ' different refusal than an unknown token.
        Site.Sql("UPDATE DAT_Service_Token SET Expexpires = @p0 WHERE Token = @p1", Today.AddDays(-1), partner("Token"))
        answer = Site.Send("GET", "status/1", headers:=partner)
        Assert.Equal("Token Expires", Site.Refusal(answer))
    End Sub
End Class
