/*
 * Strips terminal escape sequences out of a byte stream and returns only the plain bytes. Filter
 * copies runs of plain bytes to the result; on an ESC byte it switches into escape mode, where
 * bytes collect in escapeBuffer until IsSequenceEnd accepts a terminating byte. The escape state
 * and buffer are fields, so a sequence split across two Filter calls resumes on the next call.
 * IsSequenceEnd checks the buffer with IsSequence and HasParameters and hands a description to
 * log.
 */
using System;

namespace App.Cryptography {
	internal sealed class TerminalInputFilter {
		/// <summary>
		/// Holds the bytes after the ESC, not the ESC itself, so sequences are compared as "[2J"
		/// rather than ESC "[2J".
		/// </summary>
		private ByteBuffer escapeBuffer = new ByteBuffer();
		private bool inEscape = false;
		/// <summary>
		/// Index in the current data array where the next plain run begins. It is reset on every
		/// call because it only refers to one array.
		/// </summary>
		private int segmentStart=0;
		/// <summary>
		/// Set while inside a double-quoted section of a sequence, where only BEL can end it.
		/// </summary>
		private bool inQuotes = false;

		/// <summary>
		/// Window title sequences end only on BEL (0x07), whatever other bytes they contain.
		/// </summary>
		private static byte[] titlePrefix0 = new byte[]{(byte)']', (byte)'0', (byte)';'}; // ^]0;
		private static byte[] titlePrefix2 = new byte[]{(byte)']', (byte)'2', (byte)';'}; // ^]2;

		public TerminalInputFilter() {}

		/// <summary>
		/// Example: for "ab" ESC "[2Jcd", the ESC at index 2 flushes "ab". '[' and '2' hit the
		/// default case. 'J' completes "[2J", so segmentStart becomes 6, and the tail "cd" gives
		/// "abcd".
		/// </summary>
		public byte[] Filter(byte[] data) {
			ByteBuffer result = new ByteBuffer();

			segmentStart = 0;

			int index = 0;
			while(index < data.Length) {
				// Another ESC seen here is just buffered and does not restart the sequence.
				if (inEscape) { // we know this is an escape sequence
					escapeBuffer.Append(data[index]);
					if (IsSequenceEnd(data[index])) {
						segmentStart = index + 1;
						SetEscapeState(false);
					}
				} else { // not an escape sequence
					if (data[index] == 0x1b) {
						result.Append(data, segmentStart, index);
						SetEscapeState(true);
					}
				}
				index++;
			}

			// If the data ends mid-sequence, nothing after segmentStart is emitted, and the
			// partial sequence stays buffered for the next call.
			if (!inEscape) result.Append(data, segmentStart, data.Length);

			return result.ToArray();
		}

		private bool IsSequenceEnd(byte value) {
			string description;

			// Each quote toggles the flag, so an even number of quotes leaves quoted mode.
			if (value == '"') inQuotes = !inQuotes;
			if (inQuotes && value != 0x07) return false;

			// This check comes before the switch, so a title containing letters such as 'm' or 'H'
			// is not cut short.
			if (escapeBuffer.StartsWith(titlePrefix0) || escapeBuffer.StartsWith(titlePrefix2)) {
				return (value == 0x07);
			}

			description = "";

			// Chooses on the candidate final byte. Bytes reaching the default case return false
			// and keep the sequence open. Every matched case, apart from '7' and '8', ends the
			// sequence even when no description fits.
			switch(value) {
				#region vt100 commands

				#region Resets

				case (byte)'c' :
					if (IsSequence("c")) description = "Reset Device";
					else if (IsSequence("[c")) description = "Query Device Code";
					else if (HasParameters()) description = "Report Device Code";
					break;

				#endregion

				#region Device Status

				case (byte)'n':
					if (IsSequence("[5n")) description = "Query Device Status";
					if (IsSequence("[0n")) description = "Report Device OK";
					if (IsSequence("[3n")) description = "Report Device Failure";
					if (IsSequence("[6n")) description = "Query Cursor Position";
					break;

				case (byte)'R':
					if (HasParameters()) description = "Report Cursor Position";
					break;

				#endregion

				#region Mode control

				case (byte)'h':
					if (IsSequence("[7h")) description = "Enable Line Wrap";
					break;
				case (byte)'l':
					if (IsSequence("[7l")) description = "Disable Line Wrap";
					break;

				#endregion

				#region Font control

				case (byte)'(' :
					if (IsSequence("(")) description = "Font Set G0";
					break;
				case (byte)')':
					if (IsSequence(")")) description = "Font Set G1";
					break;

				#endregion

				#region Cursor movement

				case (byte)'H':
					if (IsSequence("H")) description = "Set Tab";
					else if (HasParameters()) description = "Cursor Home";
					break;
				case (byte)'A':
					if (HasParameters()) description = "Cursor Up";
					break;
				case (byte)'B':
					if (HasParameters()) description = "Cursor Down";
					break;
				case (byte)'C':
					if (HasParameters()) description = "Cursor Forward";
					break;
				case (byte)'D':
					if (IsSequence("D")) description = "Scroll Down";
					else if (HasParameters()) description = "Cursor Backward";
					break;
				case (byte)'f':
					if (HasParameters()) description = "Force Cursor Position";
					break;
				case (byte)'s':
					if (IsSequence("[s")) description = "Save Cursor";
					break;
				case (byte)'u':
					if (IsSequence("[u")) description = "Unsave Cursor";
					break;

				#endregion

				#region Cursor & Attributes

				// '7' can also be a parameter digit, as in "[7h", so only the exact ESC 7 ends the
				// sequence here.
				case (byte)'7':
					if (IsSequence("7")) description = "Save Cursor & Attrs";
					else return false;
					break;
				case (byte)'8':
					if (IsSequence("8")) description = "Restore Cursor & Attrs";
					else return false;
					break;

				#endregion

				#region Scrolling

				case (byte)'r':
					if (IsSequence("[r")) description = "Scroll Screen";
					else if (HasParameters()) description = "Scroll Screen";
					break;
				case (byte)'M':
					if (IsSequence("M")) description = "Scroll Up";
					break;

				#endregion

				#region Tabs

				case (byte)'g':
					if (IsSequence("[g")) description = "Clear Tab";
					else if(IsSequence("[3g")) description = "Clear All Tabs";
					break;

				#endregion

				#region Erasing text

				case (byte)'K':
					if (IsSequence("[K")) description = "Erase End of Line";
					else if(IsSequence("[1K")) description = "Erase Start of Line";
					else if(IsSequence("[2K")) description = "Erase Line";
					break;
				case (byte)'J':
					if (IsSequence("[J")) description = "Erase Down";
					else if(IsSequence("[1J")) description = "Erase Up";
					else if(IsSequence("[2J")) description = "Erase Screen";
					break;

				#endregion

				#region Printing

				case (byte)'i':
					if (IsSequence("[i")) description = "Print Screen";
					else if(IsSequence("[1i")) description = "Print Line";
					else if(IsSequence("[4i")) description = "Stop Print Log";
					else if(IsSequence("[5i")) description = "Start Print Log";
					break;

				#endregion

				#endregion

				#region ANSI commands

				#region Colours/Graphic modes

				// Ends the sequence with no description, so it is logged as unknown.
				case (byte)'p':
					break;

				case (byte)'m':
					if (HasParameters()) description = "Set Attribute Mode";
					break;

				#endregion

				#endregion

				default :
					return false;
			}

			// Got here, knows this is a character indicating the end of an escape sequence but
			//   there was no matching escape sequence.
			if (description.Length == 0) description = "Unknown Escape sequence '" + escapeBuffer.AsString() + "'";
			log(description);

			return true;
		}

		private bool HasParameters() {
			byte[] sequence = escapeBuffer.ToArray();
			// The buffer is never empty here, because the current byte is appended before
			// IsSequenceEnd runs. For example, "[12;5H" starts with '[' and counts as having
			// parameters.
			if (sequence[0] != (byte)'[') return false;

			string parameters = StringUtil.Decode(sequence, 1, sequence.Length - 1);
			string[] parts = StringUtil.Split(parameters, ";");
			if (parts.Length <= 0) return false;

			return true;
		}

		/// <summary>
		/// Discards every message, so descriptions have no effect on the output.
		/// </summary>
		private void log(string message) {
			return;
		}

		// Test Escape buffer against defined characters
		private bool IsSequence(string expected) {
			// The length check skips the byte comparison for most candidates.
			if (escapeBuffer.GetLength() != expected.Length) return false;

			byte[] actual = escapeBuffer.ToArray();
			byte[] wanted = StringUtil.Encode(expected);

			return StringUtil.AreEqual(actual, wanted);
		}

		/// <summary>
		/// Clears the buffer both on entering and on leaving a sequence, and drops any quote state,
		/// so each sequence starts fresh.
		/// </summary>
		private void SetEscapeState(bool escaping) {
			escapeBuffer.Clear();
			inEscape = escaping;
			inQuotes = false;
		}
	}
}
