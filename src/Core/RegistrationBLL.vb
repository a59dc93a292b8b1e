Namespace Cylaza.Mediware.CAS.Core
    Public Class RegistrationBLL
        Public Function GetPANCardDetails(ByVal ptNo As String) As String
            Dim dt As DataTable = GetTable("SELECT PTC_PANCARD FROM PATIENT WHERE PT_NO = @p0", ptNo)
            ' A stored null PAN comes back as an empty string, since appending "" turns DBNull
            ' into text.
            Return IIf(dt.Rows.Count > 0, dt.Rows(0)(0) & "", "")
        End Function
    End Class
End Namespace
