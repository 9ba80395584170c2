<%-- Stand-in for the hospital's sign-in, which is not part of this project: it puts the user code and hospital
     code into the session, checks no password, and returns to the page that sent the browser here. --%>
<%@ Page Language="VB" %>
<script runat="server">
    Protected Sub btSignIn_Click(ByVal sender As Object, ByVal e As EventArgs)
        Session("UserCode") = txtUserCode.Text
        Session("HoCode") = txtHoCode.Text
        Response.Redirect(If(Request("ReturnUrl"), "~/opprescriptions.aspx"))
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><title>Sign in</title></head>
<body>
    <form id="form1" runat="server">
        <p>User code <asp:TextBox ID="txtUserCode" runat="server" /></p>
        <p>Hospital code <asp:TextBox ID="txtHoCode" runat="server" /></p>
        <asp:Button ID="btSignIn" runat="server" Text="Sign in" OnClick="btSignIn_Click" />
    </form>
</body>
</html>
