' Runs against the site that site.sh serves (README: the test command).
Public Class PrintBarcodeTests
    ''' <summary>
    ''' The URL ends at the dummyTabaleBarcodeInfo key, so Print appends the escaped table name as
    ''' that parameter's value.
    ''' </summary>
    Private Const PageUrl As String = "http://127.0.0.1:8080/Inventory/Report/CRPrintBarcodeMaterial.aspx?LangID=1&StaffID=2&StaffRoleID=2&InvenID=1&dummyTabaleBarcodeInfo="
    ''' <summary>
    ''' Tests write straight into the database that the page reads; TableExists assumes it is the
    ''' schema named pos.
    ''' </summary>
    Private Const Db As String = "server=localhost;database=pos;uid=posweb;pwd=posweb;SslMode=None"

    Private Shared Sub Execute(ByVal sql As String, ParamArray values() As Object)
        Using cnn As New MySqlConnection(Db)
            cnn.Open()
            Using cmd As New MySqlCommand(sql, cnn)
                For i As Integer = 0 To values.Length - 1
                    cmd.Parameters.AddWithValue("@p" & i, values(i))
                Next
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Private Shared Function TableExists(ByVal name As String) As Boolean
        Using cnn As New MySqlConnection(Db)
            cnn.Open()
            ' Counts matching entries in information_schema for the pos schema, so any count above
            ' zero means the table exists.
            Using cmd As New MySqlCommand("SELECT COUNT(*) FROM information_schema.tables WHERE table_schema = 'pos' AND table_name = @name", cnn)
                cmd.Parameters.AddWithValue("@name", name)
                Return CInt(cmd.ExecuteScalar()) > 0
            End Using
        End Using
    End Function

    ' Makes the caller's table: one row of (MaterialID, qty) a material, with its document and lot.
    Private Shared Sub MakeLabelTable(ByVal name As String, ByVal quantities As Integer())
        ' Dropping first lets a test build the table again after the page has dropped it, or after
        ' an earlier run left it behind.
        Execute("DROP TABLE IF EXISTS `" & name & "`")
        Execute("CREATE TABLE `" & name & "` (MaterialID INT, qty INT, DocumentNumber VARCHAR(50), DocumentLOT VARCHAR(50))")
        For i As Integer = 0 To quantities.Length - 1
            ' VB applies + before &, so for i = 0 this gives ID 901, code "T-901" and name "Test
            ' part 1"; REPLACE overwrites any earlier row with that key.
            Execute("REPLACE INTO Materials VALUES (@p0, @p1, @p2)", 901 + i, "T-90" & i + 1, "Test part " & i + 1)
            ' All rows share document DOC-9, and each gets its own lot, LOT-1, LOT-2, and so on; a
            ' quantity may be 0.
            Execute("INSERT INTO `" & name & "` VALUES (@p0, @p1, 'DOC-9', @p2)", 901 + i, quantities(i), "LOT-" & i + 1)
        Next
    End Sub

    ' The page's answer: its content type, and the text of the PDF (by pdftotext) or of the page.
    Private Shared Function Print(ByVal table As String, ByRef contentType As String) As String
        Using client As New Net.WebClient
            ' The table name is escaped so that every character in it reaches the page as part of
            ' the query value.
            Dim body As Byte() = client.DownloadData(PageUrl & Uri.EscapeDataString(table))
            contentType = client.ResponseHeaders("Content-Type")
            ' The check is case-sensitive against "Application/pdf"; any other answer, such as an
            ' HTML error page, is returned as UTF-8 text.
            If Not contentType.StartsWith("Application/pdf") Then Return Text.Encoding.UTF8.GetString(body)
            Dim pdf As String = IO.Path.GetTempFileName()
            IO.File.WriteAllBytes(pdf, body)
            ' This needs pdftotext on the PATH; -layout keeps labels that share a printed row on
            ' one line, and "-" sends the text to standard output, which is read whole.
            Using reader As Process = Process.Start(New ProcessStartInfo("pdftotext", "-layout " & pdf & " -") With {.UseShellExecute = False, .RedirectStandardOutput = True})
                Return reader.StandardOutput.ReadToEnd()
            End Using
        End Using
    End Function

    Private Shared Function Lines(ByVal text As String) As String()
        ' pdftotext separates pages with form feeds, so splitting on them and on line feeds and
        ' dropping blank lines leaves only label rows across every page.
        Return text.Split({vbLf, vbFormFeed}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.Trim() <> "").ToArray()
    End Function

    <Fact>
    Public Sub PrintsTheLabelsTwoToARowAndDropsTheTable()
        ' Quantities 2, 1 and 2 ask for five labels: two for 901, one for 902 and two for 903.
        MakeLabelTable("dummyPrintJob", {2, 1, 2})
        Dim contentType As String = Nothing
        Dim text As String = Print("dummyPrintJob", contentType)
        Assert.StartsWith("Application/pdf", contentType)
        Dim label1 As String = "901 T-901 Test part 1 Test part 1 *T-901* 0 LOT-1"
        Dim label2 As String = "902 T-902 Test part 2 Test part 2 *T-902* 0 LOT-2"
        Dim label3 As String = "903 T-903 Test part 3 Test part 3 *T-903* 0 LOT-3"
        ' The labels fill rows two at a time across materials, so the five labels give three
        ' lines: 901 with 901, 902 with 903, and the last 903 alone.
        Assert.Equal({label1 & " " & label1, label2 & " " & label3, label3}, Lines(text))
        ' Printing must also drop the table the page was given.
        Assert.False(TableExists("dummyPrintJob"))
        ' A last material with no labels keeps the label before it.
        MakeLabelTable("dummyPrintJob", {1, 0})
        ' Quantities 1 and 0 give only the single 901 label; MakeLabelTable builds the table again
        ' because the page dropped it above.
        Assert.Equal({label1}, Lines(Print("dummyPrintJob", contentType)))
    End Sub

    <Fact>
    Public Sub NameThatIsNotAPlainDummyIdentifierIsNeitherQueriedNorDropped()
        ' One name has hyphens and the other lacks the dummy prefix; for each, the page must still
        ' answer with a PDF that has no label text and must leave the table in place.
        For Each name As String In {"dummy-print-job", "PrintJob"}
            MakeLabelTable(name, {1})
            Dim contentType As String = Nothing
            Dim text As String = Print(name, contentType)
            Assert.StartsWith("Application/pdf", contentType)
            Assert.Empty(Lines(text))
            Assert.True(TableExists(name))
            ' The test drops the table itself, since the page is expected not to.
            Execute("DROP TABLE `" & name & "`")
        Next
    End Sub

    <Fact>
    Public Sub MissingTableShowsTheErrorOnThePage()
        Dim contentType As String = Nothing
        ' No table is created here, so the page must answer with HTML that carries the database
        ' error.
        Dim text As String = Print("dummyNoSuchTable", contentType)
        Assert.StartsWith("text/html", contentType)
        ' The page encodes apostrophes as &#39;, and lowercasing lets the match hold whatever case
        ' the error gives the name.
        Assert.Contains("dummynosuchtable&#39; doesn&#39;t exist", text.ToLowerInvariant())
    End Sub
End Class
