Namespace Cylaza.Mediware.CAS.Core
    Public Class MenuBLL
        ''' <summary>The menu entries a user may open in one application.</summary>
        Public Function GetUserMenuData(ByVal hoCode As String, ByVal userCode As String, ByVal userName As String, ByVal appCode As String, ByVal menuType As String, ByVal parentId As String) As DataTable
            ' Answers one CMENU_UNIQUEID row for each entry in the hospital, user, application and
            ' menu type whose URC_PROCESS is Y.
            Return GetTable("SELECT CMENU_UNIQUEID FROM USER_RIGHTS WHERE HO_CODE = @p0 AND USC_CODE = @p1 AND APP_CODE = @p2 AND MENU_TYPE = @p3 AND URC_PROCESS = 'Y'", hoCode, userCode, appCode, menuType)
        End Function
    End Class
End Namespace
