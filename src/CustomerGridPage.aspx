<%@ Page AutoEventWireup="false" Codebehind="CustomerGridPage.aspx.vb" Inherits="CustomerGrid.CustomerGridPage" %>
<!DOCTYPE html>
<html>
<head>
  <meta http-equiv="Content-Type" content="text/html; charset=utf-8">
  <title>CustomerGridPage</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:Label id="lblMessage" runat="server" />
    <asp:Button id="btnAddRow" runat="server" Text="Add Row" />
    <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False" ShowFooter="True">
      <Columns>
        <asp:BoundColumn DataField="CustomerID" HeaderText="CustomerID" ReadOnly="True" />
        <asp:TemplateColumn HeaderText="CompanyName">
          <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "CompanyName") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "CompanyName") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="ContactName">
          <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "ContactName") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "ContactName") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="Phone">
          <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "Phone") %></ItemTemplate>
          <EditItemTemplate><asp:TextBox runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "Phone") %>' /></EditItemTemplate>
        </asp:TemplateColumn>
        <asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
        <asp:ButtonColumn ButtonType="PushButton" CommandName="Delete" Text="Delete" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
