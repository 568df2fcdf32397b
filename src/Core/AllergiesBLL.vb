Namespace Cylaza.Mediware.CAS.Core
    Public Class AllergiesBLL
        ''' <summary>Up to maxRows allergies of one kind (D: drug, X: excluded drug) of a patient.</summary>
        Public Function RetrieveAsDt(ByVal ptNo As String, ByVal maxRows As Integer, ByVal allergyType As String) As DataTable
            Return GetTable("SELECT * FROM ALLERGY WHERE PT_NO = @p0 AND ALC_TYPE = @p1 LIMIT @p2", ptNo, allergyType, maxRows)
        End Function
    End Class
End Namespace
