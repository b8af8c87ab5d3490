<%@ Page Language="vb" AutoEventWireup="true" %>
<%-- Stand-in for the system's sign-in page, which is not part of this code: it takes a user name
     and a ROC year into the session, the way the pages read them, and returns to the page asked
     for. It checks no password. --%>
<script runat="server">
    Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If IsPostBack Then
            Session("Default_UserName") = TBUserName.Text
            Session("Default_Year") = CInt(Val(TBYear.Text))
            Response.Redirect(If(Request.QueryString("ReturnUrl"), "~/SignIn.aspx"))
        End If
    End Sub
</script>
<!DOCTYPE html>
<html>
<head><meta charset="utf-8" /><title>登入</title></head>
<body>
    <form id="form1" runat="server">
        使用者 <asp:TextBox ID="TBUserName" runat="server" />
        年度 <asp:TextBox ID="TBYear" runat="server" />
        <asp:Button ID="BtnSignIn" runat="server" Text="登入" />
    </form>
</body>
</html>
