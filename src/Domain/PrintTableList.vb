Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>The table definitions read from a template.</summary>
    Public Class PrintTableList
        Inherits List(Of PrintTable)

        ''' <summary>The definition of the table named name, or Nothing when the template has none.</summary>
        Public Function GetPrintTable(ByVal name As String) As PrintTable
            Return Find(Function(t) t.Name = name)
        End Function
    End Class
End Namespace
