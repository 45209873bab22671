/*
 * Pairs a text string with a TransferSession and a sortIndex; GetText returns an empty string for
 * a null text, and Clone builds a new instance from text and command only.
 */
using System;
using System.Net.NetworkInformation;

namespace App.Cryptography{
	internal sealed class CommandSnapshot : CloneableBase {

		// Constructor
		public CommandSnapshot(string text, TransferSession command){
			this.text = text;
			this.command = command;
		}

		public string text = "";
		public TransferSession command = null;
		public string GetText() { return (text != null ? text : ""); }

		// Returns a copy of this object
		public override Object Clone() {
			CommandSnapshot copy = new CommandSnapshot(text, command);
			return copy;
		}
		public int sortIndex = 0;
	}
}
