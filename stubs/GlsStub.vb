' Stand-in for the GLS shipment API, which can't be reached from here. It listens on the address
' it is given and answers POST .../ws/DK/V1/CreateShipment with a new ConsignmentId and, as PDF, a
' one-page label naming the delivery address it was sent (rendered by the report stand-in).
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Stimulsoft.Report

Module GlsStub
    Sub Main(args As String())
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0))
        listener.Start()
        Dim consignment = CLng((Date.UtcNow - New Date(2020, 1, 1)).TotalSeconds) * 100
        Do
            Dim context = listener.GetContext()
            Dim answer = ""
            context.Response.StatusCode = 404
            Try
                If context.Request.HttpMethod = "POST" AndAlso context.Request.Url.AbsolutePath.EndsWith("/ws/DK/V1/CreateShipment") Then
                    Dim shipment = JObject.Parse(New StreamReader(context.Request.InputStream).ReadToEnd())
                    Dim delivery = shipment("Addresses")("Delivery")
                    consignment += 1
                    Dim report As New StiReport()
                    report.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GlsLabel.mrt"))
                    report.Dictionary.Variables("ConsignmentId").Value = consignment
                    For Each name In {"Name1", "Street1", "ZipCode", "City"}
                        report.Dictionary.Variables(name).Value = CStr(delivery(name))
                    Next
                    report.Render()
                    Using label As New MemoryStream()
                        report.ExportDocument(StiExportFormat.Pdf, label)
                        answer = New JObject(New JProperty("ConsignmentId", consignment.ToString()), New JProperty("PDF", Convert.ToBase64String(label.ToArray()))).ToString()
                    End Using
                    context.Response.StatusCode = 200
                End If
            Catch ex As Exception
                context.Response.StatusCode = 400
                answer = New JObject(New JProperty("Message", ex.Message)).ToString()
            End Try
            Dim bytes = Encoding.UTF8.GetBytes(answer)
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
