<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="InviteFriend.aspx.vb" Inherits="PledgeAndCollection.InviteFriend" %>
<!DOCTYPE html>
<html>
<head><title>Invite a Person</title></head>
<body>
  <form id="Form1" runat="server">
    <table>
      <tr><td>Title</td><td><asp:DropDownList ID="ddlTitle" runat="server">
          <asp:ListItem></asp:ListItem><asp:ListItem>Mr</asp:ListItem><asp:ListItem>Mrs</asp:ListItem><asp:ListItem>Ms</asp:ListItem>
          <asp:ListItem>Mdm</asp:ListItem><asp:ListItem>Dr</asp:ListItem></asp:DropDownList></td></tr>
      <tr><td>Last Name</td><td><asp:TextBox ID="txtLName" runat="server" />
        <asp:RequiredFieldValidator ID="Requiredfieldvalidator2" runat="server" ControlToValidate="txtLName" ErrorMessage="Last Name Required" Text="*" /></td></tr>
      <tr><td>First Name</td><td><asp:TextBox ID="txtFName" runat="server" />
        <asp:RequiredFieldValidator ID="Requiredfieldvalidator1" runat="server" ControlToValidate="txtFName" ErrorMessage="First Name Required" Text="*" /></td></tr>
      <tr><td>Middle Name</td><td><asp:TextBox ID="txtMName" runat="server" /></td></tr>
      <tr><td>Telephone</td><td><asp:TextBox ID="txtTel1" runat="server" /></td></tr>
      <tr><td>Mobile</td><td><asp:TextBox ID="txtMobile" runat="server" /></td></tr>
      <tr><td>Email</td><td><asp:TextBox ID="txtEmail1" runat="server" />
        <asp:RegularExpressionValidator ID="ValidatorEmail" runat="server" ControlToValidate="txtEmail1" ValidationExpression="[^@\s]+@[^@\s]+\.[^@\s]+" ErrorMessage="Invalid Email" Text="*" /></td></tr>
    </table>
    <asp:Label ID="lblErrorMsg" runat="server" ForeColor="Red" /><br />
    <asp:Button ID="btnInvite" runat="server" Text="Invite" />
    <div id="divdup" runat="server">
      <asp:Label ID="Label1" runat="server" />
      <asp:DataGrid ID="dgDup" runat="server" AutoGenerateColumns="false" CellPadding="3">
        <Columns>
          <asp:BoundColumn DataField="DisplayName" HeaderText="Name" />
          <asp:BoundColumn DataField="RoleID" HeaderText="ID" />
          <asp:ButtonColumn Text="add" CommandName="Update" />
        </Columns>
      </asp:DataGrid>
      <asp:LinkButton ID="lnkbtnSave" runat="server" Text="None of these: save as a new person" />
      <ic:ConfirmationLinkButton ID="ConfirmationLinkButton1" runat="server" Text="Cancel" CausesValidation="false" ConfirmMessage="Leave without saving?" />
    </div>
  </form>
</body>
</html>
