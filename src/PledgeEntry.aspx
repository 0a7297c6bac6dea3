<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="PledgeEntry.aspx.vb" Inherits="PledgeAndCollection.PledgeEntry" %>
<!DOCTYPE html>
<html>
<head>
  <title>Pledge Entry</title>
  <script type="text/javascript">
    // Called by the invite page in the frame: a RoleID makes that person the donor, 'invite' only closes the panel.
    function showhide(x) {
      if (x == 'invite') { document.getElementById('<%= invite.ClientID %>').style.display = 'none'; return; }
      document.getElementById('<%= txtRoleID.ClientID %>').value = x;
      <%= PostBackStr %>;
    }
  </script>
</head>
<body>
  <ic:SkinResource ID="sr1" runat="server" />
  <form id="Form1" runat="server">
    <h3>Pledge Entry</h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" EnableViewState="false" />
    <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
    <table>
      <tr><td>Date Keyed In</td><td><pdp:DateTextBox ID="dteKeyedIn" runat="server" />
        <asp:RequiredFieldValidator ID="rfvDateKeyedIn" runat="server" ControlToValidate="dteKeyedIn" ErrorMessage="Date Keyed In Required" Text="*" /></td></tr>
      <tr><td>Fund</td><td><asp:DropDownList ID="ddlFund" runat="server" DataTextField="Description" DataValueField="LookupKey" />
        <asp:RequiredFieldValidator ID="rfvFund" runat="server" ControlToValidate="ddlFund" ErrorMessage="Fund Required" Text="*" /></td></tr>
      <tr><td>From</td><td><pdp:DateTextBox ID="dteFrom" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator1" runat="server" ControlToValidate="dteFrom" ErrorMessage="From Date Required" Text="*" />
        To <pdp:DateTextBox ID="dteTo" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator2" runat="server" ControlToValidate="dteTo" ErrorMessage="To Date Required" Text="*" /></td></tr>
      <tr><td>Name</td><td><ict:iContactPickerACTB ID="actbpPledgerName" runat="server" AutoPostBack="true" />
        <asp:Label ID="rfvName" runat="server" ForeColor="Red" Text="*" Visible="false" />
        <asp:Label ID="lblLink" runat="server"><asp:LinkButton ID="lnkbtnRP" runat="server" CausesValidation="false" Text="Refer a person" /></asp:Label></td></tr>
      <tr><td>Pledge ID</td><td><asp:TextBox ID="txtPledgeID" runat="server" /></td></tr>
      <tr><td>Interval</td><td><asp:RadioButtonList ID="rbtnInterval" runat="server" RepeatDirection="Horizontal">
          <asp:ListItem>Monthly</asp:ListItem><asp:ListItem>Quarterly</asp:ListItem><asp:ListItem>Half-Yearly</asp:ListItem><asp:ListItem>Yearly</asp:ListItem>
        </asp:RadioButtonList>
        <asp:RequiredFieldValidator ID="RequiredFieldValidator4" runat="server" ControlToValidate="rbtnInterval" ErrorMessage="Interval Required" Text="*" /></td></tr>
      <tr><td>Head Count</td><td><asp:TextBox ID="txtHeadCount" runat="server" />
        <asp:RegularExpressionValidator ID="RegularExpressionValidator2" runat="server" ControlToValidate="txtHeadCount" ValidationExpression="\d+" ErrorMessage="Head Count Invalid" Text="*" /></td></tr>
      <tr><td>Amount</td><td><asp:TextBox ID="txtAmount" runat="server" />
        <asp:RequiredFieldValidator ID="RequiredFieldValidator5" runat="server" ControlToValidate="txtAmount" ErrorMessage="Amount Required" Text="*" />
        <asp:RegularExpressionValidator ID="RegularExpressionValidator1" runat="server" ControlToValidate="txtAmount" ValidationExpression="\d+(\.\d{1,2})?" ErrorMessage="Amount Invalid" Text="*" /></td></tr>
      <tr><td>Remarks</td><td><asp:TextBox ID="txtRemarks" runat="server" TextMode="MultiLine" /></td></tr>
      <tr><td></td><td><asp:CheckBox ID="chkAnnualStatement" runat="server" Text="Annual Statement" /></td></tr>
    </table>
    <input type="hidden" id="txtRoleID" runat="server" />
    <asp:Label ID="lblDetails" runat="server" />
    <p><ic:SingleClickButton ID="btnSave" runat="server" Text="Save" />
       <asp:Button ID="btnClear" runat="server" Text="Clear" CausesValidation="false" /></p>
    <div id="invite" runat="server">
      <asp:LinkButton ID="lnkbtnClose" runat="server" CausesValidation="false" Text="Close" /><br />
      <iframe id="Inviteframe" runat="server" width="600" height="400"></iframe>
    </div>
  </form>
</body>
</html>
