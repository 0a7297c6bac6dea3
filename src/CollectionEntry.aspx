<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CollectionEntry.aspx.vb" Inherits="PledgeAndCollection.CollectionEntry" EnableEventValidation="false" %>
<!DOCTYPE html>
<html>
<head>
  <title>Collection Entry</title>
  <script type="text/javascript">
    // Called by the invite page in the frame: a RoleID makes that person the donor, 'invite' only closes the panel.
    function showhide(x) {
      if (x == 'invite') { document.getElementById('<%= invite.ClientID %>').style.display = 'none'; return; }
      document.getElementById('<%= txtRoleID.ClientID %>').value = x;
      <%= PostBackStrRoleID %>;
    }
    // Called by the pledge search popup with the chosen pledge ID.
    function searchPledgeID(id) {
      document.getElementById('<%= txtPledgeID.ClientID %>').value = id;
      <%= PostBackStr %>;
    }
  </script>
</head>
<body>
  <ic:SkinResource ID="sr1" runat="server" />
  <form id="Form1" runat="server">
    <h3>Collection Entry</h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" EnableViewState="false" />
    <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
    <table>
      <tr><td>Date Keyed In</td><td><pdp:DateTextBox ID="dteKeyedIn" runat="server" />
        <asp:RequiredFieldValidator ID="rfvDateKeyedIn" runat="server" ControlToValidate="dteKeyedIn" ErrorMessage="Date Keyed In Required" Text="*" /></td></tr>
      <tr><td>Collection Date</td><td><pdp:DateTextBox ID="dteCollection" runat="server" />
        <asp:RequiredFieldValidator ID="Requiredfieldvalidator1" runat="server" ControlToValidate="dteCollection" ErrorMessage="Collection Date Required" Text="*" /></td></tr>
      <tr><td>Fund</td><td><asp:DropDownList ID="ddlFund" runat="server" DataTextField="Description" DataValueField="LookupKey" />
        <asp:RequiredFieldValidator ID="rfvFund" runat="server" ControlToValidate="ddlFund" ErrorMessage="Fund Required" Text="*" /></td></tr>
      <tr><td>Pledge ID</td><td><asp:TextBox ID="txtPledgeID" runat="server" />
        <asp:Button ID="btnSearchPledge" runat="server" Text="Search" CausesValidation="false" />
        <sec:RedirectLinkButton ID="rlbtnCollection" runat="server" Text="Find a pledge" CausesValidation="false"
          OnClientClick="window.open('popPCSearch.aspx', 'pcsearch', 'width=900,height=600,scrollbars=yes'); return false;" /></td></tr>
      <tr><td>Name</td><td><ict:iContactPickerACTB ID="actbpName" runat="server" AutoPostBack="true" />
        <asp:Label ID="rfvName" runat="server" ForeColor="Red" Text="*" Visible="false" />
        <asp:Label ID="lblLink" runat="server"><asp:LinkButton ID="lnkbtnRP" runat="server" CausesValidation="false" Text="Add a new person" /></asp:Label></td></tr>
      <tr><td>Head Count</td><td><asp:TextBox ID="txtHeadCount" runat="server" />
        <asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="txtHeadCount" ValidationExpression="\d+" ErrorMessage="Head Count Invalid" Text="*" /></td></tr>
      <tr><td>Payment Mode</td><td><asp:DropDownList ID="ddlPaymentMode" runat="server" AutoPostBack="true" CausesValidation="false">
          <asp:ListItem>Cash</asp:ListItem><asp:ListItem>Cheque</asp:ListItem><asp:ListItem>Other</asp:ListItem>
        </asp:DropDownList>
        Cheque No <asp:TextBox ID="txtChequeNo" runat="server" Enabled="false" />
        <asp:Label ID="rfvChequeNo" runat="server" ForeColor="Red" Text="*" Visible="false" /></td></tr>
      <tr><td>Amount</td><td><asp:TextBox ID="txtAmount" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="txtAmount" ErrorMessage="Amount Required" Text="*" />
        <asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="txtAmount" ValidationExpression="\d+(\.\d{1,2})?" ErrorMessage="Amount Invalid" Text="*" /></td></tr>
      <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" /></td></tr>
    </table>
    <input type="hidden" id="txtRoleID" runat="server" />
    <asp:Label ID="lblDetails" runat="server" />
    <p><ic:SingleClickButton ID="btnSave" runat="server" Text="Save" />
       <asp:Button ID="btnClear" runat="server" Text="Clear" CausesValidation="false" /></p>
    <div id="invite" runat="server" style="DISPLAY: none">
      <asp:LinkButton ID="lnkbtnClose" runat="server" CausesValidation="false" Text="Close" /><br />
      <iframe id="Inviteframe" runat="server" width="600" height="400"></iframe>
    </div>
  </form>
</body>
</html>
