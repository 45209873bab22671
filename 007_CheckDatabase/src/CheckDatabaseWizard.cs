/*
 * Lists database values that the check reports as longer than their column's character limit, and
 * lets the user fix them one at a time or all at once, or export them as CSV. The constructor
 * builds issuestable, binds it to the grid and subscribes to the core's per-column and per-issue
 * events. Entering the Check page the first time calls DoCheck, which runs RunCheck on a
 * background task. Every event handler and RunCheck's finally block marshal their UI work through
 * InvokeIfNeeded. When the check finishes, wizard1.Next is called, and BeforeSwitchPages chooses
 * FoundIssues or NoIssues from the row count.
 */
using CristiPotlog.Controls;
using static ValvoVex.DB.DbSchema;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Forms;

namespace CheckDatabase
{
	public partial class CheckDatabaseWizard : Form
	{
		/// <summary>
		/// These values are compared with the wizard's page indices, so their order must match the
		/// page order: Welcome 0, Check 1, FoundIssues 2, NoIssues 3.
		/// </summary>
		enum CheckDatabaseWizardPages
		{
			Welcome,
			Check,
			FoundIssues,
			NoIssues
		}

		/// <summary>
		/// Written from the background task in RunCheck and read by ReturnCode.
		/// </summary>
		protected bool checkcompleted = false;
		/// <summary>
		/// The Check page starts a run only on its first visit; later runs start from DoCheck calls
		/// in the recheck, auto-fix and last-issue-fixed paths.
		/// </summary>
		protected bool firstrun = true;
		/// <summary>
		/// One row per reported issue; the object columns keep the schema objects and the full
		/// record for fixing, and the scalar columns are for display and export.
		/// </summary>
		protected DataTable issuestable;

		public CheckDatabaseWizard()
		{
			InitializeComponent();

			issuestable = new DataTable();
			issuestable.Columns.Add("Table", typeof(DbTable));
			issuestable.Columns.Add("TableName", typeof(string));
			issuestable.Columns.Add("Column", typeof(DbTableColumn));
			issuestable.Columns.Add("ColumnName", typeof(string));
			issuestable.Columns.Add("Record", typeof(List<KeyValuePair<string, string>>));
			issuestable.Columns.Add("RecordID", typeof(string));
			issuestable.Columns.Add("MaxLength", typeof(int));
			issuestable.Columns.Add("DataLength", typeof(int));

			// Without this the grid would generate a column for every table column, including the
			// object-typed ones.
			this.dataGridView1.AutoGenerateColumns = false;
			var bs = new BindingSource();
			bs.DataSource = this.issuestable;
			this.dataGridView1.DataSource = bs;

			var core = CheckDatabaseCore.Instance;

			// This assumes one TableColumnCheckEvent per schema column, so the bar fills as the
			// last column is checked.
			this.progressBar1.Maximum = core.GetSchemaColumnCount();
			// The core raises these events on the task running RunCheck, so UI changes go through
			// InvokeIfNeeded.
			core.TableColumnCheckEvent += (s, e) =>
			{
				this.InvokeIfNeeded(() =>
				{
					this.progressBar1.Increment(1);
					this.lblChecking.Text = $"Checking {e.Table.TableName}.{e.Column.Name}...";
				});
			};
			core.DataLengthExceedsLimitEvent += (s, e) =>
			{
				// find the record id
				var recordid = e.Record.Find((kvp) => kvp.Key.ToLower().Equals("id"));

				// The table has no primary key, so each LoadDataRow call adds a new row.
				this.InvokeIfNeeded(() => this.issuestable.LoadDataRow(new object[]
				{
					e.Table,
					e.Table.TableName,
					e.Column,
					e.Column.Name,
					e.Record,
					recordid.Value,
					e.Column.CharLen,
					e.Data.Length
				}, LoadOption.OverwriteChanges));
			};
		}

		public int ReturnCode
		{
			get
			{
				// A run that has not finished or has thrown returns 1; otherwise the result is the
				// issue count, for example 0 for a clean run or 4 for four issues.
				if(!this.checkcompleted)
				{
					return 1;
				}

				return this.issuestable.Rows.Count;
			}
		}

		/// <summary>
		/// Performs a (re)check of the database, then advances to the next screen
		/// </summary>
		void DoCheck()
		{
			// Increment accumulates, so the bar must be reset before each run.
			this.progressBar1.Value = this.progressBar1.Minimum; // reset progress bar
			// It is re-enabled in RunCheck's finally block.
			this.btnRecheck.Enabled = false;
			this.lblChecking.Text = "Connecting to database...";
			// DoCheck returns at once, and the UI thread stays free to process the marshalled
			// progress updates.
			Task.Factory.StartNew(this.RunCheck);
		}

		/// <summary>
		/// Internal method that actually runs the check
		/// </summary>
		void RunCheck()
		{
			// Both calls run on the UI thread because the table is bound to the grid; Clear drops
			// the previous run's issues.
			this.InvokeIfNeeded(() =>
			{
				this.issuestable.BeginLoadData();
				this.issuestable.Clear();
			});

			// This is reset first so a run that throws leaves ReturnCode at 1.
			this.checkcompleted = false;
			try
			{
				CheckDatabaseCore.Instance.CheckLongDatabaseRecords();
				// An empty txtErrors makes the NoIssues page show "No Issues Found" instead of the
				// error view.
				this.InvokeIfNeeded(() => this.txtErrors.Text = string.Empty);
				this.checkcompleted = true;
			}
			catch (Exception err)
			{
				MessageBox.Show($"Error checking database: {err.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
				// If no issue rows were added before the failure, the wizard lands on NoIssues,
				// and this text selects its error view.
				this.InvokeIfNeeded(() => this.txtErrors.Text = $"Error checking database: {err.Message}{Environment.NewLine}{Environment.NewLine}Stack trace:{Environment.NewLine}{err.StackTrace}");
			}
			finally
			{
				// This runs on success and on failure, so the wizard always leaves the Check page.
				this.InvokeIfNeeded(() =>
				{
					this.issuestable.EndLoadData();
					this.lblChecking.Text = "Check complete";
					this.btnRecheck.Enabled = true;
					this.wizard1.Next();
				});
			}
		}

		/// <summary>
		/// Helper method that invokes the specified action on the UI thread,
		/// if required, otherwise directly executes the action
		/// </summary>
		/// <param name="action"></param>
		void InvokeIfNeeded(Action action)
		{
			if(this.InvokeRequired)
			{
				// Invoke blocks until the UI thread has run the action, so its effects are in
				// place when the caller continues.
				this.Invoke(action);
				return;
			}

			action();
		}

		private void wizard1_BeforeSwitchPages(object sender, Wizard.BeforeSwitchPagesEventArgs e)
		{
			// if on the issues page, switch to appropriate page
			if(e.NewIndex == (int)CheckDatabaseWizardPages.FoundIssues)
			{
				// Example: Next from Check (1 to 2) with 0 rows goes to NoIssues (3), and Back
				// from NoIssues (3 to 2) skips to Check (1).
				if(e.OldIndex < e.NewIndex) // going forwards
				{
					// if no issues found, change new index to NoIssues
					if(this.issuestable.Rows.Count == 0)
					{
						e.NewIndex = (int)CheckDatabaseWizardPages.NoIssues;
					}
				}
				else // going back
				{
					e.NewIndex = (int)CheckDatabaseWizardPages.Check;
				}
			}
		}

		private void wizard1_AfterSwitchPages(object sender, Wizard.AfterSwitchPagesEventArgs e)
		{
			// disable all buttons except appropriate ones
			switch(e.NewIndex)
			{
				case (int)CheckDatabaseWizardPages.Welcome:
					break;
				case (int)CheckDatabaseWizardPages.Check: // perform check
					// Both buttons stay disabled while the check runs; RunCheck advances the page
					// itself.
					this.wizard1.BackEnabled = false;
					this.wizard1.NextEnabled = false;

					if (this.firstrun)
					{
						this.DoCheck();
						this.firstrun = false;
					}
					break;
				case (int)CheckDatabaseWizardPages.FoundIssues: // issues found, show issues datagrid and display summary
					this.wizard1.BackEnabled = true;
					this.wizard1.NextEnabled = false;
					this.updateIssuesCount();
					break;
				case (int)CheckDatabaseWizardPages.NoIssues: // no issues found, display command to exit and relaunch anyway
					this.wizard1.BackEnabled = true;

					// if we had an error, show a slightly different screen
					if(string.IsNullOrEmpty(this.txtErrors.Text))
					{
						this.pgFinal.Title = "No Issues Found";
						this.pgFinal.Description = "There were no issues found with your database.";
						this.txtErrors.Visible = this.lblErrors.Visible = false;
					}
					else
					{
						this.pgFinal.Title = "Error";
						this.pgFinal.Description = "An error occurred while checking your database. Please contact support " +
							"with the following error information for assistance.";
						this.txtErrors.Visible = this.lblErrors.Visible = true;
					}
					break;
			}
		}

		void updateIssuesCount()
		{
			this.InvokeIfNeeded(() =>
			{
				this.lblIssueCount.Text = $"Found {this.issuestable.Rows.Count} issue(s)";
			});
		}

		private void btnRecheck_Click(object sender, EventArgs e)
		{
			this.DoCheck();
		}

		private void btnAutoFix_Click(object sender, EventArgs e)
		{
			if(MessageBox.Show("This will truncate all the records in your database that exceed new maximum length restrictions. Once complete, the database will be rechecked.\r\n\r\n" +
				"NOTE: It is HIGHLY recommended you back up your ValvoVex Transfer application before performing this fix. While unlikely, damage to your " +
				"database records could occur that may affect the operation of the application.\r\n\r\n" +
				"Are you sure you want to continue?", "Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
			{
				// After the dialog closes, Back moves from FoundIssues to Check. Since firstrun is
				// now false, that page does not start a run, so DoCheck is called explicitly.
				var fix = new AutoFixDialog(this.issuestable);
				fix.ShowDialog(this);
				this.wizard1.Back();
				this.DoCheck();
			}
		}

		private void btnExport_Click(object sender, EventArgs e)
		{
			this.saveFileDialog1.Filter = "CSV files (*.csv)|*.csv";
			if (this.saveFileDialog1.ShowDialog() == DialogResult.OK)
			{
				// File.Create overwrites an existing file, and Encoding.UTF8.GetBytes writes no
				// byte-order mark.
				using (var fs = System.IO.File.Create(this.saveFileDialog1.FileName))
				{
					var content = this.createIssuesCsv();
					var data = System.Text.Encoding.UTF8.GetBytes(content);
					fs.Write(data, 0, data.Length);
				}
			}
		}

		/// <summary>
		/// Returns the value or the specified column in the specified
		/// record
		/// </summary>
		/// <param name="record"></param>
		/// <param name="columnName"></param>
		/// <returns></returns>
		string getRecordValue(List<KeyValuePair<string, string>> record, string columnName)
		{
			// The key match here is exact and case-sensitive, unlike the "id" lookup. It returns
			// null when no key matches.
			return record.Find((kvp) => kvp.Key.Equals(columnName)).Value;
		}

		/// <summary>
		/// Returns a string containing CSV of the issues list
		/// </summary>
		/// <returns></returns>
		string createIssuesCsv()
		{
			// columns that are valid from the table
			var columns = new List<string>(new string[] { "TableName", "ColumnName", "RecordID", "MaxLength", "DataLength" });
			// columns
			var dtcolumns = from DataColumn c in this.issuestable.Columns
							where columns.Contains(c.ColumnName)
							select c;

			var csv = new List<string>();
			// The header line is
			// "TableName","ColumnName","RecordID","MaxLength","DataLength","Data".
			csv.Add($"{string.Join(",", dtcolumns.Select((c) => $"\"{c.ColumnName}\""))},\"Data\"");

			foreach(DataRow row in this.issuestable.Rows)
			{
				var rowdata = new List<string>();
				foreach(var col in dtcolumns)
				{
					// Each value is wrapped in double quotes, with quotes inside it doubled.
					rowdata.Add($"\"{row[col].ToString().Replace("\"", "\"\"")}\"");
				}

				// add the data
				var dbcol = (DbTableColumn)row["Column"];
				var record = (List<KeyValuePair<string, string>>)row["Record"];
				// A missing value gives an empty quoted field. A value such as a"b is written as
				// "a""b".
				rowdata.Add($"\"{getRecordValue(record, dbcol.Name)?.Replace("\"", "\"\"")}\"");

				csv.Add(string.Join(",", rowdata.ToArray()));
			}

			// Rows are separated by newlines, with no trailing newline after the last row.
			return string.Join(Environment.NewLine, csv);
		}

		private void dataGridView1_CellContentClick(object sender, DataGridViewCellEventArgs e)
		{
			// A RowIndex of -1 means the header row was clicked.
			if(sender == this.dataGridView1 && this.dataGridView1.Columns[e.ColumnIndex] is DataGridViewButtonColumn)
			{
				if(e.RowIndex >= 0) // make sure this truly is an issue
				{
					// Through the BindingSource the bound item is a DataRowView; its DataRow is
					// needed so the row can be removed.
					var row = ((DataRowView)this.dataGridView1.Rows[e.RowIndex].DataBoundItem).Row;
					var tbl = (DbTable)row["Table"];
					var col = (DbTableColumn)row["Column"];
					var maxlen = (int)row["MaxLength"];
					var recordid = row["RecordID"] as string;
					var record = (List<KeyValuePair<string, string>>)row["Record"];
					var data = this.getRecordValue(record, col.Name);
					var dialog = new SingleIssueDialog(tbl.TableName, col.Name, recordid, data, maxlen);
					if(dialog.ShowDialog(this) == DialogResult.OK)
					{
						// On success the row is removed without a recheck; the recheck offered
						// afterwards uses the same Back-then-DoCheck order as auto-fix.
						if(CheckDatabaseCore.Instance.FixLongDatabaseRecord(tbl, col, recordid, data, col.CharLen))
						{
							this.issuestable.Rows.Remove(row);
							this.updateIssuesCount();

							// if there are no more records left, ask the user if they'd like to recheck
							if(this.issuestable.Rows.Count == 0)
							{
								if(MessageBox.Show("There are no more issues listed. Would you like to recheck the database?",
									"Confirm", MessageBoxButtons.YesNo, MessageBoxIcon.Question) == DialogResult.Yes)
								{
									this.wizard1.Back();
									this.DoCheck();
								}
							}
						}
						else
						{
							// The message gives a 1-based grid position; for example, the third of
							// five rows shows "record 3 of 5".
							MessageBox.Show($"There was an error updating record {e.RowIndex + 1} of {this.issuestable.Rows.Count}",
								"Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
						}
					}
				}
			}
		}
	}
}
