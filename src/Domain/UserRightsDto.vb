Namespace Cylaza.Mediware.CAS.Domain
    ''' <summary>A user's right on one menu entry.</summary>
    Public Class UserRightsDto
        Public Property Process As Boolean
    End Class
End Namespace
