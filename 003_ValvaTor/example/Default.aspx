<%@ Page Language="C#" %>
<%@ Register TagPrefix="v" Namespace="ValvaTor" Assembly="ValvaTor" %>
<%@ Import Namespace="System.Data" %>
<%@ Import Namespace="System.Data.SqlClient" %>
<script runat="server">
    // Customers with their orders, read from the SQL Server named in web.config; the two
    // HDataGrids show the selected customer's orders, one through a DataRelation, one by SQL.
    void Page_Load(object sender, EventArgs e)
    {
        string connection = ConfigurationManager.ConnectionStrings["Shop"].ConnectionString;
        var data = new DataSet();
        var adapter = new SqlDataAdapter("SELECT CustomerID, Name FROM Customers", connection);
        adapter.Fill(data, "Customers");
        adapter.SelectCommand.CommandText = "SELECT OrderID, CustomerID, Product FROM Orders";
        adapter.Fill(data, "Orders");
        data.Relations.Add("CustomerOrders", data.Tables["Customers"].Columns["CustomerID"], data.Tables["Orders"].Columns["CustomerID"]);
        Customers.DataSource = data.Tables["Customers"];
        if (!IsPostBack)
            Customers.DataBind();
        SqlOrders.ConnectionString = connection;
    }

    void Customers_SelectedIndexChanged(object sender, EventArgs e)
    {
        RelationOrders.DataBind();
        SqlOrders.DataBind();
    }
</script>
<html>
<body>
<form runat="server">
  <h3>Customers</h3>
  <asp:DataGrid id="Customers" runat="server" DataKeyField="CustomerID" AutoGenerateColumns="false"
      SelectedItemStyle-BackColor="LightBlue" OnSelectedIndexChanged="Customers_SelectedIndexChanged">
    <Columns>
      <asp:ButtonColumn CommandName="Select" Text="Select" />
      <asp:BoundColumn DataField="Name" HeaderText="Customer" />
    </Columns>
  </asp:DataGrid>
  <h3>Orders by relation</h3>
  <v:HDataGrid id="RelationOrders" runat="server" ParentGrid="Customers" DataRelation="CustomerOrders" />
  <h3>Orders by SQL</h3>
  <v:HDataGrid id="SqlOrders" runat="server" ParentGrid="Customers" SqlCommandText="SELECT OrderID, Product FROM Orders" />
</form>
</body>
</html>
