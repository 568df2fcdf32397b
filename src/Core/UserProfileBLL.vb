Imports Cylaza.Mediware.CAS.Domain

Namespace Cylaza.Mediware.CAS.Core
    Public Class UserProfileBLL
        ''' <summary>The code of the user with this name and password; a wrong login raises an error with the message to show, or answers empty when raiseError is False.</summary>
        Public Function ValidateUser(ByVal userName As String, ByVal password As String, ByVal raiseError As Boolean) As String
            Dim userCode = GetValue("SELECT USC_CODE FROM USERS WHERE UPPER(USC_NAME) = UPPER(@p0) AND USC_PASSWORD = @p1", userName, password)
            If userCode Is Nothing AndAlso raiseError Then
                Throw New UnauthorizedAccessException("Invalid user name or password")
            End If
            Return If(userCode, "").ToString()
        End Function

        Public Function GetUserRightsByUniqueid(ByVal userCode As String, ByVal appCode As String, ByVal uniqueId As String, ByVal hoCode As String) As UserRightsDto
            Dim count = CInt(GetValue("SELECT COUNT(*) FROM USER_RIGHTS WHERE USC_CODE = @p0 AND APP_CODE = @p1 AND CMENU_UNIQUEID = @p2 AND HO_CODE = @p3 AND URC_PROCESS = 'Y'", userCode, appCode, uniqueId, hoCode))
            Return New UserRightsDto With {.Process = count > 0}
        End Function
    End Class
End Namespace
