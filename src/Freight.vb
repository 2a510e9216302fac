' Books parcel shipments with two carriers and records each booking as a row in the PakkeNummer
' table of the RSSQL database. GLS builds a shipment object from the request and from login and
' department rows read from that database. It posts the object as JSON through SendRequest and
' returns the consignment id and PDF label from the reply. Postnord instead makes its own 20-digit
' number: DanSSCCnr takes the next counter value from Hent_SSCC_nr and appends a check digit from
' SSCC_CheckCiffer, then the number is stored and drawn on a Stimulsoft label exported as Base64.
' Postnordreprint draws that label again for a stored number.
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Web
Imports Stimulsoft.Report
Imports Stimulsoft.Report.Dictionary
Imports System.IO
Imports mivoTo.nordebex.objects
Imports Newtonsoft.Json
Imports mivoTo.nordebex.objects.FragtClass
Imports Newtonsoft.Json.Linq
Imports System.Uri
Imports System.Text
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Security

Public Class Freight
    Private _SSCC_nr As String

    ''' <summary>
    ''' Set by Hent_SSCC_nr to the counter value it last read; it is left unchanged when that read
    ''' fails.
    ''' </summary>
    Private _dataSSCC_nr As String

    ''' <summary>
    ''' Returns ConsignmentId as pnnr and the reply's PDF field as label. Exceptions from the
    ''' database, the HTTP call or the JSON parsing reach the caller. The PakkeNummer row is written
    ''' only after the reply has been parsed, so a failed booking leaves no row.
    ''' </summary>
    Public Function GLS(value As FragtClass.Request) As FragtClass.PN
        Dim GLSMap = New FragtClass.GLS()

        'GLS login
        Using conFragt As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim myCommand As SqlCommand
            Dim myDataSet As DataSet
            Dim myDataAdapter As SqlDataAdapter
            myDataSet = New DataSet
            conFragt.Open()
            ' Only the first matching GLS_Login row is used; if none matches, Rows(0) throws
            ' before anything is sent.
            myCommand = New SqlCommand("SELECT * FROM  GLS_Login where  GLSType ='LorvaNo'", conFragt)

            myDataAdapter = New SqlDataAdapter(myCommand)
            myDataAdapter.Fill(myDataSet, "GLS_Login")
            GLSMap.UserName = myDataSet.Tables(0).Rows(0)("UserName").ToString
            GLSMap.Password = myDataSet.Tables(0).Rows(0)("Password").ToString
            GLSMap.Contactid = myDataSet.Tables(0).Rows(0)("Contactid").ToString
            GLSMap.Customerid = myDataSet.Tables(0).Rows(0)("Customerid").ToString

        End Using


        ' The shipment date is today's server date as eight digits, year then month then day.
        GLSMap.ShipmentDate = Format(Now(), "yyyyMMdd")
        GLSMap.Reference = value.ordrenr
        ' Defaults to "N" and becomes "Y" only in the return branch below.
        GLSMap.Services.PickAndReturn = "N"

        'Return Pick Up Hvis varen er lavet via hjemmeside, Frontende eller app.
        'Fordi, der skal returneres for fejl eller lignende.
        If value.erhverv = "Return Pick Up" Then

            GLSMap.Addresses.Pickup.Name1 = value.Afsender
            GLSMap.Addresses.Pickup.Street1 = value.AfsenderStreet
            GLSMap.Addresses.Pickup.CountryNum = "208"
            GLSMap.Addresses.Pickup.ZipCode = value.AfsenderZip
            GLSMap.Addresses.Pickup.City = value.AfsenderCity
            ' The serializer below ignores null values, so Contact is left out of the JSON rather
            ' than sent as null.
            GLSMap.Addresses.Pickup.Contact = Nothing
            GLSMap.Addresses.Pickup.Email = value.AfsenderEmail
            GLSMap.Addresses.Pickup.Mobile = value.AfsenderMobil
            GLSMap.Services.PickAndReturn = "Y"

            GLSMap.Addresses.AlternativeShipper.Name1 = value.Afsender
            GLSMap.Addresses.AlternativeShipper.Street1 = value.AfsenderStreet
            GLSMap.Addresses.AlternativeShipper.ZipCode = value.AfsenderZip
            GLSMap.Addresses.AlternativeShipper.City = value.AfsenderCity
            GLSMap.Addresses.AlternativeShipper.CountryNum = "208"

        Else
            'hvis ikke ,  den kommer fra backend 
            GLSMap.Addresses.Pickup = Nothing

            Using conAfdeling As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                Dim myCommand As SqlCommand
                Dim myDataSet As DataSet
                Dim myDataAdapter As SqlDataAdapter
                myDataSet = New DataSet
                conAfdeling.Open()
                myCommand = New SqlCommand("SELECT * FROM  Afdeling where  AfdelingsKode = @AfdelingsKode", conAfdeling)
                ' A missing department is sent as an empty string. If no Afdeling row matches,
                ' Rows(0) throws and no shipment is booked.
                myCommand.Parameters.AddWithValue("@AfdelingsKode", If(value.Afdeling, ""))

                myDataAdapter = New SqlDataAdapter(myCommand)
                myDataAdapter.Fill(myDataSet, "Afdeling")
                ' The shipper name is the department name with the fixed text "Care 1 " in front.
                GLSMap.Addresses.AlternativeShipper.Name1 = "Care 1 " & myDataSet.Tables(0).Rows(0)("AfdelingsNavn").ToString
                GLSMap.Addresses.AlternativeShipper.Street1 = myDataSet.Tables(0).Rows(0)("AfdelingsAdresse").ToString
                GLSMap.Addresses.AlternativeShipper.ZipCode = myDataSet.Tables(0).Rows(0)("Afdelingspost").ToString
                GLSMap.Addresses.AlternativeShipper.City = myDataSet.Tables(0).Rows(0)("AfdelingsBy").ToString
                GLSMap.Addresses.AlternativeShipper.CountryNum = "208"
            End Using
        End If

        GLSMap.Addresses.Delivery.Name1 = value.Modtager
        GLSMap.Addresses.Delivery.Street1 = value.ModtagerStreet
        GLSMap.Addresses.Delivery.CountryNum = "208"
        GLSMap.Addresses.Delivery.ZipCode = value.ModtagerZip
        GLSMap.Addresses.Delivery.City = value.ModtagerCity
        GLSMap.Addresses.Delivery.Contact = Nothing
        GLSMap.Addresses.Delivery.Email = value.ModtagerEmail
        GLSMap.Addresses.Delivery.Mobile = value.ModtagerMobil

        Dim myParcel As New FragtClass.Parcel()

        ' Every shipment gets exactly one parcel with a fixed weight of "1", whatever the request
        ' holds.
        myParcel.Weight = "1"

        GLSMap.Parcels.Add(myParcel)
        GLSMap.Services.NotificationEmail = ""

        Dim json As String = JsonConvert.SerializeObject(GLSMap, New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore})
        Dim url As New Uri(ConfigurationManager.AppSettings("GLSShipmentUrl"))
        Dim jsonDataBytes = Encoding.UTF8.GetBytes(json)

        'send the GLSMap
        Dim myJsonObject As JToken = JToken.Parse(SendRequest(url, jsonDataBytes, "application/json", "POST"))

        ' SelectToken returns Nothing for a missing field, so ToString then throws. An error
        ' reply, which SendRequest returns as text like any other, therefore surfaces here as an
        ' exception.
        Dim myLabel As String = myJsonObject.SelectToken("PDF").ToString()
        Dim ConsignmentId As String = myJsonObject.SelectToken("ConsignmentId").ToString()

        Dim myReturned As New FragtClass.PN()

        myReturned.pnnr = ConsignmentId
        myReturned.label = myLabel
        Using conData As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            conData.Open()
            ' The consignment id goes into both pakkenr and Postdk_nummer, and EDI is marked True,
            ' which the Postnord insert does not set.
            Dim sqlUpdate As New SqlCommand("INSERT INTO PakkeNummer (Sendt_til,Sendt_fra,Brugt,Dato,SCID,pakkenr,Akut_type,Sendt_til_adresse,Sendt_til_by,sendt_fra_adresse,Sendt_fra_by,Postdk_nummer,Post_type,SMS,SMSnr,Sendt_til_post,Sendt_til_land,Sendt_fra_post,Sendt_fra_land,Afding, tek, Email,AkutOrdrenr,EDI) VALUES (@Sendt_til,@Sendt_fra,@Brugt,@Dato,@SCID,@pakkenr,@Akut_type,@Sendt_til_adresse,@Sendt_til_by,@sendt_fra_adresse,@Sendt_fra_by,@Postdk_nummer,@Post_type,@SMS ,@SMSnr,@Sendt_til_post ,@Sendt_til_land,@Sendt_fra_post,@Sendt_fra_land,@Afding, @tek, @Email,@AkutOrdrenr,@EDI)", conData)
            ' In VB an empty string compares equal to Nothing, so both Nothing and "" are stored
            ' as NULL by these IIf calls.
            sqlUpdate.Parameters.AddWithValue("@Afding", IIf(value.Afdeling = Nothing, DBNull.Value, value.Afdeling))
            sqlUpdate.Parameters.AddWithValue("@tek", IIf(value.Tekniker = Nothing, DBNull.Value, value.Tekniker))
            sqlUpdate.Parameters.AddWithValue("@Email", IIf(value.ModtagerEmail = Nothing, DBNull.Value, value.ModtagerEmail))
            sqlUpdate.Parameters.AddWithValue("@brugt", "True")
            sqlUpdate.Parameters.AddWithValue("@sendt_fra ", IIf(value.Afsender = Nothing, DBNull.Value, value.Afsender))
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_adresse", IIf(value.AfsenderStreet = Nothing, DBNull.Value, value.AfsenderStreet))
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_post", IIf(value.AfsenderZip = Nothing, DBNull.Value, value.AfsenderZip))
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_by", IIf(value.AfsenderCity = Nothing, DBNull.Value, value.AfsenderCity))
            ' Both countries are stored as a fixed "DK" here, whereas Postnord uses the request's
            ' country when one is given.
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_land", "DK")
            sqlUpdate.Parameters.AddWithValue("@SCID", IIf(value.kundenr = Nothing, DBNull.Value, value.kundenr))
            sqlUpdate.Parameters.AddWithValue("@sendt_til", IIf(value.Modtager = Nothing, DBNull.Value, value.Modtager))
            sqlUpdate.Parameters.AddWithValue("@sendt_til_adresse", IIf(value.ModtagerStreet = Nothing, DBNull.Value, value.ModtagerStreet))
            sqlUpdate.Parameters.AddWithValue("@sendt_til_post", IIf(value.ModtagerZip = Nothing, DBNull.Value, value.ModtagerZip))
            sqlUpdate.Parameters.AddWithValue("@sendt_til_by", IIf(value.ModtagerCity = Nothing, DBNull.Value, value.ModtagerCity))
            sqlUpdate.Parameters.AddWithValue("@sendt_til_land", "DK")
            sqlUpdate.Parameters.AddWithValue("@postdk_nummer", ConsignmentId)
            sqlUpdate.Parameters.AddWithValue("@pakkenr", ConsignmentId)
            sqlUpdate.Parameters.AddWithValue("@post_type", IIf(value.erhverv = Nothing, DBNull.Value, value.erhverv))
            sqlUpdate.Parameters.AddWithValue("@Akut_type", IIf(value.akuttype = Nothing, DBNull.Value, value.akuttype))

            sqlUpdate.Parameters.AddWithValue("@AkutOrdrenr", IIf(value.ordrenr = Nothing, DBNull.Value, value.ordrenr))


            'overtager fra Dongle
            sqlUpdate.Parameters.AddWithValue("@SMS", "")
            ' The sender's mobile is stored as SMSnr while SMS itself is stored empty.
            sqlUpdate.Parameters.AddWithValue("@SMSnr", IIf(value.AfsenderMobil = Nothing, DBNull.Value, value.AfsenderMobil))

            ' The date is passed as formatted text, leaving the conversion to the column type to
            ' SQL Server.
            sqlUpdate.Parameters.AddWithValue("@dato", Format(Now(), "yyyy-MM-dd HH:mm:ss"))

            sqlUpdate.Parameters.AddWithValue("@EDI", "True")
            ' ExecuteScalar only runs the INSERT; its result is discarded.
            sqlUpdate.ExecuteScalar()

            conData.Close()
        End Using

        Return myReturned
    End Function

    ''' <summary>
    ''' Writes the bytes to the URI and returns the whole response body as text. A WebException that
    ''' carries a response, such as an HTTP error status, is caught and its body returned the same
    ''' way, so the return value alone does not show whether the call succeeded.
    ''' </summary>
    Private Function SendRequest(uri As Uri, jsonDataBytes As Byte(), contentType As String, method As String) As String
        Dim response As WebResponse
        Dim request As WebRequest

        ' OR-ing in TLS 1.2 keeps any protocols already enabled. The setting is process-wide, so
        ' it also applies to later connections made elsewhere.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        request = WebRequest.Create(uri)

        request.PreAuthenticate = True
        request.AuthenticationLevel = AuthenticationLevel.MutualAuthRequested
        request.ContentType = contentType
        request.Method = method
        ' ContentLength must equal the number of bytes written below and must be set before
        ' GetRequestStream opens the request.
        request.ContentLength = jsonDataBytes.Length

        Dim stream = request.GetRequestStream()
        stream.Write(jsonDataBytes, 0, jsonDataBytes.Length)
        stream.Close()

        Dim streamReader As StreamReader
        Try
            response = request.GetResponse()
            stream = response.GetResponseStream()
            streamReader = New StreamReader(stream)
        Catch wex As WebException
            response = wex.Response

            stream = response.GetResponseStream()
            streamReader = New StreamReader(stream)
        End Try

        Dim responseJson = streamReader.ReadToEnd()
        streamReader.Close()
        response.Close()

        Return responseJson
    End Function

    ''' <summary>
    ''' Books a parcel under a locally made number with no call to an outside service, stores it,
    ''' and returns the number as pnnr. Unless the type is "Return Pick Up", it also returns a
    ''' rendered label in the caller's export format.
    ''' </summary>
    Public Function Postnord(value As FragtClass.Request, exportFormat As StiExportFormat) As FragtClass.PN
        Dim PN As String = ""
        Dim SCID As String
        ' Z and Service go to the label report. The defaults "18" and empty apply to every type
        ' except the MyPack cases below. For example, "MyPack Collect" with omdeling "True"
        ' becomes "MyPack Home" with Z "17" and Service "63", while without omdeling Z is "19".
        ' Rewriting value.erhverv also changes the stored post_type and the caller's request
        ' object.
        Dim Z As String = "18"
        Dim Service As String = ""
        Dim SMS As String = ""
        Dim SMSnr As String = ""


        ' vælg mypack collect her ude til afhentning
        If value.erhverv = "MyPack Collect" Then
            Z = "19"
            If value.omdeling = "True" Then
                value.erhverv = "MyPack Home"
                Z = "17"
                Service = "63"
            End If

        End If
        'den er valgt i frontend
        If Not value.ModtagerEmail = "" Then
            SMS = "EM"
            SMSnr = value.ModtagerEmail
        Else
            If Not value.ModtagerMobil = "" Then
                SMS = "ZMS"
                SMSnr = value.ModtagerMobil
            Else
                'hvis der ikke er nogen mail eller mobil, brug firmaets mail
                SMS = "EM"
                SMSnr = "info@parcels.example"
            End If

        End If


        SCID = value.kundenr

        ' The number is drawn before the insert, so a failed insert still uses up a counter value.
        ' If DanSSCCnr fails it returns an empty string, which is then stored and returned as the
        ' number.
        PN = DanSSCCnr()

        Using conData As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            ' Opret pakkenummeret i databasen
            conData.Open()
            Dim sqlUpdate As New SqlCommand("INSERT INTO PakkeNummer (Sendt_til,Sendt_fra,Brugt,Dato,SCID,pakkenr,Akut_type,Sendt_til_adresse,Sendt_til_by,sendt_fra_adresse,Sendt_fra_by,Postdk_nummer,Post_type,SMS,SMSnr,Sendt_til_post,Sendt_til_land,Sendt_fra_post,Sendt_fra_land,Afding, tek, Email,AkutOrdrenr) VALUES (@Sendt_til,@Sendt_fra,@Brugt,@Dato,@SCID,@pakkenr,@Akut_type,@Sendt_til_adresse,@Sendt_til_by,@sendt_fra_adresse,@Sendt_fra_by,@Postdk_nummer,@Post_type,@SMS ,@SMSnr,@Sendt_til_post ,@Sendt_til_land,@Sendt_fra_post,@Sendt_fra_land,@Afding, @tek, @Email,@AkutOrdrenr)", conData)
            ' Unlike GLS, values go in unchanged here, so empty strings are stored as "" rather
            ' than NULL. A department, technician or email left out is stored as NULL.
            sqlUpdate.Parameters.AddWithValue("@Afding", If(value.Afdeling, DBNull.Value))
            sqlUpdate.Parameters.AddWithValue("@tek", If(value.Tekniker, DBNull.Value))
            sqlUpdate.Parameters.AddWithValue("@Email", If(value.ModtagerEmail, DBNull.Value))
            sqlUpdate.Parameters.AddWithValue("@brugt", "True")
            sqlUpdate.Parameters.AddWithValue("@sendt_fra ", value.Afsender)
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_adresse", value.AfsenderStreet)
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_post", value.AfsenderZip)
            sqlUpdate.Parameters.AddWithValue("@sendt_fra_by", value.AfsenderCity)
            ' Only Nothing falls back to "DK"; an empty string is stored as given.
            If value.AfsenderLand Is Nothing Then
                sqlUpdate.Parameters.AddWithValue("@sendt_fra_land", "DK")
            Else
                sqlUpdate.Parameters.AddWithValue("@sendt_fra_land", value.AfsenderLand)
            End If


            sqlUpdate.Parameters.AddWithValue("@SCID", SCID)
            sqlUpdate.Parameters.AddWithValue("@sendt_til", value.Modtager)
            sqlUpdate.Parameters.AddWithValue("@sendt_til_adresse", value.ModtagerStreet)
            sqlUpdate.Parameters.AddWithValue("@sendt_til_post", value.ModtagerZip)
            sqlUpdate.Parameters.AddWithValue("@sendt_til_by", value.ModtagerCity)
            If value.ModtagerLand Is Nothing Then
                sqlUpdate.Parameters.AddWithValue("@sendt_til_land", "DK")
            Else
                sqlUpdate.Parameters.AddWithValue("@sendt_til_land", value.ModtagerLand)
            End If


            sqlUpdate.Parameters.AddWithValue("@postdk_nummer", PN)
            sqlUpdate.Parameters.AddWithValue("@pakkenr", PN)
            sqlUpdate.Parameters.AddWithValue("@post_type", value.erhverv)
            sqlUpdate.Parameters.AddWithValue("@Akut_type", value.akuttype)

            sqlUpdate.Parameters.AddWithValue("@AkutOrdrenr", value.ordrenr)


            'overtager fra Dongle
            sqlUpdate.Parameters.AddWithValue("@SMS", SMS)
            sqlUpdate.Parameters.AddWithValue("@SMSnr", SMSnr)

            sqlUpdate.Parameters.AddWithValue("@dato", Format(Now(), "yyyy-MM-dd HH:mm:ss"))

            sqlUpdate.ExecuteScalar()
        End Using
        Dim myReturned As New FragtClass.PN()


        ' For "Return Pick Up" no label is rendered, so label stays unset and only pnnr is
        ' returned.
        If Not value.erhverv = "Return Pick Up" Then
            Dim report As New StiReport()
            ' The template path is resolved through the current HttpContext, so this works only
            ' while handling a web request.
            report.Load(System.Web.HttpContext.Current.Server.MapPath("~/App_Data/PostDK_privatpakker_A4.mrt"))
            ' The template's own connections are replaced by a single one named "Connection" on
            ' RSSQL, the same database the row was just written to.
            report.Dictionary.Databases.Clear()
            report.Dictionary.Databases.Add(New StiSqlDatabase("Connection", ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString))
            report.Dictionary.Variables("nummer").Value = PN
            report.Dictionary.Variables("Privatpakke").Value = value.erhverv
            report.Dictionary.Variables("Service").Value = Service
            report.Dictionary.Variables("Z").Value = Z
            ' AfdelingsPNnr is the same fixed value here and in Postnordreprint.
            report.Dictionary.Variables("AfdelingsPNnr").Value = "623000006"


            report.Render()

            Using ms = New MemoryStream()
                ' The label is exported in memory in the caller's format and Base64-encoded so it
                ' fits in the string field PN.label.
                report.ExportDocument(exportFormat, ms)
                myReturned.label = Convert.ToBase64String(ms.ToArray())
            End Using
        End If

        myReturned.pnnr = PN
        Return myReturned
    End Function

    ''' <summary>
    ''' Rebuilds the label for a number already stored, reading back only its post_type. If no row
    ''' has that pakkenr, Rows(0) throws; if several do, only the first one returned is used.
    ''' </summary>
    Public Function Postnordreprint(id As String, exportFormat As StiExportFormat) As FragtClass.PN
        Dim myReturned As New FragtClass.PN()

        Dim Ptype As String
        Dim Z As String = "18"
        Dim Service As String = ""

        Using conData As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            ' find varen
            conData.Open()
            Dim myCommand As SqlCommand
            Dim myDataSet As DataSet
            Dim myDataAdapter As SqlDataAdapter
            myDataSet = New DataSet
            myCommand = New SqlCommand("SELECT post_type FROM PakkeNummer where pakkenr = @id", conData)
            myCommand.Parameters.AddWithValue("@id", id)

            myDataAdapter = New SqlDataAdapter(myCommand)
            myDataAdapter.Fill(myDataSet, "PakkeNummer")

            Ptype = myDataSet.Tables(0).Rows(0)("post_type").ToString

        End Using
        ' Postnord stores the type after its rewrite, so a home-delivery booking reads back as
        ' "MyPack Home" and gets the same Z "17" and Service "63" as its first label. A stored
        ' "MyPack Collect" gets "19" as before.
        If Ptype = "MyPack Collect" Then
            Z = "19"
        ElseIf Ptype = "MyPack Home" Then
            Z = "17"
            Service = "63"
        End If
        'rapporten
        Dim report As New StiReport()
        report.Load(System.Web.HttpContext.Current.Server.MapPath("~/App_Data/PostDK_privatpakker_A4.mrt"))
        report.Dictionary.Databases.Clear()
        report.Dictionary.Databases.Add(New StiSqlDatabase("Connection", ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString))
        report.Dictionary.Variables("nummer").Value = id
        report.Dictionary.Variables("Privatpakke").Value = Ptype
        report.Dictionary.Variables("Service").Value = Service
        report.Dictionary.Variables("Z").Value = Z
        report.Dictionary.Variables("AfdelingsPNnr").Value = "623000006"

        report.Render()

        Using ms = New MemoryStream()
            report.ExportDocument(exportFormat, ms)
            myReturned.label = Convert.ToBase64String(ms.ToArray())
            myReturned.pnnr = id
        End Using

        Return myReturned
    End Function

    Public Property SSCC_nr As String
        Get
            Return _SSCC_nr
        End Get
        Set(value As String)
            _SSCC_nr = value
        End Set
    End Property

    Public Property dataSSCC_nr As String
        Get
            Return _dataSSCC_nr
        End Get
        Set(value As String)
            _dataSSCC_nr = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the counter value from before the increment, as a string, and also keeps it in
    ''' dataSSCC_nr. On any error it shows the message in a message box and returns an empty string
    ''' without touching dataSSCC_nr.
    ''' </summary>
    Public Function Hent_SSCC_nr() As String
        Dim Nr As String
        Dim SSCC_nrr As String

        Dim sqlConnection As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
        Dim adapter As New SqlDataAdapter()
        Dim command As New SqlCommand()
        Dim dataset As New DataSet()

        Try
            SSCC_nrr = ""
            sqlConnection.Open()
            command.Connection = sqlConnection

            ' With no WHERE clause, every row in SSCC_nr is incremented. The increment and the
            ' read of the value before it are one statement, so two bookings at once never get
            ' the same value.
            command.CommandText = "Update SSCC_nr SET SSCC = SSCC + 1 OUTPUT Inserted.SSCC - 1"

            adapter.SelectCommand = command
            adapter.Fill(dataset, "SSCC")

            ' Only the first output row is read, even when the UPDATE returns several.
            SSCC_nrr = dataset.Tables("SSCC").Rows(0)(0).ToString()


            sqlConnection.Close()
        Catch ex As Exception
            sqlConnection.Close()
            MsgBox(ex.Message)
            SSCC_nrr = ""
            Nr = ""
            GoTo Udgang
        End Try

        dataSSCC_nr = SSCC_nrr
        Nr = SSCC_nrr

        Udgang:
        Return Nr
    End Function

    ''' <summary>
    ''' Needs at least 17 characters, all of them digits; anything after the seventeenth is ignored.
    ''' A shorter string makes Substring throw ArgumentOutOfRangeException, and a non-digit makes
    ''' CInt throw.
    ''' </summary>
    Public Function SSCC_CheckCiffer(Pakkenr As String) As String
        ' The weights run 3,1,3,1,... starting from the first character, so the 17 positions use 3
        ' at even indexes and 1 at odd ones.
        Dim weightedSum As Integer
        weightedSum += CInt(Pakkenr.Substring(0, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(1, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(2, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(3, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(4, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(5, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(6, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(7, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(8, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(9, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(10, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(11, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(12, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(13, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(14, 1)) * 3
        weightedSum += CInt(Pakkenr.Substring(15, 1)) * 1
        weightedSum += CInt(Pakkenr.Substring(16, 1)) * 3

        ' The result is the distance up to the next multiple of ten, always 0 to 9. For example,
        ' "12345678901234567" gives 123 + 32 = 155, so the check digit is 160 - 155 = 5. A sum of
        ' 150 gives 0. The Integer is returned as a String through implicit conversion.
        Return CInt(Math.Ceiling(weightedSum / 10)) * 10 - weightedSum
    End Function

    ''' <summary>
    ''' Builds a 20-character number: "00", a 17-digit body, then the check digit. For example,
    ''' counter value 42 pads to "000000042", and its first digit plus "5712239" plus the padded
    ''' value gives "05712239000000042". That body's weighted sum is 63, so the check digit is 7 and
    ''' the result is "00057122390000000427". On any exception it shows the message and returns an
    ''' empty string.
    ''' </summary>
    Public Function DanSSCCnr() As String
        Dim Nr As String
        Dim body As String
        Dim checkDigit As String
        Dim fullNumber As String
        Dim sscc As String

        Try
            ' Padding to nine digits with Right keeps only the last nine digits of a longer
            ' counter. An empty counter string becomes nine zeros, so a number is still built from
            ' it.
            sscc = Right("000000000" & Hent_SSCC_nr, 9)
            ' The body's first digit repeats the first digit of the padded counter, which stays
            ' "0" until the counter reaches nine digits.
            body = Left(sscc, 1) & "5712239" & sscc

            checkDigit = SSCC_CheckCiffer(Left(body, 17))

            fullNumber = "00" & Left(body, 17) & checkDigit

        Catch ex As Exception
            MsgBox(ex.Message)
            Nr = ""
            GoTo Udgang
        End Try

        Nr = fullNumber

        Udgang:
        Return Nr

    End Function

End Class
