Namespace Cylaza.Mediware.CAS.Core
    Public Class PatientBLL
        Public Function GetPatientById(ByVal ptNo As String, ByVal ipNo As String, ByVal visitNo As String, ByVal mobileNo As String, ByVal name As String) As DataTable
            ' Returns the patient rows with this number; an unknown number gives an empty table.
            Return GetTable("SELECT * FROM PATIENT WHERE PT_NO = @p0", ptNo)
        End Function
    End Class
End Namespace
