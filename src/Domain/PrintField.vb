Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>One column of a template table definition.</summary>
    Public Class PrintField
        Public Property Id As String
        Public Property Title As String
        Public Property Visible As Boolean
        Public Property HeaderStyle As String
        Public Property ItemStyle As String
    End Class
End Namespace
