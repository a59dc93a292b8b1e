Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    Public Class HospitalBLL
        Public Function Retrieve(ByVal criteria As Criteria) As List(Of HospitalDto)
            Dim list As New List(Of HospitalDto)
            ' Retrieve ignores criteria and returns every hospital ordered by MHC_CODE. Callers
            ' take element 0, so the lowest code counts as the first hospital.
            For Each dr As DataRow In GetTable("SELECT MHC_NAME, MHC_ADDRESS, MHC_PHONE, MHC_GSTIN, MHC_DECIMAL FROM HOSPITAL ORDER BY MHC_CODE").Rows
                ' Appending "" turns null text columns into "". Val turns a null or non-numeric
                ' MHC_DECIMAL into 0, so "2" gives 2.
                list.Add(New HospitalDto With {.HospitalName = dr("MHC_NAME") & "", .HospitalAddress = dr("MHC_ADDRESS") & "", .HospitalPhone = dr("MHC_PHONE") & "", .HospitalGstin = dr("MHC_GSTIN") & "", .HospitalDecimal = Val(dr("MHC_DECIMAL") & "")})
            Next
            Return list
        End Function

        Public Function GetTaxSettings(ByVal hoCode As String) As DataTable
            ' This returns at most one row per code, and no row for an unknown hoCode.
            Return GetTable("SELECT MHC_GST FROM HOSPITAL WHERE MHC_CODE = @p0", hoCode)
        End Function
    End Class
End Namespace
