Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>The discharge bill's data: header, lines, pharmacy, refunds, receipts and print count.</summary>
    Public Class IpDischargeBillBLL
        ''' <summary>
        ''' One row per bill line of bill slno, the header columns repeated on each. hideHead "Y"
        ''' leaves out the lines of heads hidden on the discharge bill; bystanderRent False leaves
        ''' out the bystander-rent lines.
        ''' </summary>
        Public Function SearchResult(ByVal slno As String, ByVal ipno As String, ByVal printType As String, ByVal hideHead As String, ByVal bystanderRent As Boolean, ByVal splitBill As String) As DataTable
            Return GetTable("SELECT d.IP_NO, a.PT_NO, d.DM_NO, p.SAC_DESC, p.PTC_PTNAME, p.AGE, p.PTC_SEX, p.PTC_LOADD1, p.PTC_LOADD2, p.PTC_LOADD3, p.PTC_LOADD4, p.PTC_MOBILE," &
                " a.IPD_DATE, a.IPD_DISC, d.DMD_DATE, a.PTDESC, a.DEP, a.DONAME, a.RoomCategory, a.Nsc_Desc, a.BDNO, d.DMC_CACR," &
                " IFNULL(c.Cuc_name, '') AS Cuc_name, c.CUC_ADD1, c.CUC_ADD2, c.Cuc_Gstin, d.Dmc_Empcode, e.EmpName, s.scc_desc, d.Sc_Code, d.SummPrintCopy," &
                " d.DMC_INSCLAIM, d.dmc_desc, d.Dmn_Advancecr, d.Dmn_Advancech, d.Rpn_Totcopayment, d.Dmn_Ptpayable, d.Dmn_Credit, d.Salestaxch, d.Salestaxcr," &
                " d.DMN_TAXSPLIT1CH, d.DMN_TAXSPLIT1CR, d.DMN_TAXSPLIT2CH, d.DMN_TAXSPLIT2CR, d.Cessch, d.Cesscr, d.DMC_MULTICREDITDISBILL, d.DMC_SENDFORAPPROVAL," &
                " u.USC_NAME, n.CNC_DESC, l.Pc_Code, l.hd_CODE, IFNULL(h.hd_name, l.DSC_DESC) AS hd_name, l.Gross, l.Dsn_Discount, l.Net, l.Dsn_Notinsured, l.Adv, l.Cgst + l.Sgst AS Tottax" &
                " FROM DISCHARGE d JOIN ADMISSION a ON a.IP_NO = d.IP_NO JOIN PATIENT p ON p.PT_NO = a.PT_NO" &
                " LEFT JOIN CUSTOMER c ON c.CU_CODE = d.CU_CODE LEFT JOIN EMPLOYEE e ON e.Dmc_Empcode = d.Dmc_Empcode LEFT JOIN SCHEME s ON s.Sc_Code = d.Sc_Code" &
                " LEFT JOIN USERS u ON u.USC_CODE = d.USC_CODE LEFT JOIN COUNTER n ON n.CN_CODE = d.CN_CODE" &
                " JOIN DISCHARGELINE l ON l.DM_SLNO = d.DM_SLNO LEFT JOIN BILLHEAD h ON h.hd_CODE = l.hd_CODE" &
                " WHERE d.DM_SLNO = @p0 AND (@p1 <> 'Y' OR IFNULL(h.HDC_HIDEDISBILL, 'N') <> 'Y') AND (@p2 OR l.DSC_BYSTANDER <> 'Y') ORDER BY l.rowid",
                slno, hideHead, bystanderRent)
        End Function

        ''' <summary>The admission's pharmacy sales, a row a group of the column that groupBy names.</summary>
        Public Function PharmacyDataForSummaryPrint(ByVal slno As String, ByVal groupBy As String) As DataTable
            Dim column As String = "PCC_DESC"
            Select Case groupBy
                Case "O"
                    column = "PSC_OUTLET"
                Case "P"
                    column = "PSC_PRODUCT"
                Case "MC"
                    column = "PSC_MEDCATEGORY"
                Case "MT"
                    column = "PSC_MEDTYPE"
                Case "C"
                    column = "PSC_COMPANY"
            End Select
            Return GetTable("SELECT s." & column & " AS pcc_desc, SUM(s.Gross) AS Gross, SUM(s.Discount) AS Discount, SUM(s.Net) AS Net, SUM(s.Ret) AS Ret, SUM(s.Taxamt) AS Taxamt, SUM(s.TAXRET) AS TAXRET" &
                " FROM PHARMACYSALE s JOIN DISCHARGE d ON d.IP_NO = s.IP_NO WHERE d.DM_SLNO = @p0 GROUP BY s." & column & " ORDER BY s." & column, slno)
        End Function

        Public Function LabGrossRefundForDetailPrint(ByVal slno As String, ByVal ipno As String) As DataTable
            Return GetTable("SELECT SUM(Amount) AS Amount, SUM(Discount) AS Discount, SUM(Netamt) AS Netamt FROM LABREFUND WHERE DM_SLNO = @p0 AND IP_NO = @p1", slno, ipno)
        End Function

        ''' <summary>The customer allocated to the bill; no row when none.</summary>
        Public Function AllocationCustomer(ByVal slno As String, ByVal ipno As String) As DataTable
            Return GetTable("SELECT c.CUC_NAME, c.CUC_ADD1, c.CUC_ADD2, c.Cuc_Gstin FROM CUSTOMERALLOCATION a JOIN CUSTOMER c ON c.CU_CODE = a.CU_CODE WHERE a.DM_SLNO = @p0 AND a.IP_NO = @p1", slno, ipno)
        End Function

        Public Function GetDiscountCategory(ByVal scCode As String) As DataTable
            Return GetTable("SELECT DiscountCategory, DiscAuthority FROM SCHEME WHERE Sc_Code = @p0", scCode)
        End Function

        ''' <summary>The insurance of the admission; no row when uninsured.</summary>
        Public Function GetPatientInsurance(ByVal ipno As String, ByVal hoCode As String) As DataTable
            Return GetTable("SELECT inc_desc, POC_NAME, TPA_NAME, INS_POLICYNO FROM INSURANCE WHERE IP_NO = @p0 AND INS_HOCODE = @p1", ipno, hoCode)
        End Function

        ''' <summary>The receipts of the bill summed; Settlement is negative for a refund.</summary>
        Public Function GetReceiptdetails(ByVal slno As String, ByVal receiptType As String) As DataTable
            Return GetTable("SELECT SUM(Settlement) AS Settlement, SUM(Discount) AS Discount FROM RECEIPT WHERE DM_SLNO = @p0 GROUP BY DM_SLNO", slno)
        End Function

        Public Function GetReceiptDiscountCategory(ByVal slno As String) As DataTable
            Return GetTable("SELECT DCC_DESC, Discount FROM RECEIPTDISCOUNT WHERE DM_SLNO = @p0", slno)
        End Function

        ''' <summary>The pharmacy ("PB") and diet credit bills of the bill's admission, ordered by Billtype.</summary>
        Public Function GetSplitBillDetails(ByVal slno As String) As DataTable
            Return GetTable("SELECT b.Billtype, b.Bmd_Date, b.Bm_No, b.Gross, b.Ptpay FROM CREDITBILL b JOIN DISCHARGE d ON d.IP_NO = b.IP_NO WHERE d.DM_SLNO = @p0 ORDER BY b.Billtype, b.Bmd_Date", slno)
        End Function

        ''' <summary>The detail lines of bill slno with their tax; topup "Y" keeps only the top-up lines.</summary>
        Public Function DischargeBillForDetailPrint(ByVal slno As String, ByVal ipno As String, ByVal filter1 As String, ByVal filter2 As String, ByVal option1 As Boolean, ByVal option2 As Boolean, ByVal option3 As Boolean, ByVal filter3 As String, ByVal topup As String, ByVal option4 As String, ByVal filter4 As String, ByVal option5 As Boolean, ByVal option6 As Boolean) As DataTable
            Return GetTable("SELECT l.DSD_DATE, l.DSC_DESC, l.DSN_QTY, l.DSN_RATE, l.Gross, l.Dsn_Discount, l.Net, l.Tx_Code, t.Taxper, l.Net AS Taxable, l.Cgst, l.Sgst, l.Cgst + l.Sgst AS Tottax, l.DSC_TOPUP" &
                " FROM DISCHARGELINE l LEFT JOIN TAX t ON t.Tx_Code = l.Tx_Code WHERE l.DM_SLNO = @p0 AND (@p1 <> 'Y' OR l.DSC_TOPUP = 'Y') ORDER BY l.DSD_DATE, l.rowid", slno, topup)
        End Function

        ''' <summary>Stores the summary print count of bill slno.</summary>
        Public Sub UpdateBillForPrint(ByVal slno As String, ByVal printType As String, ByVal count As Integer)
            GetTable("UPDATE DISCHARGE SET SummPrintCopy = @p1 WHERE DM_SLNO = @p0", slno, count)
        End Sub
    End Class
End Namespace
