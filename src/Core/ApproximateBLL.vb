Namespace Cylaza.Mediware.CAS.Core
    Public Class ApproximateBLL
        ''' <summary>The IP parameters of hoCode: pharmacy charge code and rounding digits.</summary>
        Public Function GetIPParamDetails(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT Ipc_Phcode, IPN_NETDECROUND, IPN_CRDECROUND FROM IPPARAM WHERE IPC_HOCODE = @p0", hoCode)
        End Function
    End Class
End Namespace
