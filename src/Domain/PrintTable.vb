Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>A table definition of a template: its placeholder name, styles and fields in order.</summary>
    Public Class PrintTable
        Public Property Name As String
        Public Property TableStyle As String
        Public Property HeaderRowStyle As String
        Public Property HeaderDefaultCellStyle As String
        Public Property ItemRowStyle As String
        Public Property ItemDefaultCellStyle As String
        Public Property Fields As New List(Of PrintField)
    End Class
End Namespace
