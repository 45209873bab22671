/*
 * Collects up to twelve positional arguments and twelve options, plus org ID, pass-change code and
 * language, and renders them either as XML elements or as a readable string. Values are stored as
 * strings through ToString when set, and each setter returns the same instance so calls can be
 * chained. Both renderers emit the same names in the same order (arg01–arg12, opt01–opt12, orgid,
 * pxc, language) and skip null or empty values.
 */
using System.Text;

namespace ValvoVex.DMZ.API
{
	internal class RequestParams
	{
		/// <summary>
		/// Backs None as one shared instance, so any setter called on it changes that object for
		/// every caller.
		/// </summary>
		private static RequestParams emptyparams;
		private const int arglimit = 12;
		private string[] args = new string[arglimit];
		/// <summary>
		/// Next slot used by setArg(object); it is 1-based and moves to one past the last slot
		/// written.
		/// </summary>
		private int curargnum = 1;
		private const int optlimit = 12;
		private string[] opts = new string[optlimit];
		private int curoptnum = 1;
		private string orgid;
		private string passchangecode;
		private string langcode;

		static RequestParams()
		{
			emptyparams = new RequestParams();
		}
		public static RequestParams None
		{
			get { return emptyparams; }
		}
		public RequestParams()
		{
		}
		public RequestParams(object arg01val)
		{
			setArg(arg01val);
		}
		public RequestParams(object arg01val, object arg02val)
		{
			setArg(arg01val);
			setArg(arg02val);
		}
		public RequestParams(object arg01val, object arg02val, object arg03val)
		{
			setArg(arg01val);
			setArg(arg02val);
			setArg(arg03val);
		}

		/// <summary>
		/// Numbers outside 1–12 are ignored without error, and val must be non-null because
		/// ToString is called on it. Example: setArg(5, x) then setArg(y) writes arg05 and then
		/// arg06, since curargnum becomes 6. Once slot 12 is written, curargnum is 13 and further
		/// setArg(object) calls do nothing.
		/// </summary>
		public RequestParams setArg(int num, object val)
		{
			if ((num >= 1) && (num <= arglimit))
			{
				args[num - 1] = val.ToString();
				curargnum = num + 1;
			}
			return this;
		}
		public RequestParams setArg(object val)
		{
			return setArg(curargnum, val);
		}

		/// <summary>
		/// Same slot rules as setArg, applied to the separate opts array and its own counter.
		/// </summary>
		public RequestParams setOpt(int num, object val)
		{
			if ((num >= 1) && (num <= optlimit))
			{
				opts[num - 1] = val.ToString();
				curoptnum = num + 1;
			}
			return this;
		}
		public RequestParams setOpt(object val)
		{
			return setOpt(curoptnum, val);
		}

		public RequestParams setPassChangeCode(string val)
		{
			passchangecode = val;
			return this;
		}
		public RequestParams setOrgID(string val)
		{
			orgid = val;
			return this;
		}
		public RequestParams setLangCode(string val)
		{
			langcode = val;
			return this;
		}

		public string ToXMLString()
		{
			StringBuilder sb = new StringBuilder();
			// PadLeft makes two-digit names: index 0 gives arg01 and index 11 gives arg12.
			for (int i = 0; i < arglimit; i++)
				addToOutput(sb, "arg" + (i + 1).ToString().PadLeft(2, '0'), args[i]);
			for (int i = 0; i < optlimit; i++)
				addToOutput(sb, "opt" + (i + 1).ToString().PadLeft(2, '0'), opts[i]);
			addToOutput(sb, "orgid", orgid);
			addToOutput(sb, "pxc", passchangecode);
			addToOutput(sb, "language", langcode);
			return sb.ToString();
		}

		private void addToOutput(StringBuilder output, string name, string value)
		{
			if (!string.IsNullOrEmpty(value))
				Utils.XML.appendXML(output, name, value);
		}

		/// <summary>
		/// Compares by value: every arg and opt slot and the three named fields must match by
		/// ordinal string comparison, and null matches only null, not an empty string.
		/// </summary>
		public override bool Equals(object obj)
		{
			if ((obj == null) || (this.GetType() != obj.GetType()))
			{
				return false;
			}

			RequestParams otherObj = (RequestParams)obj;
			for (int i = 0; i < args.Length; i++)
				if (otherObj.args[i] != this.args[i])
					return false;
			for (int i = 0; i < opts.Length; i++)
				if (otherObj.opts[i] != this.opts[i])
					return false;
			if ((otherObj.orgid != this.orgid) || (otherObj.passchangecode != this.passchangecode) || (otherObj.langcode != this.langcode))
				return false;
			return true;
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}

		public override string ToString()
		{
			StringBuilder sb = new StringBuilder();
			for (int i = 0; i < arglimit; i++)
				addToString(sb, "arg" + (i + 1).ToString().PadLeft(2, '0'), args[i]);
			for (int i = 0; i < optlimit; i++)
				addToString(sb, "opt" + (i + 1).ToString().PadLeft(2, '0'), opts[i]);
			addToString(sb, "orgid", orgid);
			addToString(sb, "pxc", passchangecode);
			addToString(sb, "language", langcode);
			return sb.ToString();
		}

		/// <summary>
		/// Formats each non-empty value as name='value' and passes it to DelimitAppend with a "; "
		/// separator.
		/// </summary>
		private void addToString(StringBuilder output, string name, string value)
		{
			if (!string.IsNullOrEmpty(value))
				Utils.Text.DelimitAppend(output, string.Format("{0}='{1}'", name, value), "; ");
		}
	}
}
