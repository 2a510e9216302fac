Imports System.Net.Http
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Data

Public Class opstartserviceordre
    ''' <summary>
    ''' database is used as the connection string. The result is a JSON array of {Initialer, Navn}
    ''' objects for users with Niveau above 0, sorted by Initialer, or "[]" when no rows match.
    ''' </summary>
    Public Function teknikeropslag(database As String) As String
        Dim datareplay As String = ""
        Using conn As New SqlConnection(database)
            Dim myCMD As SqlCommand
            Dim dt As New DataTable
            conn.Open()
            myCMD = New SqlCommand("SELECT [Initialer], [Navn] from Bruger  where Niveau > 0 order by Initialer asc", conn)
            Dim da As New SqlDataAdapter(myCMD)
            da.Fill(dt)
            datareplay = JsonConvert.SerializeObject(dt)
            conn.Close()
        End Using
        Return datareplay
    End Function
End Class
