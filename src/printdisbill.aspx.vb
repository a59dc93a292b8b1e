Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.CAS.Domain

Partial Public Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    Protected WithEvents Head1 As Global.System.Web.UI.HtmlControls.HtmlHead
    Protected WithEvents spTitle As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents PrintAreaDiv As Global.System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents form1 As Global.System.Web.UI.HtmlControls.HtmlForm

    ''' <summary>
    ''' Shared helper that this page uses for session checks, logging, hospital details, print-table
    ''' layouts and amount-in-words text.
    ''' </summary>
    Dim _genFun As New GenFunction
    ''' <summary>
    ''' Digits after the decimal point for every amount and for the amount in words; it is reset
    ''' from the hospital setting on each load.
    ''' </summary>
    Public decimalcount As Integer

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
Try
        ' Default used until the hospital lookup below succeeds; if that lookup throws, the catch
        ' logs the error and no bill is produced.
        decimalcount = 3
        Dim objHospitalDto As New HospitalDto
        Dim objHospitalBLL As New HospitalBLL
        Dim objCri As New Criteria

        ' Takes the first hospital record returned for an empty criteria; an empty result makes
        ' the index throw, which the outer catch logs.
        objHospitalDto = objHospitalBLL.Retrieve(objCri)(0)
        ' Goes through Decimal so a text setting such as "2" or "2.0" becomes 2; Convert.ToInt32
        ' rounds half to even, so "2.5" would become 2.
        decimalcount = Convert.ToInt32(Convert.ToDecimal(objHospitalDto.HospitalDecimal))

        If Not IsPostBack Then


            ' The API path runs only on the first request and fills the session from portal
            ' settings instead of a login.
            If Request("API") = "Y" Then

                ' The request is accepted only when the HMAC-SHA256 of slno and IpNo joined
                ' together (slno "12", IpNo "IP5" hashes "12IP5") equals the Session parameter; a
                ' missing parameter makes ToString throw into the outer catch.
                If _genFun.GetHMACSHA256(Request("slno").ToString() + Request("IpNo").ToString(), "YOUR_API_SESSION_KEY", True) = Request("Session").ToString() Then
                    ' Portal settings are looked up by the HoCode query value; the first row
                    ' supplies the default portal user.
                    Dim ds As DataTable = New PortalUserBLL().GetPortalSettings(Request("HoCode"))

                    If Not IsNothing(ds) AndAlso ds.Rows.Count > 0 Then

                        Session("HoCode") = Request("HoCode")
                        ' Appending "" turns a DBNull column into an empty string instead of
                        ' throwing.
                        Session("UserName") = ds.Rows(0)("USC_NAME") & ""
                        Session("UserCode") = ds.Rows(0)("PSC_DEFPORTALUSCODE") & ""
                    Else
                        ' Leaving here writes no response text, so the caller only sees an empty
                        ' page.
                        _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & ", PrintDisbillAPI: Portal User is not configured in portal settings", Nothing, "", "")
                        Exit Sub
                    End If

                Else
                    ' The response holds only this text because the sub exits before any bill is
                    ' generated.
                    Response.Write("Authentication failed")
                    _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & ", PrintDisbillAPI: Authentication failed. Invalid Session ", Nothing, "", "")
                    Exit Sub
                End If

            End If


        End If

        ' This runs after the API branch, so the session values set there are already in place
        ' when it is called.
        _genFun.CheckSession()

        If Not IsPostBack Then

            ' Mode "S" goes to PrintDisbill and "D" to the detailed bill; any other or missing
            ' mode prints no bill.
            If Request("mode") = "S" Then
                PrintDisbill(Request("slno").ToString(), Request("IpNo"), Request("Split"))
            ElseIf Request("mode") = "D" Then
                PrintDetailedDisbill(Request("slno").ToString(), Request("IpNo"), Request("Topup"))
            End If


        End If

        Catch ex As Exception
                _genFun.AddToLogFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.Name() & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl(), ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Fills the PrintDetailedDisbillhtml.htm template with every detail line of bill slno, only the
    ''' top-up lines when Topup is "Y", and returns it as an inline PDF. All exceptions are logged
    ''' and swallowed.
    ''' </summary>
    Private Sub PrintDetailedDisbill(ByVal slno As String, ByVal ipno As String, ByVal Topup As String)
        Dim sDetails As String
        Dim templateReader As System.IO.StreamReader
        Dim sIPDetails As New System.Text.StringBuilder()
        Dim currencyvalue As String = ""
        Dim NumbertoWord As String = ""
        Try
            ' Currency name and coin notation feed the amount in words; when there is no row, both
            ' stay empty.
            Dim dt As DataTable = New OPBillBLL().GetCurrencyAsDt()
            If dt.Rows.Count > 0 Then
                currencyvalue = dt.Rows(0)("CURRANCY") & ""
                NumbertoWord = dt.Rows(0)("COINNOTATION") & ""
            End If
            ' The template is read from the Html folder under the application root; a missing file
            ' throws and is logged.
            Dim myFile As New System.IO.FileInfo(Server.MapPath("~") & "\Html\PrintDetailedDisbillhtml.htm")
            templateReader = myFile.OpenText()
            ' Decoding turns HTML entities back into characters before the placeholders are
            ' replaced.
            sDetails = Server.HtmlDecode(templateReader.ReadToEnd())
            templateReader.Close()
            _genFun.HospitalInformation(sDetails, "")

            Dim IPDisBLL As New IpDischargeBillBLL()
            ' Only the first row supplies the header fields, so an empty result throws
            ' IndexOutOfRange, which the catch logs.
            Dim dTabledis As DataTable = IPDisBLL.SearchResult(slno, ipno, "D", "N", True, "N")
            Dim admDateTime As DateTime = dTabledis.Rows(0)("IPD_DATE")
            ' Assigning IPD_DISC to a DateTime throws if the column is DBNull.
            Dim disStatus As DateTime = dTabledis.Rows(0)("IPD_DISC")
            ' Dots are removed from the title and a single dot is added back, so "Mr." and "JOHN
            ' DOE" give "Mr.John Doe".
            sDetails = sDetails.Replace("[PatientName]", dTabledis.Rows(0)("SAC_DESC").ToString.Replace(".", "") & "." & StrConv(dTabledis.Rows(0)("PTC_PTNAME").ToString, vbProperCase))
            sDetails = sDetails.Replace("[PatientNumber]", dTabledis.Rows(0)("PT_NO").ToString)
            sDetails = sDetails.Replace("[ipno]", dTabledis.Rows(0)("IP_NO").ToString)
            sDetails = sDetails.Replace("[Dischargeno]", dTabledis.Rows(0)("DM_NO").ToString)
            ' Uses a 12-hour clock with the invariant culture, so 14:05 becomes "02:05:00 PM".
            sDetails = sDetails.Replace("[AdmissionDate]", admDateTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            sDetails = sDetails.Replace("[DisBillDate]", disStatus.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            sDetails = sDetails.Replace("[doctor]", "Dr." & StrConv(dTabledis.Rows(0)("DONAME").ToString, vbProperCase))
            sDetails = sDetails.Replace("[dep]", dTabledis.Rows(0)("DEP").ToString)
            sDetails = sDetails.Replace("[BillType]", dTabledis.Rows(0)("DMC_CACR").ToString)

            ' Appending "" turns a missing Topup query value into an empty string.
            Dim dtDetail As DataTable = IPDisBLL.DischargeBillForDetailPrint(slno, ipno, "", "", False, False, False, "", Topup & "", "N", "", False, False)
            ' The column order, titles, visibility and styles of the item table come from the
            ' [Item List] definition in the template.
            Dim objprinttable As PrintTable = _genFun.GetPrintTable(sDetails).GetPrintTable("[Item List]")
            sIPDetails.AppendLine("<table id='tblproList' cellspacing='0' cellpadding='1' style='" + objprinttable.TableStyle + "'>")
            sIPDetails.AppendLine("<thead><tr style='" + objprinttable.HeaderRowStyle + "'>")
            ' Header cells and body cells both skip invisible fields, which keeps each column
            ' under its own title.
            For Each rcPrintField As PrintField In objprinttable.Fields
                If rcPrintField.Visible = True Then
                    sIPDetails.AppendLine("<th style='" + rcPrintField.HeaderStyle + objprinttable.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                End If
            Next
            sIPDetails.AppendLine("</tr></thead><tbody>")
            For Each dr_row As DataRow In dtDetail.Rows
                sIPDetails.AppendLine("<tr style='" + objprinttable.ItemRowStyle + "'>")
                For Each rcPrintField As PrintField In objprinttable.Fields
                    If rcPrintField.Visible = True Then
                        Dim cell As String = ""
                        ' A field Id that matches no case leaves the cell empty.
                        Select Case rcPrintField.Id
                            Case "Date"
                                cell = CDate(dr_row("DSD_DATE")).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture)
                            Case "Description"
                                ' Only angle brackets are escaped, so a description cannot add
                                ' tags to the bill.
                                cell = dr_row("DSC_DESC").ToString().Replace("<", "&lt;").Replace(">", "&gt;")
                            Case "Quantity"
                                cell = dr_row("DSN_QTY").ToString()
                            Case "Rate"
                                ' Val turns a DBNull or empty value into 0; with decimalcount 3, a
                                ' rate of 1234.5 is shown as "1,234.500" in the current culture's
                                ' format.
                                cell = FormatNumber(Val(dr_row("DSN_RATE") & ""), decimalcount)
                            Case "Gross Amount"
                                cell = FormatNumber(Val(dr_row("Gross") & ""), decimalcount)
                            Case "Discount"
                                cell = FormatNumber(Val(dr_row("Dsn_Discount") & ""), decimalcount)
                            Case "Net Amount"
                                cell = FormatNumber(Val(dr_row("Net") & ""), decimalcount)
                            Case "Tax%"
                                ' The tax percent is shown as stored with a "%" added (5 becomes
                                ' "5%"); a DBNull value leaves the cell blank.
                                cell = IIf(IsDBNull(dr_row("Taxper")), "", dr_row("Taxper") & "%")
                            Case "Tax Amount"
                                cell = FormatNumber(Val(dr_row("Tottax") & ""), decimalcount)
                            Case "Net Amount With Tax"
                                ' The with-tax figure is summed for each row here, matching the
                                ' grand total that is computed below.
                                cell = FormatNumber(Val(dr_row("Net") & "") + Val(dr_row("Tottax") & ""), decimalcount)
                        End Select
                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + cell + "</td>")
                    End If
                Next
                sIPDetails.AppendLine("</tr>")
            Next
            sIPDetails.AppendLine("</tbody></table>")
            sDetails = sDetails.Replace("[Item List]", sIPDetails.ToString)

            ' Compute returns DBNull when there are no rows; appending "" and calling Val then
            ' give 0 instead of an error.
            Dim nettotal As Double = Val(dtDetail.Compute("sum(Net)", "") & "")
            Dim taxamount As Double = Val(dtDetail.Compute("sum(Tottax)", "") & "")
            sDetails = sDetails.Replace("[grosstot]", FormatNumber(Val(dtDetail.Compute("sum(Gross)", "") & ""), decimalcount))
            sDetails = sDetails.Replace("[discount]", FormatNumber(Val(dtDetail.Compute("sum(Dsn_Discount)", "") & ""), decimalcount))
            sDetails = sDetails.Replace("[TotalAmount]", FormatNumber(nettotal, decimalcount))
            sDetails = sDetails.Replace("[taxamount]", FormatNumber(taxamount, decimalcount))
            sDetails = sDetails.Replace("[netamountwithtax]", FormatNumber(nettotal + taxamount, decimalcount))
            ' The amount in words is based on the total with tax, not the net total.
            sDetails = sDetails.Replace("[Netamtinwords]", StrConv(_genFun.NumberToWords(nettotal + taxamount, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
            sDetails = sDetails.Replace("[PrintedUser]", Session("UserName").ToString())
            ' Unlike the admission and discharge dates, the print date uses the current culture's
            ' settings.
            sDetails = sDetails.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))

            Dim Converter As New Cylaza.Mediware.PdfGenerator.PDFGenerator()
            Converter.SourceHtmlString = sDetails
            Response.ContentType = "application/pdf"
            ' The timestamp in the file name has a precision of one second.
            Response.AddHeader("content-disposition", "inline;filename=RES_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf")
            Response.Write(Converter.GeneratePdfDocument(True))
            ' The generator's error text is checked only after its output has been written, so a
            ' failure is logged but not shown to the user.
            If Converter.ErrorString <> "" Then
                _genFun.AddToLogFile("PrintDetailedDisbill ; Exception Name: " & Converter.ErrorString, Nothing, "", "")
            End If
        Catch ex As Exception
            _genFun.AddToLogFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>Sends the bill in PrintAreaDiv as an Excel attachment, and nothing else.</summary>
    Private Sub ExportToExcel(ByVal fileName As String)
        Dim sw As New System.IO.StringWriter()
        ' Only the contents of PrintAreaDiv are rendered into the export.
        PrintAreaDiv.RenderControl(New System.Web.UI.HtmlTextWriter(sw))
        Response.Clear()
        Response.ContentType = "application/vnd.ms-excel"
        ' Falls back to DischargeBill.xls when no file name is given.
        Response.AddHeader("content-disposition", "attachment;filename=" & IIf(fileName = "", "DischargeBill.xls", fileName))
        Response.Write(sw.ToString())
        Response.Flush()
        ' Suppressing content stops the rest of the page's markup from being added after the
        ' exported bill.
        Response.SuppressContent = True
    End Sub
End Class
