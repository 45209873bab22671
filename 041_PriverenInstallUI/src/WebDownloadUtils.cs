using System;
using System.Text;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Net;
using System.Runtime.InteropServices;				// For DllImport

namespace Priveren.InstallUI
{
	public class WebDownloadUtils : Priveren.InstallUI.DlgDownloadAndInstallConsts
	{
		#region Private methods to process batch download info -----
		
		// Defines naming constants.
		private const string FILE_DOWNLOAD_INFO_ID = "ID";
		private const string FILE_DOWNLOAD_INFO_URL = "DownloadURL";
		private const string FILE_DOWNLOAD_INFO_TARGET_FILE = "TargetFile";
		private const string FILE_DOWNLOAD_INFO_TIMEOUT = "Timeout";
		private const string FILE_DOWNLOAD_INFO_CANCEL_FILE = "CancelNotifyFile";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_WINDOW = "ProgressWindow";
		private const string FILE_DOWNLOAD_INFO_BEGIN_MSG = "DownloadBeginMsg";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG = "DownloadProgressMsg";
		private const string FILE_DOWNLOAD_INFO_END_MSG = "DownloadEndMsg";
		private const string FILE_DOWNLOAD_INFO_POST_MSG = "PostDownloadMsg";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_ID = "ProgressMsgID";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_PERCENT = "MsgTokenPercent";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_DETAIL = "MsgTokenDetails";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_RESULT = "MsgTokenResult";
		private const string FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_RESULT_CAPTION = "MsgTokenResultCaption";
		private const string FILE_DOWNLOAD_INFO_TEXT_CANCELLED = "DownloadTextCancelled";
		private const string FILE_DOWNLOAD_INFO_TEXT_SUCCESS = "DownloadTextSuccess";
		private const string FILE_DOWNLOAD_INFO_TEXT_FAILED = "DownloadTextFailed";
		private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_MSG1 = "DownloadTextProgress1";
		private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_MSG2 = "DownloadTextProgress2";
		private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_CANCELLING = "DownloadTextCancelling";
		private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_STARTING = "DownloadTextStarting";
		private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_CANCELLED = "DownloadTextCancelled";
		private const string FILE_DOWNLOAD_INFO_TEXT_PROGRESS_GETSIZE = "DownloadTextGetSize";
		private const string FILE_DOWNLOAD_STATUS_QUEUED = "Queued";
		private const string FILE_DOWNLOAD_STATUS_IN_PROGRESS = "InProgress";
		private const string FILE_DOWNLOAD_STATUS_CANCELLED = "Cancelled";
		private const string FILE_DOWNLOAD_STATUS_SUCCESS = "Downloaded";
		private const string FILE_DOWNLOAD_STATUS_FAILED = "Failed";
		private const string FILE_DOWNLOAD_RESULT_CAPTION_CANCELLED = "Cancelled";
		private const string FILE_DOWNLOAD_RESULT_CAPTION_SUCCESS = "Downloaded";
		private const string FILE_DOWNLOAD_RESULT_CAPTION_FAILED = "Download failed";

		// Defines a structure to store a file-download for the batch download mode.
		private struct structFileDownloadInfo 
		{
            public string strID;
            public string strURL;
            public string strTargetFile;
            public long lTimeout;
            public string strCancelNotifyFile;
            public long lProgressWindow;
            public string strDownloadBeginMsg;
            public string strDownloadProgressMsg;
            public string strDownloadEndMsg;
            public string strPostDownloadMsg;
            public int iProgressMsgID;
            public string strMsgTokenPercent;
            public string strMsgTokenDetails;
            public string strMsgTokenResult;
            public string strMsgTokenResultCaption;
			public string strStatusFile;

        }// structFileDownloadInfo

		// Declares the import method for the SendMessage API.
		//   Since native API structs do not include String, must import method with
		//   the IntPtr, and interact with structs through Marshal method.

		[DllImport("user32.dll", SetLastError=true)]
		private static extern int SendMessage(IntPtr hwnd, int wMsg, IntPtr wParam, IntPtr lParam);

		// Fixes InstallShield strings with embedded zeroes, eg. abc0e0a00fg converts to abc, and 0ac1def23 converts to null
		private static string Helper_FixInstallShieldString(string strInstallShieldString)
		{
			if (strInstallShieldString == null)
				return "";
			if (string.IsNullOrEmpty(strInstallShieldString))
				return "";
			if (strInstallShieldString[0] == 0)
				return "";
			StringBuilder sbConvertedString = new StringBuilder();
			string strEnum = strInstallShieldString;
			foreach (char cChar in strEnum)
			{
				if (cChar == 0)
					break;
				sbConvertedString.AppendFormat("{0}", cChar);
			}
			return sbConvertedString.ToString();
		}

		// Converts a string to Int32.
		private int Helper_StringToInt32(string strStringToConvert)
		{
			int iInt32 = 0;
			try
			{
				iInt32 = Convert.ToInt32(strStringToConvert);
			}
			catch
			{
				iInt32 = 0;
			}
			return iInt32;
		}

		// Deletes a file (with error reporting).
		//   Note: Does not throw an exception in the event of an
		//   error (returns error status and details instead).
		private static bool Helper_DeleteFile(string strFile, ref string svError)
		{
			bool bStatus = true;
			try
			{
				System.IO.File.Delete(strFile);
			}
			catch (Exception e)
			{
				svError = e.ToString();
				bStatus = false;
			}
			return bStatus;
		}

		// Generates a text output based on an exception
		private string Helper_GetExceptionDetails(Exception eException, string strPropertyNamePrepend)
		{
			// Initializes result variables.
			if (eException == null) return "Null Exception - details not evailable.";

			// Initializes local operational variables.
			string strXMLPropertyNamePrepend = "";
			if (! string.IsNullOrEmpty(strPropertyNamePrepend))
				strXMLPropertyNamePrepend = strPropertyNamePrepend;

			// Collects information from the exception object into a string.
			StringBuilder sbDetails = new StringBuilder();
			try 
			{
				// Captures the main exception properties.
				sbDetails.AppendFormat(strXMLPropertyNamePrepend + "Source={0}\r\n", (eException.Source == null) ? "<null>" : eException.Source);
				sbDetails.AppendFormat(strXMLPropertyNamePrepend + "Message={0}\r\n", (eException.Message == null) ? "<null>" : eException.Message);
				sbDetails.AppendFormat(strXMLPropertyNamePrepend + "BaseException={0}\r\n", (eException.GetBaseException() == null) ? "<null>" : eException.GetBaseException().ToString());
				sbDetails.AppendFormat(strXMLPropertyNamePrepend + "InnerException={0}\r\n", (eException.InnerException == null) ? "<null>" : eException.InnerException.ToString());
				if (eException.Data == null)
				{
					sbDetails.Append(strXMLPropertyNamePrepend + "DataCount=<null>\r\n");
				}
				else
				{
					// Returns any additional data from the data collection.
					sbDetails.AppendFormat(strXMLPropertyNamePrepend + "DataCount={0}\r\n", eException.Data.Count);
					if (eException.Data.Count > 0)
					{
						try
						{
							IDictionaryEnumerator dictEnum = eException.Data.GetEnumerator();
							if (dictEnum != null)
							{
								while (dictEnum.MoveNext())
								{
									sbDetails.AppendFormat(strXMLPropertyNamePrepend + "Data_{0}={1}\r\n", dictEnum.Entry.Key.ToString(), (dictEnum.Entry.Value == null) ? "<null>" : dictEnum.Entry.Value.ToString());
								}
							}
						}
						catch
						{
							sbDetails.Append("\r\nException occurred while enumerating key=value data.\r\n");
						}
					}
				}
			}
			catch (Exception e)
			{
				// Error
				return sbDetails.ToString() + "\r\nException occurred while getting Exception details: " + e.ToString() + "\r\n";
			}

			// Completes the operation successfully.
			return sbDetails.ToString();

		}// Helper_GetExceptionDetails

		// Generates a text output based on a web exception
		private string Helper_GetWebExceptionDetails(WebException weException)
		{
			// Initializes result variables.
			if (weException == null) return "Null WebException - details not evailable.";

			// Collects information from the exception object into a string.
			StringBuilder sbDetails = new StringBuilder();
			try 
			{
				// Captures the main exception properties.
				sbDetails.AppendFormat("Source={0}\r\n", (weException.Source == null) ? "<null>" : weException.Source);
				sbDetails.AppendFormat("Status={0}\r\n", weException.Status.ToString());
				sbDetails.AppendFormat("Message={0}\r\n", (weException.Message == null) ? "<null>" : weException.Message);
				sbDetails.AppendFormat("RemoteHostResponse={0}\r\n", (weException.Response == null) ? "<null>" : weException.Response.ToString());
				if (weException.Data == null)
				{
					sbDetails.Append("DataCount=<null>\r\n");
				}
				else
				{
					// Returns any additional data from the data collection.
					sbDetails.AppendFormat("DataCount={0}\r\n", weException.Data.Count);
					if (weException.Data.Count > 0)
					{
						try
						{
							IDictionaryEnumerator dictEnum = weException.Data.GetEnumerator();
							if (dictEnum != null)
							{
								while (dictEnum.MoveNext())
								{
									sbDetails.AppendFormat("Data_{0}={1}\r\n", dictEnum.Entry.Key.ToString(), (dictEnum.Entry.Value == null) ? "<null>" : dictEnum.Entry.Value.ToString());
								}
							}
						}
						catch
						{
							sbDetails.Append("\r\nException occurred while enumerating key=value data.\r\n");
						}
					}
				}
				sbDetails.AppendFormat("BaseException={0}\r\n", (weException.GetBaseException() == null) ? "<null>" : weException.GetBaseException().ToString());
				if (weException.GetBaseException() != null)
				{
					sbDetails.Append(Helper_GetExceptionDetails(weException.GetBaseException(), "BaseException_"));
				}
				sbDetails.AppendFormat("InnerException={0}\r\n", (weException.InnerException == null) ? "<null>" : weException.InnerException.ToString());
				if (weException.InnerException != null)
				{
					sbDetails.Append(Helper_GetExceptionDetails(weException.InnerException, "InnerException_"));
				}
			}
			catch (Exception e)
			{
				// Error
				return sbDetails.ToString() + "\r\nException occurred while getting WebException details: " + e.ToString() + "\r\n";
			}

			// Completes the operation successfully.
			return sbDetails.ToString();

		}// Helper_GetWebExceptionDetails

		// Sends a WM_COPYDATA message to a window
		private static bool Helper_SendCopyDataMsgToWindow(IntPtr intptrWindow, int iMsgID, 
			string strMsg, string strToken1, string strReplace1, string strToken2, string strReplace2)
		{
			// Validates input
			if (intptrWindow == IntPtr.Zero) return false;
			if (string.IsNullOrEmpty(strMsg)) return false;

			IntPtr ptrCopyData = IntPtr.Zero;

			try
			{
				// Processes the message.
				string strMessage = strMsg;
				if (!string.IsNullOrEmpty(strToken1) && strReplace1 != null)
				{
					strMessage = strMessage.Replace(strToken1, strReplace1);
				}
				if (!string.IsNullOrEmpty(strToken2) && strReplace2 != null)
				{
					strMessage = strMessage.Replace(strToken2, strReplace2);
				}

				// Prepares the copy-data structure.
				CopyDataStruct copyData;
				copyData.dwData = (IntPtr) iMsgID;
				copyData.cbData = (strMessage.Length * 2) + 2;				// +2 represents the two bytes for ending zeroes, which must be instantiated by the receiving process
				copyData.lpData = Marshal.StringToHGlobalUni(strMessage);	// Doesn't include 2 byte zeroes - sending module will generate the 2 terminating zeroes
				ptrCopyData = Marshal.AllocHGlobal(Marshal.SizeOf(copyData));
				Marshal.StructureToPtr(copyData, ptrCopyData, true);

				// Sends the WM_COPYDATA message.
				SendMessage(intptrWindow, WM_COPYDATA, IntPtr.Zero, ptrCopyData);
				Marshal.FreeHGlobal(copyData.lpData);

				// Frees pointer to unmanaged memory - HGlobal used in AllocHGlobal.
				// Warning: Do not free this prior to sending the message - the called process might still being
				// queued by window messages/events, and might take some time to process the received structure.
				Marshal.FreeHGlobal(ptrCopyData);

				// Done.
			}
			catch
			{
				if (ptrCopyData != IntPtr.Zero)
				{
					// Frees pointer to unmanaged memory - HGlobal used in AllocHGlobal.
					// Warning: Do not free this prior to sending the message - the called process might still being
					// queued by window messages/events, and might take some time to process the received structure.
					Marshal.FreeHGlobal(ptrCopyData);
				}
				return false;
			}

			// Done.
			return true;

		}// Helper_SendCopyDataMsgToWindow

		// Parses the file download info string into a collection of structures, each defining a download.
		private List<structFileDownloadInfo> ParseBatchFileDownloadInfo(string strBatchFileDownloadInfo, ref string strError)
		{
			string strLineKey = "";
			string strLineValue = "";
			int iPosEqual = 0;
			int iFileSectionCounter = 0;
			List<structFileDownloadInfo> listFilesToDownload = new List<structFileDownloadInfo>();
			structFileDownloadInfo infoCurrentFile;

			// Verifies parameters
			if (string.IsNullOrEmpty(strBatchFileDownloadInfo)) 
			{
				strError = "Download info is missing.";
				return null;
			}

			try
			{
				// Reads lines from batch file info.
				char[] chTrim = {'\r', '\n'};
				string[] strLines = strBatchFileDownloadInfo.Split(chTrim, StringSplitOptions.RemoveEmptyEntries);
				iFileSectionCounter = 0;
				infoCurrentFile.strID = "";
				infoCurrentFile.strURL = "";
				infoCurrentFile.strTargetFile = "";
				infoCurrentFile.lTimeout = -1;
				infoCurrentFile.strCancelNotifyFile = "";
				infoCurrentFile.lProgressWindow = -1;
				infoCurrentFile.strDownloadBeginMsg = "";
				infoCurrentFile.strDownloadProgressMsg = "";
				infoCurrentFile.strDownloadEndMsg = "";
				infoCurrentFile.strPostDownloadMsg = "";
				infoCurrentFile.iProgressMsgID = -1;
				infoCurrentFile.strMsgTokenPercent = "";
				infoCurrentFile.strMsgTokenDetails = "";
				infoCurrentFile.strMsgTokenResult = "";
				infoCurrentFile.strMsgTokenResultCaption = "";
				infoCurrentFile.strStatusFile = "";
				foreach(string strLine in strLines)
				{
					strLineKey = "";
					strLineValue = "";
					if (strLine.StartsWith("[General]"))
					{
						// Process Ignore section
					}
					else if (strLine.StartsWith("["))
					{
						// Process file section
						iFileSectionCounter++;

						if ((string.IsNullOrEmpty(infoCurrentFile.strID)) || 
							(string.IsNullOrEmpty(infoCurrentFile.strURL)) || 
							(string.IsNullOrEmpty(infoCurrentFile.strTargetFile)))
						{
							// Skip file download info. Could not collect required info for it.
							continue;
						}

						// Collect file info.
						listFilesToDownload.Add(infoCurrentFile);

						// Reinit file info.
						infoCurrentFile.strID = "";
						infoCurrentFile.strURL = "";
						infoCurrentFile.strTargetFile = "";
						infoCurrentFile.lTimeout = -1;
						infoCurrentFile.strCancelNotifyFile = "";
						infoCurrentFile.lProgressWindow = -1;
						infoCurrentFile.strDownloadBeginMsg = "";
						infoCurrentFile.strDownloadProgressMsg = "";
						infoCurrentFile.strDownloadEndMsg = "";
						infoCurrentFile.strPostDownloadMsg = "";
						infoCurrentFile.iProgressMsgID = -1;
						infoCurrentFile.strMsgTokenPercent = "";
						infoCurrentFile.strMsgTokenDetails = "";
						infoCurrentFile.strMsgTokenResult = "";
						infoCurrentFile.strMsgTokenResultCaption = "";
						infoCurrentFile.strStatusFile = "";
					}
					else
					{
						// Registers entry.
						iPosEqual = strLine.IndexOf("=");
						if (iPosEqual < 0)
						{
							strLineKey = strLine;
							strLineValue = "";
						}
						else if (iPosEqual != 0)
						{
							strLineKey = strLine.Substring(0, iPosEqual);
							if (strLine.Length > iPosEqual + 1)
							{
								strLineValue = strLine.Substring(iPosEqual + 1);
							}
						}

						// Process known items.
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_ID, true) == 0)
						{
							infoCurrentFile.strID = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_URL, true) == 0)
						{
							infoCurrentFile.strURL = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TARGET_FILE, true) == 0)
						{
							infoCurrentFile.strTargetFile = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TIMEOUT, true) == 0)
						{
							infoCurrentFile.lTimeout = Helper_StringToInt32(strLineValue);
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_CANCEL_FILE, true) == 0)
						{
							infoCurrentFile.strCancelNotifyFile = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_WINDOW, true) == 0)
						{
							infoCurrentFile.lProgressWindow = Helper_StringToInt32(strLineValue);
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_BEGIN_MSG, true) == 0)
						{
							infoCurrentFile.strDownloadBeginMsg = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_MSG, true) == 0)
						{
							infoCurrentFile.strDownloadProgressMsg = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_END_MSG, true) == 0)
						{
							infoCurrentFile.strDownloadEndMsg = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_POST_MSG, true) == 0)
						{
							infoCurrentFile.strPostDownloadMsg = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_MSG_ID, true) == 0)
						{
							infoCurrentFile.iProgressMsgID = Helper_StringToInt32(strLineValue);
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_PERCENT, true) == 0)
						{
							infoCurrentFile.strMsgTokenPercent = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_DETAIL, true) == 0)
						{
							infoCurrentFile.strMsgTokenDetails = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_RESULT, true) == 0)
						{
							infoCurrentFile.strMsgTokenResult = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_PROGRESS_MSG_TOKEN_RESULT_CAPTION, true) == 0)
						{
							infoCurrentFile.strMsgTokenResultCaption = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_CANCELLED, true) == 0)
						{
							strDownloadCaption_Cancelled = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_SUCCESS, true) == 0)
						{
							strDownloadCaption_Success = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_FAILED, true) == 0)
						{
							strDownloadCaption_Failed = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_PROGRESS_MSG1, true) == 0)
						{
							strDownloadProgress_Msg1 = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_PROGRESS_MSG2, true) == 0)
						{
							strDownloadProgress_Msg2 = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_PROGRESS_CANCELLING, true) == 0)
						{
							strDownloadProgress_Cancelling = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_PROGRESS_STARTING, true) == 0)
						{
							strDownloadProgress_Starting = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_PROGRESS_CANCELLED, true) == 0)
						{
							strDownloadProgress_Cancelled = strLineValue;
						}
						if (string.Compare(strLineKey, FILE_DOWNLOAD_INFO_TEXT_PROGRESS_GETSIZE, true) == 0)
						{
							strDownloadProgress_GetSize = strLineValue;
						}
						
					}
				}

				// Process final item
				if ((! string.IsNullOrEmpty(infoCurrentFile.strID)) && 
					(! string.IsNullOrEmpty(infoCurrentFile.strURL)) && 
					(! string.IsNullOrEmpty(infoCurrentFile.strTargetFile)))
				{
					// Collect file info.
					listFilesToDownload.Add(infoCurrentFile);
				}

			}
			catch (Exception ex)
			{
				// Error
				strError = "Exception occurred while reading file download info:\r\n" + ex.ToString() + "\r\n";
				return null;
			}

			// Done
			strError = "Found " + iFileSectionCounter + " section(s). Accepted " + listFilesToDownload.Count + " section(s).";
			return listFilesToDownload;

		}// ParseBatchFileDownloadInfo

		// Creates a batch file-download status file.
		private static bool CreateBatchDownloadStatusFile(string strFile, List<structFileDownloadInfo> listFilesInfo, ref string svRetErrMsg)
		{
			System.IO.TextWriter swStream = null;

			// Validates parameters
			if (string.IsNullOrEmpty(strFile))
			{
				svRetErrMsg = "Status file is not specified.";
				return false;
			}
			if (listFilesInfo == null)
			{
				svRetErrMsg = "Download info is null.";
				return false;
			}
			if (listFilesInfo.Count == 0)
			{
				svRetErrMsg = "Download info is missing.";
				return false;
			}

			// Deletes existing status file (make sure we have clean info for processing).
			string strError = "";
			if (System.IO.File.Exists(strFile))
			{
				if (! Helper_DeleteFile(strFile, ref strError))
				{
					svRetErrMsg = "Could not delete existing file: " + strError;
					return false;
				}
			}

			// Composes contents of the status file.
			StringBuilder sbContents = new StringBuilder();
			foreach (structFileDownloadInfo infoFile in listFilesInfo)
			{
				if (! string.IsNullOrEmpty(infoFile.strID))
				{
					sbContents.AppendFormat("{0}={1}\r\n", infoFile.strID, FILE_DOWNLOAD_STATUS_QUEUED);
				}
			}

			// Creates file.
			try
			{
				swStream = new StreamWriter(strFile);
			}
			catch (Exception ex)
			{
				svRetErrMsg = "Could not create status file: " + ex.ToString();
				return false;
			}

			// Writes data in the file.
			try
			{
				swStream.Write(sbContents.ToString());
			}
			catch (Exception ex)
			{
				svRetErrMsg = "Could not write to status file: " + ex.ToString();
				swStream.Close();
                Helper_DeleteFile(strFile, ref strError);
                return false;
			}

			// Closes writer.
			swStream.Close();

			// Done.
			svRetErrMsg = "Status file successfully created.";
			return true;

		}// CreateBatchDownloadStatusFile

		// Updates a file-download in a batch download status file
		private static bool UpdateBatchDownloadStatusFile(string strFile, string strDownloadID, string strStatus, ref string strErrorMsg)
		{
			// Validates parameters
			if (string.IsNullOrEmpty(strFile))
			{
				strErrorMsg = "Status file is not specified.";
				return false;
			}
			if (! System.IO.File.Exists(strFile))
			{
				strErrorMsg = "Status file '" + strFile + "' was not found.";
				return false;
			}
			if (string.IsNullOrEmpty(strDownloadID))
			{
				strErrorMsg = "Download ID is not specified.";
				return false;
			}
			if (string.IsNullOrEmpty(strStatus))
			{
				strStatus = "Unknown";
			}

			// Reads contents of status file.
			string strContents = "";
			if (Helper_ReadBatchDownloadStatusFile(strFile, ref strContents, ref strErrorMsg) != 0)
			{
				return false;
			}

			// Reads lines from contents.
			char[] chTrim = {'\r', '\n'};
			string[] strLines = strContents.Split(chTrim, StringSplitOptions.RemoveEmptyEntries);
			string strNewContents = "";
			string strLine = "";
			bool bFoundID = false;
			foreach(string strCurrentLine in strLines)
			{
				if (strCurrentLine.StartsWith(strDownloadID + "="))
				{
					strLine = strDownloadID + "=" + strStatus;
					bFoundID = true;
				}
				else
				{
					strLine = strCurrentLine;
				}
				strNewContents = strNewContents + strLine + "\r\n";
			}

			// Checks if we have updated the ID indeed.
			if (! bFoundID)
			{
				strErrorMsg = "Download ID '" + strDownloadID + "' was not found.";
				return false;
			}

			// Writes new contents to status file.
			int milliSecondsTimeout = 5000;
			int milliSecondsBetweenRetries = 100;
			System.IO.TextWriter swStream = null;
			while (milliSecondsTimeout > 0)
			{
				// Creates writer.
				try
				{
					swStream = new StreamWriter(new FileStream(strFile, FileMode.Truncate, FileAccess.Write, FileShare.None));	// Gets an exclusive lock on the file.
					break;
				}
				catch (Exception e)
				{
					strErrorMsg = e.ToString();
				}

				// Error - retry.
				System.Threading.Thread.Sleep(milliSecondsBetweenRetries);
				milliSecondsTimeout = milliSecondsTimeout - milliSecondsBetweenRetries;
			}
			if (milliSecondsTimeout <= 0)
			{
				strErrorMsg = "Write error - waiting for status file to get unlocked timed out. Last error: " + strErrorMsg;
				return false;
			}
			try
			{
				swStream.Write(strNewContents);
			}
			catch (Exception ex)
			{
				strErrorMsg = "Could not update the status file: " + ex.ToString();
				return false;
			}
			finally
			{
				// Closes writer.
				swStream.Close();		// Releases file lock.
			}

			// Done.
			return true;

		}// UpdateBatchDownloadStatusFile

		// Helper subroutine for reading a file from the batch downloader status file
		private static int Helper_ReadBatchDownloadStatusFile(string strFile, ref string strContents, ref string strErrorMsg)
		{
			int iStatus = 0;
			int milliSecondsTimeout = 5000;
			int milliSecondsBetweenRetries = 100;
			System.IO.TextReader trStream = null;

			// Validates parameters
			if (string.IsNullOrEmpty(strFile))
			{
				strErrorMsg = "Status file is not specified.";
				return 1;
			}
			if (! System.IO.File.Exists(strFile))
			{
				strErrorMsg = "Status file '" + strFile + "' was not found.";
				return 2;
			}

			// Reads the file.
			while (milliSecondsTimeout > 0)
			{
				try
				{
					trStream = new StreamReader(new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.None));	// Gets an exclusive lock on the file.
					trStream.Peek();	// Make sure the file could actually be accessed.
					break;
				}
				catch (Exception e)
				{
					strErrorMsg = e.ToString();
				}

				// Error - retry.
				System.Threading.Thread.Sleep(milliSecondsBetweenRetries);
				milliSecondsTimeout = milliSecondsTimeout - milliSecondsBetweenRetries;
			}
			if (milliSecondsTimeout <= 0)
			{
				strErrorMsg = "Read error - waiting for status file to get unlocked timed out. Last error: " + strErrorMsg;
				return 3;
			}
			iStatus = 0;
			try
			{
				strContents = trStream.ReadToEnd();
			}
			catch (Exception ex)
			{
				strErrorMsg = "Could not read the status file: " + ex.ToString();
				iStatus = 4;
			}
			finally
			{
				// Closes stream.
				if (trStream != null)
				{
					trStream.Close();
				}
			}

			return iStatus;

		}// Helper_ReadBatchDownloadStatusFile

		// Reads the batch download status file.
		public int ReadBatchDownloadStatusFile(string strFile, ref string strContents, ref string strErrorMsg)
		{
			// Removes unrecognized characters
			string strFixedParam_InstallShieldFile = Helper_FixInstallShieldString(strFile);

			// Handles the request.
			return Helper_ReadBatchDownloadStatusFile(strFixedParam_InstallShieldFile, ref strContents, ref strErrorMsg);

		}// ReadBatchDownloadStatusFile

        #endregion Private methods to process batch download info -----

        #region Async download - variables -----

		// Proxy settings cannot be passed to the batch download thread - module-wide variables are used instead.
		private static string m_strProxyUser = "";
		private static string m_strProxyPassword = "";

		// Defines constants for the thread result code.
		private const int DOWNLOAD_COMPLETE = 0;			// Process completed
		private const int DOWNLOAD_CANCEL = 1;				// Cencelled by user
		private const int DOWNLOAD_FAIL = 2;				// Failed

		// Defines variables for obtaining the result and details from the thread handler.
		private static int iDownloadFileThread_ResultCode = -1;
		private static string strDownloadFileThread_ResultMsg = "";

		// Defines variables for sending progress messages.
		private static IntPtr intptrDownloadFileThread_ProgressWnd = IntPtr.Zero;
		private static int iDownloadFileThread_ProgressMsgId = -1;
		private static string strDownloadFileThread_ProgressMsg = "";
		private static string strDownloadFileThread_MsgTokenPercent = "";
		private static string strDownloadFileThread_MsgTokenDetail = "";

        // Defines variables for avoiding message updates unless values were updated.
        private static int iDownloadFileThread_CurPercent = 0;
		private static long lDownloadFileThread_CurKB = 0;
		private static long lDownloadFileThread_FtpFileSize = 0;

        // Defines default result texts.
        private static string strDownloadCaption_Cancelled = "Cancelled";
		private static string strDownloadCaption_Success = "Downloaded";
		private static string strDownloadCaption_Failed = "Download failed";
		private static string strDownloadProgress_Msg1 = "Downloaded {0} KB";
		private static string strDownloadProgress_Msg2 = "Downloaded {0}%";
		private static string strDownloadProgress_Cancelling = "Cancelling download...";
		private static string strDownloadProgress_Starting = "Starting download...";
		private static string strDownloadProgress_Cancelled = "Download cancelled.";
		private static string strDownloadProgress_GetSize = "Getting file size...";

        #endregion Async download - variables -----

        #region Async download - event handlers and static routines -----

		// Handler for the async download progress-changed event
		static void DownloadFile_ProgressChanged(object sender, DownloadProgressChangedEventArgs e)
		{
			Int64 iPercentExact = 0;
			Int64 lCurKB = e.BytesReceived / 1024;
			Int64 lTotalKB = e.TotalBytesToReceive / 1024;

			// If total bytes is unavailable (0/-1) and a FTP file size is avaialble, use it.
			if (lTotalKB <= 0)
			{
				if (lDownloadFileThread_FtpFileSize > 0)
				{
					lTotalKB = lDownloadFileThread_FtpFileSize / 1024;
				}
			}

			// Calculates progress details.
			string strProgress = "";
			if (lTotalKB <= 0)
			{
				strProgress = string.Format(strDownloadProgress_Msg1, lCurKB);
			}
			else
			{
				iPercentExact = (Int64)((double)lCurKB / (double)lTotalKB * 100);
				strProgress = string.Format(strDownloadProgress_Msg2, iPercentExact);
			}

			if ((lCurKB != lDownloadFileThread_CurKB) ||
				(e.ProgressPercentage != iDownloadFileThread_CurPercent))
			{
				// Sends a message with current percentage.
				Helper_SendCopyDataMsgToWindow(intptrDownloadFileThread_ProgressWnd, 
					iDownloadFileThread_ProgressMsgId, strDownloadFileThread_ProgressMsg,
					strDownloadFileThread_MsgTokenPercent, iPercentExact.ToString(), 
						strDownloadFileThread_MsgTokenDetail, strProgress);
			}

            // Updates values for future comparison.
            iDownloadFileThread_CurPercent = e.ProgressPercentage;
			lDownloadFileThread_CurKB = lCurKB;

		}// DownloadFile_ProgressChanged(...)

		// Handler for the async download completion event
		static void DownloadFile_Completed(object sender, System.ComponentModel.AsyncCompletedEventArgs e)
		{
			// Initializes global variables
			strDownloadFileThread_ResultMsg = "";

			// If no results are available
			if (e == null)
			{
				// Undefined unknown error
				iDownloadFileThread_ResultCode = DOWNLOAD_FAIL;
				strDownloadFileThread_ResultMsg = "File download failed - unknown error.";
				return;
			}
			// If cancelled
			if (e.Cancelled)
			{
				iDownloadFileThread_ResultCode = DOWNLOAD_CANCEL;
				strDownloadFileThread_ResultMsg = "File download has been cancelled.";
				return;
			}
			// Checks for error without further processing
			if (e.Error == null)
			{
				iDownloadFileThread_ResultCode = DOWNLOAD_COMPLETE;
				strDownloadFileThread_ResultMsg = "File download successful. (e.Error == null)";
				return;
			}
	
			// If got here, download failed.
			iDownloadFileThread_ResultCode = DOWNLOAD_FAIL;

			// Returns error details.
			strDownloadFileThread_ResultMsg = "Download error details:\r\n" + e.Error.ToString() + "\r\n";

			// Gets base exception properties.
			try
			{
				Exception baseException = e.Error.GetBaseException();
				if (baseException != null)
				{
					strDownloadFileThread_ResultMsg = strDownloadFileThread_ResultMsg + "Base exception: " + baseException.ToString() + "\r\n";
				}
			}
			catch
			{
				// Skip this part.
			}
			// Gets inner exception properties.
			if (e.Error.InnerException != null)
			{
				strDownloadFileThread_ResultMsg = strDownloadFileThread_ResultMsg + "Inner exception: " + e.Error.InnerException.ToString() + "\r\n";
			}
			// Gets additional data (key=value pairs) from exception properties.
			IDictionary dict = e.Error.Data;
			if (dict != null)
			{
				if (dict.Count > 0)
				{
					foreach (DictionaryEntry dictEntry in dict)
					{
						if (dictEntry.Key != null)
						{
							if (dictEntry.Value == null)
							{
								strDownloadFileThread_ResultMsg = strDownloadFileThread_ResultMsg + dictEntry.Key + "=<null>\r\n";
							}
							else
							{
								strDownloadFileThread_ResultMsg = strDownloadFileThread_ResultMsg + dictEntry.Key + "=" + dictEntry.Value + "\r\n";
							}
						}
					}
					// Appends the full exception details.
					strDownloadFileThread_ResultMsg = strDownloadFileThread_ResultMsg + e.Error.ToString() + "\r\n";
					// Done.
					strDownloadFileThread_ResultMsg = strDownloadFileThread_ResultMsg + "File download failed.";
				}
			}

		}// DownloadFile_Completed(...)
		#endregion Async download - event handlers and static routines -----

		#region Async download - public methods and helpers -----
		// Downloads a file (using that old "IShield" string type).
		public int DownloadFileIShield(string strURL, string strProxyUser, string strProxyPassword, 
			string strTargetFile, long lTimeout, string strCancelNotifyFile, long lProgressWindow, 
			string strProgressMsg, long lProgressMsgID, string strMsgTokenPercent,
			string strMsgTokenDetails, ref string strErrorMsg)
		{
			// Removes unrecognized characters
			string strFixedParam_URL = Helper_FixInstallShieldString(strURL);
			string strFixedParam_ProxyUser = Helper_FixInstallShieldString(strProxyUser);
			string strFixedParam_ProxyPassword = Helper_FixInstallShieldString(strProxyPassword);
			string strFixedParam_TargetFile = Helper_FixInstallShieldString(strTargetFile);
			string strFixedParam_CancelNotifyFile = Helper_FixInstallShieldString(strCancelNotifyFile);
			string strFixedParam_ProgressMsg = Helper_FixInstallShieldString(strProgressMsg);
			string strFixedParam_MsgTokenPercent = Helper_FixInstallShieldString(strMsgTokenPercent);
			string strFixedParam_MsgTokenDetails = Helper_FixInstallShieldString(strMsgTokenDetails);

			// Handles the request.
			strErrorMsg = "";
			return DownloadFileStatic(strFixedParam_URL, 
				strFixedParam_ProxyUser, strFixedParam_ProxyPassword, 
				strFixedParam_TargetFile, 
				lTimeout, strFixedParam_CancelNotifyFile, lProgressWindow, strFixedParam_ProgressMsg, 
				lProgressMsgID, strFixedParam_MsgTokenPercent, strFixedParam_MsgTokenDetails,
				ref strErrorMsg);
		}

		// Downloads a file.
		public static int DownloadFileStatic(string strURL, string strProxyUser, string strProxyPassword, 
			string strTargetFile, long lReceiveTimeout, string strCancelNotifyFile, long lProgressWindow, 
			string strProgressMsg, long lProgressMsgID, string strMsgTokenPercent, string strMsgTokenDetails,
			ref string strErrorMsg)
		{
			// Initializes handler variables
			bool bProxyServerFoundToUse = false;
			bool bSendProgressMessages = false;

			// Removes unrecognized characters
			string strFixedParam_URL = Helper_FixInstallShieldString(strURL);
			string strFixedParam_ProxyUser = Helper_FixInstallShieldString(strProxyUser);
			string strFixedParam_ProxyPassword = Helper_FixInstallShieldString(strProxyPassword);
			string strFixedParam_TargetFile = Helper_FixInstallShieldString(strTargetFile);
			string strFixedParam_CancelNotifyFile = Helper_FixInstallShieldString(strCancelNotifyFile);
			string strFixedParam_ProgressMsg = Helper_FixInstallShieldString(strProgressMsg);
			string strFixedParam_MsgTokenPercent = Helper_FixInstallShieldString(strMsgTokenPercent);
			string strFixedParam_MsgTokenDetails = Helper_FixInstallShieldString(strMsgTokenDetails);

			// Initializes operational variables.
			string strOutHeaders = "";
			string strOutContent = "";
			Uri uriURL = null;
			System.Net.IWebProxy defaultWebProxy = null;

			// Validates source URL.
			if (string.IsNullOrEmpty(strFixedParam_URL))
			{
				strErrorMsg = "Download URL is not specified.";
				return 3;
			}
			if (! strFixedParam_URL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) 
				&& ! strFixedParam_URL.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
				&& ! strFixedParam_URL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
			{
				strErrorMsg = "Download URL must include supported protocol. Supported protocols: http, https, ftp.";
				return 3;
			}

			// Validates target file.
			if (string.IsNullOrEmpty(strFixedParam_TargetFile))
			{
				strErrorMsg = "Target file is not specified.";
				return 3;
			}

			// Validates timeout values, constrains to 30 seconds minimum.
			if (lReceiveTimeout < 30)
			{
				lReceiveTimeout = 30;
			}
			if (lReceiveTimeout > 86400)		// 24 hours
			{
				lReceiveTimeout = 86400;
			}

			// Initializes source URI.
			try
			{
				uriURL = new Uri(strFixedParam_URL);
				if (uriURL == null)
				{
					strErrorMsg = "Invalid source URL - unable to initialize source URL object.";
					return 3;	// Treat this as a download failure.
				}
			}
			catch (Exception ex)
			{
				strErrorMsg = "Invalid source URL: " + ex.ToString();
				return 3;	// Treat this as a download failure.
			}

			// Checks for old cancel notification file.
			if (! string.IsNullOrEmpty(strFixedParam_CancelNotifyFile))
			{
				if (System.IO.File.Exists(strFixedParam_CancelNotifyFile))
				{
					// Cancelled already.
					strErrorMsg = "File download was cancelled.";
					return DOWNLOAD_CANCEL;
				}
			}

			// Security protocol fix for .NET 4.5 (older version and Windows XP do not support SSL/TLS Secure Socket.
			// Layer 3.0 protocols that are now wide-spread on the web).
			System.Net.ServicePointManager.SecurityProtocol = (System.Net.ServicePointManager.SecurityProtocol & ~SecurityProtocolType.Ssl3) | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

			// Detects whether a proxy server is set up to use (a sort of semi-replacement for the
			// INI file previously used in the Client:
			//    [Global]
			//    ProxyPort=
			//    ProxyServer=
			//    bProxy=
			// In .NET - GetSystemWebProxy() and GetProxy() methods return the requested information
			// if available. If host does not appear specified, auto-detect can't find anything.
			// Tested on a machine that worked without any proxy specified, as well as a machine
			// that does not have internet connect but does have a proxy specified (internally we
			// are using a proxy, net connections require the proxy). Auto-detect worked on these
			// machines. Cached details from the client's INI file do not appear to be picked up
			// in this method.
		
			try
			{
				// Initializes defaults. Note that GetProxy() can actually return the base URL as host if no
				// proxy has been defined; this behavior has been observed in actual tests.
				bProxyServerFoundToUse = false;
				defaultWebProxy = System.Net.WebRequest.GetSystemWebProxy();
				Uri proxyURL = defaultWebProxy.GetProxy(uriURL);
				if (proxyURL != null)
				{
					if ((! string.IsNullOrEmpty(proxyURL.Host)) && string.Compare(proxyURL.Host, uriURL.Host, true) != 0)
					{
						bProxyServerFoundToUse = true;
					}
				}
				if (bProxyServerFoundToUse)
				{
					if (! string.IsNullOrEmpty(strFixedParam_ProxyUser))
					{
						System.Net.NetworkCredential networkCred = new System.Net.NetworkCredential(strFixedParam_ProxyUser, strFixedParam_ProxyPassword);
						defaultWebProxy.Credentials = networkCred;
					}
				}
			}
			catch
			{
				// Failed to detect valid proxy configuration.
				bProxyServerFoundToUse = false;
			}

			// Initializes vars for file retrieval completion status.
			iDownloadFileThread_ResultCode = -1;
			strDownloadFileThread_ResultMsg = "";

			// Initializes vars for sending progress messages.
			intptrDownloadFileThread_ProgressWnd = IntPtr.Zero;
			iDownloadFileThread_ProgressMsgId = -1;
			strDownloadFileThread_ProgressMsg = "";
			strDownloadFileThread_MsgTokenPercent = "";
			strDownloadFileThread_MsgTokenDetail = "";

            // Defines variables for avoiding message updates unless values were updated.
            iDownloadFileThread_CurPercent = 0;
			lDownloadFileThread_CurKB = 0;
			lDownloadFileThread_FtpFileSize = 0;

			using (WebClient dlWebClient = new WebClient())
			{
				// Configures client object.
				if (bProxyServerFoundToUse)
				{
					dlWebClient.Proxy = defaultWebProxy;
				}

				try
				{
					if ((lProgressWindow > 0) && (! string.IsNullOrEmpty(strFixedParam_ProgressMsg)) && (lProgressMsgID > 0))
					{
						// Will be sending progress messages.
						bSendProgressMessages = true;

						// Initializes global vars.
						intptrDownloadFileThread_ProgressWnd = (IntPtr) lProgressWindow;
						iDownloadFileThread_ProgressMsgId = (int) lProgressMsgID;
						strDownloadFileThread_ProgressMsg = strFixedParam_ProgressMsg;
						strDownloadFileThread_MsgTokenPercent = strFixedParam_MsgTokenPercent;
						strDownloadFileThread_MsgTokenDetail = strFixedParam_MsgTokenDetails;
					}

					// Hooks up callbacks (notes: can be done AFTER async call).
					dlWebClient.DownloadProgressChanged += new DownloadProgressChangedEventHandler(DownloadFile_ProgressChanged);
					dlWebClient.DownloadFileCompleted += new System.ComponentModel.AsyncCompletedEventHandler(DownloadFile_Completed);
				}
				catch (Exception ex)
				{
					// Error
					strErrorMsg = "Exception occurred while initializing file download: " + ex.ToString();
					return 4;
				}

				// Addition: FTP server's don't always return HTTP exch headers so total bytes to receive will usually be -1.  Using FTP SIZE
				// command to fix this problem.
				if (strFixedParam_URL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
				{
					if (bSendProgressMessages)
					{
						// Getting file size...
						Helper_SendCopyDataMsgToWindow(intptrDownloadFileThread_ProgressWnd, 
							iDownloadFileThread_ProgressMsgId, strDownloadFileThread_ProgressMsg,
							strDownloadFileThread_MsgTokenPercent, "0", 
								strDownloadFileThread_MsgTokenDetail, strDownloadProgress_GetSize);
					}
					try
					{
						System.Net.FtpWebRequest fwrDlRequest = (System.Net.FtpWebRequest) System.Net.WebRequest.Create(strFixedParam_URL);
						fwrDlRequest.Method = "SIZE";
						System.Net.FtpWebResponse fwrDlResponse = (System.Net.FtpWebResponse) fwrDlRequest.GetResponse();
						lDownloadFileThread_FtpFileSize = fwrDlResponse.ContentLength;
						fwrDlResponse.Close();
					}
					catch
					{
						// Skip - lDownloadFileThread_FtpFileSize Will be ignored if it contains zero or -1 later.
					}
				}

				// Resumes defaults.
				iDownloadFileThread_ResultCode = -1;
				strDownloadFileThread_ResultMsg = "";

				// Starts async download.
				try
				{
					dlWebClient.DownloadFileAsync(uriURL, strFixedParam_TargetFile);
				}
				catch (Exception ex)
				{
					// Error
					strErrorMsg = "Exception occurred while attempting to start file download: " + ex.ToString();
					return 5;
				}

				// Sends a Starting... message.
				if (bSendProgressMessages)
				{
					// Starting Download...
					Helper_SendCopyDataMsgToWindow(intptrDownloadFileThread_ProgressWnd, 
						iDownloadFileThread_ProgressMsgId, strDownloadFileThread_ProgressMsg,
						strDownloadFileThread_MsgTokenPercent, "0", 
						strDownloadFileThread_MsgTokenDetail, strDownloadProgress_Starting);
				}

				// Loops to wait for file retrieval completion or cancellation notification.
				while (lReceiveTimeout > 0 && iDownloadFileThread_ResultCode == -1)
				{
					// Allows for a few seconds of wait, to help keep number of iterations needed to
					// check for "time out" within reasonable scope and avoid checking the file
					// system too frequently.
					System.Threading.Thread.Sleep(1000);

					// Decrements send/recv timeout counter (secs).
					lReceiveTimeout = lReceiveTimeout - 1;

					// Checks if cancelled.
					if (! string.IsNullOrEmpty(strFixedParam_CancelNotifyFile))
					{
						if (System.IO.File.Exists(strFixedParam_CancelNotifyFile))
						{
							// CANCEL
							if (bSendProgressMessages)
							{
								// Cancelling download...
								Helper_SendCopyDataMsgToWindow(intptrDownloadFileThread_ProgressWnd,
									iDownloadFileThread_ProgressMsgId, strDownloadFileThread_ProgressMsg,
									strDownloadFileThread_MsgTokenPercent, "", 
									strDownloadFileThread_MsgTokenDetail, strDownloadProgress_Cancelling);
							}

							// Aborts the request. Note - the server or network might still be sending some data before
							// the request is completely aborted.
							dlWebClient.CancelAsync();	// Returns void - no error checking.

							// Waits for a bit to allow for an abort/cancel callback (Close vs Abort still "blocks" for
							// a few moments before a method returns when cancelling file transfer).
							for (int iSubLoopCount = 30; iSubLoopCount > 0 && iDownloadFileThread_ResultCode == -1; iSubLoopCount--)
							{
								System.Threading.Thread.Sleep(1000);
							}

							if (bSendProgressMessages)
							{
								// Download cancelled
								Helper_SendCopyDataMsgToWindow(intptrDownloadFileThread_ProgressWnd, 
									iDownloadFileThread_ProgressMsgId, strDownloadFileThread_ProgressMsg,
									strDownloadFileThread_MsgTokenPercent, "", 
									strDownloadFileThread_MsgTokenDetail, strDownloadProgress_Cancelled);
							}

							// Sets returned error message.
							strErrorMsg = "File download was cancelled.";
							if (iDownloadFileThread_ResultCode == -1)
							{
								strErrorMsg = strErrorMsg + " (Waiting for the download-complete event timed out)";
							}
							else
							{
								// Checks if the target file is indeed partially-created, and delete it if appropriate.
								if (System.IO.File.Exists(strFixedParam_TargetFile))
								{
									string strError = "";
									if (Helper_DeleteFile(strFixedParam_TargetFile, ref strError))
									{
										strErrorMsg = strErrorMsg + " Deleted partially downloaded file '" + strFixedParam_TargetFile + "'.";
									}
									else
									{
										strErrorMsg = strErrorMsg + " Could not delete partially downloaded file '" + strFixedParam_TargetFile + "': " + strError;
									}
								}
							}

							// Notifies the process - cancelled by user.
							return DOWNLOAD_CANCEL;
						}   // if cancel notify file
					}	// if cancel notif file was defined
				}	// Loop for checking cancellation/abort notification until "receive"-completion or timeout.

				// Checks if timed out.
				if (lReceiveTimeout <= 0)
				{
					// CANCEL (By force)
					dlWebClient.CancelAsync();

					// Waits for a cancel/abort (for a few moments).
					for (int iSubLoopCount = 30; iSubLoopCount > 0 && iDownloadFileThread_ResultCode == -1; iSubLoopCount--)
					{
						System.Threading.Thread.Sleep(1000);
					}
				
					// Sets returned error message.
					strErrorMsg = "Timeout expired.";
					if (iDownloadFileThread_ResultCode == -1)
					{
						strErrorMsg = strErrorMsg + " (Waiting for the download-complete event timed out)";
					}
					else
					{
						// Checks if the target file is indeed partially-created, and delete it if appropriate.
						if (System.IO.File.Exists(strFixedParam_TargetFile))
						{
							string strError = "";
							if (Helper_DeleteFile(strFixedParam_TargetFile, ref strError))
							{
								strErrorMsg = strErrorMsg + " Deleted partially downloaded file '" + strFixedParam_TargetFile + "'.";
							}
							else
							{
								strErrorMsg = strErrorMsg + " Could not delete partially downloaded file '" + strFixedParam_TargetFile + "': " + strError;
							}
						}
					}

					// Notifies the process - ended with time out.
					return 2;
				}

				// Checks if download failed.
				if (iDownloadFileThread_ResultCode == DOWNLOAD_FAIL)
				{
					// Headers have already been listed in case of failure due to limitations of the async dl procedure.
					// Verifies response headers again just in case.
					if (dlWebClient.ResponseHeaders != null)
					{
						System.Net.WebHeaderCollection whc = dlWebClient.ResponseHeaders;
						for (int i = 0; i < whc.Count; i++)
						{
							// Returns header items indexed by incremental count from 0.
							strOutHeaders = strOutHeaders + whc.GetKey(i) + "=" + whc.Get(i) + "\r\n";
						}
					}

					// Skips file extensions that are meaningless to read details from.
					// Note: Do not read .zip files, as we are not using a null output
					// stream and that can create an infinite loop. Also .zip files
					// cannot be decompressed in code (requires shellapp, etc.).
					if (! strFixedParam_URL.EndsWith(".exe"))
					{
						if (! strFixedParam_URL.EndsWith(".zip"))
						{
							// Reads actual response contents from server.
							// Note: The async. DownloadFile seems to drop the connection before
							// returning the actual response in case of a failure, so another
							// call is required here to actually get to the server's detailed
							// response.
							try
							{
								System.Net.WebResponse wrs = System.Net.WebRequest.Create(strFixedParam_URL).GetResponse();
								System.IO.Stream s = wrs.GetResponseStream();
								System.IO.StreamReader sr = new System.IO.StreamReader(s);
								strOutContent = sr.ReadToEnd();
								sr.Close();
								s.Close();
								wrs.Close();
							}
							catch (WebException wex)	// Must come first to avoid being caught by "catch all" Exception.
							{
								// Returns error message when accessing the error response stream.
								try
								{
									using (System.IO.Stream responseStream = wex.Response.GetResponseStream())
									{
										using (System.IO.StreamReader serverResponseStreamReader = new System.IO.StreamReader(responseStream))
										{
											strOutContent = "";
											string strLine = "";
											int iMaxOutputSize = 128 * 1024;	// 128 KB max
											while ((strLine = serverResponseStreamReader.ReadLine()) != null)
											{
												strOutContent = strOutContent + strLine + "\r\n";
												if (strOutContent.Length > iMaxOutputSize)
												{
													strOutContent = strOutContent + "\r\n\r\n(Skipping content beyond the " + iMaxOutputSize + " characters limit)\r\n";
													break;
												}
											}   // while
										}   // using responseStreamReader
									}   // using responseStream
								}   // try
								catch 
								{
									// Skip - keep saved details from exception (what we got so far) if cannot read details.
								}
							}	// catch wex As WebException
							catch
							{
								// Skip - as it is, don't make extra attempts to get more details.
							}
						}	// if not zip file
					}	// if not exe file
				}	// if DownloadFile_ResultCode = DOWNLOAD_FAIL
			} // using WebClient object dlWebClient

			// Checks result code.
			if (iDownloadFileThread_ResultCode < 0)
			{
				// No result code
				strErrorMsg = "File download failed. Unknown error.";
				return 6;	// Treat this as a failure.
			}
			else
			{
				// Checks for success.
				if (iDownloadFileThread_ResultCode == DOWNLOAD_COMPLETE)
				{
					// Checks if the target file actually exists.
					if (System.IO.File.Exists(strFixedParam_TargetFile))
					{
						// Success
						if (string.IsNullOrEmpty(strDownloadFileThread_ResultMsg))
							strErrorMsg = "File download successful.";
						else
							strErrorMsg = strDownloadFileThread_ResultMsg;
						return 0;	// This is success.  
					}
					else
					{
						// Could not find the target file (file was not created OR deleted after .DownloadFileAsync() returned 0/success
						// Error
						if (! string.IsNullOrEmpty(strDownloadFileThread_ResultMsg))
						{
							strErrorMsg = strDownloadFileThread_ResultMsg;
							strErrorMsg = strErrorMsg + "File download proc reports success, but the file was not found.";	// Appends extra error message
						}
						else
						{
							strErrorMsg = "File download proc reports success, but the file was not found.";
						}
						return 7;	// Treat this as a failure.
					}
				}
				else if (iDownloadFileThread_ResultCode == DOWNLOAD_CANCEL)
				{
					// Cancelled
					strErrorMsg = "File download has been cancelled.";
					return DOWNLOAD_CANCEL;
				}
				else
				{
					// Error
					if (string.IsNullOrEmpty(strDownloadFileThread_ResultMsg))
						strErrorMsg = "File download failed. Unknown error.";
					else
						strErrorMsg = strDownloadFileThread_ResultMsg;
					if (strOutHeaders.Length > 0)
					{
						strErrorMsg = strErrorMsg + "\r\nResponse headers:\r\n" + strOutHeaders;
					}
					if (strOutContent.Length > 0)
					{
						strErrorMsg = strErrorMsg + "\r\n----- Response from server -----\r\n" + strOutContent + "\r\n----- End of response from server -----";
					}
					return 8;	// Treat this as a download failure.
				}
			}

		}	// DownloadFileStatic

        #endregion Async download - public methods and helpers -----

        #region Async download - batch download -----
		// Downloads one or more files.
		public int BatchFileDownloadAsync(string strDownloadInfo, string strStatusFile, 
			string strProxyUser, string strProxyPassword, ref string strErrorMsg)
		{
			// Removes unrecognized characters
			string strFixedParam_DownloadInfo = Helper_FixInstallShieldString(strDownloadInfo);
			string strFixedParam_StatusFile = Helper_FixInstallShieldString(strStatusFile);

			// Assigns proxy info to module-wide variables before sending background
			// batch download thread, as we currently have no way of directly sending
			// variables to the thread object.
			m_strProxyUser = Helper_FixInstallShieldString(strProxyUser);
			m_strProxyPassword = Helper_FixInstallShieldString(strProxyPassword);

			// Validates parameters.
			if (string.IsNullOrEmpty(strFixedParam_DownloadInfo))
			{
				strErrorMsg = "Configuration info is not specified.";
				return 1;
			}
			if (string.IsNullOrEmpty(strFixedParam_StatusFile))
			{
				strErrorMsg = "Status file is not specified.";
				return 1;
			}

			// Initializes operational variables.
			strErrorMsg = "";
			string strError = "";

			// Parses the input into an array-list of FileDownloadInfo structures.
			List<structFileDownloadInfo> listFilesToDownload = null;
			listFilesToDownload = ParseBatchFileDownloadInfo(strFixedParam_DownloadInfo, ref strError);
			if (listFilesToDownload == null)
			{
				strErrorMsg = "Could not parse download info: " + strError;
				return 2;
			}
			// Checks if nothing to download - not an error in itself, but we can't do much more here.
			if (listFilesToDownload.Count == 0)
			{
				strErrorMsg = "Nothing to download. " + strError;		// Appends error from Parse call, if exists.
				return 2;
			}
			if (! string.IsNullOrEmpty(strError))
			{
				// Warnings or informational messages from ParseBatchFileDownloadInfo may be returned - these should be displayed to the user no matter what.
				strErrorMsg = strErrorMsg + strError + "\r\n";		// Prepends warning or info from Parse call, if exists.
			}

			// Creates and initializes the status file.
			if (! CreateBatchDownloadStatusFile(strFixedParam_StatusFile, listFilesToDownload, ref strError))
			{
				strErrorMsg = "Could not create status file: " + strError;
				return 3;
			}

			// Adds the file downloader instance information (status file) to the array-list of FileDownloadInfo structures.
			try
			{
				for (int i = 0; i < listFilesToDownload.Count; i++)
				{
					structFileDownloadInfo infoFile = listFilesToDownload[i];
					infoFile.strStatusFile = strFixedParam_StatusFile;
					listFilesToDownload[i] = infoFile;
				}
			}
			catch (Exception ex)
			{
				strErrorMsg = strErrorMsg + "Failed to set download status file in download info list: " + ex.ToString();
				return 4;
			}

			// Begins batch download in a separate thread.
			try
			{
				// Begins download processor.
				System.Threading.Thread tThread = new System.Threading.Thread(BatchFileDownloadThread);
				tThread.Start(listFilesToDownload);
			}
			catch (Exception ex)
			{
				strErrorMsg = strErrorMsg + "Failed to start batch download: " + ex.ToString();
				return 5;
			}

			// Done.
			strErrorMsg = strErrorMsg + "Batch download has started.";
			return 0;

		}// BatchFileDownloadAsync

		// This is the method that runs in a separate thread for processing the batch downloads.
		static void BatchFileDownloadThread(object oInput)
		{
			// Verifies input object.
			if (oInput == null) return;
			if (! (oInput is List<structFileDownloadInfo>)) return;

			// Extracts file info list from input object.
			List<structFileDownloadInfo> listFilesToDownload = (List<structFileDownloadInfo>) oInput;

			// Processes each download as a synchronous method.
			string strError = "";
			foreach (structFileDownloadInfo infoFile in listFilesToDownload)
			{
				// Verifies cancellation notification file.
				if ((! string.IsNullOrEmpty(infoFile.strCancelNotifyFile)) && (System.IO.File.Exists(infoFile.strCancelNotifyFile)))
				{
					// Cancelled.
					strError = "";
					UpdateBatchDownloadStatusFile(infoFile.strStatusFile, infoFile.strID, FILE_DOWNLOAD_STATUS_CANCELLED, ref strError);
				}
				else
				{
					// Sends download-begin notification.
					IntPtr ptrProgressWindow = IntPtr.Zero;
					if (infoFile.lProgressWindow != 0)
					{
						ptrProgressWindow = (IntPtr) infoFile.lProgressWindow;
					}
					Helper_SendCopyDataMsgToWindow(ptrProgressWindow, 
						infoFile.iProgressMsgID, infoFile.strDownloadBeginMsg, 
						"", "", "", "");

					// Updates status file.
					strError = "";
					UpdateBatchDownloadStatusFile(infoFile.strStatusFile, infoFile.strID, FILE_DOWNLOAD_STATUS_IN_PROGRESS, ref strError);

					// Downloads the file.
					string strErrorMsg = "";
					int iDownloadStatus = DownloadFileStatic(infoFile.strURL, m_strProxyUser, m_strProxyPassword,							// string strURL, string strProxyUser, string strProxyPassword, 
						infoFile.strTargetFile, infoFile.lTimeout, infoFile.strCancelNotifyFile, infoFile.lProgressWindow,					// string strTargetFile, long lTimeout, string strCancelNotifyFile, long lProgressWindow, 
						infoFile.strDownloadProgressMsg, infoFile.iProgressMsgID, infoFile.strMsgTokenPercent, infoFile.strMsgTokenDetails,	// string strProgressMsg, long lProgressMsgID, string strMsgTokenPercent, string strMsgTokenDetails,
						ref strErrorMsg);																									// ref string strErrorMsg

					// Holds result values for use later.
					string strDisplayMsg = "";
					string strResult = "";
					string strResultCaption = "";
					string strEndMessage = "";
					
					// Prepares text results, displayed as a message to the user, and returns a string status
					// to the prompt module (this is not the same as it's own numeric status result).
					if (iDownloadStatus == DOWNLOAD_COMPLETE)
					{
						// Success
						strDisplayMsg = infoFile.strDownloadEndMsg;
						strResult = "Success";
						strResultCaption = strDownloadCaption_Success;
						strEndMessage = FILE_DOWNLOAD_STATUS_SUCCESS;
					}
					else if (iDownloadStatus == DOWNLOAD_CANCEL)
					{
						// Cancel
						strDisplayMsg = infoFile.strDownloadEndMsg;
						strResult = "Cancel";
						strResultCaption = strDownloadCaption_Cancelled;
						strEndMessage = FILE_DOWNLOAD_STATUS_CANCELLED;
					}
					else
					{
						// Failed
						strDisplayMsg = infoFile.strDownloadEndMsg;
						strResult = "Fail";
						strResultCaption = strDownloadCaption_Failed;
						strEndMessage = FILE_DOWNLOAD_STATUS_FAILED;
					}

					// Sends Download-End notification.
					Helper_SendCopyDataMsgToWindow(ptrProgressWindow, 
						infoFile.iProgressMsgID, strDisplayMsg, infoFile.strMsgTokenResult, 
						strResult, infoFile.strMsgTokenResultCaption, strResultCaption);

					// Sends Post-Download notification.
					Helper_SendCopyDataMsgToWindow(ptrProgressWindow, 
						infoFile.iProgressMsgID, infoFile.strPostDownloadMsg, 
						"", "", "", "");

					// Updates status file.
					strError = "";
					UpdateBatchDownloadStatusFile(infoFile.strStatusFile, infoFile.strID, strEndMessage, ref strError);
				}
			}	// For each file

			return;

		}// BatchFileDownloadThread
		#endregion Async download - batch download -----

		#region Sync download - for use by prompts and external callers -----

		// Gets the size of a file to be downloaded.
		public int GetWebFileSize(string strURL, string strProxyUser, string strProxyPassword, 
			ref long lFileSize, ref string strErrorMsg)
		{
			// Initializes handler variables.
			bool bProxyServerFoundToUse = false;
			System.Net.IWebProxy defaultWebProxy = null;

			// Removes unrecognized characters
			string strFixedParam_URL = Helper_FixInstallShieldString(strURL);
			string strFixedParam_ProxyUser = Helper_FixInstallShieldString(strProxyUser);
			string strFixedParam_ProxyPassword = Helper_FixInstallShieldString(strProxyPassword);

			// Validates source URL.
			if (string.IsNullOrEmpty(strFixedParam_URL))
			{
				strErrorMsg = "File URL is not specified.";
				return 4;	// Treat this with other HTTP errors.
			}
			if (! strFixedParam_URL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) 
				&& ! strFixedParam_URL.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
				&& ! strFixedParam_URL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
			{
				strErrorMsg = "File URL must include a supported protocol. Supported protocols: http, https, ftp.";
				return 4;	// Treat this with other HTTP errors.
			}

			// Initializes source URI.
			Uri uriURL = null;
			try
			{
				uriURL = new Uri(strFixedParam_URL);
				if (uriURL == null)
				{
					strErrorMsg = "Invalid URL - unable to initialize URL object.";
					return 4;	// Treat this as an HTTP error.
				}
			}
			catch (Exception ex)
			{
				strErrorMsg = "Invalid URL: " + ex.ToString();
				return 4;	// Treat this as an HTTP error.
			}

			// Security protocol fix for .NET 4.5 (older version and Windows XP do not support SSL/TLS Secure Socket.
			// Layer 3.0 protocols that are now wide-spread on the web).
			System.Net.ServicePointManager.SecurityProtocol = (System.Net.ServicePointManager.SecurityProtocol & ~SecurityProtocolType.Ssl3) | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

			// Initializes result variables.
			strErrorMsg = "";
			lFileSize = -1;

			// Detects whether a proxy server is set up to use (a sort of semi-replacement for the
			// INI file previously used in the Client:
			//    [Global]
			//    ProxyPort=
			//    ProxyServer=
			//    bProxy=
			// In .NET - GetSystemWebProxy() and GetProxy() methods return the requested information
			// if available. If host does not appear specified, auto-detect can't find anything.
			// Tested on a machine that worked without any proxy specified, as well as a machine
			// that does not have internet connect but does have a proxy specified (internally we
			// are using a proxy, net connections require the proxy). Auto-detect worked on these
			// machines. Cached details from the client's INI file do not appear to be picked up
			// in this method.
			//

			try
			{
				// Initializes defaults. Note that GetProxy() can actually return the base URL as host if no
				// proxy has been defined; this behavior has been observed in actual tests.
				bProxyServerFoundToUse = false;
				uriURL = new Uri(strFixedParam_URL);
				defaultWebProxy = System.Net.WebRequest.GetSystemWebProxy();
				Uri proxyURL = defaultWebProxy.GetProxy(uriURL);
				if (proxyURL != null)
				{
					if ((! string.IsNullOrEmpty(proxyURL.Host)) && string.Compare(proxyURL.Host, uriURL.Host, true) != 0)
					{
						bProxyServerFoundToUse = true;
					}
				}

				// Configures proxy network credentials.
				if (! bProxyServerFoundToUse)
				{
					strErrorMsg = strErrorMsg + "Proxy settings not detected." + "\r\n";
				}
				else
				{
					strErrorMsg = strErrorMsg + "Proxy settings detected (proxy host: '" + proxyURL.Host + "')." + "\r\n";
					if (string.IsNullOrEmpty(strFixedParam_ProxyUser))
					{
						strErrorMsg = strErrorMsg + "Proxy credentials not provided." + "\r\n";
					}
					else
					{
						strErrorMsg = strErrorMsg + "Using provided credentials for proxy server..." + "\r\n";
						System.Net.NetworkCredential networkCred = new System.Net.NetworkCredential(strFixedParam_ProxyUser, strFixedParam_ProxyPassword);
						defaultWebProxy.Credentials = networkCred;
					}
				}
			}
			catch
			{
				// Failed to detect valid proxy configuration.
				strErrorMsg = strErrorMsg + "Failed to detect proxy settings." + "\r\n";
				bProxyServerFoundToUse = false;
			}

			// Note: WebClient.OpenRead is the method normally used to return the file size, however,
			// it does not work with FTP files. An FTP Web Request object is used to
			// connect to the FTP server and return the file size attribute.
			//
			if (strFixedParam_URL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
			{
				// FTP file.
				try
				{
					// Downloads header info for an FTP request.
					System.Net.FtpWebRequest fwrDlRequest = null;
					try
					{
						fwrDlRequest = (System.Net.FtpWebRequest) System.Net.WebRequest.Create(strFixedParam_URL);
						if (fwrDlRequest == null)
						{
							strErrorMsg = strErrorMsg + "Failed to create FTP web request object - unknown error.";
							return 4;   // Treat this as a remote script (URL) failure.
						}
						if (bProxyServerFoundToUse)
						{
							fwrDlRequest.Proxy = defaultWebProxy;
						}
					}
					catch (UriFormatException ex)
					{
						strErrorMsg = strErrorMsg + "Failed to create FTP web request object - URI format exception: " + ex.ToString();
						return 4;   // Treat this as a remote script (URL) failure.
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to create FTP web request object: " + ex.ToString();
						return 4;   // Treat this as a remote script (URL) failure.
					}

					System.Net.FtpWebResponse fwrDlResponse = null;
					try
					{
						fwrDlRequest.Method = "SIZE";
						fwrDlResponse = (System.Net.FtpWebResponse) fwrDlRequest.GetResponse();
					}
					catch (System.Net.WebException wex)
					{
						if (wex.Status == System.Net.WebExceptionStatus.ProtocolError)
						{
							strErrorMsg = strErrorMsg + "Failed to get file size - web exception (protocol error):\r\n" + Helper_GetWebExceptionDetails(wex);
							return 2;   // Treat this as a remote script (URL) reported failure.
						}
						else
						{
							strErrorMsg = strErrorMsg + "Failed to get file size - web exception:\r\n" + Helper_GetWebExceptionDetails(wex);
							return 1;   // Treat this as a remote script (URL) failure.
						}
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to get file size: " + ex.ToString();
						return 4;   // Treat this as a remote script (URL) failure.
					}
					Int64 iFinalContentLength = fwrDlResponse.ContentLength;

					// Closes connection - discard response stream contents.    
					try
					{
						fwrDlResponse.Close();
					}
					catch
					{
						// Skip this
					}

					// Completes operation.
					lFileSize = iFinalContentLength;
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to get file size: " + ex.ToString();
					return 4;   // Treat this as a remote script (URL) failure.
				}

				// Success.
				strErrorMsg = strErrorMsg + "File size: " + lFileSize + " bytes.";
				return 0;
			}
			else if (strFixedParam_URL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || strFixedParam_URL.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
			{
				// HTTP/HTTPS
				int iStatus = 4;	// Treat this as default (resume as needed later).
				bool bAborted = false;

				// Initializes WebClient object.
				System.Net.WebClient dlWebClient = new System.Net.WebClient();

				// Configures proxy information (MUST be set when opening connection).
				// Note that this remains valid throughout the life of the WebClient object,
				// and remains in effect when a WebRequest object is generated by this
				// one, using .GetWebRequest(), until the WebClient object is .Dispose()'d.
				if (bProxyServerFoundToUse)
				{
					dlWebClient.Proxy = defaultWebProxy;
				}

				// Connects and reads header.
				try
				{
					dlWebClient.OpenRead(strFixedParam_URL);
				}
				catch (WebException wex)
				{
					if (wex.Status == WebExceptionStatus.ProtocolError)
					{
						strErrorMsg = strErrorMsg + "OpenRead() threw WebException (protocol error):\r\n" + Helper_GetWebExceptionDetails(wex);
						iStatus = 2;
					}
					else
					{
						strErrorMsg = strErrorMsg + "OpenRead() threw WebException:\r\n" + Helper_GetWebExceptionDetails(wex);
						iStatus = 1;
					}
					bAborted = true;
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "OpenRead() failed: " + ex.ToString();
					iStatus = 4;
					bAborted = true;
				}

				// Reads header info for content-length
				if (! bAborted)
				{
					try
					{
						string strHttpHeaderReported = dlWebClient.ResponseHeaders["Content-Length"];

						try
						{
							Int64 iHttpHeaderReported = Convert.ToInt64(strHttpHeaderReported);
							lFileSize = iHttpHeaderReported;
						}
						catch (FormatException ex)
						{
							strErrorMsg = strErrorMsg + "Failed to convert 'Content-Length' header - format exception: " + ex.ToString();
							iStatus = 4;
							bAborted = true;
						}
						catch (OverflowException ex)
						{
							strErrorMsg = strErrorMsg + "Failed to convert 'Content-Length' header - overflow exception: " + ex.ToString();
							iStatus = 4;
							bAborted = true;
						}
						catch (Exception ex)
						{
							strErrorMsg = strErrorMsg + "Failed to convert 'Content-Length' header: " + ex.ToString();
							iStatus = 4;
							bAborted = true;
						}
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to get file size - failed to read 'Content-Length' header: " + ex.ToString();
						iStatus = 4;
						bAborted = true;
					}
				}

				// If got here, returns value.
				if (! bAborted)
				{
					if (lFileSize == 0)
					{
						strErrorMsg = strErrorMsg + "Server returned file size 0.";
						iStatus = 3;
					}
					else
					{
						strErrorMsg = strErrorMsg + "File size: " + lFileSize + " bytes.";
						iStatus = 0;
					}
				}

				// Disposes of the WebClient object (also after a WebException abort or when server returned no file size info).
				try
				{
					dlWebClient.Dispose();
					dlWebClient = null;
					System.GC.Collect();
					System.GC.WaitForPendingFinalizers();
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "\r\nException occurred while disposing of WebClient object: " + ex.ToString();
				}

				// Returns status to calling process.
				return iStatus;

			}
			else
			{
				strErrorMsg = strErrorMsg + "File URL must include supported protocol. Supported protocols: http, https, ftp.";
				return 4;   // Treat this with other HTTP errors.
			}
		}// GetWebFileSize

		// Defines the supported web authentication types.
		private enum WebAuthType
		{
			None = 0,
			Basic = 1
		}

		// Downloads a file synchronously.
		//
		// Notes:
		//    - WARNING: Does not support canceling.
		//    - WARNING: Does not support displaying progress.
		//    - Authentication is supported only by basic challenge-response authentication.
		//
		public int DownloadWebFileNoProgress(string strURL, string strProxyUser, string strProxyPassword, 
			string strTargetFile, long lTimeout, long lAuthType, string strAuthUser, string strAuthPassword,
			ref string strErrorMsg)
		{
			// Renames and initializes input parameters.
			string strFixedParam_URL = Helper_FixInstallShieldString(strURL);
			string strFixedParam_ProxyUser = Helper_FixInstallShieldString(strProxyUser);
			string strFixedParam_ProxyPassword = Helper_FixInstallShieldString(strProxyPassword);
			string strFixedParam_TargetFile = Helper_FixInstallShieldString(strTargetFile);
			string strFixedParam_AuthUser = Helper_FixInstallShieldString(strAuthUser);
			string strFixedParam_AuthPassword = Helper_FixInstallShieldString(strAuthPassword);

			// Initializes handler variables.
			bool bProxyServerFoundToUse = false;
			int iTimeoutSeconds = 10;		// Must be set to a minimum of 1 second.
			System.Net.IWebProxy defaultWebProxy = null;
			Uri uriURL = null;

			// Local types.
			WebAuthType iAuthType = WebAuthType.None;    // Default - anonymous access
			string strAuthorizationHeader = "";		// Used only for basic authentication

			// Validates source URL.
			if (string.IsNullOrEmpty(strFixedParam_URL))
			{
				strErrorMsg = "Source URL is not specified.";
				return 1;   // Treat this as a remote script (URL) failure.
			}
			if (! strFixedParam_URL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) 
				&& ! strFixedParam_URL.StartsWith("https://", StringComparison.OrdinalIgnoreCase)
				&& ! strFixedParam_URL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
			{
				strErrorMsg = "Source URL must include a supported protocol. Supported protocols: http, https, ftp.";
				return 1;   // Treat this as a remote script (URL) failure.
			}

			// Validates target file.
			if (string.IsNullOrEmpty(strFixedParam_TargetFile))
			{
				strErrorMsg = "Target file is not specified.";
				return 1;   // Treat this as a remote script (URL) failure.
			}

			// Validates authentication info
			if (lAuthType == 1)
			{
				iAuthType = WebAuthType.None;
			}
			else if (lAuthType == 2)
			{
				iAuthType = WebAuthType.Basic;

				// Verifies authentication info.
				if (string.IsNullOrEmpty(strFixedParam_AuthUser) || string.IsNullOrEmpty(strFixedParam_AuthPassword))
				{
					strErrorMsg = "Username and password must be provided for basic authentication.";
					return 1;	// Error
				}

				// Generates authentication header - must be supported by the target, even if anonymous access is also granted.
				try
				{
					strAuthorizationHeader = Convert.ToBase64String(System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(strFixedParam_AuthUser + ":" + strFixedParam_AuthPassword));
				}
				catch
				{
					strErrorMsg = "Failed to encode username and password for basic authentication.";
					return 1;   // Treat this as a remote script (URL) failure.
				}
			}
			else
			{
				strErrorMsg = "Invalid authentication type. Must be 1 or 2.";
				return 1;   // Treat this as a remote script (URL) failure.
			}

			// Validates timeout values, constrains to 10 seconds minimum.
			if (lTimeout < 10)
			{
				lTimeout = 10;
			}
			if (lTimeout > 3600)		// 1 hour
			{
				lTimeout = 3600;
			}
			iTimeoutSeconds = (int)lTimeout;

			// Initializes source URI.
			try
			{
				uriURL = new Uri(strFixedParam_URL);
				if (uriURL == null)
				{
					strErrorMsg = "Invalid URL - unable to initialize URL object.";
					return 2;	// Error
				}
			}
			catch (Exception ex)
			{
				strErrorMsg = "Invalid URL: " + ex.ToString();
				return 2;	// Error
			}

			// Security protocol fix for .NET 4.5 (older version and Windows XP do not support SSL/TLS Secure Socket.
			// Layer 3.0 protocols that are now wide-spread on the web).
			System.Net.ServicePointManager.SecurityProtocol = (System.Net.ServicePointManager.SecurityProtocol & ~SecurityProtocolType.Ssl3) | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

			// Initializes result variables.
			strErrorMsg = "";
		
			try
			{
				// Initializes defaults. Note that GetProxy() can actually return the base URL as host if no
				// proxy has been defined; this behavior has been observed in actual tests.
				bProxyServerFoundToUse = false;
				uriURL = new Uri(strFixedParam_URL);
				defaultWebProxy = System.Net.WebRequest.GetSystemWebProxy();
				Uri proxyURL = defaultWebProxy.GetProxy(uriURL);
				if (proxyURL != null)
				{
					if ((! string.IsNullOrEmpty(proxyURL.Host)) && string.Compare(proxyURL.Host, uriURL.Host, true) != 0)
					{
						bProxyServerFoundToUse = true;
					}
				}

				// Configures proxy network credentials.
				if (! bProxyServerFoundToUse)
				{
					strErrorMsg = strErrorMsg + "Proxy settings not detected." + "\r\n";
				}
				else
				{
					strErrorMsg = strErrorMsg + "Proxy settings detected (proxy host: '" + proxyURL.Host + "')." + "\r\n";
					if (string.IsNullOrEmpty(strFixedParam_ProxyUser))
					{
						strErrorMsg = strErrorMsg + "Proxy credentials not provided." + "\r\n";
					}
					else
					{
						strErrorMsg = strErrorMsg + "Using provided credentials for proxy server..." + "\r\n";
						System.Net.NetworkCredential networkCred = new System.Net.NetworkCredential(strFixedParam_ProxyUser, strFixedParam_ProxyPassword);
						defaultWebProxy.Credentials = networkCred;
					}
				}
			}
			catch
			{
				// Failed to detect valid proxy configuration.
				strErrorMsg = strErrorMsg + "Failed to detect proxy settings." + "\r\n";
				bProxyServerFoundToUse = false;
			}

			// Note: WebClient.DownloadFile is the method normally used to download basic "response" to a target file, however,
			// it does not support authentication required on many HTTP servers (among other things). An HTTP Web Request object
			// is used instead for primary support of HTTP/HTTPS servers. Addition of FTP download support requires additional
			// checks to verify type of protocol used.
			//
			if (strFixedParam_URL.StartsWith("ftp://", StringComparison.OrdinalIgnoreCase))
			{
				// FTP handler.

				// Initializes local operational variables.
				System.Net.FtpWebRequest fwrDlRequest = null;
				System.Net.FtpWebResponse fwrDlResponse = null;
				System.IO.StreamReader  srReader = null;
				System.IO.StreamWriter swWriter = null;

				// Creates web request object.
				try
				{
					fwrDlRequest = (System.Net.FtpWebRequest) System.Net.WebRequest.Create(strFixedParam_URL);
					if (fwrDlRequest == null)
					{
						strErrorMsg = strErrorMsg + "Failed to create FTP web request object - unknown error.";
						return 3;	// Treat this as a remote script (URL) failure.
					}
				}
				catch (UriFormatException ex)
				{
					strErrorMsg = strErrorMsg + "Failed to create FTP web request object - URI format exception: " + ex.ToString();
					return 3;	// Treat this as a remote script (URL) failure.
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to create FTP web request object: " + ex.ToString();
					return 3;	// Treat this as a remote script (URL) failure.
				}

				// Configures web request object settings.
				try
				{
					if (bProxyServerFoundToUse)
					{
						fwrDlRequest.Proxy = defaultWebProxy;
					}
					fwrDlRequest.Method = "RETR";			// Normal FTP download operation.
					fwrDlRequest.KeepAlive = false;			// No need for keep alive after download completes.
					fwrDlRequest.UseBinary = true;			// Don't use ASCII transfer - could be binary.
					fwrDlRequest.Timeout = iTimeoutSeconds * 1000;	// Sets maximum timeout (milliseconds).
					if (iAuthType == WebAuthType.Basic)
					{
						strErrorMsg = strErrorMsg + "Authentication: Basic" + "\r\n";
						fwrDlRequest.Headers.Add("Authorization", "Basic " + strAuthorizationHeader);
						fwrDlRequest.Credentials = new System.Net.NetworkCredential(strFixedParam_AuthUser, strFixedParam_AuthPassword);
					}
					else
					{
						strErrorMsg = strErrorMsg + "Authentication: None" + "\r\n";
					}
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to configure FTP web request object: " + ex.ToString();
					return 4;	// Treat this as a remote script (URL) failure.
				}

				// Gets web response object.
				fwrDlResponse = null;
				try
				{
					fwrDlResponse = (System.Net.FtpWebResponse) fwrDlRequest.GetResponse();
					if (fwrDlResponse == null)
					{
						strErrorMsg = strErrorMsg + "Failed to get web response object.";
						return 5;	// Treat this as a download failure.
					}
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to get web response object: " + ex.ToString();
					return 5;	// Treat this as a download failure.
				}

				// Creates reader and writer objects and prepares for data exchange.
				srReader = null;
				try
				{
					srReader = new System.IO.StreamReader(fwrDlResponse.GetResponseStream());
					if (srReader == null)
					{
						strErrorMsg = strErrorMsg + "Failed to create stream reader object - unknown error.";
						try
						{
							fwrDlResponse.Close(); // You must close the response stream to avoid exceeding the connection limit
						}
						catch
						{
							// Skip this
						}
						try
						{
							fwrDlResponse.Dispose();
						}
						catch
						{
							// Skip this
						}
						return 6;	// Treat this as a download failure.
					}
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to create stream reader object: " + ex.ToString();
					try
					{
						fwrDlResponse.Close(); // You must close the response stream to avoid exceeding the connection limit
					}
					catch
					{
						// Skip this
					}
					try
					{
						fwrDlResponse.Dispose();
					}
					catch
					{
						// Skip this
					}
					return 6;	// Treat this as a download failure.
				}
				swWriter = null;
				try
				{
					swWriter = new System.IO.StreamWriter(strFixedParam_TargetFile);
					if (swWriter == null)
					{
						strErrorMsg = strErrorMsg + "Failed to initialize stream writer - unknown error.";
						try
						{
							srReader.Close(); // You must close the response stream to avoid exceeding the connection limit
						}
						catch
						{
							// Skip this
						}
						try
						{
							srReader.Dispose();
						}
						catch
						{
							// Skip this
						}
						try
						{
							fwrDlResponse.Close(); // You must close the response stream to avoid exceeding the connection limit
						}
						catch
						{
							// Skip this
						}
						try
						{
							fwrDlResponse.Dispose();
						}
						catch
						{
							// Skip this
						}
						return 5;	// Treat this as a download failure.
					}
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to initialize stream writer: " + ex.ToString();
					try
					{
						srReader.Close(); // You must close the response stream to avoid exceeding the connection limit
					}
					catch
					{
						// Skip this
					}
					try
					{
						srReader.Dispose();
					}
					catch
					{
						// Skip this
					}
					try
					{
						fwrDlResponse.Close(); // You must close the response stream to avoid exceeding the connection limit
					}
					catch
					{
						// Skip this
					}
					try
					{
						fwrDlResponse.Dispose();
					}
					catch
					{
						// Skip this
					}
					return 5;	// Treat this as a download failure.
				}

				// Gets file contents from reader and writes it to writer.
				// WARNING: Does not support canceleling.
				try
				{
					// Writes content read from the response object into our target file (byte for byte, as it could be binary).
					srReader.BaseStream.CopyTo(swWriter.BaseStream);
					swWriter.Flush();
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Failed to save web response to target file: " + ex.ToString();
					
					// Closes connections.
					try
					{
						swWriter.Close(); // You must close the response stream to avoid exceeding the connection limit
					}
					catch
					{
						// Skip this
					}
					try
					{
						swWriter.Dispose();
					}
					catch
					{
						// Skip this
					}
					try
					{
						srReader.Close(); // You must close the response stream to avoid exceeding the connection limit
					}
					catch
					{
						// Skip this
					}
					try
					{
						srReader.Dispose();
					}
					catch
					{
						// Skip this
					}
					try
					{
						fwrDlResponse.Close(); // You must close the response stream to avoid exceeding the connection limit
					}
					catch
					{
						// Skip this
					}
					try
					{
						fwrDlResponse.Dispose();
					}
					catch
					{
						// Skip this
					}
					return 8;   // Treat this as a file write failure.
				}

				// Closes connections.
				try
				{
					swWriter.Close(); // You must close the response stream to avoid exceeding the connection limit
				}
				catch
				{
					// Skip this
				}
				try
				{
					swWriter.Dispose();
				}
				catch
				{
					// Skip this
				}
				try
				{
					srReader.Close(); // You must close the response stream to avoid exceeding the connection limit
				}
				catch
				{
					// Skip this
				}
				try
				{
					srReader.Dispose();
				}
				catch
				{
					// Skip this
				}
				try
				{
					fwrDlResponse.Close(); // You must close the response stream to avoid exceeding the connection limit
				}
				catch
				{
					// Skip this
				}
				try
				{
					fwrDlResponse.Dispose();
				}
				catch
				{
					// Skip this
				}

				// Completes operation.
				strErrorMsg = strErrorMsg + "Successfully downloaded file.";
			}
			else if (strFixedParam_URL.StartsWith("http://", StringComparison.OrdinalIgnoreCase) || strFixedParam_URL.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
			{
				// HTTP/HTTPS handler.
				try
				{
					// Initializes WebClient object.
					System.Net.WebClient dlWebClient = null;
					try
					{
						dlWebClient = new System.Net.WebClient();
						if (dlWebClient == null)
						{
							strErrorMsg = strErrorMsg + "Failed to create web client object - unknown error.";
							return 3;	// Treat this as a download failure.
						}
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to create web client object: " + ex.ToString();
						return 3;	// Treat this as a download failure.
					}

					// Configures web client settings.
					try
					{
						if (bProxyServerFoundToUse)
						{
							dlWebClient.Proxy = defaultWebProxy;
						}
						if (iAuthType == WebAuthType.Basic)
						{
							strErrorMsg = strErrorMsg + "Authentication: Basic" + "\r\n";
							dlWebClient.Headers.Add("Authorization", "Basic " + strAuthorizationHeader);
						}
						else
						{
							strErrorMsg = strErrorMsg + "Authentication: None" + "\r\n";
						}
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to configure web client object: " + ex.ToString();
						try
						{
							dlWebClient.Dispose();
						}
						catch
						{
							// Skip this
						}
						return 4;	// Treat this as a remote script (URL) failure.
					}

					// Hooks-up event-handler for certificate validation of secure documents.
					System.Net.Security.RemoteCertificateValidationCallback certHndlTrapper = new System.Net.Security.RemoteCertificateValidationCallback(
						// Lambda Delegate "certHndlServerValidation"
						// 1st param - the callback's sender (object)
						// 2nd param - the X.509 cert being used (System.Security.Cryptography.X509Certificates.X509Certificate)
						// 3rd param - the chain of certificates in the current validation (System.Security.Cryptography.X509Certificates.X509Chain)
						// 4th param - list of error information, eg. name mismatch (System.Net.Security.SslPolicyErrors)
						(object sender, System.Security.Cryptography.X509Certificates.X509Certificate cert, System.Security.Cryptography.X509Certificates.X509Chain chain, System.Net.Security.SslPolicyErrors error) =>
						{
							return error == System.Net.Security.SslPolicyErrors.None; // Accepts valid certificates only.
						}
					);
					bool bCertHandlerTrapperHooked = false;
					if (strFixedParam_URL.StartsWith("https://", StringComparison.OrdinalIgnoreCase))
					{
						try
						{
							// Hook up the global handler for certificate validation.
							System.Net.ServicePointManager.ServerCertificateValidationCallback = (System.Net.Security.RemoteCertificateValidationCallback)Delegate.Combine(System.Net.ServicePointManager.ServerCertificateValidationCallback, certHndlTrapper);
							bCertHandlerTrapperHooked = true;
						}
						catch (Exception e)
						{
							strErrorMsg = strErrorMsg + "Failed to override certificate validation callback: " + e.ToString();
						}
					}

					// Measures the download time.
					DateTime dtStart, dtEnd;
					dtStart = DateTime.UtcNow;

					// Downloads the file.
					try
					{
						dlWebClient.DownloadFile(uriURL, strFixedParam_TargetFile);
					}
					catch (Exception ex)
					{
						strErrorMsg = strErrorMsg + "Failed to download file: " + ex.ToString();
						try
						{
							dlWebClient.Dispose();
						}
						catch
						{
							// Skip this
						}
						return 5;	// Treat this as a download failure.
					}

					// Closes connections.
					dtEnd = DateTime.UtcNow;
					try
					{
						dlWebClient.Dispose();
					}
					catch
					{
						// Skip this
					}

					// Unhooks certificate errors callback handler.
					if (bCertHandlerTrapperHooked)
					{
						try
						{
							// Unhook/remove our specific handler, to ensure we don't remove anything else.
							System.Net.ServicePointManager.ServerCertificateValidationCallback = (System.Net.Security.RemoteCertificateValidationCallback)Delegate.Remove(System.Net.ServicePointManager.ServerCertificateValidationCallback, certHndlTrapper);
						}
						catch
						{
							// Skip this.
						}
					}

					// Completes operation.
					TimeSpan tsDuration = (dtEnd - dtStart);
					strErrorMsg = strErrorMsg + "Successfully downloaded file. Download time: " + tsDuration.ToString();
				}
				catch (Exception ex)
				{
					// Treat this as download failure.
					strErrorMsg = strErrorMsg + "Failed to download file: " + ex.ToString();
					return 10;
				}
			}
			else
			{
				strErrorMsg = "Source URL must include a supported protocol. Supported protocols: http, https, ftp.";
				return 1;   // Treat this as a remote script (URL) failure.
			}

			// Success.
			return 0;

		}// DownloadWebFileNoProgress

		// Tests socket connection using TCP or UDP to a remote host.
		public int TestSocketConnection(string strHost, long lPort, string strProtocol, long lTimeout, ref string strErrorMsg)
		{
			// Initializes result variables.
			int iPort = 0;
			int iTimeout = 0;

			// Renames and initializes input parameters.
			string strFixedParam_Host = Helper_FixInstallShieldString(strHost);
			string strFixedParam_Protocol = Helper_FixInstallShieldString(strProtocol);

			// Validates parameters.
			if (string.IsNullOrEmpty(strFixedParam_Host))
			{
				strErrorMsg = "Host is not specified.";
				return 1;	// Error
			}
			if (lPort < 1 || lPort > 65535)
			{
				strErrorMsg = "Invalid port number.";
				return 1;	// Error
			}
			if (string.IsNullOrEmpty(strFixedParam_Protocol))
			{
				strErrorMsg = "Protocol is not specified. Must be one of: 'TCP', 'UDP'.";
				return 1;	// Error
			}
			if (string.Compare(strFixedParam_Protocol, "TCP", true) != 0 && string.Compare(strFixedParam_Protocol, "UDP", true) != 0)
			{
				strErrorMsg = "Unsupported protocol specified ('" + strFixedParam_Protocol + "'). Must be one of: 'TCP', 'UDP'.";
				return 1;	// Error
			}

			// Security protocol fix for .NET 4.5 (older version and Windows XP do not support SSL/TLS Secure Socket.
			// Layer 3.0 protocols that are now wide-spread on the web).
			System.Net.ServicePointManager.SecurityProtocol = (System.Net.ServicePointManager.SecurityProtocol & ~SecurityProtocolType.Ssl3) | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

			// Validates separated values for advanced handling (socket could block the app).
			// WARNING: A lower timeout value could fail connection just because the remote
			// host has not had time to respond (thus failing the connection).
			if (lTimeout < 5)
			{
				lTimeout = 5;		// 5 seconds, which is actually high enough to avoid failure.
			}
			if (lTimeout > 600)
			{
				lTimeout = 600;		// 10 minutes
			}
			iPort = Convert.ToInt32(lPort);
			iTimeout = Convert.ToInt32(lTimeout);

			// Checks whether we have IP address or hostname.
			bool bIpSpecified = false;
			System.Net.IPAddress ipaResolvedAddress = null;
			try
			{
				ipaResolvedAddress = System.Net.IPAddress.Parse(strFixedParam_Host);
				if (ipaResolvedAddress != null)
				{
					bIpSpecified = true;
				}
			}
			catch
			{
				// Nothing is fine - just continue to catch the host's IP.
				ipaResolvedAddress = null;
			}

			// Returns result.
			System.Net.IPHostEntry ipheHostAddresses;
			if (bIpSpecified)
			{
				// Tests connection to exact IP.
				strErrorMsg = "IP: '" + ipaResolvedAddress.ToString() + "', port: '" + iPort + "', protocol: '" + strFixedParam_Protocol + "' - ";
				System.Net.Sockets.Socket scktTest = null;

				try
				{
					// Initializes promise - host reachable at specific IP address.
					System.Net.IPEndPoint ipepResult = new System.Net.IPEndPoint(ipaResolvedAddress, iPort);

					// Creates socket.
					System.Net.Sockets.SocketType stSocketTypeCrap = System.Net.Sockets.SocketType.Unknown;
					System.Net.Sockets.ProtocolType ptProtocolTypeCrap = System.Net.Sockets.ProtocolType.Unknown;
					if (string.Compare(strFixedParam_Protocol, "TCP", true) == 0)
					{
						// Stream and TCP
						stSocketTypeCrap = System.Net.Sockets.SocketType.Stream;
						ptProtocolTypeCrap = System.Net.Sockets.ProtocolType.Tcp;
					}
					else
					{
						// Datagram and UDP
						stSocketTypeCrap = System.Net.Sockets.SocketType.Dgram;
						ptProtocolTypeCrap = System.Net.Sockets.ProtocolType.Udp;
					}
					scktTest = new System.Net.Sockets.Socket(ipepResult.AddressFamily, stSocketTypeCrap, ptProtocolTypeCrap);
					scktTest.ReceiveTimeout = iTimeout;
					scktTest.SendTimeout = iTimeout;

					// NOTE: Tried using Socket.BeginConnect and Socket.ConnectAsync with timeout, but many events would hang the app or
					// go into infinite waiting loop even with a cancel for a dead host. Using a blocking call with receive/send timeout.
					// In theory, could always use a separate thread, but that's more complex to implement.
					scktTest.Connect(ipepResult);

					// Returns result.
					if (scktTest.Connected)
					{
						// Host is resolved with supplied IP address AND a peer socket is available to serve on the specified port!
						strErrorMsg = strErrorMsg + "Socket connection test successful.";
						scktTest.Close();
						return 0;	// Success
					}
					else
					{
						// Didn't connect.
						strErrorMsg = strErrorMsg + "Socket connection test failed.";
						scktTest.Close();
						return 2;	// Connection Failure
					}
				}
				catch (Exception ex)
				{
					// Error
					strErrorMsg = strErrorMsg + "Socket connection test failed: " + ex.ToString();
					if (scktTest != null)
					{
						scktTest.Close();
					}
					return 2;	// Consider this a connection failure, not a general error.
				}
			}

			// Tests a connection using the host name.
			try
			{
				ipheHostAddresses = System.Net.Dns.GetHostEntry(strFixedParam_Host);
				if (ipheHostAddresses == null)
				{
					strErrorMsg = "Socket connection test failed - could not resolve hostname '" + strFixedParam_Host + "'.";
					return 3;   // Treat this as a hostname resolve failure.
				}
				if (ipheHostAddresses.AddressList == null)
				{
					strErrorMsg = "Socket connection test failed - did not obtain IP address of '" + strFixedParam_Host + "'.";
					return 3;	// Treat this as a hostname resolve failure.
				}
				if (ipheHostAddresses.AddressList.Length == 0)
				{
					strErrorMsg = "Socket connection test failed - did not obtain IP address of '" + strFixedParam_Host + "'.";
					return 3;	// Treat this as a hostname resolve failure.
				}
			}
			catch (Exception ex)
			{
				// Error
				strErrorMsg = "Socket connection test failed - could not resolve hostname '" + strFixedParam_Host + "': " + ex.ToString();
				return 3;   // Treat this as a hostname resolve failure.
			}

			// Connects and checks result.
			strErrorMsg = "";
			bool bSuccessful = false;
			foreach (System.Net.IPAddress ipAddr in ipheHostAddresses.AddressList)
			{
				if (! string.IsNullOrEmpty(strErrorMsg))
				{
					strErrorMsg = strErrorMsg + "\r\n";
				}

				// Initializes operational variables.
				strErrorMsg = strErrorMsg + "IP: '" + ipAddr.ToString() + "', port: '" + iPort + "', protocol: '" + strFixedParam_Protocol + "' - ";
				System.Net.Sockets.Socket scktTest = null;

				try
				{
					// Initializes promise - host reachable at specific IP address.
					System.Net.IPEndPoint ipepResult = new System.Net.IPEndPoint(ipAddr, iPort);

					// Creates socket.
					System.Net.Sockets.SocketType stSocketTypeCrap = System.Net.Sockets.SocketType.Unknown;
					System.Net.Sockets.ProtocolType ptProtocolTypeCrap = System.Net.Sockets.ProtocolType.Unknown;
					if (string.Compare(strFixedParam_Protocol, "TCP", true) == 0)
					{
						// Stream and TCP
						stSocketTypeCrap = System.Net.Sockets.SocketType.Stream;
						ptProtocolTypeCrap = System.Net.Sockets.ProtocolType.Tcp;
					}
					else
					{
						// Datagram and UDP
						stSocketTypeCrap = System.Net.Sockets.SocketType.Dgram;
						ptProtocolTypeCrap = System.Net.Sockets.ProtocolType.Udp;
					}
					scktTest = new System.Net.Sockets.Socket(ipepResult.AddressFamily, stSocketTypeCrap, ptProtocolTypeCrap);
					scktTest.ReceiveTimeout = iTimeout;
					scktTest.SendTimeout = iTimeout;

					// NOTE: Tried using Socket.BeginConnect and Socket.ConnectAsync with timeout, but many events would hang the app or
					// go into infinite waiting loop even with a cancel for a dead host. Using a blocking call with receive/send timeout.
					// In theory, could always use a separate thread, but that's more complex to implement.
					scktTest.Connect(ipepResult);

					// Returns result.
					if (scktTest.Connected)
					{
						// Host is resolved with supplied IP address AND a peer socket is available to serve on the specified port!
						strErrorMsg = strErrorMsg + "Socket connection test successful.";
						bSuccessful = true;
						scktTest.Close();
					}
					else
					{
						// Didn't connect.
						strErrorMsg = strErrorMsg + "Socket connection test failed.";
					}
				}
				catch (Exception ex)
				{
					strErrorMsg = strErrorMsg + "Socket connection test failed: " + ex.ToString();
					if (scktTest != null)
					{
						scktTest.Close();
					}
				}
			}

			// Returns result.
			if (bSuccessful)
			{
				// Success
				return 0;
			}
			else
			{
				// Connection failure
				return 4;
			}
		}// TestSocketConnection

		// Gets proxy info.
		public int GetProxyInfo(string strURL, ref string strProxyHost, ref string strProxyPort, 
			ref string strProxyUser, ref string strProxyPassword, ref string strErrorMsg)
		{
			// Initializes local input parameters.
			string strFixedParam_URL = Helper_FixInstallShieldString(strURL);

			// Validates source URL.
			if (string.IsNullOrEmpty(strFixedParam_URL))
			{
				strErrorMsg = "URL is not specified.";
				return 1;	// Error
			}

			// Initializes source URI.
			System.Uri uriURL = null;
			try
			{
				uriURL = new System.Uri(strFixedParam_URL);
				if (uriURL == null)
				{
					strErrorMsg = "Invalid URL - unable to initialize URL object.";
					return 2;	// Error
				}
			}
			catch (Exception ex)
			{
				strErrorMsg = "Invalid URL: " + ex.ToString();
				return 2;	// Error
			}

			// Security protocol fix for .NET 4.5 (older version and Windows XP do not support SSL/TLS Secure Socket.
			// Layer 3.0 protocols that are now wide-spread on the web).
			System.Net.ServicePointManager.SecurityProtocol = (System.Net.ServicePointManager.SecurityProtocol & ~SecurityProtocolType.Ssl3) | SecurityProtocolType.Tls11 | SecurityProtocolType.Tls12;

			// Initializes present operation variables.
			// Note that GetProxy() can actually return the base URL as host if no proxy has
			// been defined; this behavior has been observed in actual tests.
			strErrorMsg = "";
			strProxyHost = "";
			strProxyPort = "";
			strProxyUser = "";
			strProxyPassword = "";

			// Detects whether a proxy server is set up to use (a sort of semi-replacement for the
			// INI file previously used in the Client:
			//    [Global]
			//    ProxyPort=
			//    ProxyServer=
			//    bProxy=
			// In .NET - GetSystemWebProxy() and GetProxy() methods return the requested information
			// if available. If host does not appear specified, auto-detect can't find anything.
			// Tested on a machine that worked without any proxy specified, as well as a machine
			// that does not have internet connect but does have a proxy specified (internally we
			// are using a proxy, net connections require the proxy). Auto-detect worked on these
			// machines. Cached details from the client's INI file do not appear to be picked up
			// in this method.
			//

			try
			{
				// Initializes defaults. Note that GetProxy() can actually return the base URL as host if no
				// proxy has been defined; this behavior has been observed in actual tests.
				System.Net.IWebProxy defaultWebProxy = System.Net.WebRequest.GetSystemWebProxy();
				Uri proxyURL = defaultWebProxy.GetProxy(uriURL);
				if (proxyURL == null)
				{
					strErrorMsg = "Proxy is not enabled for this protocol.";
					return 0;	// Success
				}
				if (string.IsNullOrEmpty(proxyURL.Host))
				{
					strErrorMsg = "Proxy is not enabled for this protocol.";
					return 0;	// Success
				}
				if (string.Compare(proxyURL.Host, uriURL.Host, true) == 0)
				{
					strErrorMsg = "Proxy is not enabled for this protocol.";
					return 0;	// Success
				}
				strErrorMsg = "Proxy is enabled for this protocol.";
				strProxyHost = proxyURL.Host;
				strProxyPort = Convert.ToString(proxyURL.Port);
				if (defaultWebProxy.Credentials != null)
				{
					System.Net.ICredentials creds = (System.Net.ICredentials) defaultWebProxy.Credentials;
					if (creds is System.Net.NetworkCredential)
					{
						System.Net.NetworkCredential netCreds = (System.Net.NetworkCredential) creds;
						strProxyUser = netCreds.UserName;
						strProxyPassword = netCreds.Password;
					}
				}
				if (string.IsNullOrEmpty(strProxyUser))
				{
					if (! string.IsNullOrEmpty(proxyURL.UserInfo))
					{
						if (proxyURL.UserInfo.IndexOf(':') > 0)
						{
							// Format: username:password
							try
							{
								strProxyUser = proxyURL.UserInfo.Substring(0, proxyURL.UserInfo.IndexOf(':'));
								strProxyPassword = proxyURL.UserInfo.Substring(proxyURL.UserInfo.IndexOf(':') + 1);
							}
							catch
							{
								// Failed - clear prevous results to avoid returning errors.
								strProxyUser = "";
								strProxyPassword = "";
							}
						}
					}
				}
			}
			catch (Exception ex)
			{
				// Error
				strErrorMsg = "Exception occurred while retrieving proxy info: " + ex.ToString();
				return 3;   // Treat this as a proxy query failure.
			}

			// Success
			return 0;
			
		}// GetProxyInfo
		#endregion Sync download - for use by prompts and external callers -----
	}
}
