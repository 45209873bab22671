/*
 * Works through a table of flagged records on a background task and passes each row's table,
 * column, record ID and current column value to the core fixer, limited to the column's CharLen.
 * Progress is shown on the form after each row. The run stops at the first failure or when the
 * user cancels, then the form closes.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Threading.Tasks;
using System.Windows.Forms;
using static ValvoVex.DB.DbSchema;

namespace CheckDatabase
{
	public partial class AutoFixDialog : Form
	{
		private DataTable m_issuestable = null;
		private bool m_cancelled = false;

		public AutoFixDialog(DataTable issuestable)
		{
			InitializeComponent();

			m_issuestable = issuestable;
			// The bar gets one increment per row reached, so its maximum is the row count.
			progressBar1.Maximum = m_issuestable.Rows.Count;

			// Run the fix on a thread
			this.Shown += delegate { Task.Factory.StartNew( RunFix ); };
		}

		protected void RunFix()
		{
			// The cancel flag is checked only before each row, so a record already being fixed
			// still finishes.
			for( int i = 0; i < m_issuestable.Rows.Count && !m_cancelled; i++ )
			{
				DataRow dr = m_issuestable.Rows[i];
				DbTable table = (DbTable)dr["Table"];
				DbTableColumn column = (DbTableColumn)dr["Column"];
				List<KeyValuePair<string, string>> record = (List<KeyValuePair<string, string>>)dr["Record"];
				string recordid = dr["RecordID"] as string;

				// Get the value of the failing column
				string columnvalue = record.Find( kvp => kvp.Key.Equals( column.Name ) ).Value;

				// RunFix runs off the UI thread, so label and bar changes go through
				// InvokeIfNeeded.
				InvokeIfNeeded( delegate {
					lblAutoFixProgress.Text = String.Format( "Updating record {0} of {1}...", i + 1, m_issuestable.Rows.Count );
					progressBar1.Increment( 1 );
				} );

				// run it
				bool fixwasok;
				try
				{
					fixwasok = CheckDatabaseCore.Instance.FixLongDatabaseRecord( table, column, recordid, columnvalue, column.CharLen );
				}
				catch( Exception )
				{
					fixwasok = false;
				}

				// A false result or any exception ends the loop here, leaving the remaining rows
				// unprocessed.
				if( !fixwasok )
				{
					MessageBox.Show( String.Format( "There was an error removing record {0} of {1}",
							i + 1,
							m_issuestable.Rows.Count ),
						"Error",
						MessageBoxButtons.OK,
						MessageBoxIcon.Error );

					break;
				}
			}

			// This is reached after completion, cancellation or a failure alike.
			InvokeIfNeeded( delegate {
				lblAutoFixProgress.Text = "Done";
				Close();
			} );
		}

		private void InvokeIfNeeded( Action action )
		{
			if( this.InvokeRequired )
			{
				this.Invoke( action );
			}
			else
			{
				action();
			}
		}

		private void btnAutoFixCancel_Click( object sender, EventArgs e )
		{
			m_cancelled = true;
			btnAutoFixCancel.Enabled = false;
		}
	}
}
