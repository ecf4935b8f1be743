<%-- Stand-in for the hospital's sign-in: it asks a user code and a hospital code, keeps them in the session and returns to ReturnUrl. --%>
<%@ Page Language="VB" %>
<script runat="server">
    Protected Sub btnSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Session("UserCode") = txtUserCode.Text.Trim()
        Session("HoCode") = txtHoCode.Text.Trim()
        FormsAuthentication.RedirectFromLoginPage(txtUserCode.Text.Trim(), False)
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="form1" runat="server">
        <label for="txtUserCode">User code</label> <asp:TextBox ID="txtUserCode" runat="server" />
        <label for="txtHoCode">Hospital code</label> <asp:TextBox ID="txtHoCode" runat="server" />
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" OnClick="btnSignIn_Click" />
    </form>
</body>
</html>
