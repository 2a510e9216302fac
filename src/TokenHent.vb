Imports System.Data.SqlClient
Imports System.Configuration
Public Class TokenHent
    ''' <summary>
    ''' Checks the credentials against DAT_Service_UserName. Only when exactly one row matches does
    ''' it issue a new GUID token, store it in DAT_Service_Token with its expiry and return it in
    ''' replay. Zero or several matching rows give Nothing, and nothing is stored.
    ''' </summary>
    Public Function Tokennr(ByVal value As mivoTo.nordebex.objects.Token.Class1) As mivoTo.nordebex.objects.Token.replay
        Dim Username As String
        Username = value.Request.UserName
        Dim Password As String
        Password = value.Request.Password
        Dim replay As New mivoTo.nordebex.objects.Token.replay

        Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)


            Dim da As SqlDataAdapter
            Dim ds As New DataSet
            Dim cmd As SqlCommand
            con.Open()
            Dim sql As String

            sql = "SELECT * from  DAT_Service_UserName  where UserName=@Username and Password=@Password "
            cmd = New SqlCommand(sql, con)
            cmd.Parameters.AddWithValue("UserName", Username)
            cmd.Parameters.AddWithValue("Password", Password)
            da = New SqlDataAdapter(cmd)

            da.Fill(ds, "DAT_Service_UserName")
            If ds.Tables(0).Rows.Count = 1 Then
                replay.Token = Guid.NewGuid.ToString
                ' Today() has no time part, so the stored expiry is always midnight two days after
                ' issue, written as text ending in 00:00:00.
                replay.Expexpires = Format(DateAdd(DateInterval.Day, 2, Today()), "yyyy-MM-dd HH:mm:ss")

                ' A second connection is opened for the insert while con is still open inside its
                ' Using block.
                Using conInsert As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    conInsert.Open()
                    Dim cmdInsert As New SqlCommand("Insert into  DAT_Service_Token (UserName, Token, Expexpires) VALUES (@UserName, @Token, @Expexpires) ", conInsert)


                    cmdInsert.Parameters.AddWithValue("UserName", Username)
                    cmdInsert.Parameters.AddWithValue("Token", replay.Token)
                    cmdInsert.Parameters.AddWithValue("Expexpires", replay.Expexpires)
                    ' ExecuteScalar runs the insert, and its result is not used.
                    cmdInsert.ExecuteScalar()
                    conInsert.Close()
                End Using
            Else
                Return Nothing
            End If
        End Using
        Return replay
    End Function
    ''' <summary>
    ''' Answers "OK", "Token Expires" or "Error Token". A missing or duplicated user and token pair
    ''' and any exception all give "Error Token", so callers cannot tell those cases apart.
    ''' </summary>
    Public Function TjekToken(ByVal Username As String, ByVal Token As String) As String
        Try
            Using con As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)


                Dim da As SqlDataAdapter
                Dim ds As New DataSet
                Dim cmd As SqlCommand
                con.Open()
                Dim sql As String

                sql = "SELECT * from   DAT_Service_Token  where UserName=@Username and Token=@Token "
                cmd = New SqlCommand(sql, con)
                cmd.Parameters.AddWithValue("UserName", Username)
                cmd.Parameters.AddWithValue("Token", Token)
                da = New SqlDataAdapter(cmd)

                da.Fill(ds, "DAT_Service_Token")
                If ds.Tables(0).Rows.Count = 1 Then
                    ' Expiry is compared with today's midnight, so a token written by Tokennr on
                    ' day D, expiring at midnight of D+2, still passes on D+2 and fails from D+3.
                    If ds.Tables(0).Rows(0).Item("Expexpires") < Today() Then
                        Return "Token Expires"
                    Else
                        Return "OK"
                    End If


                Else
                    Return "Error Token"
                End If
            End Using
        Catch ex As Exception
            Return "Error Token"
        End Try
    End Function


End Class
