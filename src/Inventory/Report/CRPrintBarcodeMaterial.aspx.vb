Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports POSMySQL.POSControl
Imports MySql.Data.MySqlClient
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Drawing.Printing
Imports System.Drawing
Imports System.Web.UI.PageStatePersister

Imports CrystalDecisions.Web
Imports CrystalDecisions.Shared
Imports CrystalDecisions.CrystalReports.Engine

Imports ClsWebInventory


Imports pRoMiSeLanguage

Partial Class Inventory_Report_CRPrintBarcodeMaterial
    Inherits System.Web.UI.Page
    Implements System.Web.SessionState.IRequiresSessionState

    ''' <summary>
    ''' Database helper that opens the connection and runs the list, query and DROP statements used
    ''' by GenarateDataset.
    ''' </summary>
    Private objDB As New CDBUtil
    ''' <summary>
    ''' Connection opened in Page_Load, shared by every query in GenarateDataset, and closed in
    ''' Page_Unload.
    ''' </summary>
    Private objCnn As New MySqlConnection()
    Private docData As POSInventoryPOROModule.Document_Data
    Private objInv As POSInventoryPOROModule.POSInventoryPOROModule


    ''' <summary>
    ''' Invariant culture keeps the timestamp in the temp PDF file name free of locale-specific
    ''' digits or separators.
    ''' </summary>
    Dim InvC As CultureInfo = CultureInfo.InvariantCulture()
    Dim InvId As Integer = 1
    ''' <summary>
    ''' Defaults used when the matching query-string value is absent or not numeric; a numeric value
    ''' replaces them in Page_Load.
    ''' </summary>
    Dim langID As Integer = 1
    Dim staffID As Integer = 2
    Dim staffRoleID As Integer = 2
    Private ListLangData As New List(Of Language_Data)
    Dim pms_url As String = ""
    Dim msgSave As String = ""
    Dim msgApprove As String = ""
    Dim msgCancel As String = ""
    Dim msgDelete As String = ""
    Private ReceiveSetting As New PropertyValue_Data


    ''' <summary>
    ''' Physical path of the report template, resolved in Page_Init so that it is set before
    ''' Page_Load loads the report.
    ''' </summary>
    Dim crPath As String = ""

    ''' <summary>
    ''' Runs before Page_Load, so crPath is ready when the report document is loaded.
    ''' </summary>
    Protected Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Init

        ' The path is relative to the requesting page, which sits in Inventory/Report, so
        ' "..\Report" climbs to Inventory and comes back to the same Report folder as this page.
        crPath = Server.MapPath("..\Report\CrLMEMaterialBarcode.rpt")
    End Sub

    ''' <summary>
    ''' Builds a label data set from the dummy table named in the query string, binds it to the
    ''' report, exports a PDF to a temp file, streams that file back and deletes it; if any step
    ''' throws, the error text is shown in the page instead.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The connection must be open before GenarateDataset runs, because that method queries
            ' and drops tables through objCnn.
            objCnn = objDB.EstablishConnection()

            '======Start Check query string =======
            If Not Request.QueryString("LangID") Is Nothing And IsNumeric(Request.QueryString("LangID")) Then
                ' CInt runs only after IsNumeric has accepted the value, so non-numeric input
                ' leaves the default in place.
                langID = CInt(Request.QueryString("LangID"))
            End If
            If Not Request.QueryString("StaffID") Is Nothing And IsNumeric(Request.QueryString("StaffID")) Then
                staffID = CInt(Request.QueryString("StaffID"))
            End If

            If Not Request.QueryString("StaffRoleID") Is Nothing And IsNumeric(Request.QueryString("StaffRoleID")) Then
                staffRoleID = CInt(Request.QueryString("StaffRoleID"))
            End If

            ' Query-string suffix that carries the current language, staff and role values, with
            ' InvenID passed through exactly as received.
            pms_url = "&LangID=" & langID & "&StaffID=" & staffID & "&StaffRoleID=" & staffRoleID & "&InvenID=" & Request.QueryString("InvenID") & ""

            ' Exported PDFs are written under App_Data, which ASP.NET does not serve directly to
            ' browsers.
            Dim encTempDir As String = Server.MapPath("~/App_Data//Temp")                        'File Dir

            ' The folder is created on first use, so the export never fails just because it is
            ' missing.
            If (Not Directory.Exists(encTempDir)) Then
                Directory.CreateDirectory(encTempDir)
            End If

            Dim ds As DataSet
            ' The query-string value is the name of a temporary table; GenarateDataset reads it,
            ' turns it into paired label rows, and drops it.
            ds = GenarateDataset(Request.QueryString("dummyTabaleBarcodeInfo"))


            ' Timestamp plus a GUID keeps concurrent requests within the same second from writing
            ' to the same file.
            Dim outputFilepath As String = encTempDir & "/" & "PrintBarcode_" & DateTime.Now.ToString("yyyyMMddHHmmss", InvC) & "_" & Guid.NewGuid().ToString("N") & ".pdf"

            Dim myReportDocument As New ReportDocument
            ' Load must precede SetDataSource and the option changes below, since they apply to
            ' the loaded report.
            myReportDocument.Load(crPath)

            myReportDocument.SetDataSource(ds)


            Dim paperSize As Integer = 0
            paperSize = 150
            ' A fixed paper-size value is assigned here; neither getPaperSize helper is consulted.
            myReportDocument.PrintOptions.PaperSize = paperSize

            ' Define DiskFileDestinationOptions object and PdfRtfWordFormatOptions
            ' object. These will be assigned to properties of the ExportOptions object.
            Dim myDiskFileDestinationOptions As New DiskFileDestinationOptions()
            Dim myPdfRtfWordFormatOptions As New PdfRtfWordFormatOptions()

            ' Disk file destination options are available only if the
            ' DestinationType property is set to Disk.
            myDiskFileDestinationOptions.DiskFileName = outputFilepath


            ' Get the ExportOptions object from the report document.
            Dim myExportOptions As ExportOptions = myReportDocument.ExportOptions
            ' Disk destination plus PDF format makes Export write the file at outputFilepath
            ' rather than returning a stream.
            With myExportOptions
                ' Set the destination type to be disk.
                .ExportDestinationType = ExportDestinationType.DiskFile
                ' Set the format type to be PDF.
                .ExportFormatType = ExportFormatType.PortableDocFormat
                ' Set the destination options to be the destination options
                ' specified by the DiskFileDestinationOptions object.
                .DestinationOptions = myDiskFileDestinationOptions
                ' Set the format options to be PdfRtfWordFormatOptions.
                .FormatOptions = myPdfRtfWordFormatOptions
            End With

            'Export the report.
            myReportDocument.Export(myExportOptions)
            ' The PDF is already on disk at this point, so the report engine's resources can be
            ' released before the response is written.
            myReportDocument.Dispose()

            ' The content type tells the browser to handle the response body as a PDF.
            Response.ContentType = "Application/pdf"
            ' Passing True reads the whole file into memory, which is what lets the next line
            ' delete it before the response is sent.
            Response.WriteFile(outputFilepath, True)
            ' Deleting right away keeps the temp folder from filling with one PDF per request.
            File.Delete(outputFilepath)

            ' Ends the response so that no page markup is appended after the PDF bytes.
            Response.End()

        Catch ex As Exception
            ' Any failure, including a missing column or a non-numeric qty in GenarateDataset,
            ' ends up here, and the page shows the exception text instead of a PDF.
            resultText.InnerText = ex.ToString
        End Try
    End Sub


    ''' <summary>
    ''' Looks through the named printer's paper sizes and returns the first whose PaperName equals
    ''' sizeName; if none matches, it returns a freshly constructed PaperSize.
    ''' </summary>
    Function getPaperSize(ByVal sizeName As String) As System.Drawing.Printing.PaperSize

        Dim names As String
        Dim MyPaperSize As New System.Drawing.Printing.PaperSize
        Dim pd As New PrintDocument()

        pd.PrinterSettings.PrinterName = "PDF-XChange Printer 2012"

        Dim i As Integer

        names = ""
        ' The loop stops at the first match, so duplicate paper names resolve to the earliest
        ' entry.
        For i = 0 To pd.PrinterSettings.PaperSizes.Count - 1
            names = names & (pd.PrinterSettings.PaperSizes(i).PaperName)
            If pd.PrinterSettings.PaperSizes(i).PaperName = sizeName Then
                MyPaperSize = pd.PrinterSettings.PaperSizes(i)
                Exit For
            End If
        Next


        Return MyPaperSize

    End Function
    ''' <summary>
    ''' Same name lookup as getPaperSize but against the default printer's settings, returning the
    ''' matched entry's kind as an integer, or 0 when no name matches.
    ''' </summary>
    Function getPaperSize2(ByVal sizeName As String) As Integer

        Dim i As Integer
        Dim pd As New PrintDocument()
        Dim paperKind As Integer

        For i = 0 To pd.PrinterSettings.PaperSizes.Count - 1

            If pd.PrinterSettings.PaperSizes(i).PaperName = sizeName Then

                Dim pType As Type
                Dim kindField As Reflection.FieldInfo


                pType = pd.PrinterSettings.PaperSizes(i).GetType
                ' Reads the non-public instance field "kind" through reflection; if that field is
                ' not found, GetValue on Nothing throws.
                kindField = pType.GetField("kind", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                paperKind = kindField.GetValue(pd.PrinterSettings.PaperSizes(i))
                Exit For
            End If
        Next
        Return paperKind

    End Function

    ''' <summary>
    ''' Returns a data set with one table, dtBarcodeDetail, where each row carries two labels side
    ''' by side: the plain columns for the left label and the "_2" columns for the right. A source
    ''' row with qty N produces N labels. For example, rows with qty 2 and 1 give two table rows:
    ''' A|A, then B with an empty right half.
    ''' </summary>
    Function GenarateDataset(ByVal dummyTabaleBarcodeInfo As String) As DataSet

        Dim Meta_Dataset As New DataSet
        Dim dt As New DataTable
        dt.Clear()
        dt.TableName = "dtBarcodeDetail"

        ' This first block of columns describes the left label of a row.
        dt.Columns.Add("ProductID", GetType(String))
        dt.Columns.Add("MaterialID", GetType(String))
        dt.Columns.Add("ProductSupplierID", GetType(String))
        dt.Columns.Add("CompanyID", GetType(String))
        dt.Columns.Add("ProductCode", GetType(String))
        dt.Columns.Add("ProductName1", GetType(String))
        dt.Columns.Add("ProductName2", GetType(String))
        dt.Columns.Add("ProductBarcode", GetType(String))
        dt.Columns.Add("ProductPrice", GetType(String))
        dt.Columns.Add("BarcodeProductType", GetType(Int32))
        dt.Columns.Add("BarcodeProductTypeName", GetType(String))
        dt.Columns.Add("SupplierName", GetType(String))
        dt.Columns.Add("SupplierInfo", GetType(String))
        dt.Columns.Add("CompanyName", GetType(String))
        dt.Columns.Add("CompanyAddress", GetType(String))
        dt.Columns.Add("ProductTypeText", GetType(String))

        dt.Columns.Add("BarcodeAmount", GetType(String))
        dt.Columns.Add("BarcodeUnit", GetType(String))
        dt.Columns.Add("BarcodeReferenceNumber", GetType(String))
        dt.Columns.Add("DocumentNumber", GetType(String))
        dt.Columns.Add("LotNumber", GetType(String))

        ' The "_2" columns mirror the left set and hold the right label of the same row.
        dt.Columns.Add("ProductID_2", GetType(String))
        dt.Columns.Add("MaterialID_2", GetType(String))
        dt.Columns.Add("ProductSupplierID_2", GetType(String))
        dt.Columns.Add("CompanyID_2", GetType(String))
        dt.Columns.Add("ProductCode_2", GetType(String))
        dt.Columns.Add("ProductName1_2", GetType(String))
        dt.Columns.Add("ProductName2_2", GetType(String))
        dt.Columns.Add("ProductBarcode_2", GetType(String))
        dt.Columns.Add("ProductPrice_2", GetType(String))
        dt.Columns.Add("BarcodeProductType_2", GetType(Int32))
        dt.Columns.Add("BarcodeProductTypeName_2", GetType(String))
        dt.Columns.Add("SupplierName_2", GetType(String))
        dt.Columns.Add("SupplierInfo_2", GetType(String))
        dt.Columns.Add("CompanyName_2", GetType(String))
        dt.Columns.Add("CompanyAddress_2", GetType(String))
        dt.Columns.Add("ProductTypeText_2", GetType(String))

        dt.Columns.Add("BarcodeAmount_2", GetType(String))
        dt.Columns.Add("BarcodeUnit_2", GetType(String))
        dt.Columns.Add("BarcodeReferenceNumber_2", GetType(String))
        dt.Columns.Add("DocumentNumber_2", GetType(String))
        dt.Columns.Add("LotNumber_2", GetType(String))


        Dim dr As DataRow

        ' Stays an empty table when the name is rejected, which yields a data set whose table has
        ' no rows.
        Dim dtTmp As New DataTable

        ' The table name cannot be passed as a parameter, so only plain identifiers that begin with dummy, as the caller's dummy tables do, are accepted
        Dim isValidTableName As Boolean = Not String.IsNullOrEmpty(dummyTabaleBarcodeInfo) AndAlso Regex.IsMatch(dummyTabaleBarcodeInfo, "^dummy[A-Za-z0-9_]+$", RegexOptions.IgnoreCase)

        Dim Sql As String = ""
        ' SELECT * brings in columns from both the dummy table and Materials; the loop below reads
        ' qty, MaterialID, MaterialCode, MaterialName, DocumentNumber and DocumentLOT by name, so
        ' each must be present.
        Sql = "SELECT * FROM " & dummyTabaleBarcodeInfo & " m INNER JOIN Materials b ON m.MaterialID=b.MaterialID"
        If isValidTableName Then
            ' The query runs only when the table name passed the pattern check above.
            dtTmp = objDB.List(Sql, objCnn)
        End If


        ' p is 1 when the next label goes into the left half of a fresh row and 2 when it goes
        ' into the right half of the current row.
        Dim p As Integer = 1
        ' True while a row holds only its left label; it toggles together with p, so p = 1 always
        ' means has2row is False.
        Dim has2row As Boolean = False
        Dim rowNumber As Integer = 0
        If dtTmp.Rows.Count > 0 Then
            For i As Integer = 0 To dtTmp.Rows.Count - 1
                Dim qtyset As Integer = 0
                ' A DBNull or non-numeric qty throws here; a qty of zero or less yields no labels
                ' for that source row.
                qtyset = dtTmp.Rows(i).Item("qty")
                For j As Integer = 1 To qtyset

                    rowNumber = i + 1
                    ' A new row is started only for a left label; a right label fills in the row
                    ' already held in dr.
                    If has2row = False Then
                        dr = dt.NewRow
                    End If


                    If p = 1 Then
                        dr("ProductID") = ""
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialID")) Then
                            dr("MaterialID") = dtTmp.Rows(i).Item("MaterialID")
                        Else
                            dr("MaterialID") = ""
                        End If
                        dr("ProductSupplierID") = ""
                        dr("CompanyID") = ""
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialCode")) Then
                            dr("ProductCode") = dtTmp.Rows(i).Item("MaterialCode")
                            ' The barcode column carries the material code between asterisks, so
                            ' the report gets a different string from the plain code in
                            ' ProductCode.
                            dr("ProductBarcode") = "*" & dtTmp.Rows(i).Item("MaterialCode") & "*"
                        Else
                            dr("ProductCode") = ""
                            dr("ProductBarcode") = ""
                        End If
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialName")) Then
                            dr("ProductName1") = dtTmp.Rows(i).Item("MaterialName")
                        Else
                            dr("ProductName1") = ""
                        End If
                        ' Both name columns take MaterialName, so ProductName1 and ProductName2
                        ' are always equal in this report.
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialName")) Then
                            dr("ProductName2") = dtTmp.Rows(i).Item("MaterialName")
                        Else
                            dr("ProductName2") = ""
                        End If

                        dr("ProductPrice") = ""
                        dr("BarcodeProductType") = 0
                        dr("BarcodeProductTypeName") = ""
                        dr("SupplierName") = ""
                        dr("SupplierInfo") = ""
                        dr("CompanyName") = ""
                        dr("CompanyAddress") = ""
                        dr("ProductTypeText") = ""
                        dr("BarcodeAmount") = ""
                        dr("BarcodeUnit") = ""
                        dr("BarcodeReferenceNumber") = ""

                        If Not IsDBNull(dtTmp.Rows(i).Item("DocumentNumber")) Then
                            dr("DocumentNumber") = ""
                        Else
                            dr("DocumentNumber") = ""
                        End If
                        If Not IsDBNull(dtTmp.Rows(i).Item("DocumentLOT")) Then
                            dr("LotNumber") = dtTmp.Rows(i).Item("DocumentLOT")
                        Else
                            dr("LotNumber") = ""
                        End If

                        ' A half-filled row is added early only when this is the very last label
                        ' of the last source row. Middle labels wait for their right half, because
                        ' has2row is still False inside this branch.
                        If j = 1 Then
                            If j = qtyset AndAlso rowNumber = dtTmp.Rows.Count Then
                                dt.Rows.Add(dr)
                            End If
                        ElseIf j = qtyset Then
                            If rowNumber = dtTmp.Rows.Count Then
                                dt.Rows.Add(dr)
                            End If
                        Else
                            If has2row = True Then
                                dt.Rows.Add(dr)
                            End If
                        End If

                        ' The next label goes into the right half of this same row.
                        p = 2
                        has2row = True
                    Else
                        ' The right half is filled the same way as the left, but from the "_2"
                        ' columns.
                        dr("ProductID_2") = ""
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialID")) Then
                            dr("MaterialID_2") = dtTmp.Rows(i).Item("MaterialID")
                        Else
                            dr("MaterialID_2") = ""
                        End If
                        dr("ProductSupplierID_2") = ""
                        dr("CompanyID_2") = ""
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialCode")) Then
                            dr("ProductCode_2") = dtTmp.Rows(i).Item("MaterialCode")
                            dr("ProductBarcode_2") = "*" & dtTmp.Rows(i).Item("MaterialCode") & "*"
                        Else
                            dr("ProductCode_2") = ""
                            dr("ProductBarcode_2") = ""
                        End If
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialName")) Then
                            dr("ProductName1_2") = dtTmp.Rows(i).Item("MaterialName")
                        Else
                            dr("ProductName1_2") = ""
                        End If
                        If Not IsDBNull(dtTmp.Rows(i).Item("MaterialName")) Then
                            dr("ProductName2_2") = dtTmp.Rows(i).Item("MaterialName")
                        Else
                            dr("ProductName2_2") = ""
                        End If

                        dr("ProductPrice_2") = ""
                        dr("BarcodeProductType_2") = 0
                        dr("BarcodeProductTypeName_2") = ""
                        dr("SupplierName_2") = ""
                        dr("SupplierInfo_2") = ""
                        dr("CompanyName_2") = ""
                        dr("CompanyAddress_2") = ""
                        dr("ProductTypeText_2") = ""
                        dr("BarcodeAmount_2") = ""
                        dr("BarcodeUnit_2") = ""
                        dr("BarcodeReferenceNumber_2") = ""

                        If Not IsDBNull(dtTmp.Rows(i).Item("DocumentNumber")) Then
                            dr("DocumentNumber_2") = ""
                        Else
                            dr("DocumentNumber_2") = ""
                        End If
                        If Not IsDBNull(dtTmp.Rows(i).Item("DocumentLOT")) Then
                            dr("LotNumber_2") = dtTmp.Rows(i).Item("DocumentLOT")
                        Else
                            dr("LotNumber_2") = ""
                        End If

                        ' A row is complete once its right half is set, so it is added here and
                        ' the next label starts a new row.
                        dt.Rows.Add(dr)

                        p = 1
                        has2row = False
                    End If

                Next
            Next
            ' Catches a final row that has only its left label and was not added yet. A row
            ' already added has a state other than Detached, which keeps it from being added
            ' twice; its right-half columns stay DBNull.
            If has2row AndAlso dr.RowState = DataRowState.Detached Then
                dt.Rows.Add(dr)
            End If
        End If

        ' The table is added even when empty, so the report always receives dtBarcodeDetail.
        Meta_Dataset.Tables.Add(dt)

        ' The temporary table is dropped once it has been read, so a second request with the same
        ' name finds no table and prints nothing. A failed drop is ignored so that the PDF is
        ' still produced.
        Try
            If isValidTableName Then
                objDB.sqlExecute("DROP TABLE " & dummyTabaleBarcodeInfo & ";", objCnn)
            End If
        Catch ex As Exception

        End Try
        Return Meta_Dataset
    End Function

    ''' <summary>
    ''' Closes the connection opened in Page_Load once the request is finished.
    ''' </summary>
    Protected Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Unload
        objCnn.Close()
    End Sub
End Class
