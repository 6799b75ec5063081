<%@ Page AutoEventWireup="false" Inherits="Queries.WebForm1" %>
<!DOCTYPE html>
<html>
<head><title>Northwind products</title></head>
<body>
<form id="Form1" method="post" runat="server">
	<p><asp:Button id="ViewAllProducts" runat="server" Text="View all products" /></p>
	<p>
		<asp:Label id="Label1" runat="server" Text="Category number:" />
		<asp:TextBox id="SelectedCategory" runat="server" />
		<asp:Button id="categoryButton" runat="server" Text="Products of the category" />
	</p>
	<p>
		<asp:Label id="Label2" runat="server" Text="Product name contains:" />
		<asp:TextBox id="SearchBox" runat="server" />
		<asp:Button id="Button2" runat="server" Text="Search" />
	</p>
	<asp:DataGrid id="DataGrid1" runat="server" />
</form>
</body>
</html>
