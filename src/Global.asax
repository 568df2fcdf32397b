<%@ Application Language="VB" %>
<%-- Stand-in for the larger program's sign-in, which is not part of this site: each new session gets the hospital, user code and user name from Web.config. --%>
<script runat="server">
    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)
        Session("HoCode") = ConfigurationManager.AppSettings("SignInHoCode")
        Session("UserCode") = ConfigurationManager.AppSettings("SignInUserCode")
        Session("UserName") = ConfigurationManager.AppSettings("SignInUserName")
    End Sub
</script>
