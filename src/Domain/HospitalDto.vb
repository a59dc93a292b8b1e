Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>One hospital of the HOSPITAL table.</summary>
    Public Class HospitalDto
        Public Property HospitalName As String
        Public Property HospitalAddress As String
        Public Property HospitalPhone As String
        Public Property HospitalGstin As String
        ''' <summary>
        ''' This is the decimal-place count the print page passes to FormatNumber and NumberToWords;
        ''' 2 prints 1234.5 as 1,234.50.
        ''' </summary>
        Public Property HospitalDecimal As Integer
    End Class
End Namespace
