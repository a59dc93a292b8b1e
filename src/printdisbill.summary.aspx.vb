' Builds the printable summary of an inpatient discharge bill and sends it back as a PDF, or as an
' Excel export when the request asks for one. The single method reads an HTML template from the
' site's Html folder. It reads marker comments in the template to set casing, grouping, tax and
' copy-count options. It fills the bracketed placeholders from the discharge search result and
' several lookups, then totals the bill rows into gross, discount, net, tax and payable figures.
' From table layouts found in the template it builds an item list, an optional split-bill summary
' and an optional tax-slab table, converts the text, and records one more printed copy. Any
' exception is logged and nothing is written to the response.
Imports System.IO
Imports System.Text
Imports System.Reflection
Imports System.Math
Imports Cylaza.Mediware.CAS.Domain
Imports Cylaza.Mediware.CAS.Core
Imports Cylaza.Mediware.PdfGenerator

Partial Class IP_PrintDisbill
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' slno selects the discharge bill and drives every lookup. ipno is used only for the insurance
    ''' lookup and the tax-slab detail query. SplitBill "Y" turns on the split summary and postpones
    ''' the patient-payable placeholders until the split totals are known. With the default "N",
    ''' pharmacy bill rows are totalled from the pharmacy summary.
    ''' </summary>
    Private Sub PrintDisbill(ByVal slno As String, Optional ByVal ipno As String = "", Optional ByVal SplitBill As String = "N")
        Dim criteria As Criteria
        Dim dt As DataTable
        Dim sDetails As String = ""
        Dim hospitalBLL As HospitalBLL
        hospitalBLL = New HospitalBLL()
        criteria = New Criteria()
        Dim regBll As RegistrationBLL
        Dim sIPDetails As New StringBuilder()
        Dim SplitsDetails As StringBuilder
        Dim sTaxDetails As New StringBuilder()
        SplitsDetails = New StringBuilder()
        Dim age, groupbyType As String
        Dim crnumberFormat As Integer
        Dim customertotamt As Double
        Dim numberFormat As Integer
        Dim countitem As Integer = 0
        ' customertotamt starts at zero and is overwritten on each pass of the totals loop below,
        ' so only its last value reaches [netamountwithtax].
        customertotamt = 0.0
        age = ""
        Dim panNumber As String = ""
        regBll = New RegistrationBLL()

        Dim templateReader As StreamReader
        Dim objprinttable As PrintTable

        ''Read the Table
        Dim objtablist As New PrintTableList()
        ' This placeholder instance is replaced by the "[Item List]" layout parsed from the filled
        ' template further down.
        objprinttable = New PrintTable()

        Dim labRefundNet As Double = 0.0
        Dim Discountamount As Double
        Dim labGrossAmount As Double = 0.0
        Discountamount = 0.0
        ' "N" is passed to the pharmacy summary query when the template names no GroupBy marker.
        groupbyType = "N"
        Dim NumbertoWord As String
        Dim currencyvalue As String = ""
        NumbertoWord = ""
        Dim groupCodehd As String = ""

        Try
            ' The first row supplies the currency name and coin name passed to every NumberToWords
            ' call. Both stay empty when the table has no rows.
            dt = New OPBillBLL().GetCurrencyAsDt()
            If dt.Rows.Count > 0 Then
                currencyvalue = dt.Rows(0)("CURRANCY") & ""
                NumbertoWord = dt.Rows(0)("COINNOTATION") & ""
            End If
            ' The page title element is blanked because the response body becomes the PDF or the
            ' Excel export instead of page markup.
            spTitle.InnerText = ""

            'Detail print changes
            Dim strPath As String = Server.MapPath("~") & "\Html\"
            ' The template is always Html\PrintDisbillhtml.htm under the application root. If the
            ' file is missing, OpenText throws and the catch block logs it, so no output is
            ' produced.
            Dim myFile As New FileInfo(strPath & "PrintDisbillhtml.htm")
            templateReader = myFile.OpenText()
            ' HtmlDecode turns entity-encoded text such as "&lt;!--" back into literal characters,
            ' so the marker comments searched for below match even if the template was saved
            ' encoded.
            sDetails = Server.HtmlDecode(templateReader.ReadToEnd())
            templateReader.Close()

            ' Hospital details go into the template before any patient data, so the marker
            ' searches that follow run on text already holding the header.
            _genFun.HospitalInformation(sDetails, "")

            Dim IPDisBLL As IpDischargeBillBLL
            IPDisBLL = New IpDischargeBillBLL()

            Dim bFlagheadhide As String = "N"
            ' IndexOf must be greater than zero, so a marker placed at the very first character of
            ' the template is not detected. The Contains checks used for other markers have no
            ' such limit.
            If sDetails.IndexOf("<!--[HideDisbillHead=Y]-->") > 0 Then
                bFlagheadhide = "Y"
            End If
            Dim stgtaxsplit As Boolean
            stgtaxsplit = False
            If sDetails.Contains("<!--[Gstsplit=Y]-->") Then
                stgtaxsplit = True
            End If
            If stgtaxsplit Then
                ' When the GST split marker is present, [taxamount] is set to "0" here, before the
                ' totals are known, so the later replacement of [taxamount] finds nothing to
                ' replace. Option Strict is off, so the integer becomes the string "0".
                sDetails = sDetails.Replace("[taxamount]", 0)
            End If
            Dim bystanderrentcap As Boolean
            bystanderrentcap = False
            If sDetails.IndexOf("<!--[ShowBystanderRent=Y]-->") > 0 Then
                bystanderrentcap = True
            End If

            ' SearchResult returns one row per bill line. Row 0 also carries every header value
            ' used below (patient, dates, customer, advance, payable, tax). An empty result makes
            ' the first Rows(0) access throw, which ends in the catch block.
            Dim dTabledis As DataTable = IPDisBLL.SearchResult(slno, "", "S", bFlagheadhide, bystanderrentcap, SplitBill)

            Dim inctaxFlag As String
            inctaxFlag = ""

            Dim ipParamDt As New DataTable
            Dim pharmacyTable As New DataTable  'discharge billing
            Dim labRefundTable As New DataTable
            Dim hospitalInfo As New HospitalDto()
            ' ElementAtOrDefault returns Nothing when no hospital record exists, and the next line
            ' then throws into the catch block.
            hospitalInfo = hospitalBLL.Retrieve(criteria).ElementAtOrDefault(0)
            ' decimalcount is the digit count used by most FormatNumber and NumberToWords calls
            ' below; a stored value of 2 shows 1500 as "1,500.00".
            decimalcount = Convert.ToInt32(Convert.ToDecimal(hospitalInfo.HospitalDecimal))

            Dim GstApp As DataTable = New DataTable
            ' Tax settings are read per hospital code from the session, so the session must be
            ' populated before this page runs.
            GstApp = hospitalBLL.GetTaxSettings(Session("HoCode"))

            ' Only one grouping is chosen, tested in the order O, P, MC, MT, C. The first marker
            ' found wins, even if the template holds several.
            If sDetails.Contains("[GroupBy=O]") Then
                groupbyType = "O"
            ElseIf sDetails.Contains("[GroupBy=P]") Then
                groupbyType = "P"
            ElseIf sDetails.Contains("[GroupBy=MC]") Then
                groupbyType = "MC"
            ElseIf sDetails.Contains("[GroupBy=MT]") Then
                groupbyType = "MT"
            ElseIf sDetails.Contains("[GroupBy=C]") Then
                groupbyType = "C"
            End If

            ' The pharmacy summary is fetched once and reused both for the totals loop and for the
            ' pharmacy lines of the item table.
            pharmacyTable = IPDisBLL.PharmacyDataForSummaryPrint(slno, groupbyType)
            ' Lab refunds are looked up by the IP number taken from the bill's first row, not by
            ' the ipno argument.
            labRefundTable = IPDisBLL.LabGrossRefundForDetailPrint(slno, dTabledis.Rows(0)("IP_NO"))

            If labRefundTable.Rows.Count > 0 Then
                ' IIf evaluates both branches, but DBNull.ToString gives an empty string, so a
                ' null column safely becomes 0. These three figures are later subtracted from
                ' discount and net, and shown as [OtherReturn].
                labRefundNet = Convert.ToDecimal(IIf(IsDBNull(labRefundTable.Rows(0)("Netamt")), 0, labRefundTable.Rows(0)("Netamt").ToString()))
                Discountamount = Convert.ToDecimal(IIf(IsDBNull(labRefundTable.Rows(0)("Discount")), 0, labRefundTable.Rows(0)("Discount").ToString()))
                labGrossAmount = Convert.ToDecimal(IIf(IsDBNull(labRefundTable.Rows(0)("Amount")), 0, labRefundTable.Rows(0)("Amount").ToString()))
            End If

            If Not IsNothing(GstApp) Then
                If GstApp.Rows.Count > 0 Then
                    ' inctaxFlag stays "" when there is no settings row, "N" when the column is
                    ' null. Tax columns in the item table need exactly "Y", while customer
                    ' registration details need anything other than "N", so "" still shows them
                    ' for credit bills.
                    inctaxFlag = IIf(IsDBNull(GstApp.Rows(0)("MHC_GST")), "N", GstApp.Rows(0)("MHC_GST"))
                End If
            End If

            Dim UpperFlag As Boolean
            Dim DescUppFlag As Boolean
            UpperFlag = False
            If sDetails.Contains("<!--[Uppercase=Y]-->") Then
                UpperFlag = True
            End If
            DescUppFlag = False
            If sDetails.Contains("<!--[DescUppercase=Y]-->") Then
                DescUppFlag = True
            End If

            ' oricopycount is how many earlier prints still count as originals. It is compared
            ' with the stored print count to decide the duplicate label.
            Dim oricopycount As Integer
            oricopycount = 0
            If sDetails.IndexOf("<!--[OrginalCount=1]-->") > 0 Then
                oricopycount = 1
            ElseIf sDetails.IndexOf("<!--[OrginalCount=2]-->") > 0 Then
                oricopycount = 2
            Else
                oricopycount = 0
            End If

            ' The four address lines are joined with commas, skipping blanks. "12 Main St", "",
            ' "Town", "" gives "12 Main St,Town".
            Dim strAddress As String = ""
            If dTabledis.Rows(0)("PTC_LOADD1").ToString <> "" Then
                strAddress = dTabledis.Rows(0)("PTC_LOADD1").ToString
            End If
            If dTabledis.Rows(0)("PTC_LOADD2").ToString <> "" Then
                If strAddress <> "" Then
                    strAddress = strAddress + ","
                End If
                strAddress = strAddress + dTabledis.Rows(0)("PTC_LOADD2").ToString
            End If
            If dTabledis.Rows(0)("PTC_LOADD3").ToString <> "" Then
                If strAddress <> "" Then
                    strAddress = strAddress + ","
                End If
                strAddress = strAddress + dTabledis.Rows(0)("PTC_LOADD3").ToString
            End If
            If dTabledis.Rows(0)("PTC_LOADD4").ToString <> "" Then
                If strAddress <> "" Then
                    strAddress = strAddress + ","
                End If
                strAddress = strAddress + dTabledis.Rows(0)("PTC_LOADD4").ToString
            End If

            If UpperFlag = True Then
                strAddress = StrConv(strAddress, vbUpperCase)
            End If

            Dim admDateTime As DateTime
            Dim disStatus As DateTime
            Dim servdatenew As DateTime

            ' Admission and discharge dates are cast straight to DateTime, so a null in either
            ' column throws and the bill is not printed.
            admDateTime = dTabledis.Rows(0)("IPD_DATE")
            disStatus = dTabledis.Rows(0)("IPD_DISC")
            If Not IsDBNull(dTabledis.Rows(0)("DMD_DATE")) Then
                servdatenew = dTabledis.Rows(0)("DMD_DATE")
            End If

            ' The salutation loses its dots and gets one back: "Mr." and "john smith" give
            ' "Mr.JOHN SMITH" in uppercase mode or "Mr.John Smith" otherwise. Without an
            ' [AgeGender] placeholder, age and sex are appended to the name, as in "Mr.John
            ' Smith/45/M".
            If UpperFlag = True Then
                If sDetails.IndexOf("[AgeGender]") <> -1 Then
                    sDetails = sDetails.Replace("[PatientName]", StrConv(dTabledis.Rows(0)("SAC_DESC").ToString.Replace(".", "") & "." & dTabledis.Rows(0)("PTC_PTNAME").ToString, vbUpperCase))
                    age = dTabledis.Rows(0)("AGE").ToString & "/" & dTabledis.Rows(0)("PTC_SEX").ToString
                    sDetails = sDetails.Replace("[AgeGender]", age)
                Else
                    sDetails = sDetails.Replace("[PatientName]", StrConv(dTabledis.Rows(0)("SAC_DESC").ToString.Replace(".", "") & "." & dTabledis.Rows(0)("PTC_PTNAME").ToString, vbUpperCase) & "/" & dTabledis.Rows(0)("AGE").ToString & "/" & dTabledis.Rows(0)("PTC_SEX").ToString)
                End If
            Else
                If sDetails.IndexOf("[AgeGender]") <> -1 Then
                    sDetails = sDetails.Replace("[PatientName]", dTabledis.Rows(0)("SAC_DESC").ToString.Replace(".", "") & "." & StrConv(dTabledis.Rows(0)("PTC_PTNAME").ToString, vbProperCase))
                    age = dTabledis.Rows(0)("AGE").ToString & "/" & dTabledis.Rows(0)("PTC_SEX").ToString
                    sDetails = sDetails.Replace("[AgeGender]", age)
                Else
                    sDetails = sDetails.Replace("[PatientName]", dTabledis.Rows(0)("SAC_DESC").ToString.Replace(".", "") & "." & StrConv(dTabledis.Rows(0)("PTC_PTNAME").ToString, vbProperCase) & "/" & dTabledis.Rows(0)("AGE").ToString & "/" & dTabledis.Rows(0)("PTC_SEX").ToString)
                End If
            End If

            sDetails = sDetails.Replace("[PatientNumber]", dTabledis.Rows(0)("PT_NO").ToString)
            ' The invariant culture with "hh" and "tt" gives a 12-hour clock, so 14:05 prints as
            ' "02:05:00 PM" whatever the server culture.
            sDetails = sDetails.Replace("[AdmissionDate]", admDateTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            If Not IsDBNull(dTabledis.Rows(0)("DMD_DATE")) Then
                sDetails = sDetails.Replace("[BillDate]", servdatenew.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            Else
                sDetails = sDetails.Replace("[BillDate]", "")
            End If
            sDetails = sDetails.Replace("[Dischargeno]", dTabledis.Rows(0)("DM_NO").ToString)
            sDetails = sDetails.Replace("[ipno]", dTabledis.Rows(0)("IP_NO").ToString)
            If UpperFlag = True Then
                sDetails = sDetails.Replace("[ptype]", StrConv(dTabledis.Rows(0)("PTDESC").ToString, vbUpperCase))
                sDetails = sDetails.Replace("[dep]", StrConv(dTabledis.Rows(0)("DEP").ToString, vbUpperCase))
                ' In uppercase mode the "Dr." prefix is converted too, giving "DR.NAME". In
                ' proper-case mode it is prepended after conversion and stays "Dr.".
                sDetails = sDetails.Replace("[doctor]", StrConv("Dr." & dTabledis.Rows(0)("DONAME").ToString, vbUpperCase))
                sDetails = sDetails.Replace("[RoomCategory]", StrConv(dTabledis.Rows(0)("RoomCategory").ToString, vbUpperCase))
                sDetails = sDetails.Replace("[NurseStation]", StrConv(dTabledis.Rows(0)("Nsc_Desc").ToString, vbUpperCase))
            Else
                sDetails = sDetails.Replace("[ptype]", dTabledis.Rows(0)("PTDESC").ToString)
                sDetails = sDetails.Replace("[dep]", dTabledis.Rows(0)("DEP").ToString)
                sDetails = sDetails.Replace("[doctor]", "Dr." & StrConv(dTabledis.Rows(0)("DONAME").ToString, vbProperCase))
                sDetails = sDetails.Replace("[RoomCategory]", StrConv(dTabledis.Rows(0)("RoomCategory").ToString, vbProperCase))
                sDetails = sDetails.Replace("[NurseStation]", StrConv(dTabledis.Rows(0)("Nsc_Desc").ToString, vbProperCase))
            End If

            sDetails = sDetails.Replace("[bdno]", dTabledis.Rows(0)("BDNO").ToString)

            If UpperFlag = True Then
                sDetails = sDetails.Replace("[BillType]", StrConv(dTabledis.Rows(0)("DMC_CACR").ToString, vbUpperCase))
            Else
                sDetails = sDetails.Replace("[BillType]", dTabledis.Rows(0)("DMC_CACR").ToString)
            End If

            sDetails = sDetails.Replace("[DisBillDate]", disStatus.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            sDetails = sDetails.Replace("[Address]", strAddress)

            ' The payment type reads "Credit-<customer name>" only when the bill type is exactly
            ' "Credit" (case-sensitive) and tax settings are not "N". Otherwise it is the bill
            ' type alone.
            If dTabledis.Rows(0)("DMC_CACR").ToString = "Credit" And Not inctaxFlag = "N" Then
                If UpperFlag = True Then
                    sDetails = sDetails.Replace("[Paymenttype]", StrConv(dTabledis.Rows(0)("DMC_CACR").ToString & "-" & dTabledis.Rows(0)("Cuc_name").ToString, vbUpperCase))
                Else
                    sDetails = sDetails.Replace("[Paymenttype]", dTabledis.Rows(0)("DMC_CACR").ToString & "-" & dTabledis.Rows(0)("Cuc_name").ToString)
                End If
            Else
                If UpperFlag = True Then
                    sDetails = sDetails.Replace("[Paymenttype]", StrConv(dTabledis.Rows(0)("DMC_CACR").ToString, vbUpperCase))
                Else
                    sDetails = sDetails.Replace("[Paymenttype]", dTabledis.Rows(0)("DMC_CACR").ToString)
                End If
            End If

            ' The PAN lookup runs only when the template actually uses [PANCARD], which saves a
            ' query on templates without it.
            If sDetails.IndexOf("[PANCARD]") <> -1 Then
                panNumber = regBll.GetPANCardDetails(dTabledis.Rows(0)("PT_NO").ToString)
                sDetails = sDetails.Replace("[PANCARD]", panNumber)
            End If

            'discharge bill dept
            Dim cust As New DataTable
            ' An allocated customer for this bill takes priority. Only when that lookup returns no
            ' rows are the customer columns of the bill's first row used.
            cust = IPDisBLL.AllocationCustomer(slno, dTabledis.Rows(0)("IP_NO"))

            If (cust.Rows.Count > 0) Then
                ' With a null customer name, only [Customer] is filled, with "0". Address and
                ' registration placeholders are left as they are in the template.
                If IsDBNull(cust.Rows(0)("CUC_NAME")) Then
                    sDetails = sDetails.Replace("[Customer]", "0")
                Else
                    Dim customerAddr As String = ""
                    ' The customer address uses just the first two lines, joined by a comma when
                    ' both are present.
                    If cust.Rows(0)("CUC_ADD1").ToString <> "" Then
                        customerAddr = cust.Rows(0)("CUC_ADD1").ToString
                    End If
                    If cust.Rows(0)("CUC_ADD2").ToString <> "" Then
                        If customerAddr <> "" Then
                            customerAddr = customerAddr + ","
                        End If
                        customerAddr = customerAddr + cust.Rows(0)("CUC_ADD2").ToString
                    End If
                    If UpperFlag = True Then
                        sDetails = sDetails.Replace("[Customer]", StrConv(cust.Rows(0)("CUC_NAME").ToString, vbUpperCase))
                        sDetails = sDetails.Replace("[CustomerAddr]", StrConv(customerAddr, vbUpperCase))
                    Else
                        sDetails = sDetails.Replace("[Customer]", StrConv(cust.Rows(0)("CUC_NAME").ToString, vbProperCase))
                        sDetails = sDetails.Replace("[CustomerAddr]", StrConv(customerAddr, vbProperCase))
                    End If
                    sDetails = sDetails.Replace("[CustGst]", cust.Rows(0)("Cuc_Gstin").ToString)

                    ' The registration caption and value appear only under the same credit-and-tax
                    ' rule used for the payment type.
                    If (dTabledis.Rows(0)("DMC_CACR").ToString = "Credit" And Not inctaxFlag = "N") Then
                        sDetails = sDetails.Replace("[CusttinNo]", "Customer Reg. No")
                        sDetails = sDetails.Replace("[CustTinval]", cust.Rows(0)("Cuc_Gstin").ToString)
                    Else
                        sDetails = sDetails.Replace("[CusttinNo]", "")
                        sDetails = sDetails.Replace("[CustTinval]", "")
                    End If
                End If
            Else
                If IsDBNull(dTabledis.Rows(0)("CUC_NAME")) Then
                    sDetails = sDetails.Replace("[Customer]", "0")
                Else
                    Dim strCustAddress As String = ""
                    If dTabledis.Rows(0)("CUC_ADD1").ToString <> "" Then
                        strCustAddress = dTabledis.Rows(0)("CUC_ADD1").ToString
                    End If
                    If dTabledis.Rows(0)("CUC_ADD2").ToString <> "" Then
                        If strCustAddress <> "" Then
                            strCustAddress = strCustAddress + ","
                        End If
                        strCustAddress = strCustAddress + dTabledis.Rows(0)("CUC_ADD2").ToString
                    End If
                    If UpperFlag = True Then
                        sDetails = sDetails.Replace("[Customer]", StrConv(dTabledis.Rows(0)("CUC_NAME").ToString, vbUpperCase))
                        sDetails = sDetails.Replace("[CustomerAddr]", StrConv(strCustAddress, vbUpperCase))
                    Else
                        sDetails = sDetails.Replace("[Customer]", StrConv(dTabledis.Rows(0)("CUC_NAME").ToString, vbProperCase))
                        sDetails = sDetails.Replace("[CustomerAddr]", StrConv(strCustAddress, vbProperCase))
                    End If

                    If (dTabledis.Rows(0)("DMC_CACR").ToString = "Credit" And Not inctaxFlag = "N") Then
                        sDetails = sDetails.Replace("[CusttinNo]", "Customer Reg. No")
                        sDetails = sDetails.Replace("[CustTinval]", dTabledis.Rows(0)("Cuc_Gstin").ToString)
                    Else
                        sDetails = sDetails.Replace("[CusttinNo]", "")
                        sDetails = sDetails.Replace("[CustTinval]", "")
                    End If
                End If
            End If

            Dim emppcode As String
            ' A non-empty employee code marks a staff credit bill and switches on the "Employee
            ' Name" caption and the name.
            emppcode = IIf(IsDBNull(dTabledis.Rows(0)("Dmc_Empcode")), "", dTabledis.Rows(0)("Dmc_Empcode"))

            If emppcode <> "" Then
                sDetails = sDetails.Replace("[StaffCredit]", "Employee Name")
                sDetails = sDetails.Replace("[StaffName]", IIf(IsDBNull(dTabledis.Rows(0)("EmpName")), "", dTabledis.Rows(0)("EmpName")))
            Else
                sDetails = sDetails.Replace("[StaffCredit]", "")
                sDetails = sDetails.Replace("[StaffName]", "")
            End If

            If IsDBNull(dTabledis.Rows(0)("scc_desc")) Then
                ' A null scheme prints "0" rather than blank, matching the null-customer case.
                sDetails = sDetails.Replace("[Scheme]", "0")
            Else
                If UpperFlag = True Then
                    sDetails = sDetails.Replace("[Scheme]", StrConv(dTabledis.Rows(0)("scc_desc").ToString, vbUpperCase))
                Else
                    sDetails = sDetails.Replace("[Scheme]", StrConv(dTabledis.Rows(0)("scc_desc").ToString, vbProperCase))
                End If
            End If

            'scheme discount added
            If sDetails.IndexOf("[SchemeDiscCategory]") <> -1 And dTabledis.Rows(0)("Sc_Code").ToString <> "" Then
                ' This block runs only when the template has [SchemeDiscCategory] and the bill has
                ' a scheme code. Otherwise both scheme discount placeholders are left untouched.
                Dim SchemeDisData As DataTable = New DataTable
                SchemeDisData = IPDisBLL.GetDiscountCategory(dTabledis.Rows(0)("Sc_Code").ToString)
                If SchemeDisData.Rows.Count > 0 Then
                    sDetails = sDetails.Replace("[SchemeDiscCategory]", SchemeDisData.Rows(0)("DiscountCategory").ToString)
                    sDetails = sDetails.Replace("[SchemeDiscAuthority]", SchemeDisData.Rows(0)("DiscAuthority").ToString)
                Else
                    sDetails = sDetails.Replace("[SchemeDiscCategory]", "")
                    sDetails = sDetails.Replace("[SchemeDiscAuthority]", "")
                End If
            End If

            Dim userDT As DataTable = New DataTable
            Dim menuBLL As MenuBLL = New MenuBLL()
            Dim allowOriginalFlag As Boolean
            allowOriginalFlag = False
            ' The user's IP menu rights are scanned for the entry that lets this user print
            ' without the duplicate label.
            userDT = menuBLL.GetUserMenuData(Session("HoCode"), Session("UserCode"), Session("UserName"), "IP", "S", "")

            If userDT.Rows.Count > 0 Then
                For i As Integer = 0 To userDT.Rows.Count - 1
                    If userDT.Rows(i)("CMENU_UNIQUEID").ToString = "ALLOW_ORIGINAL_DISCHARGE_PRINT" Then
                        allowOriginalFlag = True
                    End If
                Next
            End If
            Dim dischargeCopyCount As Integer
            dischargeCopyCount = 0
            dischargeCopyCount = Val(dTabledis.Rows(0)("SummPrintCopy"))

            ' With oricopycount 1, a bill already printed twice (2 > 1) shows "Duplicate Bill"
            ' unless the user holds the original-print right. A bill never printed (0) is never
            ' labelled a duplicate.
            If Val(dTabledis.Rows(0)("SummPrintCopy")) > oricopycount Then
                If allowOriginalFlag = False Then
                    sDetails = sDetails.Replace("[DuplicateBill]", "Duplicate Bill")
                Else
                    sDetails = sDetails.Replace("[DuplicateBill]", "")
                End If
            Else
                sDetails = sDetails.Replace("[DuplicateBill]", "")
            End If

            sDetails = sDetails.Replace("[contactno]", dTabledis.Rows(0)("PTC_MOBILE").ToString)
            sDetails = sDetails.Replace("[claimnumber]", dTabledis.Rows(0)("DMC_INSCLAIM").ToString)
            If Not IsDBNull(dTabledis.Rows(0)("dmc_desc")) Then
                ' Remarks get a "Remarks:" prefix and proper casing, and uppercase mode does not
                ' apply here.
                sDetails = sDetails.Replace("[Remarks]", "Remarks:" + StrConv(dTabledis.Rows(0)("dmc_desc").ToString, vbProperCase))
            Else
                sDetails = sDetails.Replace("[Remarks]", String.Empty)
            End If

            Dim instypedept As Boolean
            instypedept = False
            Dim inspolitable As New DataTable
            ' The insurance lookup uses the ipno argument, so a caller that omits it gets the
            ' no-insurance branch unless the lookup matches an empty IP number.
            inspolitable = IPDisBLL.GetPatientInsurance(ipno, Session("HoCode").ToString())
            If inspolitable.Rows.Count > 0 Then
                instypedept = True
                If UpperFlag = True Then
                    ' The policy and TPA names are converted only in uppercase mode. In the other
                    ' branch only the insurer name is proper-cased.
                    sDetails = sDetails.Replace("[insurance]", IIf(IsDBNull(inspolitable.Rows(0)("inc_desc")), "", StrConv(inspolitable.Rows(0)("inc_desc").ToString, vbUpperCase)))
                    sDetails = sDetails.Replace("[PolicyName]", IIf(IsDBNull(inspolitable.Rows(0)("POC_NAME")), "", StrConv(inspolitable.Rows(0)("POC_NAME").ToString, vbUpperCase)))
                    sDetails = sDetails.Replace("[TPAName]", IIf(IsDBNull(inspolitable.Rows(0)("TPA_NAME")), "", StrConv(inspolitable.Rows(0)("TPA_NAME").ToString, vbUpperCase)))
                Else
                    sDetails = sDetails.Replace("[insurance]", IIf(IsDBNull(inspolitable.Rows(0)("inc_desc")), "", StrConv(inspolitable.Rows(0)("inc_desc").ToString, vbProperCase)))
                    sDetails = sDetails.Replace("[PolicyName]", IIf(IsDBNull(inspolitable.Rows(0)("POC_NAME")), "", inspolitable.Rows(0)("POC_NAME").ToString))
                    sDetails = sDetails.Replace("[TPAName]", IIf(IsDBNull(inspolitable.Rows(0)("TPA_NAME")), "", inspolitable.Rows(0)("TPA_NAME").ToString))
                End If

                sDetails = sDetails.Replace("[PlolicyNo]", IIf(IsDBNull(inspolitable.Rows(0)("INS_POLICYNO")), "", inspolitable.Rows(0)("INS_POLICYNO").ToString))
            Else
                instypedept = False
                sDetails = sDetails.Replace("Policy/Card No", "")
                sDetails = sDetails.Replace("Policy", "")
                sDetails = sDetails.Replace("[PolicyName]", "")
                sDetails = sDetails.Replace("[PlolicyNo]", "")
                sDetails = sDetails.Replace("[Name]", "")
                sDetails = sDetails.Replace("[insurance]", "")
                sDetails = sDetails.Replace("[TPAName]", "")
            End If

            Dim phcode As String
            Dim ObjAppBLL As ApproximateBLL = New ApproximateBLL()
            ' IP parameters give the pharmacy's code (phcode), used to tell pharmacy bill rows
            ' apart, and numberFormat, the rounding digits used for patient payable and claim
            ' amounts.
            ipParamDt = ObjAppBLL.GetIPParamDetails(Session("HoCode"))

            If ipParamDt.Rows.Count > 0 Then
                phcode = If(IsDBNull(ipParamDt.Rows(0)("Ipc_Phcode")), "", ipParamDt.Rows(0)("Ipc_Phcode").ToString)
                numberFormat = Val(ipParamDt.Rows(0)("IPN_NETDECROUND") & "")
                crnumberFormat = Val(ipParamDt.Rows(0)("IPN_CRDECROUND") & "")
            End If

            Dim pcCode As String
            Dim totalGrossAmount As Double
            Dim discount As Double
            Dim nettotal As Double
            Dim PharmReturn As Double
            Dim advance As Double
            Dim advanceSettled As Double
            Dim rowAdvance As Double
            Dim copayment As Double
            Dim noninsuredAmt As Double
            Dim ptpayable As Double
            Dim claimAmt As Double
            Dim taxamount As Double
            Dim sgstAmount As Double
            Dim cgstAmount As Double
            Dim Cessch As Double

            pcCode = ""

            ' Gross, discount, net and not-insured amounts are summed per bill row. Advance,
            ' copayment, payable, claim, tax, cess and the GST parts are reread from row 0 on
            ' every pass, so their final values are the row-0 header values.
            For i As Integer = 0 To dTabledis.Rows.Count - 1
                ' A null code becomes "0", which then only matches a pharmacy code of "0".
                pcCode = IIf(IsDBNull(dTabledis.Rows(i)("Pc_Code")), 0, dTabledis.Rows(i)("Pc_Code").ToString)

                ' In a non-split bill, a row whose code equals the pharmacy code contributes the
                ' whole pharmacy summary (gross, discount, net and returns) instead of its own
                ' columns. In a split bill every row, pharmacy included, uses its own columns.
                If pcCode = phcode And SplitBill = "N" Then
                    For row As Integer = 0 To pharmacyTable.Rows.Count - 1
                        totalGrossAmount = totalGrossAmount + Convert.ToDecimal(IIf(IsDBNull(pharmacyTable.Rows(row)("Gross")), 0, pharmacyTable.Rows(row)("Gross").ToString))
                        discount = discount + Convert.ToDecimal(IIf(IsDBNull(pharmacyTable.Rows(row)("Discount")), 0, pharmacyTable.Rows(row)("Discount").ToString))
                        nettotal = nettotal + Convert.ToDecimal(IIf(IsDBNull(pharmacyTable.Rows(row)("Net")), 0, pharmacyTable.Rows(row)("Net").ToString))
                        PharmReturn = PharmReturn + Convert.ToDecimal(IIf(IsDBNull(pharmacyTable.Rows(row)("Ret")), 0, pharmacyTable.Rows(row)("Ret").ToString))
                    Next
                Else
                    totalGrossAmount = totalGrossAmount + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(i)("Gross")), 0, dTabledis.Rows(i)("Gross").ToString))
                    discount = discount + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(i)("Dsn_Discount")), 0, dTabledis.Rows(i)("Dsn_Discount").ToString))
                    nettotal = nettotal + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(i)("Net")), 0, dTabledis.Rows(i)("Net").ToString))
                End If
                ' Advance is the sum of the two advance columns. For example, 3000 and 500 give
                ' 3500.
                advance = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Dmn_Advancecr")), 0, dTabledis.Rows(0)("Dmn_Advancecr").ToString)) + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Dmn_Advancech")), 0, dTabledis.Rows(0)("Dmn_Advancech").ToString))
                copayment = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Rpn_Totcopayment")), 0, dTabledis.Rows(0)("Rpn_Totcopayment").ToString))

                noninsuredAmt = noninsuredAmt + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(i)("Dsn_Notinsured")), 0, dTabledis.Rows(i)("Dsn_Notinsured").ToString))
                ptpayable = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Dmn_Ptpayable")), 0, dTabledis.Rows(0)("Dmn_Ptpayable").ToString))
                claimAmt = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Dmn_Credit")), 0, dTabledis.Rows(0)("Dmn_Credit").ToString))
                'discharge bill dept
                taxamount = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Salestaxch")), 0, dTabledis.Rows(0)("Salestaxch").ToString)) + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Salestaxcr")), 0, dTabledis.Rows(0)("Salestaxcr").ToString))
                ' The first tax-split pair feeds [SGST] and the second pair feeds [CGST]; each is
                ' the sum of its two columns.
                sgstAmount = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("DMN_TAXSPLIT1CH")), 0, dTabledis.Rows(0)("DMN_TAXSPLIT1CH").ToString)) + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("DMN_TAXSPLIT1CR")), 0, dTabledis.Rows(0)("DMN_TAXSPLIT1CR").ToString))
                cgstAmount = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("DMN_TAXSPLIT2CH")), 0, dTabledis.Rows(0)("DMN_TAXSPLIT2CH").ToString)) + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("DMN_TAXSPLIT2CR")), 0, dTabledis.Rows(0)("DMN_TAXSPLIT2CR").ToString))
                ' This is recomputed on each pass, so it ends as total tax plus the full net.
                ' Example: net 10000 and tax 500 give 10500, from which labRefundNet is taken when
                ' printing.
                customertotamt = taxamount + nettotal
                Cessch = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Cessch")), 0, dTabledis.Rows(0)("Cessch").ToString)) + Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(0)("Cesscr")), 0, dTabledis.Rows(0)("Cesscr").ToString))

                ' advanceSettled is decided again for each row, so the last row wins. It is
                ' nonzero only for an approved multi-credit "Credit" bill not sent for approval,
                ' and only when that row has an advance. With a row advance of 5000 and a payable
                ' of -1200, settled is 3800; with a non-negative payable it is the full advance.
                rowAdvance = Convert.ToDecimal(IIf(IsDBNull(dTabledis.Rows(i)("Adv")), 0, dTabledis.Rows(i)("Adv").ToString))
                If dTabledis.Rows(0)("dmc_cacr").ToString = "Credit" And dTabledis.Rows(0)("DMC_MULTICREDITDISBILL").ToString = "A" And dTabledis.Rows(0)("DMC_SENDFORAPPROVAL").ToString = "N" And rowAdvance > 0 Then
                    If ptpayable < 0 Then
                        advanceSettled = rowAdvance + ptpayable
                    Else
                        advanceSettled = advance
                    End If
                Else
                    advanceSettled = 0
                End If
            Next

            'discharge bill dept
            sDetails = sDetails.Replace("[grosstot]", FormatNumber(totalGrossAmount, decimalcount))
            ' Lab refund discount and net are taken off here. A discount of 800 with a refund
            ' discount of 100 prints 700.
            sDetails = sDetails.Replace("[discount]", FormatNumber(discount - Discountamount, decimalcount))
            sDetails = sDetails.Replace("[TotalAmount]", FormatNumber(nettotal - labRefundNet, decimalcount))
            sDetails = sDetails.Replace("[copay]", FormatNumber(copayment, decimalcount))
            sDetails = sDetails.Replace("[taxamount]", FormatNumber(taxamount, decimalcount))
            sDetails = sDetails.Replace("[CESS]", FormatNumber(Cessch, decimalcount))
            ' customertotamt already includes tax, so a net of 10000, tax of 500 and refund net of
            ' 300 print 10200.
            sDetails = sDetails.Replace("[netamountwithtax]", FormatNumber(customertotamt - labRefundNet, decimalcount))

            ' [SGST] is only replaced when the template also contains [CGST].
            If sDetails.Contains("[CGST]") Then
                sDetails = sDetails.Replace("[CGST]", FormatNumber(cgstAmount, decimalcount))
                sDetails = sDetails.Replace("[SGST]", FormatNumber(sgstAmount, decimalcount))
            End If

            Dim mprint As String
            ' [user] is the user recorded on the bill, while [PrintedUser] below is whoever is
            ' logged in now.
            mprint = IIf(IsDBNull(dTabledis.Rows(0)("USC_NAME")), "", dTabledis.Rows(0)("USC_NAME").ToString)

            sDetails = sDetails.Replace("[user]", mprint)

            Dim muser As String
            muser = Session("UserName").ToString()

            sDetails = sDetails.Replace("[PrintedUser]", muser)

            Dim countname As String
            countname = IIf(IsDBNull(dTabledis.Rows(0)("CNC_DESC")), "", dTabledis.Rows(0)("CNC_DESC").ToString)

            sDetails = sDetails.Replace("[CounterName]", countname)

            ' The not-insured total is shown only when an insurance row was found, and is zero
            ' otherwise.
            If instypedept = True Then
                sDetails = sDetails.Replace("[noninsured]", FormatNumber(noninsuredAmt, decimalcount))
            Else
                sDetails = sDetails.Replace("[noninsured]", FormatNumber(0, decimalcount))
            End If
            ' Payable and claim are rounded to the IP parameter's digits with banker's rounding,
            ' then displayed with decimalcount. With 0 digits, 1234.5 becomes 1234 and 1235.5
            ' becomes 1236, shown as "1,234.00" and "1,236.00".
            ptpayable = Math.Round(ptpayable, numberFormat, MidpointRounding.ToEven)
            claimAmt = Math.Round(claimAmt, numberFormat, MidpointRounding.ToEven)
            If SplitBill = "N" Then
                sDetails = sDetails.Replace("[advance]", FormatNumber(advance, decimalcount))
                sDetails = sDetails.Replace("[advancesettled]", FormatNumber(advanceSettled, decimalcount))
                ' [ptpay] is always the magnitude, [ptpayorg] keeps the sign, and [PTPAYCAPTION]
                ' below says whether the amount is owed by the patient or returned.
                sDetails = sDetails.Replace("[ptpay]", FormatNumber(Abs(ptpayable), decimalcount))
                sDetails = sDetails.Replace("[ptpayorg]", FormatNumber(ptpayable, decimalcount))
            End If
            sDetails = sDetails.Replace("[claim]", FormatNumber(claimAmt, decimalcount))
            'discharge bill dept
            If dTabledis.Rows(0)("DMC_CACR").ToString = "Credit" Then
                ' The approved amount equals the rounded claim only for "Credit" bills.
                sDetails = sDetails.Replace("[ApprovedAmt]", FormatNumber(claimAmt, decimalcount))
            Else
                sDetails = sDetails.Replace("[ApprovedAmt]", FormatNumber(0, decimalcount))
            End If

            If ptpayable < 0 Then
                sDetails = sDetails.Replace("[PTPAYCAPTION]", "Return to patient")
            Else
                sDetails = sDetails.Replace("[PTPAYCAPTION]", "Patient Payable")
            End If

            ' Both amounts in words use the same decimal count and currency names, with the
            ' payable taken as an absolute value so a refund still reads as a positive sum.
            sDetails = sDetails.Replace("[Cash In Words]", _genFun.NumberToWords(Convert.ToDecimal(Abs(ptpayable)), decimalcount, currencyvalue, NumbertoWord))
            sDetails = sDetails.Replace("[ClaimInWords]", _genFun.NumberToWords(claimAmt, decimalcount, currencyvalue, NumbertoWord))

            Dim dsodisrcpt As Double
            Dim rcptdet As New DataTable
            ' Receipt details for the bill supply a settlement amount and a receipt discount. They
            ' are used only for non-split bills; otherwise the placeholders get zero and the
            ' receipt discount stays 0.
            rcptdet = IPDisBLL.GetReceiptdetails(slno, "")

            dsodisrcpt = 0.0

            If rcptdet.Rows.Count > 0 And SplitBill = "N" Then
                Dim settle As Decimal
                ' A negative settlement reads "Refunded" and a positive or zero one "Received".
                ' The amount itself is printed as its absolute value.
                settle = Convert.ToDecimal(IIf(IsDBNull(rcptdet.Rows(0)("Settlement")), 0, rcptdet.Rows(0)("Settlement").ToString()))
                'discharge bill dept
                If settle < 0 Then
                    sDetails = sDetails.Replace("[SettlementCap]", "Refunded")
                Else
                    sDetails = sDetails.Replace("[SettlementCap]", "Received")
                End If
                ' TriState.False here is the digit-grouping argument, so 12345.5 prints as
                ' "12345.50" with no thousands separator, unlike the other amounts.
                sDetails = sDetails.Replace("[Settlement]", FormatNumber(Math.Abs(Convert.ToDecimal(IIf(IsDBNull(rcptdet.Rows(0)("Settlement")), 0, rcptdet.Rows(0)("Settlement").ToString()))), decimalcount, , , TriState.False))

                sDetails = sDetails.Replace("[RecDiscount]", FormatNumber(Convert.ToDecimal(IIf(IsDBNull(rcptdet.Rows(0)("Discount")), 0, rcptdet.Rows(0)("Discount").ToString())), decimalcount, , , TriState.False))

                ' The category breakdown is built only when the template asks for it and the
                ' receipt discount is positive. One category prints as plain text; several print
                ' as a nested two-column table of name and amount.
                If sDetails.IndexOf("[IPReceiptDiscCategory]") <> -1 And Val(rcptdet.Rows(0)("Discount").ToString()) > 0 Then
                    Dim rcptdicssum As String
                    Dim rcptdiscategory As DataTable
                    rcptdiscategory = New DataTable()
                    rcptdiscategory = IPDisBLL.GetReceiptDiscountCategory(slno)
                    If rcptdiscategory.Rows.Count > 0 Then
                        If rcptdiscategory.Rows.Count = 1 Then
                            sDetails = sDetails.Replace("[IPReceiptDiscCategory]", rcptdiscategory.Rows(0)("DCC_DESC").ToString())
                        Else
                            rcptdicssum = "<table style='width:100%;' class='clsdisccatTable'>"
                            For Each dr As DataRow In rcptdiscategory.Rows
                                rcptdicssum += "<tr>"
                                If UpperFlag = True Then
                                    ' In uppercase mode the category name is printed as stored,
                                    ' not converted; otherwise it is proper-cased.
                                    rcptdicssum += "<td>" & dr("dcc_desc").ToString() & "</td>"
                                Else
                                    rcptdicssum += "<td>" & StrConv(dr("dcc_desc").ToString(), vbProperCase) & "</td>"
                                End If
                                rcptdicssum += "<td>" & FormatNumber(dr("Discount").ToString(), decimalcount, , , TriState.False) & "</td>"
                                rcptdicssum += "</tr>"
                            Next

                            rcptdicssum += "</table>"
                            sDetails = sDetails.Replace("[IPReceiptDiscCategory]", rcptdicssum)
                        End If
                    Else
                        sDetails = sDetails.Replace("[IPReceiptDiscCategory]", "")
                    End If
                Else
                    sDetails = sDetails.Replace("[IPReceiptDiscCategory]", "")
                End If

                ' dsodisrcpt, the receipt discount, is taken off the payable in the totals below.
                If Not IsDBNull(rcptdet.Rows(0)("Discount")) Then
                    dsodisrcpt = rcptdet.Rows(0)("Discount")
                End If
            Else
                sDetails = sDetails.Replace("[IPReceiptDiscCategory]", "")
                sDetails = sDetails.Replace("[SettlementCap]", "")
                sDetails = sDetails.Replace("[Settlement]", FormatNumber(0, decimalcount, , , TriState.False))
                sDetails = sDetails.Replace("[RecDiscount]", FormatNumber(0, decimalcount, , , TriState.False))
            End If

            Dim PTPAYOnly As Double
            If SplitBill = "N" Then
                ' [ptpayTotal] is the rounded magnitude of payable minus receipt discount. A
                ' payable of 2000 with a discount of 150 gives 1850, and a payable of -500 with a
                ' discount of 100 gives 600.
                PTPAYOnly = Math.Round(Math.Abs(ptpayable - dsodisrcpt), numberFormat, MidpointRounding.ToEven)
                sDetails = sDetails.Replace("[ptpayTotal]", FormatNumber(PTPAYOnly, decimalcount))
                sDetails = sDetails.Replace("[ptpayTotalOrg]", FormatNumber(Math.Round(ptpayable - dsodisrcpt, numberFormat, MidpointRounding.ToEven), decimalcount))
                sDetails = sDetails.Replace("[ptpayTotalinwords]", _genFun.NumberToWords(PTPAYOnly, decimalcount, currencyvalue, NumbertoWord))
                sDetails = sDetails.Replace("[ptpayTotalinProper]", StrConv(_genFun.NumberToWords(PTPAYOnly, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
                ' Net in words uses the same lab-refund adjustment as [TotalAmount], so figure and
                ' words agree.
                sDetails = sDetails.Replace("[Netamtinwords]", StrConv(_genFun.NumberToWords(nettotal - labRefundNet, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
                sDetails = sDetails.Replace("[Netamttaxinwords]", StrConv(_genFun.NumberToWords(customertotamt - labRefundNet, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
                ' In a non-split bill, pharmacy returns come from the totals loop. In a split bill
                ' they show as zero here and appear only in the split summary's Medicine Return
                ' line.
                sDetails = sDetails.Replace("[PharmReturn]", FormatNumber(PharmReturn, decimalcount))
            Else
                sDetails = sDetails.Replace("[PharmReturn]", FormatNumber(0, decimalcount))
            End If

            sDetails = sDetails.Replace("[OtherReturn]", FormatNumber(labGrossAmount, decimalcount))

            ' Table Read
            Dim tblTax As PrintTable
            ' Table layouts are parsed from the template as it stands now, after the scalar
            ' placeholders are filled. "[Item List]" defines the item columns and "[Item Tax]" the
            ' tax-slab columns.
            objtablist = _genFun.GetPrintTable(sDetails)
            objprinttable = objtablist.GetPrintTable("[Item List]")

            tblTax = New PrintTable()
            tblTax = objtablist.GetPrintTable("[Item Tax]")

            ' The tax and tax-inclusive columns get headers only when inctaxFlag is exactly "Y".
            ' The body cells below use the same test, so headers and cells stay aligned.
            sIPDetails.AppendLine("<table id='tblproList'  cellspacing='0' cellpadding='1' style='" + objprinttable.TableStyle + "'>")

            sIPDetails.AppendLine("<thead>")
            sIPDetails.AppendLine("      <tr style='" + objprinttable.HeaderRowStyle + "' >")
            For Each rcPrintField As PrintField In objprinttable.Fields
                If rcPrintField.Visible = True Then
                    Select Case rcPrintField.Id
                        Case "Tax Amount"
                            If inctaxFlag = "Y" Then
                                sIPDetails.AppendLine("        <th style='" + rcPrintField.HeaderStyle + objprinttable.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                            End If
                        Case "Net Amount With Tax"
                            If inctaxFlag = "Y" Then
                                sIPDetails.AppendLine("        <th style='" + rcPrintField.HeaderStyle + objprinttable.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                            End If
                        Case Else
                            sIPDetails.AppendLine("        <th style='" + rcPrintField.HeaderStyle + objprinttable.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                    End Select
                End If
            Next
            sIPDetails.AppendLine("      </tr>")
            sIPDetails.AppendLine("     </thead>")
            sIPDetails.AppendLine("     <tbody >")

            Dim totalTaxData As Double
            Dim totalTaxamount As Double
            Dim headGross As Double

            ' Pharmacy rows expand into one line per group from the pharmacy summary. countitem
            ' numbers both kinds of line in one sequence.
            For Each dr_row As DataRow In dTabledis.Select()
                ' totalTaxData is reset for each bill row so a previous row's tax-inclusive figure
                ' is not reused.
                totalTaxData = 0
                pcCode = dr_row("Pc_Code") & ""
                ' The item table expands pharmacy rows whatever the SplitBill value, unlike the
                ' totals loop, which does so only for non-split bills.
                If pcCode = phcode Then
                    For row1 As Integer = 0 To pharmacyTable.Rows.Count - 1

                        ' countitem is shared with the non-pharmacy branch, so serial numbers run
                        ' on across both kinds of line.
                        countitem = countitem + 1

                        sIPDetails.AppendLine("<tr style='" + objprinttable.ItemRowStyle + "' >")

                        For Each rcPrintField As PrintField In objprinttable.Fields
                            If rcPrintField.Visible = True Then
                                Select Case rcPrintField.Id
                                    Case "Sl#"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" & countitem & "</td>")
                                    Case "Description"
                                        If DescUppFlag = True Then
                                            ' Angle brackets in descriptions are escaped so item
                                            ' names cannot open or close markup in the generated
                                            ' HTML.
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + pharmacyTable.Rows(row1)("pcc_desc").ToString().Replace("<", "&lt;").Replace(">", "&gt;").ToUpper() + "</td>")
                                        Else
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + pharmacyTable.Rows(row1)("pcc_desc").ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                                        End If
                                    Case "Cpt Code"
                                        ' Summary lines have no procedure code, so the column is
                                        ' left as an empty cell.
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'></td>")
                                    Case "Gross Amount"
                                        ' For pharmacy lines, Gross Amount and Gross Normal show
                                        ' the same GROSS value.
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("GROSS")), 0, pharmacyTable.Rows(row1)("GROSS").ToString())), decimalcount) + "</td>")
                                    Case "Gross Normal"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("GROSS")), 0, pharmacyTable.Rows(row1)("GROSS").ToString())), decimalcount) + "</td>")
                                    Case "Discount"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("DISCOUNT")), 0, pharmacyTable.Rows(row1)("DISCOUNT").ToString())), decimalcount) + "</td>")
                                    Case "Net Amount"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("NET")), 0, pharmacyTable.Rows(row1)("NET").ToString())), decimalcount) + "</td>")
                                    Case "Tax Amount"
                                        ' The tax shown is net of returned tax: Taxamt 120 with
                                        ' TAXRET 20 prints 100.
                                        If inctaxFlag = "Y" Then
                                            ''pharmacy returns added
                                            totalTaxamount = Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("Taxamt")), 0, pharmacyTable.Rows(row1)("Taxamt"))) - Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("TAXRET")), 0, pharmacyTable.Rows(row1)("TAXRET")))
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(totalTaxamount, decimalcount) + "</td>")
                                        End If
                                    Case "Net Amount With Tax"
                                        If inctaxFlag = "Y" Then
                                            ' Net with tax removes returned tax and adds charged
                                            ' tax: NET 1000, TAXRET 20 and Taxamt 120 give 1100.
                                            totalTaxData = Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("NET")), 0, pharmacyTable.Rows(row1)("NET").ToString())) - Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("TAXRET")), 0, pharmacyTable.Rows(row1)("TAXRET"))) + Convert.ToDouble(IIf(IsDBNull(pharmacyTable.Rows(row1)("Taxamt")), 0, pharmacyTable.Rows(row1)("Taxamt").ToString()))

                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(totalTaxData, decimalcount) + "</td>")
                                        End If
                                End Select
                            End If
                        Next

                        sIPDetails.AppendLine("</tr>")
                    Next
                Else
                    ' headGross starts as the row's own gross and becomes the sum over all rows
                    ' sharing the same head code. Rows of one head print as one line, because a
                    ' row prints only when its head differs from the last printed head or is
                    ' empty.
                    headGross = Val(dr_row("GROSS") & "")

                    If Not IsDBNull(dr_row("hd_CODE")) Then
                        ' For rows A(300), A(200), B(100), one A line shows Gross Amount 500 and
                        ' one B line shows 100. The other amounts on the A line come from its
                        ' first row only. If the rows of a head are not next to each other, such
                        ' as A, B, A, that head prints once per run, each with the full sum.
                        headGross = Val(dTabledis.Compute("sum(GROSS)", "hd_CODE='" & dr_row("hd_CODE") & "'") & "")
                    End If
                    ' A null head code reads as "", so each such row prints as its own line.
                    If groupCodehd <> dr_row("hd_CODE").ToString Or dr_row("hd_CODE").ToString = "" Then

                        countitem = countitem + 1

                        sIPDetails.AppendLine("<tr style='" + objprinttable.ItemRowStyle + "' >")

                        For Each rcPrintField As PrintField In objprinttable.Fields
                            If rcPrintField.Visible = True Then
                                Select Case rcPrintField.Id
                                    Case "Sl#"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" & countitem & "</td>")
                                    Case "Description"
                                        If DescUppFlag = True Then
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + dr_row("hd_name").ToString().Replace("<", "&lt;").Replace(">", "&gt;").ToUpper() + "</td>")
                                        Else
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + dr_row("hd_name").ToString().Replace("<", "&lt;").Replace(">", "&gt;") + "</td>")
                                        End If
                                    Case "Cpt Code"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'></td>")
                                    Case "Gross Amount"
                                        ' A digit count of -1 makes FormatNumber use the regional
                                        ' default rather than decimalcount, unlike the
                                        ' tax-inclusive column, which uses decimalcount.
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(headGross, -1) + "</td>")
                                    Case "Gross Normal"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Val(dr_row("GROSS")), -1) + "</td>")
                                    Case "Discount"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(dr_row("DSN_DISCOUNT")), 0, dr_row("DSN_DISCOUNT"))), -1) + "</td>")
                                    Case "Net Amount"
                                        sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(dr_row("NET")), 0, dr_row("NET"))), -1) + "</td>")
                                    Case "Tax Amount"
                                        If inctaxFlag = "Y" Then
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(Convert.ToDouble(IIf(IsDBNull(dr_row("Tottax")), 0, dr_row("Tottax"))), -1) + "</td>")
                                        End If
                                    Case "Net Amount With Tax"
                                        If inctaxFlag = "Y" Then
                                            totalTaxData = Convert.ToDouble(IIf(IsDBNull(dr_row("NET")), 0, dr_row("NET"))) + Convert.ToDouble(IIf(IsDBNull(dr_row("Tottax")), 0, dr_row("Tottax")))
                                            sIPDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + objprinttable.ItemDefaultCellStyle + "'>" + FormatNumber(totalTaxData, decimalcount) + "</td>")
                                        End If
                                End Select
                            End If
                        Next
                        sIPDetails.AppendLine("</tr>")
                        ' The last printed head is recorded only after a line is written, so
                        ' skipped rows of the same head do not change it.
                        groupCodehd = dr_row("hd_CODE").ToString
                    End If
                End If
            Next
            'saleret
            sDetails = sDetails.Replace("[salesret]", FormatNumber(0, decimalcount))

            sIPDetails.AppendLine("        </tbody></table>")
            ' The built table is placed where the layout's placeholder sat in the template.
            sDetails = sDetails.Replace("[Item List]", sIPDetails.ToString)

            Dim TotalPayable As Double

            TotalPayable = 0.0
            ' The split summary lists the split bills grouped by consecutive Billtype. Each group
            ' has a heading, numbered bill rows and footer rows for the total, the advance applied
            ' and the balance, with an extra Medicine Return row for pharmacy ("PB"). Advance is
            ' used up group by group, and TotalPayable collects each bill's Ptpay less the advance
            ' applied.
            If SplitBill = "Y" Then
                Dim groupCodeBillType As String
                Dim sBillType As String
                Dim ptCopy As Double
                For SR As Integer = 0 To pharmacyTable.Rows.Count - 1
                    ' In split mode the totals loop never added pharmacy returns, so this sum
                    ' starts from zero and gives the Medicine Return figure.
                    PharmReturn = PharmReturn + Convert.ToDecimal(IIf(IsDBNull(pharmacyTable.Rows(SR)("Ret")), 0, pharmacyTable.Rows(SR)("Ret").ToString()))
                Next
                Dim payInfo As DataTable
                payInfo = New DataTable
                payInfo = IPDisBLL.GetSplitBillDetails(slno)
                If payInfo.Rows.Count > 0 Then
                    Dim countbill As Integer
                    countbill = 0
                    Dim splitTable As PrintTable
                    splitTable = New PrintTable()
                    splitTable = objtablist.GetPrintTable("[Item Split]")
                    Dim cnt As Integer
                    ' cnt counts every field in the layout, visible or not. The footer label cell
                    ' spans cnt - 1 columns and the amount takes one more.
                    cnt = splitTable.Fields.Count
                    SplitsDetails.AppendLine("<table id='tblSplitist' class='tblSplitist'  cellspacing='0' cellpadding='0' style='" + splitTable.TableStyle + "'>")
                    SplitsDetails.AppendLine("<thead>")
                    SplitsDetails.AppendLine("      <tr style='" + splitTable.HeaderRowStyle + " height:20px;' >")
                    For Each pField As PrintField In splitTable.Fields
                        If pField.Visible = True Then
                            Select Case pField.Id
                                Case "Sl#"
                                    SplitsDetails.AppendLine("<th style='" + pField.HeaderStyle + splitTable.HeaderDefaultCellStyle + "'>" + pField.Title + "</th>")
                                Case "BillDate"
                                    SplitsDetails.AppendLine("<th style='" + pField.HeaderStyle + splitTable.HeaderDefaultCellStyle + "'>" + pField.Title + "</th>")
                                Case "BillNo"
                                    SplitsDetails.AppendLine("<th style='" + pField.HeaderStyle + splitTable.HeaderDefaultCellStyle + "'>" + pField.Title + "</th>")
                                Case "BillAmount"
                                    SplitsDetails.AppendLine("<th style='" + pField.HeaderStyle + splitTable.HeaderDefaultCellStyle + "'>" + pField.Title + "</th>")
                            End Select
                        End If
                    Next
                    SplitsDetails.AppendLine("      </tr>")
                    SplitsDetails.AppendLine("     </thead>")
                    SplitsDetails.AppendLine("     <tbody>")
                    For i As Integer = 0 To payInfo.Rows.Count - 1
                        TotalPayable = TotalPayable + Val(IIf(IsDBNull(payInfo.Rows(i)("Ptpay")), 0, payInfo.Rows(i)("Ptpay")))
                        groupCodeBillType = IIf(IsDBNull(payInfo.Rows(i)("Billtype")), "", payInfo.Rows(i)("Billtype"))
                        ' sBillType starts empty, so the first row always opens a group. The i <>
                        ' 0 guard stops a footer from being written before any group exists.
                        If sBillType <> groupCodeBillType Then
                            countbill = 0
                            If i <> 0 Then

                                Dim pharmValue = payInfo.Compute("Sum(Gross)", "Billtype = '" & sBillType & "'")
                                SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                SplitsDetails.AppendLine("<td style='text-align:right;border-top:1px solid gray;' colspan='" & cnt - 1 & "'>Total</td>")
                                SplitsDetails.AppendLine("<td style='text-align:right;border-top:1px solid gray;'>" & IIf(IsDBNull(pharmValue), 0, FormatNumber(Val(pharmValue), decimalcount)) & "</td>")
                                SplitsDetails.AppendLine("</tr>")

                                If sBillType = "PB" Then
                                    SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                    SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "' >Medicine Return</td>")
                                    SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(PharmReturn), 0, FormatNumber(Val(PharmReturn), decimalcount)) & "</td>")
                                    SplitsDetails.AppendLine("</tr>")

                                    SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                    SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "'>Advance</td>")
                                    ' Pharmacy advance is applied to gross minus returns. With an
                                    ' advance of 3000, gross of 2500 and returns of 300, 2200 is
                                    ' applied, the balance is 0, 800 of advance remains for the
                                    ' next group, and TotalPayable drops by 2200.
                                    If Val(pharmValue - PharmReturn) > Val(advance) Then
                                        SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(advance), 0, FormatNumber(Val(advance), decimalcount)) & "</td>")
                                        ptCopy = Val(pharmValue - PharmReturn) - Val(advance)
                                        TotalPayable = Val(TotalPayable) - Val(advance)
                                        advance = 0
                                    Else
                                        SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(pharmValue - PharmReturn), 0, FormatNumber(Val(pharmValue - PharmReturn), decimalcount)) & "</td>")
                                        advance = Val(advance) - Val(pharmValue - PharmReturn)
                                        ptCopy = 0
                                        TotalPayable = Val(TotalPayable) - Val(pharmValue - PharmReturn)
                                    End If
                                Else
                                    SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                    SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "'>Advance</td>")
                                    ' For a non-pharmacy group, the full gross is set against what
                                    ' advance remains. With 800 left and a gross of 1000, 800 is
                                    ' applied, the balance is 200 and advance becomes 0.
                                    If Val(pharmValue) > Val(advance) Then
                                        SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(advance), 0, FormatNumber(Val(advance), decimalcount)) & "</td>")
                                        ptCopy = Val(pharmValue) - Val(advance)
                                        TotalPayable = Val(TotalPayable) - Val(advance)
                                        advance = 0
                                    Else
                                        SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(pharmValue), 0, FormatNumber(Val(pharmValue), decimalcount)) & "</td>")
                                        advance = Val(advance) - Val(pharmValue)
                                        TotalPayable = Val(TotalPayable) - Val(pharmValue)
                                        ptCopy = 0
                                    End If
                                End If

                                SplitsDetails.AppendLine("</tr>")
                                SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                SplitsDetails.AppendLine("<td style='text-align:right;border-bottom:1px solid gray;' colspan='" & cnt - 1 & "'>Balance</td>")
                                SplitsDetails.AppendLine("<td style='text-align:right;border-bottom:1px solid gray;'>" & IIf(IsDBNull(ptCopy), 0, FormatNumber(Val(ptCopy), decimalcount)) & "</td>")
                                SplitsDetails.AppendLine("</tr>")
                            End If

                            SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                            If groupCodeBillType = "PB" Then
                                SplitsDetails.AppendLine("<td colspan='" & cnt & "' style='font-weight:bold;'>PHARMACY CREDIT BILL SUMMARY</td>")
                            Else
                                SplitsDetails.AppendLine("<td colspan='" & cnt & "' style='font-weight:bold;'>DIET CREDIT BILL SUMMARY</td>")
                            End If
                            SplitsDetails.AppendLine("</tr>")
                        End If
                        SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                        For Each pField As PrintField In splitTable.Fields
                            If pField.Visible = True Then
                                Select Case pField.Id
                                    Case "Sl#"
                                        ' countbill was reset when the group opened, so serial
                                        ' numbers restart at 1 in each group.
                                        SplitsDetails.AppendLine("<td style='" + pField.ItemStyle + splitTable.ItemDefaultCellStyle + "'>" & countbill + 1 & "</td>")
                                        countbill = countbill + 1
                                    Case "BillDate"
                                        If IsDBNull(payInfo.Rows(i)("Bmd_Date")) Then
                                            SplitsDetails.AppendLine("<td style='" + pField.ItemStyle + splitTable.ItemDefaultCellStyle + "'></td>")
                                        Else
                                            Dim servicedate As DateTime = payInfo.Rows(i)("Bmd_Date")
                                            SplitsDetails.AppendLine("<td style='" + pField.ItemStyle + splitTable.ItemDefaultCellStyle + "'>" + servicedate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "</td>")
                                        End If
                                    Case "BillNo"
                                        SplitsDetails.AppendLine("<td style='" + pField.ItemStyle + splitTable.ItemDefaultCellStyle + "'>" & IIf(IsDBNull(payInfo.Rows(i)("Bm_No")), "", payInfo.Rows(i)("Bm_No")) & "</td>")
                                    Case "BillAmount"
                                        ' The bill amount is written as stored, without the
                                        ' decimalcount formatting used in the footers.
                                        SplitsDetails.AppendLine("<td style='" + pField.ItemStyle + splitTable.ItemDefaultCellStyle + "'>" & IIf(IsDBNull(payInfo.Rows(i)("Gross")), "", payInfo.Rows(i)("Gross")) & "</td>")
                                End Select
                            End If
                        Next
                        SplitsDetails.AppendLine("</tr>")
                        sBillType = groupCodeBillType
                        ' The last row closes the final group with the same footer rows as a type
                        ' change, keyed on the current bill type.
                        If i = payInfo.Rows.Count - 1 Then
                            Dim pharmValue = payInfo.Compute("Sum(Gross)", "Billtype = '" & groupCodeBillType & "'")
                            SplitsDetails.AppendLine("<tr style='" + splitTable.ItemRowStyle + " height:20px;' >")
                            SplitsDetails.AppendLine("<td style='text-align:right;border-top:1px solid gray;' colspan='" & cnt - 1 & "'>Total</td>")
                            SplitsDetails.AppendLine("<td style='text-align:right;border-top:1px solid gray;'>" & IIf(IsDBNull(pharmValue), 0, FormatNumber(Val(pharmValue), decimalcount)) & "</td>")
                            SplitsDetails.AppendLine("</tr>")

                            If groupCodeBillType = "PB" Then
                                SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "' >Medicine Return</td>")
                                SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(PharmReturn), 0, FormatNumber(Val(PharmReturn), decimalcount)) & "</td>")
                                SplitsDetails.AppendLine("</tr>")

                                SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "'>Advance</td>")
                                If Val(pharmValue - PharmReturn) > Val(advance) Then
                                    SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(advance), 0, FormatNumber(Val(advance), decimalcount)) & "</td>")
                                    ptCopy = Val(pharmValue - PharmReturn) - Val(advance)
                                    TotalPayable = Val(TotalPayable) - Val(advance)
                                    advance = 0
                                Else
                                    SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(pharmValue - PharmReturn), 0, FormatNumber(Val(pharmValue - PharmReturn), decimalcount)) & "</td>")
                                    advance = Val(advance) - Val(pharmValue - PharmReturn)
                                    TotalPayable = Val(TotalPayable) - Val(pharmValue - PharmReturn)
                                    ptCopy = 0
                                End If
                            Else
                                SplitsDetails.AppendLine("<tr  style='" + splitTable.ItemRowStyle + " height:20px;' >")
                                SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "'>Advance</td>")
                                If Val(pharmValue) > Val(advance) Then
                                    SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(advance), 0, FormatNumber(Val(advance), decimalcount)) & "</td>")
                                    ptCopy = Val(pharmValue) - Val(advance)
                                    TotalPayable = Val(TotalPayable) - Val(advance)
                                    advance = 0
                                Else
                                    SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(pharmValue), 0, FormatNumber(Val(pharmValue), decimalcount)) & "</td>")
                                    advance = Val(advance) - Val(pharmValue)
                                    TotalPayable = Val(TotalPayable) - Val(pharmValue)
                                    ptCopy = 0
                                End If
                            End If
                            SplitsDetails.AppendLine("</tr>")
                            SplitsDetails.AppendLine("<tr style='" + splitTable.ItemRowStyle + " height:20px;' >")
                            SplitsDetails.AppendLine("<td style='text-align:right' colspan='" & cnt - 1 & "'>Balance</td>")
                            SplitsDetails.AppendLine("<td style='text-align:right'>" & IIf(IsDBNull(ptCopy), 0, FormatNumber(Val(ptCopy), decimalcount)) & "</td>")
                            SplitsDetails.AppendLine("</tr>")
                        End If
                    Next
                    SplitsDetails.Append("</tbody>")
                    SplitsDetails.Append("</table>")
                    sDetails = sDetails.Replace("[Item Split]", SplitsDetails.ToString)
                End If
            End If
            sDetails = sDetails.Replace("[Item Split]", "")

            ' The tax-slab table is built only when the template has the GST split marker and an
            ' "[Item Tax]" layout exists. Without the marker, [taxamountslab] becomes "0".
            If stgtaxsplit Then
                If Not IsNothing(tblTax) Then

                    'discharge bill dept
                    Dim dt_taxdt As DataTable
                    ' The detail query returns tax lines carrying Tx_Code, Taxper, Taxable, Cgst,
                    ' Sgst and Tottax, which are summed per code below.
                    dt_taxdt = IPDisBLL.DischargeBillForDetailPrint(slno, ipno, "", "", False, False, False, "", "N", "N", "", False, False)

                    sTaxDetails.AppendLine("<table id='tblTaxList'  cellspacing='0' cellpadding='0' style='" + tblTax.TableStyle + "'>")
                    sTaxDetails.AppendLine("<thead>")
                    sTaxDetails.AppendLine("      <tr style='" + tblTax.HeaderRowStyle + "' >")
                    For Each rcPrintField As PrintField In tblTax.Fields
                        If rcPrintField.Visible = True Then
                            Select Case rcPrintField.Id
                                Case "Tax%"
                                    sTaxDetails.AppendLine("<th style='" + rcPrintField.HeaderStyle + tblTax.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                                Case "Taxamount"
                                    sTaxDetails.AppendLine("<th style='" + rcPrintField.HeaderStyle + tblTax.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                                Case "Cgst"
                                    sTaxDetails.AppendLine("<th style='" + rcPrintField.HeaderStyle + tblTax.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                                Case "Sgst"
                                    sTaxDetails.AppendLine("<th style='" + rcPrintField.HeaderStyle + tblTax.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                                Case "Total"
                                    sTaxDetails.AppendLine("<th style='" + rcPrintField.HeaderStyle + tblTax.HeaderDefaultCellStyle + "'>" + rcPrintField.Title + "</th>")
                            End Select
                        End If
                    Next
                    sTaxDetails.AppendLine("      </tr>")

                    sTaxDetails.AppendLine("     </thead>")
                    sTaxDetails.AppendLine("     <tbody>")

                    Dim taxMaster As New DataTable
                    Dim pharmacyStoreBLL As PharmacyStoreBLL
                    pharmacyStoreBLL = New PharmacyStoreBLL()
                    taxMaster = pharmacyStoreBLL.GetTax("")
                    Dim taxid As String
                    ' There is one row per tax code in the tax master. A code with no detail lines
                    ' writes an empty row with no cells, because cells are added only when
                    ' matching lines exist.
                    For i As Integer = 0 To taxMaster.Rows.Count - 1
                        taxid = taxMaster.Rows(i)("Tx_Code")
                        Dim dgtaxid() As DataRow = dt_taxdt.Select("Tx_Code='" + taxid + "'")
                        sTaxDetails.AppendLine("      <tr  style='" + tblTax.ItemRowStyle + "'>")
                        For Each rcPrintField As PrintField In tblTax.Fields
                            If rcPrintField.Visible = True Then
                                If dgtaxid.Length > 0 Then
                                    Select Case rcPrintField.Id
                                        Case "Tax%"
                                            sTaxDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + tblTax.ItemDefaultCellStyle + "'>" + dgtaxid(0)("Taxper").ToString() + "%</td>")
                                        Case "Taxamount"
                                            ' Compute sums the column over all detail lines with
                                            ' this code. A null result prints 0; otherwise the sum
                                            ' is formatted with decimalcount.
                                            Dim taxValue1 = dt_taxdt.Compute("sum(Taxable)", "Tx_Code = '" & taxid & "'")
                                            sTaxDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + tblTax.ItemDefaultCellStyle + "'>" & IIf(IsDBNull(taxValue1), 0, FormatNumber(Val(taxValue1), decimalcount)) & "</td>")
                                        Case "Cgst"
                                            Dim taxValue2 = dt_taxdt.Compute("sum(Cgst)", "Tx_Code = '" & taxid & "'")
                                            sTaxDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + tblTax.ItemDefaultCellStyle + "'>" & IIf(IsDBNull(taxValue2), 0, FormatNumber(Val(taxValue2), decimalcount)) & "</td>")
                                        Case "Sgst"
                                            Dim taxValue3 = dt_taxdt.Compute("sum(Sgst)", "Tx_Code = '" & taxid & "'")
                                            sTaxDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + tblTax.ItemDefaultCellStyle + "'>" & IIf(IsDBNull(taxValue3), 0, FormatNumber(Val(taxValue3), decimalcount)) & "</td>")
                                        Case "Total"
                                            Dim taxValue4 = dt_taxdt.Compute("sum(Tottax)", "Tx_Code = '" & taxid & "'")
                                            sTaxDetails.AppendLine("<td style='" + rcPrintField.ItemStyle + tblTax.ItemDefaultCellStyle + "'>" & IIf(IsDBNull(taxValue4), 0, FormatNumber(Val(taxValue4), decimalcount)) & "</td>")
                                    End Select
                                End If
                            End If
                        Next
                        sTaxDetails.AppendLine("</tr>")
                    Next
                    sTaxDetails.Append("</tbody>")
                    sTaxDetails.Append("</table>")
                    sDetails = sDetails.Replace("[Item Tax]", sTaxDetails.ToString)
                End If
            Else
                sDetails = sDetails.Replace("[taxamountslab]", 0)
            End If

            'discharge bill dept
            If SplitBill = "Y" Then
                ' For split bills, a positive payable is reduced by what the split summary already
                ' accounts for. 5000 less a TotalPayable of 1200 gives 3800, while a refund
                ' (negative payable) is left unchanged.
                If ptpayable > 0 Then
                    ptpayable = ptpayable - TotalPayable
                End If
                PTPAYOnly = Math.Round(Math.Abs(ptpayable - dsodisrcpt), numberFormat, MidpointRounding.ToEven)

                sDetails = sDetails.Replace("[advance]", FormatNumber(advance, decimalcount))
                sDetails = sDetails.Replace("[advancesettled]", FormatNumber(advanceSettled, decimalcount))
                sDetails = sDetails.Replace("[ptpay]", FormatNumber(Abs(ptpayable), decimalcount))
                sDetails = sDetails.Replace("[ptpayorg]", FormatNumber(ptpayable, decimalcount))
                sDetails = sDetails.Replace("[ptpayTotal]", FormatNumber(PTPAYOnly, decimalcount))
                sDetails = sDetails.Replace("[ptpayTotalOrg]", FormatNumber(Math.Round(ptpayable - dsodisrcpt, numberFormat, MidpointRounding.ToEven), decimalcount))
                sDetails = sDetails.Replace("[ptpayTotalinwords]", _genFun.NumberToWords(PTPAYOnly, decimalcount, currencyvalue, NumbertoWord))
                sDetails = sDetails.Replace("[ptpayTotalinProper]", StrConv(_genFun.NumberToWords(PTPAYOnly, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
                sDetails = sDetails.Replace("[Netamtinwords]", StrConv(_genFun.NumberToWords(nettotal - labRefundNet, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
                sDetails = sDetails.Replace("[Netamttaxinwords]", StrConv(_genFun.NumberToWords(customertotamt - labRefundNet, decimalcount, currencyvalue, NumbertoWord), vbProperCase))
            End If
            ' No culture is passed here, unlike the other dates, so the server's current culture
            ' supplies the date separator and AM/PM text.
            sDetails = sDetails.Replace("[PrintDate]", DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt"))

            ' The Excel path puts the HTML into the page's print div and exports it. It does not
            ' increase the stored print count.
            If (Request("ExcelPrint") = "Y") Then
                PrintAreaDiv.InnerHtml = sDetails
                ExportToExcel("")
            Else
                Dim Converter As PDFGenerator = New PDFGenerator()
                Converter.SourceHtmlString = sDetails
                ' The inline file name is a timestamp, such as RES_05_03_24_14_30_00.pdf.
                Dim filePath As String = "RES_" + DateTime.Now.ToString("dd_MM_yy_HH_mm_ss") + ".pdf"
                Response.ContentType = "application/pdf"
                Response.AddHeader("content-disposition", "inline;filename=" & filePath)
                Response.Write(Converter.GeneratePdfDocument(True))
                ' Converter errors are logged along with the full HTML for diagnosis, but the
                ' response has already been written and the print count still increases.
                If Converter.ErrorString <> "" Then
                    _genFun.AddToLogFile("PrintDisBill ; " & "Method Name : " & MethodBase.GetCurrentMethod.Name & ", Exception Name: " & Converter.ErrorString, Nothing, "", "")
                    _genFun.AddToLogFile("PrintDisBill ; " & "Method Name : " & MethodBase.GetCurrentMethod.Name & ", Html Content: " & sDetails, Nothing, "", "")
                End If

                Converter.DebugMode = False
                IPDisBLL.UpdateBillForPrint(slno, "S", dischargeCopyCount + 1)
            End If
        Catch ex As Exception
            ' Every failure above, from a missing template to an empty search result, ends here.
            ' The message and request URL are logged and no output is sent.
            _genFun.AddToLogFile("Method : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

End Class
