<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="popPCSearch.aspx.vb" Inherits="PledgeAndCollection.WebForm1" %>
<!DOCTYPE html>
<html>
<head><title>Pledge Search</title></head>
<body>
  <form id="Form1" runat="server">
    <div id="divSearch" runat="server">
      <asp:Panel ID="pnSearch" runat="server">
        <table>
          <tr><td>Name</td><td><ict:iContactPickerACTB ID="actbpPledgerName" runat="server" />
            <asp:CheckBox ID="chkRelatives" runat="server" Text="Relatives" /></td></tr>
          <tr><td>From</td><td><pdp:DateTextBox ID="dteFrom" runat="server" /> To <pdp:DateTextBox ID="dteTo" runat="server" /></td></tr>
          <tr><td>Fund</td><td><ic:iDropDownList ID="ddlFund" runat="server" DataTextField="Description" DataValueField="LookupKey" AppendDataBoundItems="true">
              <asp:ListItem Value="">(Any)</asp:ListItem></ic:iDropDownList></td></tr>
          <tr><td>Pledge ID</td><td><asp:TextBox ID="txtPledgeID" runat="server" /></td></tr>
          <tr><td>Contact Number</td><td><asp:TextBox ID="txtContactNumber" runat="server" /></td></tr>
          <tr><td>Status</td><td><ic:iDropDownList ID="ddlPledgeStatus" runat="server" DataTextField="Description" DataValueField="LookupKey" AppendDataBoundItems="true">
              <asp:ListItem Value="">(Any)</asp:ListItem></ic:iDropDownList></td></tr>
          <tr><td>NRIC</td><td><asp:TextBox ID="txtNRIC" runat="server" /></td></tr>
          <tr><td>Email</td><td><asp:TextBox ID="txtEmail" runat="server" /></td></tr>
        </table>
        <asp:Button ID="btnSearch" runat="server" Text="Search" />
      </asp:Panel>
    </div>
    <asp:Panel ID="pnTabs" runat="server">
      <asp:LinkButton ID="lbtnSearchResult" runat="server" />
      <asp:Panel ID="pnlPaging" runat="server">
        <asp:LinkButton ID="FirstPage" runat="server" Text="&lt;&lt;" /> <asp:LinkButton ID="PrevPage" runat="server" Text="&lt;" />
        Page <asp:DropDownList ID="cmbPage" runat="server" AutoPostBack="true" /> <asp:Label ID="lblTotalPages" runat="server" />
        <asp:LinkButton ID="NextPage" runat="server" Text="&gt;" /> <asp:LinkButton ID="LastPage" runat="server" Text="&gt;&gt;" />
        Page size <asp:DropDownList ID="ddlPageSize" runat="server" AutoPostBack="true">
          <asp:ListItem>10</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>50</asp:ListItem></asp:DropDownList>
      </asp:Panel>
      <asp:Label ID="lblNoRecords" runat="server" Text="No records found" Visible="false" />
      <asp:DataGrid ID="dgPledges" runat="server" AutoGenerateColumns="false" CellPadding="3" PageSize="10">
        <Columns>
          <asp:TemplateColumn HeaderText="Pledge ID">
            <ItemTemplate><asp:LinkButton ID="lnkPledgeID" runat="server" CommandName="getPledgeID" /></ItemTemplate>
          </asp:TemplateColumn>
          <asp:BoundColumn DataField="Fund" HeaderText="Fund" />
          <asp:BoundColumn DataField="FromDate" HeaderText="From" DataFormatString="{0:d MMM yyyy}" />
          <asp:BoundColumn DataField="ToDate" HeaderText="To" DataFormatString="{0:d MMM yyyy}" />
          <asp:BoundColumn DataField="DisplayName" HeaderText="Relative" Visible="false" />
          <asp:TemplateColumn HeaderText="Contact">
            <ItemTemplate><asp:Label ID="lblContactDetails" runat="server" /></ItemTemplate>
          </asp:TemplateColumn>
          <asp:BoundColumn DataField="Amount" HeaderText="Amount" />
          <asp:BoundColumn DataField="Status" HeaderText="Status" />
        </Columns>
      </asp:DataGrid>
    </asp:Panel>
    <input type="hidden" id="hRefresh" runat="server" />
    <asp:Label ID="lblError" runat="server" />
  </form>
</body>
</html>
