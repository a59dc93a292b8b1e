Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>Search criteria handed to the Retrieve methods; an empty one asks for every row.</summary>
    Public Class Criteria
    End Class
End Namespace
