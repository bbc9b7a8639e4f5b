/*
 * A DataGrid that, when bound without an explicit DataSource, fills itself with the rows linked to
 * the row selected in another grid on the page. SQL mode appends a WHERE on the parent's
 * DataKeyField and passes the selected key as a parameter. Relation mode builds a child view from
 * the parent's bound data through a named DataRelation. Settings live in ViewState and persist
 * across postbacks.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Web.UI;
using System.Web.UI.WebControls;

namespace ValvaTor {
	public class HDataGrid: DataGrid
	{
		/// <summary>
		/// Empty strings rather than null, so the != String.Empty checks in DataBind reject unset
		/// properties.
		/// </summary>
		public HDataGrid()
		{
			ConnectionString = String.Empty;
			ParentGrid = String.Empty;
			SqlCommandText = String.Empty;
			DataRelation = String.Empty;
		}

		public string ConnectionString 
		{
			get { return (string) ViewState["ConnectionString"]; }
			set { ViewState["ConnectionString"] = value; }
		}

		public string SqlCommandText 
		{
			get { return (string) ViewState["SqlCommandText"]; }
			set { ViewState["SqlCommandText"] = value; }
		}

		public string ParentGrid
		{
			get { return (string) ViewState["ParentGrid"]; }
			set { ViewState["ParentGrid"] = value; }
		}

		public string DataRelation 
		{
			get { return (string) ViewState["DataRelation"]; }
			set { ViewState["DataRelation"] = value; }
		}

		/// <summary>
		/// An explicit DataSource wins. SQL mode is tried before relation mode, and with neither
		/// configured the grid binds with no source.
		/// </summary>
		public override void DataBind()
		{
			if(this.DataSource != null)
			{
				base.DataBind();
			}
			else
			{
				if(SqlCommandText != String.Empty && 
					ConnectionString != String.Empty &&
					ParentGrid != String.Empty)
				{
					// Get parent grid and key value
					DataGrid parentDataGrid = (DataGrid) Page.FindControl(ParentGrid);
					// Change Command Text
					string commandText = SqlCommandText;
					// Example: "SELECT * FROM Orders" with parent key CustomerID becomes "SELECT *
					// FROM Orders WHERE CustomerID=@p1". The command text must therefore not
					// already contain a WHERE.
					System.Text.StringBuilder bld = new System.Text.StringBuilder(commandText);
					bld.Append(" WHERE ");
					bld.Append(parentDataGrid.DataKeyField);
					bld.Append("=@p1");
					commandText = bld.ToString();
					// Setup connection
					SqlConnection conn = new SqlConnection(ConnectionString);
					// Create Command
					SqlCommand command = new SqlCommand(commandText, conn);
					// Create and Add Parameter
					SqlParameter parameter = new SqlParameter("@p1", SqlDbType.VarChar);
					// With no parent row selected (index -1), @p1 is DBNull, which under standard
					// SQL comparison matches no rows.
					parameter.Value = parentDataGrid.SelectedIndex < 0 ? (object) DBNull.Value : parentDataGrid.DataKeys[parentDataGrid.SelectedIndex];
					command.Parameters.Add(parameter);
					// Create DataAdapter
					SqlDataAdapter adapter = new SqlDataAdapter();
					adapter.SelectCommand = command;
					// Fill Data
					DataSet data = new DataSet();
					this.Page.Trace.Warn("SQL", command.CommandText);
					this.Page.Trace.Warn("P1", parameter.Value.ToString());
					// Only the first table of the result is bound.
					adapter.Fill(data);
					// Set New Grid
					this.DataSource = data.Tables[0];
				} 
				else if (DataRelation != String.Empty &&
					ParentGrid != String.Empty)
				{
					// Get parent grid and key value
					DataGrid parentDataGrid = (DataGrid) Page.FindControl(ParentGrid);
					// The parent's DataSource must be a DataTable or DataView set during this
					// request; other types fail the cast.
					object parentTable = parentDataGrid.DataSource;
					DataView parentView;
					if (parentTable is DataTable)
						parentView = ((DataTable) parentTable).DefaultView;
					else
						parentView = (DataView) parentTable;

					this.Page.Trace.Warn("Relation", DataRelation);
					this.Page.Trace.Warn("Index", parentDataGrid.SelectedIndex.ToString());

					// With no selection, a cloned child table gives the grid its columns but no
					// rows.
					DataView childView = parentDataGrid.SelectedIndex < 0 ? parentView.Table.ChildRelations[DataRelation].ChildTable.Clone().DefaultView : parentView[parentDataGrid.SelectedIndex].CreateChildView(DataRelation);

					// Set Data Source
					this.DataSource = childView;
				}

				// Bind Data
				base.DataBind();

			}
		}
	}
}
