Namespace Cylaza.Mediware.CAS.Core
    Public Class PortalUserBLL
        ''' <summary>The default portal user of hoCode; no row when the hospital has no portal settings.</summary>
        Public Function GetPortalSettings(ByVal hoCode As String) As DataTable
            Return GetTable("SELECT u.USC_NAME, s.PSC_DEFPORTALUSCODE FROM PORTALSETTINGS s LEFT JOIN USERS u ON u.USC_CODE = s.PSC_DEFPORTALUSCODE WHERE s.PSC_HOCODE = @p0", hoCode)
        End Function
    End Class
End Namespace
