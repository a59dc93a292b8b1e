Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>Room allotment data; the discharge bill creates it and calls none of its members.</summary>
    Public Class RoomAllotmentBLL
    End Class
End Namespace
