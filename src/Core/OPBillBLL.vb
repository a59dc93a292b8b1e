Namespace Cylaza.Mediware.CAS.Core
    Public Class OPBillBLL
        Public Function GetCurrencyAsDt() As DataTable
            ' This returns every currency row; the print page reads only the first.
            Return GetTable("SELECT CURRANCY, COINNOTATION FROM CURRENCY")
        End Function
    End Class
End Namespace
