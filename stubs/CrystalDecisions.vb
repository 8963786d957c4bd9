' Stand-in for the Crystal Reports runtime (a Windows report renderer that no registry here serves).
' It holds only what the page uses; Export writes a plain PDF with one line of text for each row
' of the data source's first table instead of the report's layout.

Namespace CrystalDecisions.Web
    ' Server control that shows nothing.
    Public Class CrystalReportViewer
        Inherits System.Web.UI.Control
    End Class
End Namespace

Namespace CrystalDecisions.Shared
    Public Enum ExportDestinationType
        DiskFile = 1
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum

    Public Class DiskFileDestinationOptions
        Public Property DiskFileName As String
    End Class

    Public Class PdfRtfWordFormatOptions
    End Class

    Public Class ExportOptions
        Public Property ExportDestinationType As ExportDestinationType
        Public Property ExportFormatType As ExportFormatType
        Public Property DestinationOptions As Object
        Public Property FormatOptions As Object
    End Class
End Namespace

Namespace CrystalDecisions.CrystalReports.Engine
    Public Class PrintOptions
        Public Property PaperSize As Integer
    End Class

    Public Class ReportDocument
        Private Const LinesPerPage As Integer = 64
        Private source As DataSet
        Public ReadOnly Property PrintOptions As New PrintOptions
        Public ReadOnly Property ExportOptions As New CrystalDecisions.Shared.ExportOptions

        ''' <summary>
        ''' This stub only checks that the file exists and reads nothing from it, unlike Crystal
        ''' Reports, whose Load opens the report definition that later shapes the export.
        ''' </summary>
        Public Sub Load(ByVal filename As String)
            If Not IO.File.Exists(filename) Then Throw New IO.FileNotFoundException("Report file not found", filename)
        End Sub

        Public Sub SetDataSource(ByVal dataSet As DataSet)
            source = dataSet
        End Sub

        ' Releases the report's data.
        Public Sub Dispose()
            source = Nothing
        End Sub

        ''' <summary>
        ''' ExportDestinationType, ExportFormatType and FormatOptions are ignored here, and the file
        ''' always goes to DiskFileName as PDF, whereas the real Export follows the destination and
        ''' format it is given.
        ''' </summary>
        Public Sub Export(ByVal options As CrystalDecisions.Shared.ExportOptions)
            Dim lines As New List(Of String)
            For Each row As DataRow In source.Tables(0).Rows
                lines.Add(String.Join(" ", row.ItemArray.Select(Function(v) Convert.ToString(v)).Where(Function(v) v <> "")))
            Next
            Dim pages As New List(Of String)
            For first As Integer = 0 To Math.Max(lines.Count - 1, 0) Step LinesPerPage
                Dim page As New Text.StringBuilder("BT /F1 8 Tf 12 TL 36 806 Td" & vbLf)
                For Each line As String In lines.Skip(first).Take(LinesPerPage)
                    page.Append("(" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") Tj T*" & vbLf)
                Next
                pages.Add(page.Append("ET").ToString)
            Next
            ' Latin-1 writes one byte a character, so lengths and offsets are counted in characters.
            ' Objects: 1 catalog, 2 pages, 3 font, then a page and its content for each page.
            Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "",
                "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            For Each content As String In pages
                kids.Add(objects.Count + 1 & " 0 R")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 3 0 R >> >> /Contents " & objects.Count + 2 & " 0 R >>")
                objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream")
            Next
            objects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"
            Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
            Dim offsets As New List(Of Integer)
            For i As Integer = 0 To objects.Count - 1
                offsets.Add(pdf.Length)
                pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            Dim xref As Integer = pdf.Length
            pdf.Append("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
            For Each offset As Integer In offsets
                pdf.Append(offset.ToString("D10") & " 00000 n " & vbLf)
            Next
            pdf.Append("trailer" & vbLf & "<< /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
            IO.File.WriteAllBytes(CType(options.DestinationOptions, CrystalDecisions.Shared.DiskFileDestinationOptions).DiskFileName, Text.Encoding.GetEncoding("iso-8859-1").GetBytes(pdf.ToString))
        End Sub
    End Class
End Namespace
