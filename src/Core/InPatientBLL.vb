Namespace Cylaza.Mediware.CAS.Core
    ''' <summary>In-patient data; the sample collection page only creates it.</summary>
    Public Class InPatientBLL
    End Class
End Namespace
