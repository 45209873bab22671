using System;
using System.Windows.Forms;

namespace CheckDatabase
{
	/// <summary>
	/// Shows one record whose value is longer than its column allows, with the value it will have
	/// once shortened. OK (Fix Record) asks the wizard to shorten it; Close leaves it as it is.
	/// </summary>
	public partial class SingleIssueDialog : Form
	{
		public SingleIssueDialog(string tablename, string columnname, string recordid, string data, int maxlen)
		{
			InitializeComponent();

			data = data ?? string.Empty;
			this.txtTable.Text = tablename;
			this.txtColumn.Text = columnname;
			this.txtRecordId.Text = recordid;
			this.txtLengths.Text = String.Format("{0} (allowed {1})", data.Length, maxlen);
			this.txtData.Text = data;
			this.txtFixedData.Text = data.Length > maxlen ? data.Substring(0, maxlen) : data;
		}
	}
}
