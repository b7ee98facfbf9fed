<%@ Page AutoEventWireup="false" Codebehind="EditableGridPage.aspx.vb" Inherits="CustomerGrid.EditableGridPage" %>
<!DOCTYPE html>
<html>
<head>
  <meta http-equiv="Content-Type" content="text/html; charset=utf-8">
  <title>EditableGridPage</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:Label id="lblMessage" runat="server" />
    <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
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
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
