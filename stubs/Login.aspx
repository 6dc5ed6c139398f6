<%-- Stand-in for the hospital's sign-in, which is not in this part of the system.
     It puts the hospital code that it is given into the session, as the real sign-in does,
     and returns to the page that sent the user here. --%>
<%@ Page Language="vb" %>
<script runat="server">
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As EventArgs)
        If IsPostBack Then
            If txtHoCode.Text.Trim = "" Then
                lblMessage.Text = "Give the hospital code"
            Else
                Session("HoCode") = txtHoCode.Text.Trim
                Response.Redirect(If(Request("ReturnUrl"), "~/Theatre/THDirSurgeryEntryPatientSelect.aspx"))
            End If
        End If
    End Sub
</script>
<html>
<body>
    <form id="LoginForm" runat="server">
        Hospital code: <asp:TextBox ID="txtHoCode" runat="server" />
        <asp:Button ID="btnSignIn" runat="server" Text="Sign in" />
        <asp:Label ID="lblMessage" runat="server" />
    </form>
</body>
</html>
