<%@ Page AutoEventWireup="false" Codebehind="ProductGridPage.aspx.vb" Inherits="CustomerGrid.ProductGridPage" %>
<!DOCTYPE html>
<html>
<head>
  <meta http-equiv="Content-Type" content="text/html; charset=utf-8">
  <title>ProductGridPage</title>
</head>
<body>
  <form id="Form1" method="post" runat="server">
    <asp:Label id="lblMessage" runat="server" />
    <asp:DataGrid id="DataGrid1" runat="server" AutoGenerateColumns="False">
      <Columns>
        <asp:BoundColumn DataField="ProductID" HeaderText="ProductID" ReadOnly="True" />
        <asp:TemplateColumn HeaderText="ProductName">
          <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "ProductName") %></ItemTemplate>
          <EditItemTemplate>
            <asp:TextBox id="txtProductName" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "ProductName") %>' />
            <asp:RequiredFieldValidator id="RequiredFieldValidator1" runat="server" ControlToValidate="txtProductName" ErrorMessage="*" />
          </EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="UnitPrice">
          <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "UnitPrice") %></ItemTemplate>
          <EditItemTemplate>
            <asp:TextBox id="txtUnitPrice" runat="server" Text='<%# DataBinder.Eval(Container.DataItem, "UnitPrice") %>' />
            <asp:RequiredFieldValidator id="RequiredFieldValidator2" runat="server" ControlToValidate="txtUnitPrice" ErrorMessage="*" />
            <asp:CompareValidator id="CompareValidator1" runat="server" ControlToValidate="txtUnitPrice" Operator="DataTypeCheck" Type="Currency" ErrorMessage="*" />
          </EditItemTemplate>
        </asp:TemplateColumn>
        <asp:TemplateColumn HeaderText="CategoryID">
          <ItemTemplate><%# DataBinder.Eval(Container.DataItem, "CategoryID") %></ItemTemplate>
          <EditItemTemplate>
            <asp:DropDownList id="dropCategoryID" runat="server" DataSource='<%# GetCategories() %>' DataTextField="CategoryName" DataValueField="CategoryID" />
          </EditItemTemplate>
        </asp:TemplateColumn>
        <asp:EditCommandColumn EditText="Edit" UpdateText="Update" CancelText="Cancel" />
        <asp:ButtonColumn ButtonType="PushButton" CommandName="Delete" Text="Delete" />
      </Columns>
    </asp:DataGrid>
  </form>
</body>
</html>
