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
        <asp:BoundColumn DataField="CompanyName" HeaderText="CompanyName" />
        <asp:BoundColumn DataField="ContactName" HeaderText="ContactName" />
        <asp:BoundColumn DataField="Phone" HeaderText="Phone" />
        <asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
