Imports System.Text
Imports Xunit

<Collection("Host")>
Public Class BillTests
    ''' <summary>
    ''' One fixture instance is shared by every class in the "Host" collection, so the site, its
    ''' database and its template persist from test to test.
    ''' </summary>
    Private ReadOnly host As HostFixture

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so this constructor runs before
    ''' every test and puts back the unmodified template, sets every print count to zero and removes
    ''' the permission row that allows a clean reprint.
    ''' </summary>
    Public Sub New(ByVal fixture As HostFixture)
        host = fixture
        host.UseTemplate("")
        host.Sql("UPDATE DISCHARGE SET SummPrintCopy = 0; DELETE FROM USERMENU WHERE CMENU_UNIQUEID = 'ALLOW_ORIGINAL_DISCHARGE_PRINT'")
    End Sub

    ''' <summary>
    ''' The IP number is formed by prefixing "IP00", which fits only single-digit serial numbers
    ''' ("1" gives "IP001"); other serials must call host.Api directly.
    ''' </summary>
    Private Function Summary(ByVal slno As String, Optional ByVal extra As String = "") As Reply
        Return host.Api("mode=S&Split=N" & extra, slno, "IP00" & slno)
    End Function

    <Fact>
    Public Sub SummaryBillPrintsAsPdfAndCountsItsPrints()
        ' Taken before the request so the final assertion can show that a successful print writes
        ' nothing to the log.
        Dim log As String = host.Log
        Dim bill As Reply = Summary("1")
        Assert.Equal("application/pdf", bill.ContentType)
        Assert.EndsWith("%%EOF", Encoding.ASCII.GetString(bill.Body).TrimEnd())
        Assert.Contains("Mr.John Mathew", bill.Text)
        ' The layout-preserving text of the PDF separates columns with runs of spaces, hence the "
        ' +" between amounts.
        Assert.Matches("1 +Room Charges +5,000\.00 +0\.00 +3,000\.00 +150\.00 +3,150\.00", bill.Text)
        For Each line As String In {"Ambulance Service", "Injections", "Tablets", "Registration Charges"}
            Assert.Contains(line, bill.Text)
        Next
        ' Bystander lines are left out of the summary by default, and so is their 400.00, which
        ' ShowBystanderRent adds back.
        Assert.DoesNotContain("Bystander", bill.Text)
        Assert.Matches("Gross Total +8,000\.00", bill.Text)
        Assert.Matches("Net Amount With Tax +8,127\.00", bill.Text)
        Assert.Matches("Total Payable +5,827\.00", bill.Text)
        Assert.Contains("RUPEES FIVE THOUSAND EIGHT HUNDRED TWENTY SEVEN ONLY", bill.Text)
        Assert.DoesNotContain("[", bill.Text)
        Assert.DoesNotContain("Duplicate Bill", bill.Text)
        ' The first print counts as copy 1 and is not marked duplicate.
        Assert.Equal("1", host.Sql("SELECT SummPrintCopy FROM DISCHARGE WHERE DM_SLNO = 1"))
        Assert.Equal(log, host.Log)

        ' A second print raises the count to 2 and is marked as a duplicate.
        Assert.Contains("Duplicate Bill", Summary("1").Text)
        Assert.Equal("2", host.Sql("SELECT SummPrintCopy FROM DISCHARGE WHERE DM_SLNO = 1"))
        ' With this permission row for hospital H01 (the default HoCode in host.Api), the bill
        ' prints without the duplicate mark even though it has been printed before.
        host.Sql("INSERT INTO USERMENU VALUES ('H01', 'U01', 'ALLOW_ORIGINAL_DISCHARGE_PRINT')")
        Assert.DoesNotContain("Duplicate Bill", Summary("1").Text)

        ' The original values are restored right after the request and before any assertion, so a
        ' failing assertion cannot leave NULLs in the shared database for later tests.
        host.Sql("UPDATE DISCHARGELINE SET Dsn_Discount = NULL, Net = NULL, Cgst = NULL WHERE DSC_DESC = 'Consultation Ortho'")
        Dim nulls As Reply = Summary("2")
        host.Sql("UPDATE DISCHARGELINE SET Dsn_Discount = 0, Net = 1500, Cgst = 0 WHERE DSC_DESC = 'Consultation Ortho'")
        ' NULL discount, net and tax values are printed as 0.00 rather than left blank.
        Assert.Matches("1 +Doctor Fees +1,500\.00 +0\.00 +0\.00 +0\.00 +0\.00", nulls.Text)
    End Sub

    <Fact>
    Public Sub ApiAndSessionChecksPrintNothing()
        ' The session value does not match the signature expected for this bill, so authentication
        ' is refused.
        Dim wrong As Reply = host.GetPage("mode=S&slno=1&IpNo=IP001&API=Y&HoCode=H01&Session=0123")
        Assert.StartsWith("Authentication failed", wrong.Text)
        ' Without API=Y there is no logged-in session to fall back on.
        Assert.Equal("Session expired", host.GetPage("mode=S&slno=1&IpNo=IP001").Text)
        ' H09 has no portal user configured, so no PDF is produced and the reason is written to
        ' the log.
        Dim noPortal As Reply = host.Api("mode=S&Split=N", "1", "IP001", "H09")
        Assert.NotEqual("application/pdf", noPortal.ContentType)
        Assert.Contains("Portal User is not configured", host.Log)
        ' None of the refused requests raised the print count.
        Assert.Equal("0", host.Sql("SELECT SummPrintCopy FROM DISCHARGE WHERE DM_SLNO = 1"))
    End Sub

    <Fact>
    Public Sub UnknownBillIsLoggedAndNothingIsCounted()
        ' Serial 99 is not in the test data, so no PDF is returned and the request is logged.
        Dim unknown As Reply = host.Api("mode=S&Split=N", "99", "IP099")
        Assert.DoesNotContain("%PDF", Encoding.ASCII.GetString(unknown.Body))
        Assert.Contains("slno=99", host.Log)
        ' group_concat over every row proves there are exactly two discharges and that neither was
        ' counted.
        Assert.Equal("0|0", host.Sql("SELECT group_concat(SummPrintCopy, '|') FROM DISCHARGE"))
    End Sub

    <Fact>
    Public Sub DetailedBillListsEveryLineOrOnlyTheTopupLines()
        Dim bill As Reply = host.Api("mode=D", "1", "IP001")
        Assert.Equal("application/pdf", bill.ContentType)
        ' Tax column worked example: 3,000.00 at 5% gives 150.00, and 3,150.00 with tax.
        Assert.Matches("01/03/2024 +Room Rent Day 1 +1 +3,000\.00 +3,000\.00 +0\.00 +3,000\.00 +5% +150\.00 +3,150\.00", bill.Text)
        Assert.Matches("02/03/2024 +Ambulance Service +1 +500\.00 +500\.00 +0\.00 +500\.00 +12% +60\.00 +560\.00", bill.Text)
        For Each line As String In {"Registration Fee", "Room Rent Day 2", "Pharmacy", "Bystander Rent"}
            Assert.Contains(line, bill.Text)
        Next
        Assert.Matches("Gross Total +8,400\.00", bill.Text)
        Assert.Matches("Tax Amount +475\.00", bill.Text)
        Assert.Matches("Net Amount With Tax +8,575\.00", bill.Text)
        Assert.Contains("Rupees Eight Thousand Five Hundred Seventy Five Only", bill.Text)

        ' Topup=Y keeps only the top-up lines; here that is just the ambulance line, 500.00 plus
        ' 12% (60.00), giving 560.00.
        Dim topup As Reply = host.Api("mode=D&Topup=Y", "1", "IP001")
        Assert.Contains("Ambulance Service", topup.Text)
        Assert.DoesNotContain("Room Rent", topup.Text)
        Assert.Matches("Net Amount With Tax +560\.00", topup.Text)
        ' Bill 2's consultation line has no tax, so its net amount and its amount with tax are
        ' equal.
        Assert.Matches("Consultation Ortho +1 +1,500\.00 +1,500\.00 +0\.00 +1,500\.00 +0\.00 +1,500\.00", host.Api("mode=D", "2", "IP002").Text)
    End Sub

    <Fact>
    Public Sub SplitBillSpendsTheAdvanceGroupByGroup()
        Dim bill As Reply = host.Api("mode=S&Split=Y", "2", "IP002")
        ' Diet group: the 600 total is covered fully by 600 of advance, leaving a balance of 0.
        Assert.Matches("(?s)DIET CREDIT BILL SUMMARY.*DB-201 +600.*Total +600\.00.*Advance +600\.00.*Balance +0\.00.*PHARMACY CREDIT BILL SUMMARY", bill.Text)
        ' Pharmacy group: 3,000 from 1,800 plus 1,200, less a 400 return and 1,400 of advance,
        ' leaves 1,200.
        Assert.Matches("(?s)PB-101 +1800.*PB-102 +1200.*Total +3,000\.00.*Medicine Return +400\.00.*Advance +1,400\.00.*Balance +1,200\.00", bill.Text)
        ' The settled amount is the sum of the advance spent on each group, 600 + 1,400 = 2,000,
        ' with none left over.
        Assert.Matches("Advance / Advance Settled +0\.00 / 2,000\.00", bill.Text)
        Assert.Matches("Total Payable +1,400\.00", bill.Text)
        ' Without Split=Y the item split section does not appear.
        Assert.DoesNotContain("Item Split", Summary("2").Text)
    End Sub

    <Fact>
    Public Sub ExcelExportSendsOnlyTheBillAndCountsNothing()
        Dim log As String = host.Log
        ' The Excel export is served as an attachment holding only the print area markup, and
        ' neither the print count nor the log changes.
        Dim excel As Reply = Summary("2", "&ExcelPrint=Y")
        Assert.Equal("application/vnd.ms-excel", excel.ContentType)
        Assert.Equal("attachment;filename=DischargeBill.xls", excel.Disposition)
        Assert.StartsWith("<div id=""PrintAreaDiv"">", excel.Text)
        Assert.EndsWith("</html>" & vbLf & "</div>", excel.Text)
        Assert.Contains("Mrs.Mary Thomas", excel.Text)
        Assert.Equal("0", host.Sql("SELECT SummPrintCopy FROM DISCHARGE WHERE DM_SLNO = 2"))
        Assert.Equal(log, host.Log)
    End Sub

    <Fact>
    Public Sub UppercaseTurnsTheHeaderButNotTheLinesToCapitals()
        host.UseTemplate("<!--[Uppercase=Y]-->")
        Dim text As String = Summary("1").Text
        Assert.Contains("MR.JOHN MATHEW", text)
        ' Uppercase capitalises the header fields, including the address.
        Assert.Contains("14 HILL VIEW,KAKKANAD,KOCHI", text)
        Assert.Contains("Room Charges", text)
    End Sub

    <Fact>
    Public Sub DescUppercaseTurnsOnlyTheLinesToCapitals()
        host.UseTemplate("<!--[DescUppercase=Y]-->")
        Dim text As String = Summary("1").Text
        Assert.Contains("ROOM CHARGES", text)
        Assert.Contains("INJECTIONS", text)
        Assert.Contains("Mr.John Mathew", text)
    End Sub

    <Fact>
    Public Sub HideDisbillHeadLeavesOutHiddenHeads()
        host.UseTemplate("<!--[HideDisbillHead=Y]-->")
        Dim text As String = Summary("1").Text
        ' Hiding the registration head removes 100.00 from the gross total, 8,000.00 down to
        ' 7,900.00.
        Assert.DoesNotContain("Registration Charges", text)
        Assert.Matches("Gross Total +7,900\.00", text)
    End Sub

    <Fact>
    Public Sub ShowBystanderRentKeepsTheBystanderLines()
        host.UseTemplate("<!--[ShowBystanderRent=Y]-->")
        Dim text As String = Summary("1").Text
        Assert.Matches("Bystander Charges +400\.00", text)
        Assert.Matches("Gross Total +8,400\.00", text)
    End Sub

    <Fact>
    Public Sub GstsplitPrintsTheTaxSlabsAndATaxLineOfZero()
        ' The [Item Tax] table is not in the shipped template, so it is added here along with the
        ' marker.
        host.UseTemplate("<!--[Gstsplit=Y]-->" & vbLf & "[Item Tax]<!--<PrintTable Name=""[Item Tax]""><Field Id=""Tax%"" Title=""Tax%"" /><Field Id=""Taxamount"" Title=""Taxable"" />" &
            "<Field Id=""Cgst"" Title=""CGST"" /><Field Id=""Sgst"" Title=""SGST"" /><Field Id=""Total"" Title=""Total"" /></PrintTable>-->")
        Dim text As String = Summary("1").Text
        ' The slab tax is split equally between CGST and SGST, so 5% of 7,100.00 gives 355.00, or
        ' 177.50 each.
        Assert.Matches("5% *7,100\.00 *177\.50 *177\.50 *355\.00", text)
        Assert.Matches("12% *1,000\.00 *60\.00 *60\.00 *120\.00", text)
        Assert.Matches("Cess\s+0\s", text)
    End Sub

    <Fact>
    Public Sub OrginalCountLetsTheSecondPrintThroughClean()
        host.UseTemplate("<!--[OrginalCount=1]-->")
        ' With OrginalCount=1 and the count preset to 1, the next print still comes out without
        ' the duplicate mark, and only the one after that is marked.
        host.Sql("UPDATE DISCHARGE SET SummPrintCopy = 1 WHERE DM_SLNO = 1")
        Assert.DoesNotContain("Duplicate Bill", Summary("1").Text)
        Assert.Contains("Duplicate Bill", Summary("1").Text)
    End Sub

    <Fact>
    Public Sub GroupByGroupsThePharmacyLinesByItsColumn()
        host.UseTemplate("<!--[GroupBy=C]-->")
        Dim text As String = Summary("1").Text
        ' Lines are grouped by the column that GroupBy names, and a group's net is its gross less
        ' its discount, for example 1,200.00 - 100.00 = 1,100.00.
        Assert.Matches("Acme Pharma +1,200\.00 +0\.00 +1,200\.00", text)
        Assert.Matches("Zen Labs +1,200\.00 +100\.00 +1,100\.00", text)
        ' Once grouped, individual item names no longer appear.
        Assert.DoesNotContain("Tablets", text)
    End Sub
End Class
