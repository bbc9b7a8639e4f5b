/*
 * Tests that HDataGrid shows the child rows of the row selected in the grid its ParentGrid names,
 * taking them from a DataSet relation or from a SQL query sent to a local test server. Each test
 * gets a fresh page holding a Customers grid keyed on CustomerID and the HDataGrid. The order of
 * calls matters: bind the parent, set SelectedIndex, clear the child's DataSource, then bind the
 * child.
 */
using System;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Web;
using System.Web.UI;
using System.Web.UI.WebControls;
using ValvaTor;
using Xunit;

// Each test puts a parent grid of customers and an HDataGrid on a page, as the example does.
public class HDataGridTests
{
    readonly Page page = new Page();
    readonly DataGrid customers = new DataGrid { ID = "Customers", DataKeyField = "CustomerID" };
    readonly HDataGrid orders = new HDataGrid { ID = "Orders", ParentGrid = "Customers" };

    public HDataGridTests()
    {
        // Gives the controls a current request and a response that throws its output away, since
        // no web server runs these tests.
        HttpContext.Current = new HttpContext(new HttpRequest("Default.aspx", "http://localhost/Default.aspx", ""), new HttpResponse(TextWriter.Null));
        page.Controls.Add(customers);
        page.Controls.Add(orders);
    }

    /// <summary>
    /// Customers 1 and 3, with order 10 for customer 1 and orders 13 and 14 for customer 3, joined
    /// by CustomerOrders. Selecting index 1 picks customer 3, so the expected child rows are 13 and
    /// 14.
    /// </summary>
    static DataSet Shop()
    {
        var data = new DataSet();
        var customerTable = data.Tables.Add("Customers");
        customerTable.Columns.Add("CustomerID", typeof(long));
        customerTable.Rows.Add(1L);
        customerTable.Rows.Add(3L);
        var orderTable = data.Tables.Add("Orders");
        orderTable.Columns.Add("OrderID", typeof(long));
        orderTable.Columns.Add("CustomerID", typeof(long));
        orderTable.Rows.Add(10L, 1L);
        orderTable.Rows.Add(13L, 3L);
        orderTable.Rows.Add(14L, 3L);
        data.Relations.Add("CustomerOrders", customerTable.Columns["CustomerID"], orderTable.Columns["CustomerID"]);
        return data;
    }

    /// <summary>
    /// Reads the first cell of each rendered child row, where the OrderID column ends up.
    /// </summary>
    string[] ShownOrderIDs()
    {
        return orders.Items.Cast<DataGridItem>().Select(item => item.Cells[0].Text).ToArray();
    }

    [Fact]
    public void RelationShowsTheSelectedCustomersOrdersFromATableOrAView()
    {
        var table = Shop().Tables["Customers"];
        // The same steps are run with a DataTable and then with its DataView as the parent's
        // source.
        foreach (object source in new object[] { table, table.DefaultView })
        {
            customers.DataSource = source;
            customers.DataBind();
            customers.SelectedIndex = -1;
            // DataSource is cleared before each bind because, as the last test shows, a source
            // that is already set is bound as it is rather than through the relation.
            orders.DataSource = null;
            orders.DataRelation = "CustomerOrders";
            orders.DataBind();
            Assert.Empty(ShownOrderIDs());
            customers.SelectedIndex = 1;
            orders.DataSource = null;
            orders.DataBind();
            Assert.Equal(new[] { "13", "14" }, ShownOrderIDs());
        }
    }

    [Fact]
    public void SqlCommandShowsTheRowsOfTheSelectedKeyFromTheServer()
    {
        // Port 0 makes the system choose a free port, which is released so that the test server
        // can listen on it.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint) free.LocalEndpoint).Port;
        free.Stop();
        // The path climbs from the test output folder to example/seed.sql, whose Orders rows for
        // customer 3 must be 13 and 14, with Cable as the first product.
        new SqlServer(port, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../example/seed.sql"));
        customers.DataSource = Shop().Tables["Customers"];
        customers.DataBind();
        customers.SelectedIndex = 1;
        orders.ConnectionString = "Data Source=127.0.0.1," + port + ";User ID=sa;Password=sa";
        // The text names no customer, yet only customer 3's orders are expected, so the selected
        // key is applied by HDataGrid and not by this query.
        orders.SqlCommandText = "SELECT OrderID, Product FROM Orders";
        orders.DataBind();
        Assert.Equal(new[] { "13", "14" }, ShownOrderIDs());
        Assert.Equal("Cable", orders.Items[0].Cells[1].Text);
        customers.SelectedIndex = -1;
        orders.DataSource = null;
        orders.DataBind();
        Assert.Empty(ShownOrderIDs());
    }

    [Fact]
    public void OwnDataSourceIsBoundAsItIs()
    {
        // A relation is also set, but the assigned table wins and all three orders are shown.
        orders.DataRelation = "CustomerOrders";
        orders.DataSource = Shop().Tables["Orders"];
        orders.DataBind();
        Assert.Equal(new[] { "10", "13", "14" }, ShownOrderIDs());
    }
}
