Namespace Cylaza.Mediware.CAS.Core
    Public Class PharmacyStoreBLL
        ''' <summary>The tax master: the tax taxCode, or every tax for "".</summary>
        Public Function GetTax(ByVal taxCode As String) As DataTable
            Return GetTable("SELECT Tx_Code, Taxper FROM TAX WHERE @p0 = '' OR Tx_Code = @p0 ORDER BY Taxper", taxCode)
        End Function
    End Class
End Namespace
