/*
 * Holds a text value paired with a boolean flag, with a getter and setter for each, and a Clone
 * that returns a new PromptEntry carrying the same two values.
 */
namespace App.Cryptography {
	internal sealed class PromptEntry {
		private string text = "";
		private bool flag = false;

		public PromptEntry() : base() {
		}

		public PromptEntry(string text, bool flag) {
			this.text = text;
			this.flag = flag;
		}

		public string GetText() {
			return text;
		}

		public void SetText(string value) {
			text = value;
		}

		public bool GetFlag() {
			return flag;
		}

		public void SetFlag(bool value) {
			flag = value;
		}

		public object Clone() {
			return new PromptEntry(text, flag);
		}
	}
}
