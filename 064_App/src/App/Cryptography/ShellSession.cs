/*
 * Runs an interactive remote shell over a channel: Connect opens a "session" channel, optionally
 * requests a pseudo-terminal, then starts the shell, and SendLine writes commands ending in the
 * line terminator. Both hold SyncLock and, when a shell prompt string or prompt expression is
 * configured, loop on DoEvents until PromptReceived turns true. OnStdout sets that flag: it
 * collects output in responseBuffer, answers configured extra user and password prompts, and
 * otherwise tests for the shell prompt. Events go to the owner when it implements ShellEvents, and
 * GetSetting exposes the fields as named settings.
 */
using System;

namespace App.Cryptography {
	internal sealed class ShellSession : ChannelBase {
		private byte[] shellPrompt = ByteHelpers.Empty;
		private bool useTerminal = true;
		private string terminalType = "vt100";
		private byte[] extraUserPrompt = ByteHelpers.Empty;
		private byte[] extraUser = ByteHelpers.Empty;
		private byte[] extraPasswordPrompt = ByteHelpers.Empty;
		private byte[] extraPassword = ByteHelpers.Empty;
		private string shellPromptExpression = "";

		/// <summary>
		/// Collects stdout since the last command so prompt checks see text split across several
		/// OnStdout calls; SendLine clears it before each command.
		/// </summary>
		private ByteBuffer responseBuffer = new ByteBuffer();

		/// <summary>
		/// Set only when the owner implements ShellEvents; every On* handler skips forwarding while
		/// it is null.
		/// </summary>
		private ShellEvents events = null;

		public ShellSession(object owner, object context) : base(owner, context) {
			if (owner is ShellEvents) {
				events = (ShellEvents) owner;
			}
			this.ResetFields();
		}

		/// <summary>
		/// Called by both the constructor and Reset so they start from the same defaults: no
		/// prompts, a vt100 pseudo-terminal and an empty response buffer.
		/// </summary>
		private void ResetFields() {
			shellPrompt = ByteHelpers.Empty;
			this.useTerminal = true;
			terminalType = "vt100";
			extraUserPrompt = ByteHelpers.Empty;
			extraUser = ByteHelpers.Empty;
			extraPasswordPrompt = ByteHelpers.Empty;
			this.extraPassword = ByteHelpers.Empty;
			shellPromptExpression = "";
			this.responseBuffer = new ByteBuffer();
		}

		/// <summary>
		/// An owner that is not ShellEvents leaves any earlier events target in place.
		/// </summary>
		public override void Attach(object owner) {
			if (owner is ShellEvents) {
				events = (ShellEvents) owner;
			}
			base.Attach(owner);
		}

		public override void Detach() {
			events = null;
			base.Detach();
		}

		public override void Reset() {
			base.Reset();
			this.ResetFields();
		}

		/// <summary>
		/// Each known name is read when IsGet is true and written otherwise; writes fall through to
		/// return an empty string, and unknown names go to the base class.
		/// </summary>
		protected internal override string GetSetting(SettingReader setting) {
			if (setting.NameIs("ShellPrompt")) {
				if (setting.IsGet()) {
					return StringUtil.FromBytes(shellPrompt);
				}
				shellPrompt = StringUtil.ToBytes(setting.GetValue());
			}
			else if (setting.NameIs("ShellPromptExpression")) {
				if (setting.IsGet()) {
					return shellPromptExpression;
				}
				shellPromptExpression = setting.GetValue();
			}
			else if (setting.NameIs("UseTerminal")) {
				if (setting.IsGet()) {
					return this.useTerminal+"";
				}
				this.useTerminal = setting.GetBoolValue();
			}
			else if (setting.NameIs("TerminalType")) {
				if (setting.IsGet()) {
					return GetTerminalType();
				}
				this.SetTerminalType(setting.GetStringValue());
			}
			else if (setting.NameIs("ExtraUserPrompt")) {
				if (setting.IsGet()) {
					return StringUtil.FromBytes(extraUserPrompt);
				}
				extraUserPrompt = StringUtil.ToBytes(setting.GetValue());
			}
			else if (setting.NameIs("ExtraUser")) {
				if (setting.IsGet()) {
					return StringUtil.FromBytes(extraUser);
				}
				extraUser = StringUtil.ToBytes(setting.GetValue());
			}
			else if (setting.NameIs("ExtraPasswordPrompt")) {
				if (setting.IsGet()) {
					return StringUtil.FromBytes(extraPasswordPrompt);
				}
				extraPasswordPrompt = StringUtil.ToBytes(setting.GetValue());
			}
			else if (setting.NameIs("ExtraPassword")) {
				if (setting.IsGet()) {
					return StringUtil.FromBytes(extraPassword);
				}
				extraPassword = StringUtil.ToBytes(setting.GetValue());
			}
			else if (setting.NameIs("UpdateTerminalSize") && setting.IsGet()) {
				if (this.useTerminal) {
					this.SendWindowChange(Channel, TerminalWidth, TerminalHeight, TerminalPixels);
				}
			}
			else if (setting.NameIs("StripANSI")) {
				if (setting.IsGet()) {
					return (this.GetStripAnsi()) ? "True" : "False";
				}
				this.SetStripAnsi(setting.GetBoolValue());
			}
			else {
				return base.GetSetting(setting);
			}

			return "";
		}

		public string GetTerminalType() {
			return terminalType;
		}

		public void SetTerminalType(string value) {
			terminalType = value;
		}

		protected internal override void Connect() {
			lock (SyncLock) {
				try {
					base.Connect();

					Channel = this.CreateChannelAndOpen("session");

					if (this.useTerminal) {
						this.RequestPty(Channel, GetTerminalType(), TerminalWidth, TerminalHeight, TerminalPixels, StringUtil.FromBytes(TerminalModes));
					}
					this.RequestService(Channel, "shell", null);

					// With no prompt configured there is nothing to wait for, so Connect returns
					// right after the shell request.
					if ((shellPrompt.Length > 0 || (shellPromptExpression != null && shellPromptExpression.Length > 0))) while(!PromptReceived) DoEvents();
				}
				finally {
					this.EndOperation();
				}
			}
		}

		public override void SendLine(string line) {
			lock(SyncLock) {
				try {
					// A null or empty line sends nothing; the finally block still runs
					// EndOperation.
					if (line != null && line.Length > 0) {
						if (!this.IsPrepared()) {
							this.PrepareChannel(this.GetLocalIdentification(), this.GetActiveChannelCount());
						}

						// Clearing first keeps a prompt left in earlier output from ending the
						// wait for this command's reply.
						responseBuffer.Clear();
						this.BeginOperation();

						// Example: if the terminator is "\n", "ls" is sent as "ls\n" while "ls\n"
						// is sent unchanged.
						if (!line.EndsWith(this.GetLineTerminator())) {
							line += this.GetLineTerminator();
						}
						this.LastCommand = line;

						Channel.Send(StringUtil.ToBytes(this.LastCommand));
						if ((shellPrompt.Length > 0 || (shellPromptExpression != null && shellPromptExpression.Length > 0))) while(!PromptReceived) DoEvents();
					}
				}
				finally {
					this.EndOperation();
				}
			}
		}

		public override void OnConnected(int code, string description) {
			if (events != null) {
				events.FireConnected(code, description);
			}
		}

		public override void OnDisconnected(int code, string description) {
			if (events != null) {
				events.FireDisconnected(code, description);
			}
		}

		public override void OnError(int code, string description) {
			if (events != null) {
				events.FireError(code, description);
			}
		}

		public override void OnStderr(byte[] data) {
			if (events != null) {
				events.FireStderr(data);
			}
		}

		public override void OnStdout(byte[] data) {
			if (events != null) {
				events.FireStdout(data);
			}

			// The user prompt is tested before the password prompt and both before the shell
			// prompt, so a buffer ending in a login prompt is answered rather than counted as the
			// shell prompt.
			if (shellPrompt.Length > 0 || (shellPromptExpression != null && shellPromptExpression.Length > 0)) {
				this.responseBuffer.Append(data);
				if (EndsWithPrompt(this.responseBuffer.ToArray(), extraUserPrompt)) {
					this.SendBytes(this.AppendLineTerminator(this.extraUser));
				}
				else if (EndsWithPrompt(this.responseBuffer.ToArray(), extraPasswordPrompt)) {
					this.SendBytes(this.AppendLineTerminator(this.extraPassword));
				}
				else {
					PromptReceived = EndsWithPrompt(this.responseBuffer.ToArray(), shellPrompt) || MatchesExpression(this.responseBuffer.ToArray(), shellPromptExpression);
				}
				this.responseBuffer.Shrink(data);
			}
		}

		private byte[] AppendLineTerminator(byte[] value) {
			string text = StringUtil.FromBytes(value);
			if (!text.EndsWith(this.GetLineTerminator())) {
				text += this.GetLineTerminator();
			}
			return StringUtil.ToBytes(text);
		}

		/// <summary>
		/// An empty prompt never matches, which keeps unset extra prompts inactive. Example: data
		/// "login:  " and prompt "login:" fail the first test, trailing spaces drop the length from
		/// 8 to 6, and the trimmed copy matches.
		/// </summary>
		private bool EndsWithPrompt(byte[] data, byte[] prompt) {
			if (prompt.Length <= 0) return false;

			bool found = ByteBuffer.EndsWith(data, prompt);
			if (!found) {
				int length = data.Length;
				while(length > 0 && data[length-1] == 32) --length;
				// Retries only when spaces were removed and something remains.
				if (length > 0 && length < data.Length) {
					byte[] trimmed = new byte[length];
					ArrayUtil.Copy(data, 0, trimmed, 0, length);
					found = ByteBuffer.EndsWith(trimmed, prompt);
				}
			}

			return found;
		}

		private bool MatchesExpression(byte[] data, string expression) {
			if (expression != null && expression.Length > 0) {
				PatternMatcher matcher = new PatternMatcher(expression, 2);
				return matcher.IsMatch(StringUtil.FromBytes(data));
			}
			return false;
		}
	}
}
