Namespace Cylaza.Mediware.CAS.Core
    Public Class MenuBLL
        ''' <summary>The menu rights (CMENU_UNIQUEID) that userCode holds in hoCode.</summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal moduleName As String, ByVal menuType As String, ByVal menuId As String) As DataTable
            ' Rows are filtered by hospital and user only, so the caller scans every returned
            ' right for the one it needs.
            Return GetTable("SELECT CMENU_UNIQUEID FROM USERMENU WHERE UM_HOCODE = @p0 AND USC_CODE = @p1", hoCode, userCode)
        End Function
    End Class
End Namespace
