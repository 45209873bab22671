using System;
using System.Windows.Forms;
using System.Collections.Generic;

namespace Priveren.InstallUI
{
	/// <summary>
	/// DlgFunctions is the interface from InstallScript Helper to the WF_InstallUI custom action
	/// Custom actions to make various dialogs based on standard WS_FTP installer dialogs.
	/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
	/// </summary>
	public partial class DlgFunctions
	{
		/// <summary>
		/// IUCS_ShowDialogWelcome4 makes a version of the Welcome4 dialog.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogWelcome4(Int64 iParentWnd, String strConfig, ref Int64 lSelectedOption, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			// Initialised to Ignore even though every path that reads it assigns it first; the
			// other methods leave it unassigned and rely on the loop to set it.
			DialogResult dlgResult = DialogResult.Ignore;			// 3 options can be returned DialogResult.OK, 1 | DialogResult.Cancel, 2 | DialogResult.Ignore, BACK			
			// The fixed string, not strConfig, is what gets parsed below; parsing the raw value
			// would lose the equal signs the key/value pairs depend on.
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off

			DlgWelcome4 dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgWelcome4();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			// Zero or a negative handle means no owner window, and the dialog is shown unparented;
			// a failure wrapping the handle also falls back to unparented rather than aborting.
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				// Duplicates are reported through strErrorMsg but are not fatal: the method
				// carries on and can still return 1, so callers must not treat a non-empty message
				// as failure on its own. A later init or show error overwrites this text.
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// explanation
				{
					if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
						dlg.m_strExplanation = strValue;
					if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strValue))
						dlg.m_strExplanation2 = strValue;
				}

				// graphics
				{
					if (dictInitData.TryGetValue(INIT_OPTION_GRAPHIC1, out strValue))
						dlg.m_strGraphic1File = strValue;
					if (dictInitData.TryGetValue(INIT_OPTION_GRAPHIC1_CAPTION, out strValue))
						dlg.m_strGraphic1Caption = strValue;
				}

				// options groupbox
				{
					// Only a case-insensitive "True" disables the options; any other value, or no
					// key, leaves m_bOptionsEnabled at whatever the dialog already holds.
					if (dictInitData.TryGetValue(INIT_OPTION_DISABLE_ALL_OPTIONS, out strValue) && (String.Compare(strValue, "True", true) == 0))
						dlg.m_bOptionsEnabled = false;

					if (dictInitData.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strValue))
						dlg.m_strOptionsHeading = strValue;

					if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
						dlg.m_strOption1Caption = strValue;
					if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strValue))
						dlg.m_strOption1Description = strValue;

					if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
						dlg.m_strOption2Caption = strValue;
					if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strValue))
						dlg.m_strOption2Description = strValue;

					// Default option to show selected
					if (lSelectedOption == 1)
						dlg.m_eSelectedOption = DlgWelcome4.SelectedOption.Option1;
					else
						dlg.m_eSelectedOption = DlgWelcome4.SelectedOption.Option2;
				}

				// bottom hyperlink
				{
					if (dictInitData.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strValue))
						dlg.m_strHyperlink1Caption = strValue;
				}

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				// A non-zero result from InitDialogInstance aborts before the dialog is shown,
				// returning -1 with the dialog's own message appended.
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					// After a failed parented attempt parentWindow is null, so the second pass
					// takes this branch and shows the dialog unowned; any other exception on that
					// pass falls through to the error return.
					if (parentWindow == null)	// -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;							// error
				}
				// Reached only after ShowDialog returned, so dlgResult is always assigned when the
				// loop exits; the two exits before this break are continue and return.
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

            // update variables that dialog may have changed
            if (dlg.m_eSelectedOption == DlgWelcome4.SelectedOption.Option1)
                lSelectedOption = 1;
            else
                lSelectedOption = 2;


			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			// The checks are independent ifs over mutually exclusive values, so at most one of
			// them changes iReturn.
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;		// we use ignore to signify "BACK" button

			return iReturn;
		}


		/// <summary>
		/// IUCS_ShowDialogMaintOptions makes a version of the Welcome4 dialog adapted for the Upgrade / Repair / Remove decision.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogMaintOptions(Int64 iParentWnd, string strConfig, ref Int64 lSelectedOption, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off

			DlgMaintenanceOptions dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgMaintenanceOptions();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// set labels
				if (dictInitData.TryGetValue(INIT_OPTION_HEADING2, out strValue))
					dlg.m_strHeading2 = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

                if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
                    dlg.m_strOption1Caption = strValue;
                if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strValue))
                    dlg.m_strOption1Description = strValue;

                if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
                    dlg.m_strOption2Caption = strValue;
                if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strValue))
                    dlg.m_strOption2Description = strValue;

				// set selection
				if (lSelectedOption == 1)
					dlg.m_eSelectedOption = DlgMaintenanceOptions.SelectedOption.Option1;
				else
					dlg.m_eSelectedOption = DlgMaintenanceOptions.SelectedOption.Option2;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}

			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

            // update variables that dialog may have changed
            if (dlg.m_eSelectedOption == DlgMaintenanceOptions.SelectedOption.Option1)
                lSelectedOption = 1;
            else
                lSelectedOption = 2;

			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}


		/// <summary>
		/// IUCS_ShowDialogMaintOptions2 makes a version of the Welcome4 dialog adapted for the Upgrade / Repair / Remove decision.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogMaintOptions2(Int64 iParentWnd, string strConfig, ref Int64 lSelectedOption, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off

			DlgMaintenanceOptions2 dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgMaintenanceOptions2();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
					dlg.m_strOption1Caption = strValue;
				if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strValue))
					dlg.m_strOption1Description = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
					dlg.m_strOption2Caption = strValue;
				if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strValue))
					dlg.m_strOption2Description = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_RADIO3_CAPTION, out strValue))
					dlg.m_strOption3Caption = strValue;
				if (dictInitData.TryGetValue(INIT_OPTION_RADIO3_DESCRIPTION, out strValue))
					dlg.m_strOption3Description = strValue;

				// set selection
				if (lSelectedOption == 1)
					dlg.m_eSelectedOption = DlgMaintenanceOptions2.SelectedOption.Option1;
				else if (lSelectedOption == 2)
					dlg.m_eSelectedOption = DlgMaintenanceOptions2.SelectedOption.Option2;
				else
					dlg.m_eSelectedOption = DlgMaintenanceOptions2.SelectedOption.Option3;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}

			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

            // update variables that dialog may have changed
            if (dlg.m_eSelectedOption == DlgMaintenanceOptions2.SelectedOption.Option1)
                lSelectedOption = 1;
            else if (dlg.m_eSelectedOption == DlgMaintenanceOptions2.SelectedOption.Option2)
                lSelectedOption = 2;
            else
                lSelectedOption = 3;


			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}

		/// <summary>
		/// IUCS_ShowDialogFinish makes a version of the Finish dialog.		
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>		
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogFinish(Int64 iParentWnd, string strConfig, ref Int64 lOption1, ref Int64 lOption2, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off

			DlgFinish dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgFinish();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// explanation
				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

				// options
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
					dlg.m_strOption1Caption = strValue;

				// default selected
				if (lOption1 == 1)
					dlg.m_bOption1 = true;
				else
					dlg.m_bOption1 = false;

				// options
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
					dlg.m_strOption2Caption = strValue;

				// default selected
				if (lOption2 == 1)
					dlg.m_bOption2 = true;
				else
					dlg.m_bOption2 = false;


				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}

			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

			// update variables that dialog may have changed
			if (dlg.m_bOption1)
				lOption1 = 1;
			else
				lOption1 = 2;

			if (dlg.m_bOption2)
				lOption2 = 1;
			else
				lOption2 = 2;
       
			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}


		/// <summary>
		/// IUCS_ShowDialogFinish2 makes a version of the Finish dialog.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogFinish2(Int64 iParentWnd, string strConfig, string strSummaryInfo, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);						// need to do this or the equal signs in the strConfig value will be stripped off
			// The summary text goes through the same fix as the config so equal signs in it
			// survive; it is assigned as-is and not parsed into keys.
			String strSummaryInfo2 = Helper_FixInstallShieldString(strSummaryInfo);				// in case of equal sign

			DlgFinish2 dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgFinish2();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// set various labels with stuff
				if (dictInitData.TryGetValue(INIT_OPTION_HEADING2, out strValue))
					dlg.m_strHeading2 = strValue;
				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

				// explanation field
				dlg.m_strSummaryInfo = strSummaryInfo2;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}

			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}



		/// <summary>
		/// IUCS_ShowDialogFinish3 makes a version of the Finish3 dialog.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogFinish3(Int64 iParentWnd, string strConfig, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off
			
			DlgFinish3 dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgFinish3();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}
			
			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// explanation
				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;
				// The EXPLANATION2 key feeds m_strBody here, not a second explanation field as in
				// Welcome4 and Finish4.
				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strValue))
					dlg.m_strBody = strValue;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}

			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}


		/// <summary>
		/// IUCS_ShowDialogFinish4 makes a version of the Finish dialog V3.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>		
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogFinish4(Int64 iParentWnd, string strConfig, string strSummaryInfo, ref Int64 lOption1, ref Int64 lOption2, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);						// need to do this or the equal signs in the strConfig value will be stripped off
			String strSummaryInfo2 = Helper_FixInstallShieldString(strSummaryInfo);				// in case of equal sign

			DlgFinish4 dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgFinish4();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

				// explanation field
				dlg.m_strSummaryInfo = strSummaryInfo2;				
								
				if (dictInitData.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strValue))
					dlg.m_strBottomHeading = strValue;

				// options
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
					dlg.m_strCheckbox1Caption = strValue;

				// default selected
				if (lOption1 == 1)
					dlg.m_bCheckbox1Proxy = true;
				else
					dlg.m_bCheckbox1Proxy = false;

				// options
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
					dlg.m_strCheckbox2Caption = strValue;

				// default selected
				if (lOption2 == 1)
					dlg.m_bCheckbox2Proxy = true;
				else
					dlg.m_bCheckbox2Proxy = false;



				// bottom explanation
				if (dictInitData.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strValue))
					dlg.m_strBottomExplanation = strValue;
				// Caption, link substring and URL are set independently, so any one of them may be
				// present without the others.
				if (dictInitData.TryGetValue(INIT_OPTION_HYPERLINK1_LINK_SUBSTR, out strValue))
					dlg.m_strBottomExplanationLinkText = strValue;
				if (dictInitData.TryGetValue(INIT_OPTION_HYPERLINK1_URL, out strValue))
					dlg.m_strBottomExplanationLinkURL = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION2, out strValue))
					dlg.m_strExplanation2 = strValue;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

			// update variables that dialog may have changed
			if (!String.IsNullOrEmpty(dlg.m_strCheckbox1Caption))
            {
                if (dlg.m_bCheckbox1Proxy)
				    lOption1 = 1;
			    else
				    lOption1 = 2;
            }

            if (!String.IsNullOrEmpty(dlg.m_strCheckbox2Caption))
            {
                if (dlg.m_bCheckbox2Proxy)
				    lOption2 = 1;
			    else
				    lOption2 = 2;
            }

			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}



		/// <summary>
		/// IUCS_ShowDialogFinishReboot makes a version of the "FinishReboot" dialog.  (In wsftp69 we call this Restart dlg)
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogFinishReboot(Int64 iParentWnd, string strConfig, ref Int64 lSelectedOption, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off

			DlgFinishReboot dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgFinishReboot();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// set labels
				if (dictInitData.TryGetValue(INIT_OPTION_HEADING2, out strValue))
					dlg.m_strHeading2 = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strValue))
					dlg.m_strOption1Caption = strValue;
				if (dictInitData.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strValue))
					dlg.m_strOption2Caption = strValue;

				// set selection
				if (lSelectedOption == 1)
					dlg.m_eSelectedOption = DlgFinishReboot.SelectedOption.Option1;
				else
					dlg.m_eSelectedOption = DlgFinishReboot.SelectedOption.Option2;

				// footer
				if (dictInitData.TryGetValue(INIT_OPTION_FOOTER, out strValue))
					dlg.m_strFooter = strValue;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}

			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

            // update variables that dialog may have changed
            if (dlg.m_eSelectedOption == DlgFinishReboot.SelectedOption.Option1)
                lSelectedOption = 1;
            else
                lSelectedOption = 2;


			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}



		/// <summary>
		/// IUCS_ShowDialogLicenseAgreement makes a version of the LicenseAgreement.
		/// Custom actions are all named with IUCS at the front - the other IUCS_methods shared by non-dialog custom action dlls are in CommonSupport.cs.
		/// </summary>
		/// <param name="iParentWnd">handle to parent window</param>
		/// <returns>system code</returns>
		public int IUCS_ShowDialogLicenseAgreement(Int64 iParentWnd, string strConfig, ref Int64 lOption1, ref Int64 lOption2, ref String strErrorMsg)
		{
			int iReturn;
			int iDuplicates = 0;
			DialogResult dlgResult;
			String strConfig2 = Helper_FixInstallShieldString(strConfig);		// need to do this or the equal signs in the strConfig value will be stripped off
			DlgLicenseAgreement dlg = null;
			// create dialog instance
			try
			{
				dlg = new DlgLicenseAgreement();
				if (dlg == null)
				{
					strErrorMsg = "Failed to create dialog object. Unknown error.";
					return -1;						// error	
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when creating dialog object: " + e.ToString();
				return -1;						// error
			}

			// make parent window for INSTALLSHIELD support
			Win32Window parentWindow = null;
			if (iParentWnd > 0)
			{
				try
				{
					parentWindow = new Win32Window(new IntPtr(iParentWnd));
				}
				catch
				{
					parentWindow = null;
				}
			}

			// init data
			try
			{
				Dictionary<String, String> dictInitData = Helper_ProcessDlgInitData(strConfig2, ref iDuplicates);
				if (iDuplicates > 0)
					strErrorMsg = iDuplicates + " duplicate config value(s).";

				// add init data from dictionary to dialog with template-defined variables and UI
				Helper_InitTemplateDlgVars(dlg, dictInitData);

				// Now let dictionary set specific variables in this dialog
				// Value helps us make a tri-state of sorts
				String strValue = null;

				// set various labels with stuff
				if (dictInitData.TryGetValue(INIT_OPTION_EXPLANATION, out strValue))
					dlg.m_strExplanation = strValue;

				// file
				if (dictInitData.TryGetValue(INIT_OPTION_FILE1, out strValue))
					dlg.m_strEULAFile = strValue;

				if (dictInitData.TryGetValue(INIT_OPTION_BUTTON1_CAPTION, out strValue))
					dlg.m_strPrintButtonCaption = strValue;

				// options
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strValue))
					dlg.m_strOption1Caption = strValue;

				// default selected
				if (lOption1 == 1)
					dlg.m_bOption1 = true;
				else
					dlg.m_bOption1 = false;

				// use required
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX1_REQ_TO_CONTINUE, out strValue) && (String.Compare(strValue, "True", true) == 0))
					dlg.m_bRequireOption1ToContinue = true;

				// options
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX2_CAPTION, out strValue))
					dlg.m_strOption2Caption = strValue;

				// default selected
				if (lOption2 == 1)
					dlg.m_bOption2 = true;
				else
					dlg.m_bOption2 = false;

				// use required
				if (dictInitData.TryGetValue(INIT_OPTION_CHECKBOX2_REQ_TO_CONTINUE, out strValue) && (String.Compare(strValue, "True", true) == 0))
					dlg.m_bRequireOption2ToContinue = true;

				// hyperlink
				if (dictInitData.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strValue))
					dlg.m_strHyperlink1Caption = strValue;

				// initialize dialog instance
				iReturn = dlg.InitDialogInstance();
				if (iReturn != 0)
				{
					strErrorMsg = "Dialog initialization failed: " + dlg.m_strErrorMsg;
					return -1;						// error
				}
			}
			catch (Exception e)
			{
				strErrorMsg = "Exception occurred when initializing dialog: " + e.ToString();
				return -1;						// error
			}

			// prep dialog
			while (true)
			{
				try
				{
					if (parentWindow == null)    // -- sometimes parent is problematic (under installshield) so this helps get around that
						dlgResult = dlg.ShowDialog();
					else
						dlgResult = dlg.ShowDialog(parentWindow);
				}
				catch (Exception e)
				{
					// failed - if parent issue, try again with no parent
					if ((parentWindow != null) && e.ToString().Contains("0x80004005"))
					{
						parentWindow = null;
						continue;
					}

					// failed and we can't recover - return error
					strErrorMsg = "Exception occurred when attempting to show dialog: " + e.ToString();
					return -1;						// error
				}
				break; // if we get to this point we never came to a failure worthy of 'continue' loop so we break now
			}

			// update variables that dialog may have changed
			if (dlg.m_bOption1)
				lOption1 = 1;
			else
				lOption1 = 2;

			if (dlg.m_bOption2)
				lOption2 = 1;
			else
				lOption2 = 2;

			// return to installshield (OK or BACK)
			iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.OK)
				iReturn = INSTALLSHIELD_NEXT;
			if (dlgResult == DialogResult.Cancel)
				iReturn = INSTALLSHIELD_CANCEL;	// in win32, this is a cancel. In installscript it is "-1|BACK"
			if (dlgResult == DialogResult.Ignore)
				iReturn = INSTALLSHIELD_BACK;	// we use ignore to signify "BACK" button

			return iReturn;
		}
	}
}
