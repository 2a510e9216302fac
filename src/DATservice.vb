' Connects an external repair partner with the repair database over SQL Server, using the "RSSQL"
' connection string for every query except one shop lookup that uses "C5". Outbound, GetOrder
' collects unfetched orders from two source tables, shapes them into order requests and marks each
' source row fetched, and the status lookup turns stored repair progress, offer and parts into
' JSON for one customer order number. Inbound, PostOrdre writes a new order into
' tbl_oss_upload_ftp, DATStatus records status updates with their parts and events, and the
' offer-reply pair stores and lists replies. The methods share no state; each opens its own
' connections per query.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.Configuration
Imports System.Text.RegularExpressions


''' <summary>
''' Holds no fields, so no call depends on an earlier call on the same instance; every connection is
''' created and disposed inside the method that uses it.
''' </summary>
Public Class DATservice
    ''' <summary>
    ''' Returns the JSON status reply for a customer order number, or "{}" when no matching upload
    ''' row exists. The first matching tbl_oss_upload_ftp row supplies the internal Ordrenummer,
    ''' which keys every later query: status history, repair details, offer with damage images, and
    ''' used parts. When an upload row is found, Statusinfo and Offer are always present in the
    ''' reply, left at their defaults when their rows are missing.
    ''' </summary>
    Public Function nordebexStatus(id As Integer) As String
        ' This function is used to get the status on a repair order. THe order number is on the bottomhalt of the pack.

        Dim reply As New nordebex.objects.Status.Request
        Dim statusreply As New nordebex.objects.Status.Statusinfo
        Dim offerreply As New nordebex.objects.Status.Offer
        Dim statusentries As New List(Of nordebex.objects.Status.StatusEntry)
        Dim usedparts As New List(Of nordebex.objects.Status.Usedpart)
        ' Set to 10 when any status row has Status 10; only then is the offer section filled.
        Dim Offericon As Integer = 0

        ' This outer connection stays open for the whole method, while each later query opens its
        ' own connection with the same connection string.
        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            ' Checking if the serviceorder is in the database
            Dim ds As New DataSet
            Dim SqlDa As SqlDataAdapter
            Dim SqlCmd1 As SqlCommand
            sqlCon.Open()
            ' If several rows match, the first one returned supplies the Ordrenummer, as the query
            ' has no ORDER BY.
            SqlCmd1 = New SqlCommand("SELECT * from tbl_oss_upload_ftp  where Kundeordrenr=@ID and OSSKundenr='OSS0097' and (Ordrenummer IS NOT NULL) ", sqlCon)
            SqlCmd1.Parameters.AddWithValue("ID", id.ToString)
            SqlDa = New SqlDataAdapter(SqlCmd1)
            SqlDa.Fill(ds, "tbl_oss_upload_ftp")

            If ds.Tables(0).Rows.Count > 0 Then
                Using sqlc As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim sqlc1 As SqlCommand
                    Dim dsd As New DataSet
                    Dim sqld As SqlDataAdapter
                    sqlc.Open()
                    sqlc1 = New SqlCommand("SELECT * from  tbl_repairOrder_status  where Ordrenummer =@Ordrenummer", sqlc)
                    ' ordrenummer from the upload row links to the repair tables; DataRow column
                    ' lookup by name ignores case, so "ordrenummer" finds the Ordrenummer column.
                    sqlc1.Parameters.AddWithValue("Ordrenummer", ds.Tables(0).Rows(0).Item("ordrenummer").ToString)
                    sqld = New SqlDataAdapter(sqlc1)
                    sqld.Fill(dsd, " tbl_repairOrder_status")
                    ' Each status row becomes one entry in the reply's status list, in the order
                    ' the query returns them; the number shown is UrlsStatus while the offer check
                    ' reads Status.
                    For Each row In dsd.Tables(0).Rows
                        ' Under late binding the Status text is converted to a number for this
                        ' comparison, so "10" matches; text that is not a number, including the
                        ' empty text of a NULL Status, makes the conversion throw.
                        If row.Item("Status").ToString = 10 Then
                            Offericon = 10
                        End If
                        Dim items As New nordebex.objects.Status.StatusEntry

                        items.StatusNo = row.Item("UrlsStatus").ToString
                        items.StatusDescription = row.Item("beskrivelse").ToString
                        items.StatusDate = row.Item("status_date").ToString
                        items.YourOrderNo = id.ToString


                        statusentries.Add(items)
                    Next
                End Using

                ' Defaults kept when tbl_repairOrder has no row: an empty payer and a price of 0,
                ' which then appear in any offer.
                Dim betalesaf As String = ""
                Dim Totalpris As Decimal = 0

                Using sqlc As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim sqlc1 As SqlCommand
                    Dim dsd As New DataSet
                    Dim sqld As SqlDataAdapter
                    sqlc.Open()
                    ' Only the first tbl_repairOrder row is read; it supplies work done, outgoing
                    ' parcel and new IMEI for Statusinfo, plus the payer and total price that are
                    ' held for the offer.
                    sqlc1 = New SqlCommand("SELECT * from tbl_repairOrder where Ordrenummer =@Ordrenummer", sqlc)
                    sqlc1.Parameters.AddWithValue("Ordrenummer", ds.Tables(0).Rows(0).Item("ordrenummer").ToString)
                    sqld = New SqlDataAdapter(sqlc1)
                    sqld.Fill(dsd, "tbl_repairOrder")
                    If dsd.Tables(0).Rows.Count > 0 Then
                        statusreply.WorkDescription = dsd.Tables(0).Rows(0).Item("Udførtarb").ToString
                        statusreply.ParcelNo = dsd.Tables(0).Rows(0).Item("PakkenrUd").ToString
                        statusreply.NewIMEI = dsd.Tables(0).Rows(0).Item("ImeiUd").ToString
                        betalesaf = dsd.Tables(0).Rows(0).Item("Betalesaf").ToString
                        ' A Totalpris that is NULL counts as 0.
                        Totalpris = If(IsDBNull(dsd.Tables(0).Rows(0).Item("Totalpris")), 0D, CDec(dsd.Tables(0).Rows(0).Item("Totalpris")))

                    End If

                End Using

                ' The offer is filled only when a status 10 row was seen and a Tilbud row exists;
                ' otherwise the reply carries an empty offer object.
                If Offericon = 10 Then
                    Using sqlc As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                        Dim sqlc1 As SqlCommand
                        Dim dsd As New DataSet
                        Dim sqld As SqlDataAdapter
                        sqlc.Open()
                        ' Sorted by tilbudnr descending, so Rows(0) is the offer with the highest
                        ' tilbudnr; its text is combined with price and payer from
                        ' tbl_repairOrder, not from the offer row.
                        sqlc1 = New SqlCommand("SELECT * from Tilbud  where OrderNr =@OrderNr order by tilbudnr desc", sqlc)
                        sqlc1.Parameters.AddWithValue("OrderNr", ds.Tables(0).Rows(0).Item("ordrenummer").ToString)
                        sqld = New SqlDataAdapter(sqlc1)
                        sqld.Fill(dsd, "Tilbud")
                        If dsd.Tables(0).Rows.Count > 0 Then
                            offerreply.PayBy = betalesaf
                            offerreply.Price = Totalpris
                            offerreply.OfferDescription = dsd.Tables(0).Rows(0).Item("Tilbudtekst").ToString
                            Dim ImageurlsString As String = ""
                            Using sqlCon1 = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                                Dim sqlCmd2 As SqlCommand
                                Dim dsd1 As New DataSet
                                Dim sqlDa1 As SqlDataAdapter
                                sqlCon1.Open()
                                ' Damage images are read in id order, and each becomes a link made
                                ' of a fixed prefix plus the row's Guid, appended to the offer's
                                ' image list.
                                sqlCmd2 = New SqlCommand("Select * from Skadebilleder where Ordrenr = @Ordrenr order by id ", sqlCon1)
                                sqlCmd2.Parameters.AddWithValue("Ordrenr", ds.Tables(0).Rows(0).Item("ordrenummer").ToString)
                                sqlDa1 = New SqlDataAdapter(sqlCmd2)
                                sqlDa1.Fill(dsd1, "Skadebilleder")
                                For Each row In dsd1.Tables(0).Rows
                                    ImageurlsString = "https://billeder.example/" & row.item("Guid").ToString

                                    offerreply.ImageLink.Add(ImageurlsString)

                                Next
                            End Using

                        End If
                    End Using
                End If
                Using sqlc As New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim sqlc1 As SqlCommand
                    Dim dsd As New DataSet
                    Dim sqld As SqlDataAdapter
                    sqlc.Open()
                    ' Every line part of the order becomes one used-part entry; quantity and
                    ' warranty are passed on as text.
                    sqlc1 = New SqlCommand("Select * from  Tbl_repairorder_lineparts  where Ordrenummer =@Ordrenummer", sqlc)
                    sqlc1.Parameters.AddWithValue("Ordrenummer", ds.Tables(0).Rows(0).Item("ordrenummer").ToString)
                    sqld = New SqlDataAdapter(sqlc1)
                    sqld.Fill(dsd, " Tbl_repairorder_lineparts")
                    For Each row In dsd.Tables(0).Rows
                        Dim Items As New nordebex.objects.Status.Usedpart
                        Items.partNo = row.Item("varenummer").ToString
                        Items.partDescription = row.Item("varetekst").ToString
                        Items.partQty = row.Item("antal").ToString
                        Items.Warranty = row.Item("Garanti").ToString
                        usedparts.Add(Items)
                    Next
                End Using
                sqlCon.Close()

                reply.Statusinfo = statusreply
                reply.Offer = offerreply
                reply.UsedParts = usedparts
                reply.Status = statusentries
                ' Serialised with Json.NET's default settings.
                Return JsonConvert.SerializeObject(reply)
            Else
                ' An unknown order and one still waiting for its Ordrenummer both give this same
                ' empty JSON object rather than an error.
                Return "{}"
            End If

        End Using
    End Function
    ''' <summary>
    ''' Builds order requests from two sources: first ExternData rows joined to tbl_repairOrder,
    ''' then packing-list rows joined to the service-order table and the C5 customer table. Each
    ''' source row is marked fetched right after its request is added, so a row is handed out by one
    ''' call only; a row whose related rows are missing is skipped unmarked and tried again on the
    ''' next call. Both sources are read newest id first, and their results are concatenated in that
    ''' order.
    ''' </summary>
    Public Function GetOrder() As List(Of nordebex.objects.ordreopret.Request)

        Dim list As New List(Of nordebex.objects.ordreopret.Request)

        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim sqlCmd As SqlCommand
            Dim sqlDa As SqlDataAdapter
            Dim ds As New DataSet

            sqlCon.Open()
            ds.Reset()
            ' Picks ExternData rows with Vendernr 'Extern' that are not yet fetched and are newer
            ' than a fixed cutoff date, newest id first.
            sqlCmd = New SqlCommand("select  * from ExternData where  Vendernr = 'Extern' and EdiHentet is null and dato > '2017-08-20' order by id desc", sqlCon)

            sqlDa = New SqlDataAdapter(sqlCmd)
            sqlDa.Fill(ds, "ExternData")

            ' Each pass builds a fresh set of section objects, so nothing carries over between
            ' orders.
            For Each item In ds.Tables(0).Rows
                ' headerinformation 
                Dim header As New nordebex.objects.ordreopret.HeaderInfo
                ' orderinformation 
                Dim orderinfo As New nordebex.objects.ordreopret.OrderInfo
                ' Insurance information
                Dim Insurance As New nordebex.objects.ordreopret.Insurance
                ' Owner information 
                Dim Ownerinfo As New nordebex.objects.ordreopret.OwnerInfo
                ' Shop information
                Dim shopinfo As New nordebex.objects.ordreopret.Shopinfo
                ' Product information
                Dim prodinfo As New nordebex.objects.ordreopret.ProdInfo
                ' Ship information
                Dim shipinfo As New nordebex.objects.ordreopret.Shopinfo

                ' Accessories
                Dim accItems As New List(Of nordebex.objects.ordreopret.Accessory)
                'Check if the serviceorder is insert in to Service order
                Using sqlCon1 = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim ds1 As New DataSet
                    Dim SQLcmd1 As SqlCommand
                    Dim SQLDa1 As SqlDataAdapter
                    sqlCon1.Open()
                    ds1.Reset()
                    ' The order's tbl_repairOrder row carries most request details: defect,
                    ' purchase date, IMEI, lock code, owner, shop and delivery address. ExternData
                    ' adds model, maker, product name, remark, accessories and the order date.
                    SQLcmd1 = New SqlCommand("select * from tbl_repairOrder where  ordrenummer =@ordrenummer", sqlCon1)
                    SQLcmd1.Parameters.AddWithValue("ordrenummer", item.Item("ordrenummer").ToString)
                    SQLDa1 = New SqlDataAdapter(SQLcmd1)
                    SQLDa1.Fill(ds1, "tbl_repairOrder")
                    ' An ExternData order without its tbl_repairOrder row is left unfetched until
                    ' the row is there.
                    If ds1.Tables(0).Rows.Count = 0 Then Continue For

                    ' Fixed debitor number for this source; the second source uses a different
                    ' fixed value.
                    header.DebitorNumber = "D37843"
                    ' aftalenr picks the project name: one exact text selects that name, and
                    ' anything else, including empty, selects the other.
                    If ds1.Tables(0).Rows(0).Item("aftalenr").ToString = "lorvaNo" Then
                        header.ProjectName = "lorvaNo"
                    Else
                        header.ProjectName = "nordebex"
                    End If
                    orderinfo.CustomerOrderNumber = item.Item("ordrenummer").ToString
                    ' Both texts pass through CleanInput and are joined by a line break, e.g.
                    ' "Screen: cracked!" and "Call first." give "Screen cracked", CRLF, "Call
                    ' first"; an empty remark leaves a trailing line break.
                    orderinfo.DefectDescription = CleanInput(ds1.Tables(0).Rows(0).Item("Fejlbeskrivelse").ToString) & vbCrLf & CleanInput(item.Item("Remark").ToString)
                    orderinfo.OrderDate = item.Item("dato")
                    ' A NULL Salgsdato becomes Nothing rather than DBNull.
                    orderinfo.POP = If(IsDBNull(ds1.Tables(0).Rows(0).Item("Salgsdato")), Nothing, ds1.Tables(0).Rows(0).Item("Salgsdato"))

                    prodinfo.ImeiNumber = ds1.Tables(0).Rows(0).Item("ImeiInd").ToString
                    prodinfo.LockCode = ds1.Tables(0).Rows(0).Item("laasekode").ToString
                    prodinfo.Manufacturer = item.Item("Producent").ToString
                    prodinfo.ModelCode = item.Item("Model").ToString


                    prodinfo.ObjectName = item.Item("Nokiaprod").ToString

                    prodinfo.SerialNumber = ds1.Tables(0).Rows(0).Item("SerialnrInd").ToString
                    ' Tilbehør is split on commas with no trimming, e.g. "Charger, Case" gives the
                    ' types "Charger" and " Case"; an empty text still yields one accessory with
                    ' an empty type.
                    For Each tilbehor In item.item("Tilbehør").split(",")
                        Dim tilbehoritem As New nordebex.objects.ordreopret.Accessory
                        tilbehoritem.Type = tilbehor
                        accItems.Add(tilbehoritem)
                    Next

                    prodinfo.Accessories = accItems
                    ' Forsikring is compared with the text "True", which is how a Boolean column
                    ' value reads through ToString; otherwise the Insurance object stays at its
                    ' defaults.
                    If ds1.Tables(0).Rows(0).Item("Forsikring").ToString = "True" Then
                        Insurance.Deductible = ds1.Tables(0).Rows(0).Item("Selvrisiko").ToString
                        Insurance.EmailAddress = ""
                        Insurance.InsuranceNr = ds1.Tables(0).Rows(0).Item("Policenr").ToString
                        Insurance.Name = ds1.Tables(0).Rows(0).Item("Forsikringselskab").ToString
                        Insurance.PreApprovedAmount = ""
                    End If
                    Ownerinfo.Address = ds1.Tables(0).Rows(0).Item("EjerAdresse").ToString
                    Ownerinfo.City = ds1.Tables(0).Rows(0).Item("EjerBy").ToString
                    Ownerinfo.CustomerID = ""
                    Ownerinfo.DeliveryMethod = ""
                    Ownerinfo.EmailAddress = ds1.Tables(0).Rows(0).Item("EjerEmail").ToString
                    Ownerinfo.Name = ds1.Tables(0).Rows(0).Item("EjerNavn").ToString
                    Ownerinfo.PostalCode = ds1.Tables(0).Rows(0).Item("EjerPost").ToString
                    ' An order without Salgsdato has no purchase date.
                    Ownerinfo.PurchaseDate = orderinfo.POP
                    Ownerinfo.TelephoneNr = ds1.Tables(0).Rows(0).Item("EjerMobil").ToString

                    ' BetalingsForm "G" is the only value that marks the owner's repair as under
                    ' warranty.
                    If ds1.Tables(0).Rows(0).Item("BetalingsForm").ToString = "G" Then
                        Ownerinfo.Warranty = "True"
                    Else
                        Ownerinfo.Warranty = "False"
                    End If


                    shopinfo.Address = ds1.Tables(0).Rows(0).Item("ButikAdresse").ToString
                    shopinfo.City = ds1.Tables(0).Rows(0).Item("ButikBy").ToString
                    shopinfo.EmailAddress = ds1.Tables(0).Rows(0).Item("ButikEmail").ToString
                    shopinfo.Name = ds1.Tables(0).Rows(0).Item("Butik").ToString
                    shopinfo.OrderNo = ds1.Tables(0).Rows(0).Item("ButikOrdreNummer").ToString
                    shopinfo.PostalCode = ds1.Tables(0).Rows(0).Item("ButikPost").ToString
                    shopinfo.TelephoneNr = ""

                    ' The ship-to section reuses the shop type, and its email is the shop's email,
                    ' as no separate ship-to email is read.
                    shipinfo.Address = ds1.Tables(0).Rows(0).Item("LeverTilAdresse").ToString
                    shipinfo.City = ds1.Tables(0).Rows(0).Item("LeverTilBy").ToString
                    shipinfo.EmailAddress = ds1.Tables(0).Rows(0).Item("ButikEmail").ToString
                    shipinfo.Name = ds1.Tables(0).Rows(0).Item("Levertil").ToString
                    shipinfo.PostalCode = ds1.Tables(0).Rows(0).Item("LeverTilPost").ToString
                    shipinfo.TelephoneNr = ""
                End Using
                ' Unlike the second source, this request includes ShiptoInfo; accessories travel
                ' inside ProdInfo.
                Dim request As New nordebex.objects.ordreopret.Request With {
                        .ShopInfo = shopinfo,
                        .HeaderInfo = header,
                        .Insurance = Insurance,
                        .OrderInfo = orderinfo,
                        .OwnerInfo = Ownerinfo,
                        .ProdInfo = prodinfo,
                        .ShiptoInfo = shipinfo
                    }

                list.Add(request)
                ' Marks the ExternData row fetched on a new connection once its request is in the
                ' list; this is what stops the outer query from returning it again.
                Using sqlCon1 = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    sqlCon1.Open()
                    ' EdiHentet is set to the text 'true'; the selection only tests for NULL, so
                    ' any non-null value counts as fetched.
                    Dim updatesql = New SqlCommand("update  ExternData set  EdiHentet='true' where id =@id", sqlCon1)
                    updatesql.Parameters.AddWithValue("id", item.item("id").ToString)
                    updatesql.ExecuteNonQuery()
                    sqlCon1.Close()
                End Using
            Next ' and of for each
        End Using


        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim sqlCmd As SqlCommand
            Dim sqlDa As SqlDataAdapter
            Dim ds As New DataSet

            sqlCon.Open()
            ds.Reset()
            ' Second source: packing-list rows for a fixed recipient name that are unfetched and
            ' newer than a fixed cutoff date, newest id first.
            sqlCmd = New SqlCommand("select * from  tbl_LorvaNo_pakkeliste where  Levertil = 'Melteno Micro Services GmbH' and EdiHentet is null and dato > '2017-04-01' order by id desc", sqlCon)

            sqlDa = New SqlDataAdapter(sqlCmd)
            sqlDa.Fill(ds, " tbl_LorvaNo_pakkeliste")

            For Each item In ds.Tables(0).Rows
                ' headerinformation 
                Dim header As New nordebex.objects.ordreopret.HeaderInfo
                ' orderinformation 
                Dim orderinfo As New nordebex.objects.ordreopret.OrderInfo
                ' Insurance information
                Dim Insurance As New nordebex.objects.ordreopret.Insurance
                ' Owner information 
                Dim Ownerinfo As New nordebex.objects.ordreopret.OwnerInfo
                ' Shop information
                Dim shopinfo As New nordebex.objects.ordreopret.Shopinfo
                ' Product information
                Dim prodinfo As New nordebex.objects.ordreopret.ProdInfo

                ' Accessories
                Dim accItems As New List(Of nordebex.objects.ordreopret.Accessory)

                Using sqlCon1 = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    Dim ds1 As New DataSet
                    Dim SQLcmd1 As SqlCommand
                    Dim SQLDa1 As SqlDataAdapter
                    sqlCon1.Open()
                    ds1.Reset()
                    SQLcmd1 = New SqlCommand("select * from LorvaNo_Serivceorder where  CustomerOrderNumber =@CustomerOrderNumber", sqlCon1)
                    ' The packing-list Ordrenummer is matched against CustomerOrderNumber in
                    ' LorvaNo_Serivceorder. The order number sent on to the partner is
                    ' ButikOrdreNummer, not this value.
                    SQLcmd1.Parameters.AddWithValue("CustomerOrderNumber", item.Item("Ordrenummer").ToString)
                    SQLDa1 = New SqlDataAdapter(SQLcmd1)
                    SQLDa1.Fill(ds1, "LorvaNo_Serivceorder")
                    ' A missing service-order row skips to the next packing-list row without
                    ' marking this one.
                    If ds1.Tables(0).Rows.Count = 0 Then Continue For

                    ' Fixed debitor number and project name for every order from this source.
                    header.DebitorNumber = "D40505"
                    header.ProjectName = "lorvaNo"
                    orderinfo.CustomerOrderNumber = item.Item("ButikOrdreNummer").ToString
                    ' The defect text is cleaned, but unlike the first source no remark is
                    ' appended.
                    orderinfo.DefectDescription = CleanInput(ds1.Tables(0).Rows(0).Item("CustFaultDescription").ToString)
                    ' OrderDate comes from the service-order row here, not from the packing list's
                    ' dato.
                    orderinfo.OrderDate = ds1.Tables(0).Rows(0).Item("OrderDate")
                    orderinfo.POP = If(IsDBNull(ds1.Tables(0).Rows(0).Item("PurchaseDate")), Nothing, ds1.Tables(0).Rows(0).Item("PurchaseDate"))

                    prodinfo.ImeiNumber = ds1.Tables(0).Rows(0).Item("ImeiNumber").ToString
                    prodinfo.LockCode = ds1.Tables(0).Rows(0).Item("LOCK_CODE").ToString
                    prodinfo.Manufacturer = ds1.Tables(0).Rows(0).Item("BrandName").ToString
                    prodinfo.ModelCode = ds1.Tables(0).Rows(0).Item("ModelCode").ToString


                    prodinfo.ObjectName = ds1.Tables(0).Rows(0).Item("ObjectName").ToString

                    prodinfo.SerialNumber = ds1.Tables(0).Rows(0).Item("SerialNumber").ToString
                    ' OrderType drives both insurance and warranty: "Insurance" fills only the
                    ' case number and a fixed company name, "Repair Within Warranty" sets Warranty
                    ' to "True", and any other type leaves Insurance at its defaults and Warranty
                    ' at "False".
                    If ds1.Tables(0).Rows(0).Item("OrderType").ToString = "Insurance" Then
                        Insurance.Deductible = ""
                        Insurance.EmailAddress = ""
                        Insurance.InsuranceNr = ds1.Tables(0).Rows(0).Item("INSURANCE_CASE_NO").ToString
                        Insurance.Name = "Melretro"
                        Insurance.PreApprovedAmount = ""
                    End If
                    Ownerinfo.Address = ds1.Tables(0).Rows(0).Item("Address").ToString
                    Ownerinfo.City = ds1.Tables(0).Rows(0).Item("Town").ToString
                    Ownerinfo.CustomerID = ""
                    ' DeliveryMethod is copied here, while the first source sends it empty.
                    Ownerinfo.DeliveryMethod = ds1.Tables(0).Rows(0).Item("DeliveryMethod").ToString
                    Ownerinfo.EmailAddress = ds1.Tables(0).Rows(0).Item("EmailAddress").ToString
                    Ownerinfo.Name = ds1.Tables(0).Rows(0).Item("Name").ToString
                    Ownerinfo.PostalCode = ds1.Tables(0).Rows(0).Item("PostalCode").ToString
                    ' As in the first source, an order without PurchaseDate has no purchase date.
                    Ownerinfo.PurchaseDate = orderinfo.POP
                    Ownerinfo.TelephoneNr = ds1.Tables(0).Rows(0).Item("MobilePhoneNr").ToString

                    If ds1.Tables(0).Rows(0).Item("OrderType").ToString = "Repair Within Warranty" Then
                        Ownerinfo.Warranty = "True"
                    Else
                        Ownerinfo.Warranty = "False"
                    End If
                    ' Shop details come from CUSTTABLE through the "C5" connection string, keyed
                    ' by FromScCode. With no matching row the order is left unfetched.
                    Using sqlCon4 = New SqlConnection(ConfigurationManager.ConnectionStrings("C5").ConnectionString)
                        Dim DSC5 As New DataSet
                        Dim SQLcmdC5 As SqlCommand
                        Dim SQLDaC5 As SqlDataAdapter
                        sqlCon4.Open()
                        DSC5.Reset()
                        SQLcmdC5 = New SqlCommand("select * from CUSTTABLE where  OSSNUMBER = @OSSNUMBER", sqlCon4)
                        SQLcmdC5.Parameters.AddWithValue("OSSNUMBER", ds1.Tables(0).Rows(0).Item("FromScCode").ToString)
                        SQLDaC5 = New SqlDataAdapter(SQLcmdC5)
                        SQLDaC5.Fill(DSC5, "CUSTTABLE")
                        ' Continue For leaves both Using blocks, disposing their connections, and
                        ' skips the list entry and the marking below.
                        If DSC5.Tables(0).Rows.Count = 0 Then Continue For
                        shopinfo.Address = DSC5.Tables(0).Rows(0).Item("ADDRESS1").ToString
                        ' City and PostalCode both get the same combined ZIPCITY text.
                        shopinfo.City = DSC5.Tables(0).Rows(0).Item("ZIPCITY").ToString
                        shopinfo.EmailAddress = DSC5.Tables(0).Rows(0).Item("EMAIL").ToString
                        shopinfo.Name = DSC5.Tables(0).Rows(0).Item("NAME").ToString
                        ' OrderNo is the service-order CustomerOrderNumber, which equals the
                        ' packing-list Ordrenummer used to find it.
                        shopinfo.OrderNo = ds1.Tables(0).Rows(0).Item("CustomerOrderNumber").ToString
                        shopinfo.PostalCode = DSC5.Tables(0).Rows(0).Item("ZIPCITY").ToString
                        shopinfo.TelephoneNr = ""
                    End Using

                    ' ShiptoInfo is not assigned for this source.
                    Dim request As New nordebex.objects.ordreopret.Request With {
                            .ShopInfo = shopinfo,
                            .HeaderInfo = header,
                            .Insurance = Insurance,
                            .OrderInfo = orderinfo,
                            .OwnerInfo = Ownerinfo,
                            .ProdInfo = prodinfo
                        }
                    list.Add(request)
                End Using

                ' Reached only when both lookups found a row; marks the packing-list row fetched
                ' after its request was added.
                Using sqlCon1 = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
                    sqlCon1.Open()
                    Dim updatesql = New SqlCommand("update  tbl_LorvaNo_pakkeliste set  EdiHentet='true' where id =@id", sqlCon1)
                    updatesql.Parameters.AddWithValue("id", item.item("id").ToString)
                    updatesql.ExecuteNonQuery()
                    sqlCon1.Close()
                End Using
            Next ' and of for each

        End Using

        ' Orders from the first source come before the second; an empty list means nothing new was
        ' found.
        Return list

    End Function
    ''' <summary>
    ''' Stores one incoming order as a new tbl_oss_upload_ftp row and returns its new id as text. If
    ''' DAT_service_ordre already holds a row with the same CustomerOrderNumber, it returns "is
    ''' created" and inserts nothing; an insert error returns "Error " plus the message. This method
    ''' never writes to DAT_service_ordre, so the check only stops posts whose number already exists
    ''' in that table.
    ''' </summary>
    Public Function PostOrdre(ByVal json As nordebex.objects.ordre.Class1) As String
        Dim insertedid As String = ""
        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim sqlCmd As SqlCommand
            Dim sqlDa As SqlDataAdapter
            Dim ds As New DataSet

            sqlCon.Open()
            ds.Reset()
            sqlCmd = New SqlCommand("select * from DAT_service_ordre where  CustomerOrderNumber = @CustomerOrderNumber  ", sqlCon)
            sqlCmd.Parameters.AddWithValue("CustomerOrderNumber", json.Request.OrderInfo.CustomerOrderNumber)
            sqlDa = New SqlDataAdapter(sqlCmd)
            sqlDa.Fill(ds, "DAT_service_ordre")
            If ds.Tables(0).Rows.Count > 0 Then
                Return "is created"
            Else

                ' OUTPUT Inserted.id makes the insert return the new row's id, which ExecuteScalar
                ' reads below; parameters are matched by name, so the order they are added in does
                ' not matter.
                SQLcmd = New SqlCommand("INSERT INTO  tbl_oss_upload_ftp (OSSKundenr,Projectname,Kundeordrenr,OpretDato,SalgsDato,Fejlbeskrivelse,FejlKode,Model,Type,Producent,Imei,Serialnr,Laasekode,Tilbehor,Forsikringsnr,Forsikringselskab,ForsikringsEmail,Maxpris,Selvrisiko,EjerNavn,EjerAdresse,EjerPostnr,EjerBy,EjerTlf,EjerEmail,Garanti,Returslutkunde,Kunderefnr,Shopnavn,ShopAdresse,ShopPostnr,ShopBy,ShopTlf,ShopEmail,Levnavn,levadresse,levco,levpostnr,levby,LeveringEmail,Komentar) OUTPUT Inserted.id VALUES (@OSSKundenr,@Projectname,@Kundeordrenr,@OpretDato,@SalgsDato,@Fejlbeskrivelse,@FejlKode,@Model,@Type,@Producent,@Imei,@Serialnr,@Laasekode,@Tilbehor,@Forsikringsnr,@Forsikringselskab,@ForsikringsEmail,@Maxpris,@Selvrisiko,@EjerNavn,@EjerAdresse,@EjerPostnr,@EjerBy,@EjerTlf,@EjerEmail,@Garanti,@Returslutkunde,@Kunderefnr,@Shopnavn,@ShopAdresse,@ShopPostnr,@ShopBy,@ShopTlf,@ShopEmail,@Levnavn,@levadresse,@levco,@levpostnr,@levby,@LeveringEmail,@Komentar)", sqlCon)
                SQLcmd.Parameters.AddWithValue("Projectname", json.Request.HeaderInfo.ProjectName)
                ' This fixed OSSKundenr is the same value nordebexStatus filters on. Orders
                ' inserted here can only be found by that lookup once their Ordrenummer is filled.
                SQLcmd.Parameters.AddWithValue("OSSKundenr", "OSS0097")
                ' nordebexStatus looks up Kundeordrenr with an Integer id turned into text. A
                ' customer order number that is not a plain integer cannot be matched there.
                SQLcmd.Parameters.AddWithValue("Kundeordrenr", json.Request.OrderInfo.CustomerOrderNumber)
                SQLcmd.Parameters.AddWithValue("OpretDato", json.Request.OrderInfo.OrderDate)
                ' A missing purchase date (POP is Nothing) is stored as NULL through DBNull.Value.
                SQLcmd.Parameters.AddWithValue("SalgsDato", If(json.Request.OrderInfo.POP, DBNull.Value))
                SQLcmd.Parameters.AddWithValue("Fejlbeskrivelse", json.Request.OrderInfo.DefectDescription)
                SQLcmd.Parameters.AddWithValue("FejlKode", json.Request.OrderInfo.DefectCode)
                SQLcmd.Parameters.AddWithValue("Model", json.Request.ProdInfo.ModelCode)
                SQLcmd.Parameters.AddWithValue("Type", json.Request.ProdInfo.ObjectName)
                SQLcmd.Parameters.AddWithValue("Producent", json.Request.ProdInfo.Manufacturer)
                SQLcmd.Parameters.AddWithValue("Imei", json.Request.ProdInfo.ImeiNumber)
                SQLcmd.Parameters.AddWithValue("Serialnr", json.Request.ProdInfo.SerialNumber)
                SQLcmd.Parameters.AddWithValue("Laasekode", json.Request.ProdInfo.LockCode)
                SQLcmd.Parameters.AddWithValue("Forsikringsnr", json.Request.Insurance.InsuranceNr)
                SQLcmd.Parameters.AddWithValue("Forsikringselskab", json.Request.Insurance.Name)
                SQLcmd.Parameters.AddWithValue("ForsikringsEmail", json.Request.Insurance.EmailAddress)
                SQLcmd.Parameters.AddWithValue("Maxpris", json.Request.Insurance.PreApprovedAmount)
                SQLcmd.Parameters.AddWithValue("Selvrisiko", json.Request.Insurance.Deductible)
                SQLcmd.Parameters.AddWithValue("EjerNavn", json.Request.OwnerInfo.Name)
                SQLcmd.Parameters.AddWithValue("EjerAdresse", json.Request.OwnerInfo.Address)
                SQLcmd.Parameters.AddWithValue("EjerPostnr", json.Request.OwnerInfo.PostalCode)
                SQLcmd.Parameters.AddWithValue("EjerBy", json.Request.OwnerInfo.City)
                SQLcmd.Parameters.AddWithValue("EjerTlf", json.Request.OwnerInfo.TelephoneNr)
                SQLcmd.Parameters.AddWithValue("EjerEmail", json.Request.OwnerInfo.EmailAddress)
                ' Only the exact value "Y" marks warranty; "y", "True" or an empty value are all
                ' stored as "False".
                If json.Request.OwnerInfo.Warranty = "Y" Then
                    SQLcmd.Parameters.AddWithValue("Garanti", "True")
                Else
                    SQLcmd.Parameters.AddWithValue("Garanti", "False")

                End If
                ' Only "1" sets Returslutkunde to "True"; any other value, such as "2" or empty,
                ' stores "False".
                If json.Request.OwnerInfo.DeliveryMethod = "1" Then
                    SQLcmd.Parameters.AddWithValue("Returslutkunde", "True")
                Else
                    SQLcmd.Parameters.AddWithValue("Returslutkunde", "False")
                End If

                SQLcmd.Parameters.AddWithValue("Kunderefnr", json.Request.ShopInfo.OrderNo)
                SQLcmd.Parameters.AddWithValue("Shopnavn", json.Request.ShopInfo.Name)
                SQLcmd.Parameters.AddWithValue("ShopAdresse", json.Request.ShopInfo.Address)
                SQLcmd.Parameters.AddWithValue("ShopPostnr", json.Request.ShopInfo.PostalCode)
                SQLcmd.Parameters.AddWithValue("ShopBy", json.Request.ShopInfo.City)
                SQLcmd.Parameters.AddWithValue("ShopTlf", json.Request.ShopInfo.TelephoneNr)
                SQLcmd.Parameters.AddWithValue("ShopEmail", json.Request.ShopInfo.EmailAddress)
                SQLcmd.Parameters.AddWithValue("Levnavn", json.Request.ShipToInfo.Name)
                SQLcmd.Parameters.AddWithValue("levadresse", json.Request.ShipToInfo.Address)
                SQLcmd.Parameters.AddWithValue("levpostnr", json.Request.ShipToInfo.PostalCode)
                SQLcmd.Parameters.AddWithValue("levby", json.Request.ShipToInfo.City)
                SQLcmd.Parameters.AddWithValue("levco", json.Request.ShipToInfo.TelephoneNr)
                SQLcmd.Parameters.AddWithValue("LeveringEmail", json.Request.ShipToInfo.EmailAddress)
                SQLcmd.Parameters.AddWithValue("Komentar", json.Request.GeneralInfo)
                ' Accessory types are joined with "-" and the trailing dash is removed, e.g.
                ' Charger and Case give "Charger-Case-" then "Charger-Case"; no accessories give
                ' an empty text.
                Dim tilbehor As String = ""
                For Each accessory In json.Request.ProdInfo.Accessories
                    tilbehor &= accessory.Type & "-"
                Next
                If tilbehor.Length > 0 Then
                    tilbehor = tilbehor.Substring(0, tilbehor.Length - 1)
                End If
                SQLcmd.Parameters.AddWithValue("Tilbehor", tilbehor)
                Try
                    ' ExecuteScalar returns the OUTPUT id, converted to text by the assignment.
                    insertedid = SQLcmd.ExecuteScalar
                Catch ex As Exception
                    ' Errors are returned as text rather than thrown, so callers must check for
                    ' the "Error " prefix.
                    Return "Error " & ex.Message
                End Try
                Return insertedid
            End If

        End Using

    End Function


    ''' <summary>
    ''' Records a partner status update for order id after checking that the order exists in
    ''' ExternData, returning "OK", "order not found" or "Error " plus a message. Each status entry
    ''' gets one DAT_service_Status row that repeats the shared Statusinfo and Offer values, then
    ''' one parts row per used part linked to it, then one ExternStatus event. The inserts are not
    ''' grouped in a transaction; an error returns at once, and rows written before it remain.
    ''' </summary>
    Public Function DATStatus(id As Integer, ByVal json As nordebex.objects.Status.Class1) As String

        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)

            Dim sqlCmd As SqlCommand
            Dim sqlDa As SqlDataAdapter
            Dim ds As New DataSet

            sqlCon.Open()
            ds.Reset()
            ' Only existence matters here; no ExternData column is read.
            sqlCmd = New SqlCommand("select * from ExternData where  Ordrenummer = @id", sqlCon)
            sqlCmd.Parameters.AddWithValue("id", id)
            sqlDa = New SqlDataAdapter(sqlCmd)
            sqlDa.Fill(ds, "ExternData")


            If ds.Tables(0).Rows.Count > 0 Then

                ' An empty status list stores nothing but still returns "OK".
                For Each item In json.Request.Status
                    SQLcmd = New SqlCommand("INSERT INTO DAT_service_Status (StatusNo, StatusDate, StatusDescription, WorkDescCode, WorkDescription, ParcelNo, OrderResult, NewIMEI, OfferPrice, OfferPayBy, OfferDescription,Ordrenummer,DatOrdrenummer,ImageLink) OUTPUT Inserted.id VALUES (@StatusNo, @StatusDate, @StatusDescription, @WorkDescCode, @WorkDescription, @ParcelNo, @OrderResult, @NewIMEI, @OfferPrice, @OfferPayBy, @OfferDescription,@Ordrenummer,@DatOrdrenummer, @ImageLink)", sqlCon)
                    SQLcmd.Parameters.AddWithValue("StatusNo", item.StatusNo)
                    SQLcmd.Parameters.AddWithValue("StatusDate", item.StatusDate)
                    SQLcmd.Parameters.AddWithValue("StatusDescription", item.StatusDescription)
                    ' These values come from the shared Statusinfo and Offer sections, so every
                    ' status row from one call carries the same copies.
                    SQLcmd.Parameters.AddWithValue("WorkDescCode", json.Request.Statusinfo.WorkDescCode)
                    SQLcmd.Parameters.AddWithValue("WorkDescription", json.Request.Statusinfo.WorkDescription)
                    SQLcmd.Parameters.AddWithValue("ParcelNo", json.Request.Statusinfo.ParcelNo)
                    SQLcmd.Parameters.AddWithValue("OrderResult", json.Request.Statusinfo.OrderResult)
                    SQLcmd.Parameters.AddWithValue("NewIMEI", json.Request.Statusinfo.NewIMEI)
                    SQLcmd.Parameters.AddWithValue("OfferPrice", json.Request.Offer.Price)
                    SQLcmd.Parameters.AddWithValue("OfferPayBy", json.Request.Offer.PayBy)
                    SQLcmd.Parameters.AddWithValue("OfferDescription", json.Request.Offer.OfferDescription)
                    SQLcmd.Parameters.AddWithValue("Ordrenummer", id)
                    ' DatOrdrenummer takes each entry's YourOrderNo, while Ordrenummer is the id
                    ' passed to the call.
                    SQLcmd.Parameters.AddWithValue("DatOrdrenummer", item.YourOrderNo)
                    Dim imagelinks As String = ""
                    ' Each link is followed by two spaces, e.g. "a" and "b" give "a  b  ".
                    For Each imagelink As String In json.Request.Offer.ImageLink
                        imagelinks = imagelinks & imagelink & "  "
                    Next
                    SQLcmd.Parameters.AddWithValue("ImageLink", imagelinks)
                    Dim insertedid As String
                    Try
                        ' insertedid holds the new status row's id, which links the parts rows
                        ' below.
                        insertedid = SQLcmd.ExecuteScalar
                    Catch ex As Exception
                        Return "Error " & ex.Message
                    End Try
                    ' The same UsedParts list is written again for every status entry, each time
                    ' linked to that entry's new status id.
                    For Each part In json.Request.UsedParts

                        Dim SQLcmd1 = New SqlCommand("INSERT INTO DAT_service_Status_parts ( Statusid, partNo, partDescription, partQty, Warranty) OUTPUT Inserted.Statusid VALUES (@Statusid, @partNo, @partDescription, @partQty, @Warranty)", sqlCon)
                        SQLcmd1.Parameters.AddWithValue("Statusid", insertedid)
                        SQLcmd1.Parameters.AddWithValue("partNo", part.partNo)
                        SQLcmd1.Parameters.AddWithValue("partDescription", part.partDescription)
                        SQLcmd1.Parameters.AddWithValue("partQty", part.partQty)
                        SQLcmd1.Parameters.AddWithValue("Warranty", part.Warranty)

                        Try
                            ' The OUTPUT here returns the Statusid just inserted, so insertedid
                            ' keeps the same status id for the next part.
                            insertedid = SQLcmd1.ExecuteScalar
                        Catch ex As Exception
                            Return "Error " & ex.Message

                        End Try
                    Next
                    ' One event per status entry, with the call's id in both Ordrenummer and
                    ' Externordrenr and the status number as the event type.
                    Dim SQLcmd2 = New SqlCommand("INSERT INTO ExternStatus ( Ordrenummer, EventDateTime, EventType, EventInformation, Externordrenr) OUTPUT Inserted.Ordrenummer VALUES (@Ordrenummer, @EventDateTime, @EventType, @EventInformation, @Externordrenr)", sqlCon)
                    SQLcmd2.Parameters.AddWithValue("Ordrenummer", id)
                    SQLcmd2.Parameters.AddWithValue("EventDateTime", item.StatusDate)
                    SQLcmd2.Parameters.AddWithValue("EventType", item.StatusNo)
                    SQLcmd2.Parameters.AddWithValue("EventInformation", item.StatusDescription)
                    SQLcmd2.Parameters.AddWithValue("Externordrenr", id)
                    ' Unlike the other inserts, a failure here is not caught and propagates to the
                    ' caller.
                    SQLcmd2.ExecuteScalar()

                Next
                Return "OK"
            Else
                Return "order not found"
            End If
        End Using
    End Function

    ''' <summary>
    ''' Strips a fixed set of punctuation and control characters while letters, digits, spaces and
    ''' line breaks stay, e.g. "Don't drop (it)!" becomes "Dont drop it". The doubled quote inside
    ''' the pattern is one double-quote character, which is removed too.
    ''' </summary>
    Function CleanInput(strIn As String) As String
        ' Replace invalid characters with empty strings. 
        Try
            Return Regex.Replace(strIn, "[`~!@#$%^&*()_\-=+\[\]\{\}\|;:,'´./<>?\b\t\34""]", "")
            ' If we fail when replacing invalid characters,  
            ' we should return Empty. 
        Catch e As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads the stored offer replies back, oldest first.
    ''' </summary>
    Public Function nordebexOfferreply() As List(Of nordebex.objects.Status.Offerreply)
        ' Every DAT_service_Offerreply row is returned; an empty table gives an empty list, not
        ' Nothing.
        Dim replies As New List(Of nordebex.objects.Status.Offerreply)
        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            Dim ds As New DataSet
            sqlCon.Open()
            Dim sqlDa As New SqlDataAdapter(New SqlCommand("select * from DAT_service_Offerreply order by id", sqlCon))
            sqlDa.Fill(ds, "DAT_service_Offerreply")
            For Each row In ds.Tables(0).Rows
                ' Price and Comment are turned into text, while DateTime is assigned from the raw
                ' column value without a NULL check.
                replies.Add(New nordebex.objects.Status.Offerreply With {.Offerreply = row.Item("Offerreply").ToString, .Price = row.Item("Price").ToString, .DateTime = row.Item("DateTime"), .Comment = row.Item("Comment").ToString})
            Next
        End Using
        Return replies
    End Function
    ''' <summary>
    ''' Stores a partner's offer reply and returns the new id, or an "Error" text.
    ''' </summary>
    Public Function DATOfferreply(ByVal value As nordebex.objects.Status.Offerreply) As String
        ' Uses its own connection and one insert whose OUTPUT returns the new id.
        Using sqlCon = New SqlConnection(ConfigurationManager.ConnectionStrings("RSSQL").ConnectionString)
            sqlCon.Open()
            ' [DateTime] is bracketed because the column name is also a SQL type name.
            Dim SQLcmd = New SqlCommand("INSERT INTO DAT_service_Offerreply (Offerreply, Price, [DateTime], Comment) OUTPUT Inserted.id VALUES (@Offerreply, @Price, @DateTime, @Comment)", sqlCon)
            SQLcmd.Parameters.AddWithValue("Offerreply", value.Offerreply)
            SQLcmd.Parameters.AddWithValue("Price", value.Price)
            SQLcmd.Parameters.AddWithValue("DateTime", value.DateTime)
            SQLcmd.Parameters.AddWithValue("Comment", value.Comment)
            Try
                ' The returned id is converted to text for the String result, and errors come back
                ' as text instead of being thrown.
                Return SQLcmd.ExecuteScalar
            Catch ex As Exception
                Return "Error " & ex.Message
            End Try
        End Using
    End Function
End Class
