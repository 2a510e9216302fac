Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Mono.Data.Sqlite
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

' Reaches the site that start.sh started on loopback, and its database file.
Public Module Site
    Public ReadOnly Database As String = "Data Source=" & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../src/App_Data/mivoTo.db"))
    Private ReadOnly Http As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8088/api/")}
    Private ReadOnly Numbers As New Random()

    ' An order number that no other test uses.
    Public Function NewNumber() As String
        Return Numbers.Next(100000, 999999).ToString()
    End Function

    ' Runs SQL on the site's database with the values as @p0, @p1, ...
    Public Function Sql(text As String, ParamArray values As Object()) As Object
        Using con As New SqliteConnection(Database), cmd As New SqliteCommand(text, con)
            con.Open()
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    Public Function Send(method As String, url As String, Optional body As Object = Nothing, Optional headers As Dictionary(Of String, String) = Nothing) As (Status As HttpStatusCode, Body As String)
        Dim request As New HttpRequestMessage(New HttpMethod(method), url)
        If body IsNot Nothing Then request.Content = New StringContent(JsonConvert.SerializeObject(body), Encoding.UTF8, "application/json")
        For Each header In If(headers, New Dictionary(Of String, String))
            request.Headers.Add(header.Key, header.Value)
        Next
        Dim response = Http.SendAsync(request).Result
        Return (response.StatusCode, response.Content.ReadAsStringAsync().Result)
    End Function

    ' A new partner, logged in through api/Token: the headers that its protected calls carry.
    Public Function Login() As Dictionary(Of String, String)
        Dim name = "partner" & NewNumber()
        Sql("INSERT INTO DAT_Service_UserName (UserName, Password) VALUES (@p0, 'secret')", name)
        Dim reply = JObject.Parse(Send("POST", "Token", New With {.Request = New With {.UserName = name, .Password = "secret"}}).Body)
        Return New Dictionary(Of String, String) From {{"UserName", name}, {"Token", reply("Token").ToString()}}
    End Function

    ' Asserts that the site answered 400, and gives the text it answered with.
    Public Function Refusal(answer As (Status As HttpStatusCode, Body As String)) As String
        Xunit.Assert.Equal(HttpStatusCode.BadRequest, answer.Status)
        Return JToken.Parse(answer.Body).ToString()
    End Function

    ' The JSON that an action sends as a string, as api/status and api/Booking do.
    Public Function Inner(body As String) As JToken
        Return JToken.Parse(JToken.Parse(body).ToString())
    End Function
End Module
