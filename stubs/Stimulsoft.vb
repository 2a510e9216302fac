' Stand-in for the Stimulsoft report library, which no registry here serves. A plain renderer: a
' template is text in which {Name} marks a variable; Render fills in the values, and
' ExportDocument writes the rendered lines as a one-page PDF or as a PNG image.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions
Imports Stimulsoft.Report.Dictionary

Namespace Global.Stimulsoft.Report
    Public Enum StiExportFormat
        Pdf
        ImagePng
    End Enum

    Public Class StiReport
        Private template As String = ""
        Private rendered As String = ""
        Public ReadOnly Property Dictionary As New StiDictionary

        ''' <summary>
        ''' Reads the template as plain text and declares each {Name} it contains as a variable.
        ''' Stimulsoft's Load instead parses an .mrt report definition, whose dictionary declares
        ''' the variables.
        ''' </summary>
        Public Sub Load(path As String)
            template = File.ReadAllText(path)
            For Each m As Match In Regex.Matches(template, "\{(\w+)\}")
                Dictionary.Variables.Add(m.Groups(1).Value)
            Next
        End Sub

        Public Sub Render()
            rendered = Regex.Replace(template, "\{(\w+)\}", Function(m) Convert.ToString(Dictionary.Variables(m.Groups(1).Value).Value))
        End Sub

        ''' <summary>
        ''' Only two formats exist here, and neither uses any layout from the template. PDF output
        ''' is one page of Helvetica text lines, and PNG output is a 600-pixel-wide bitmap of the
        ''' same lines, whereas Stimulsoft exports the report's designed pages.
        ''' </summary>
        Public Sub ExportDocument(format As StiExportFormat, stream As Stream)
            Dim lines = rendered.Replace(vbCr, "").TrimEnd(vbLf(0)).Split(vbLf(0))
            If format = StiExportFormat.ImagePng Then
                Using bmp As New Bitmap(600, 40 + 20 * lines.Length), g = Graphics.FromImage(bmp), font As New Font(FontFamily.GenericSansSerif, 12)
                    g.Clear(Color.White)
                    For i = 0 To lines.Length - 1
                        g.DrawString(lines(i), font, Brushes.Black, 20, 20 + 20 * i)
                    Next
                    bmp.Save(stream, Imaging.ImageFormat.Png)
                End Using
                Return
            End If
            Dim text As New StringBuilder("BT /F1 12 Tf 50 800 Td 16 TL")
            For Each line In lines
                text.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
            Next
            text.Append(" ET")
            Dim objects = {"<< /Type /Catalog /Pages 2 0 R >>", "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
                "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
                "<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream"}
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i = 0 To objects.Length - 1
                offsets.Add(pdf.Length)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset In offsets
                pdf.Append(offset.ToString("0000000000") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer << /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            Dim bytes = Encoding.GetEncoding(1252).GetBytes(pdf.ToString())
            stream.Write(bytes, 0, bytes.Length)
        End Sub
    End Class
End Namespace

Namespace Global.Stimulsoft.Report.Dictionary
    Public Class StiDictionary
        ''' <summary>
        ''' Nothing in this stub reads this list when rendering, unlike Stimulsoft, which draws on
        ''' the report's data sources during Render.
        ''' </summary>
        Public ReadOnly Property Databases As New List(Of StiSqlDatabase)
        Public ReadOnly Property Variables As New StiVariablesCollection
    End Class

    Public Class StiSqlDatabase
        Public ReadOnly Property Name As String
        Public ReadOnly Property ConnectionString As String

        Public Sub New(name As String, connectionString As String)
            Me.Name = name
            Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class StiVariable
        Public Property Value As Object
    End Class

    Public Class StiVariablesCollection
        Private ReadOnly items As New Dictionary(Of String, StiVariable)

        Friend Sub Add(name As String)
            If Not items.ContainsKey(name) Then items.Add(name, New StiVariable)
        End Sub

        ' A name the template does not hold gives Nothing.
        Default Public ReadOnly Property Item(name As String) As StiVariable
            Get
                Dim variable As StiVariable = Nothing
                items.TryGetValue(name, variable)
                Return variable
            End Get
        End Property
    End Class
End Namespace
