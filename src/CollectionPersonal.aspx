<%@ Page Language="vb" AutoEventWireup="false" CodeBehind="CollectionPersonal.aspx.vb" Inherits="PledgeAndCollection.CollectionPersonal" %>
<!DOCTYPE html>
<html>
<head><title>Collections</title></head>
<body>
  <form id="Form1" runat="server">
    <h3>Collections</h3>
    <asp:Label ID="lblError" runat="server" ForeColor="Red" EnableViewState="false" />
    <asp:ValidationSummary ID="ValidationSummary1" runat="server" />
    <p><asp:Button ID="btnNew" runat="server" Text="New" CausesValidation="false" /></p>
    <asp:DataGrid ID="dgPledge" runat="server" AutoGenerateColumns="false" CellPadding="3">
      <Columns>
        <asp:BoundColumn DataField="ID" HeaderText="ID" ReadOnly="true" />
        <asp:TemplateColumn HeaderText="Collection ID">
          <ItemTemplate><asp:Label ID="lblCollectionID" runat="server" Text='<%# Eval("CollectionID") %>' /></ItemTemplate>
          <EditItemTemplate><asp:Label ID="lblCollectionID2" runat="server" Text='<%# Eval("CollectionID") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Date">
          <ItemTemplate><%# Eval("FromDate", "{0:d MMM yyyy}") %></ItemTemplate>
          <EditItemTemplate><pdp:DateTextBox ID="txtFromDate" runat="server" Columns="11" />
            <asp:RequiredFieldValidator ID="rfvFromDate" runat="server" ControlToValidate="txtFromDate" ErrorMessage="Date Required" Text="*" /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Fund">
          <ItemTemplate><%# Eval("Fund") %></ItemTemplate>
          <EditItemTemplate><asp:DropDownList ID="ddlFund" runat="server" DataTextField="Description" DataValueField="LookupKey" />
            <asp:DropDownList ID="ddlCat" runat="server" Visible="false" /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Head Count">
          <ItemTemplate><%# Eval("HeadCount") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox ID="txtHeadCount" runat="server" Columns="4" Text='<%# Eval("HeadCount") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Cheque No">
          <ItemTemplate><%# Eval("chequeNo") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox ID="txtChequeNo" runat="server" Columns="10" Text='<%# Eval("chequeNo") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Amount">
          <ItemTemplate><%# Eval("Amount") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox ID="txtAmount" runat="server" Columns="8" Text='<%# Eval("Amount") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Remarks">
          <ItemTemplate><%# Eval("Remarks") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox ID="txtRemarks" runat="server" Text='<%# Eval("Remarks") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Status">
          <ItemTemplate><%# Eval("Status") %></ItemTemplate>
          <EditItemTemplate><asp:DropDownList ID="ddlCollectionStatus" runat="server" DataTextField="Description" DataValueField="LookupKey" /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Annual Statement">
          <ItemTemplate><asp:Label ID="lblAnnualStatement" runat="server" /></ItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn>
          <ItemTemplate><asp:Button ID="Edit" runat="server" Text="Edit" CommandName="Edit" CausesValidation="false" /></ItemTemplate>
          <EditItemTemplate><asp:LinkButton ID="Update" runat="server" Text="Update" CommandName="Update" />
            <asp:LinkButton ID="Cancel" runat="server" Text="Cancel" CommandName="Cancel" CausesValidation="false" /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:ButtonColumn Text="Delete" CommandName="Delete" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
