namespace Priveren.InstallUI
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using System.Threading;
    using System.Windows.Forms;

    /// <summary>
    /// Public interface for calling methods and accessing members of InstallUI .NET 
    /// library's DlgFunctions class.
    /// </summary>
    public partial class DlgFunctions
    {
        #region MessageWindow Methods

        /// <summary>
        /// Shows a dialog instance of a generated message form. 
        /// </summary>
        /// <param name="iParentWnd">Window handle (long) of the parent window; 0 if no parent window is available.</param>
        /// <param name="strWindowTitle">Message window title.</param>
        /// <param name="strGraphicsFile">Path to the graphic (bitmap) that's to be displayed next to message text.</param>
        /// <param name="strText">Message window text.</param>
        /// <param name="strButtonCaptions">Pipe-delimited button captions.</param>
        /// <param name="strClickedButtonCaption">Returns the caption of the clicked button.</param>
        /// <param name="strErrorMsg">Returls error message if the function fails. Not neccessarily for debugging.</param>
        /// <returns>
        /// The integer result. 0 on success, non-0 on failure. If the function fails, check the strErrorMsg 
        /// parameter for the reason.
        /// </returns>
        public Int32 IUCS_ShowMessageDialog(
            Int64 iParentWnd,
            string strWindowTitle,
            string strGraphicsFile,
            string strText,
            string strButtonCaptions,
            ref string strClickedButtonCaption,
            ref string strErrorMsg)
        {
            #region Calculate size of form elements.

            Int32 iTextWidth = 0;
            Int32 iTextHeight = 0;

            Int32 iMinTextAreaWidth = 0;
            Int32 iMinTextAreaHeight = 0;

            Int32 iButtonAreaWidth = 0;
            Int32 iButtonAreaHeight = 0;

            // Remove excessive blanks from string arguments.
            string strTempWindowTitle = Helper_FixInstallShieldString(strWindowTitle);
            string strTempGraphicsFile = Helper_FixInstallShieldString(strGraphicsFile);
            string strTempText = Helper_FixInstallShieldString(strText);
            string strTempButtonCaptions = Helper_FixInstallShieldString(strButtonCaptions);

            // The Form object that will hold all components.
            Form newForm = null;

            // Check for mandatory argument.
            if (String.IsNullOrEmpty(strTempButtonCaptions))
            {
                // At least one caption is required, because without a button the user would have
                // no way to close the window.
                strErrorMsg = "At least one button caption must be specified.";
                return 1;
            }

            // Check for graphic file existence.
            if (!String.IsNullOrEmpty(strTempGraphicsFile) && !System.IO.File.Exists(strTempGraphicsFile))
            {
                // If the graphic file is missing, the path is cleared so the window is built
                // without a graphic column rather than failing.
                strTempGraphicsFile = "";
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            // Zero or a negative handle means no parent, and the dialog is shown unowned.
            if (iParentWnd > 0)
            {
                try
                {
                    // Wrapping the raw handle lets Windows Forms treat the external window as the
                    // owner of the modal dialog.
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            // Load the graphic, if any.
            Bitmap bmpGraphics = null;
            if (!String.IsNullOrEmpty(strTempGraphicsFile))
            {
                try
                {
                    bmpGraphics = new Bitmap(strTempGraphicsFile);
                }
                catch
                {
                    // If the bitmap cannot be loaded, the layout without a graphic is used, just
                    // as when no file is given.
                    bmpGraphics = null;
                }
            }

            // Measure the specified text based on the label font. Needed to set the size of the text area.
            try
            {
                Font textFont = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
                bool bMeasured;
                Int32 iMeasuredWidth;
                Int32 iMeasuredExtra1 = 0;
                Int32 iMeasuredHeight = 0;
                Int32 iMeasuredExtra2 = 0;

                if (String.IsNullOrEmpty(strTempText))
                {
                    // Empty text is measured with a short sample so that the text area still gets
                    // a usable, non-zero size.
                    bMeasured = MeasureText("Sample text.", textFont, 680,
                        out iMeasuredWidth, out iMeasuredExtra1, out iMeasuredHeight, out iMeasuredExtra2);
                }
                else
                {
                    bMeasured = MeasureText(strTempText, textFont, 680,
                        out iMeasuredWidth, out iMeasuredExtra1, out iMeasuredHeight, out iMeasuredExtra2);
                }

                if (!bMeasured)
                {
                    // If the text cannot be measured, the largest text area is assumed: 700 x 500.
                    // The same fallback applies when measuring throws.
                    iTextWidth = 700;
                    iTextHeight = 500;
                }
                else
                {
                    // The 20 extra pixels cover the label's Padding(10) on each side. For example,
                    // text measured at 300 x 40 gives a text area of 320 x 60.
                    iTextWidth = iMeasuredWidth + 20;
                    if (iTextHeight > 500)
                    {
                        iTextWidth = 700;
                    }
                    // The height is capped at 500, which keeps the window within the form's
                    // MaximumSize height of 550 once the button row is added.
                    iTextHeight = iMeasuredHeight + 20;
                    if (iTextHeight > 500)
                    {
                        iTextHeight = 500;
                    }
                }
            }
            catch
            {
                iTextWidth = 700;
                iTextHeight = 500;
            }

            // Size of the text area, including the graphic column if a graphic is shown.
            if (bmpGraphics == null)
            {
                // Without a graphic, only one pixel is added in each direction for the single-cell
                // panel.
                iMinTextAreaWidth = iTextWidth + 1;
                iMinTextAreaHeight = iTextHeight + 1;
            }
            else
            {
                // The graphic column and row are 50 pixels each. For example, a 320 x 60 text area
                // with a graphic becomes 372 x 112.
                iMinTextAreaWidth = 50 + iTextWidth + 2;
                iMinTextAreaHeight = 50 + iTextHeight + 2;
            }

            // Calculate the number of buttons & get the caption strings.
            string[] strArrButtons = strTempButtonCaptions.Split('|');
            List<Button> arrButtons = new List<Button>();

            // Button IDs start at 1 and give each button both its name suffix and its tab order,
            // so tab order follows caption order.
            string strClickedCaption = null;
            Int32 iButtonID = 1;
            foreach (string strButtonCaption in strArrButtons)
            {
                Size newButtonSize;
                Int32 iButtonPadding = 3;

                // Try to get text size with buttons' font.
                Font buttonFont = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
                Int32 iTempButtonWidth;
                Int32 iTempButtonExtra1 = 0;
                Int32 iTempButtonHeight = 0;
                Int32 iTempButtonExtra2 = 0;

                if (MeasureText(strButtonCaption, buttonFont, 680, 
                    out iTempButtonWidth, out iTempButtonExtra1, out iTempButtonHeight, out iTempButtonExtra2))
                {
                    // Three pixels of padding are added on every side. For example, a caption
                    // measured at 40 x 13 gives a button of 46 x 19.
                    newButtonSize = new Size(iTempButtonWidth + (iButtonPadding * 2), iTempButtonHeight + (iButtonPadding * 2));
                }
                else
                {
                    // Setting button size to 0,0 lets it be resized automatically.
                    newButtonSize = new Size();
                }

                // New button.
                Button newButton = new System.Windows.Forms.Button();
                newButton.Name = "button_" + iButtonID;
                newButton.Size = newButtonSize;
                newButton.AutoSize = true;
                newButton.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
                // Buttons are capped at 25 pixels high so they fit in the 33-pixel button row
                // together with their top and bottom margins.
                newButton.MaximumSize = new System.Drawing.Size(700, 25);
                newButton.Dock = System.Windows.Forms.DockStyle.None;
                newButton.Anchor = AnchorStyles.Top;
                newButton.TabStop = true;
                newButton.TabIndex = iButtonID;
                newButton.Margin = new System.Windows.Forms.Padding(5);
                newButton.Padding = new Padding(iButtonPadding);
                newButton.FlatStyle = FlatStyle.System;
                newButton.Font = buttonFont;
                newButton.TextAlign = ContentAlignment.MiddleCenter;
                newButton.Text = strButtonCaption;
                newButton.DialogResult = System.Windows.Forms.DialogResult.OK;
                newButton.Click += delegate(object sender, EventArgs e) { strClickedCaption = ((Button)sender).Text; };
                newButton.PerformLayout();

                // Add button to list. Buttons are control objects, we can add them in layout panels.
                arrButtons.Add(newButton);

                iButtonID++;
            }

            // Measure buttons panel.
            iButtonAreaWidth = 0;
            foreach (Button buttonCtl in arrButtons)
            {
                // Each button needs its width plus 10 for Margin(5) on both sides. For example,
                // buttons 60 and 80 wide need 160 pixels.
                iButtonAreaWidth += buttonCtl.Width + 10;
            }
            iButtonAreaHeight = 33;


            // Debug message.
            System.Diagnostics.Debug.WriteLine("Text panel size: " + iMinTextAreaWidth + " X " + 
                iMinTextAreaHeight + "\nButtons panel size: " + iButtonAreaWidth + " X " + iButtonAreaHeight + "\n");

            // Set the text area to be at least as wide as the button area.
            if (iMinTextAreaWidth < iButtonAreaWidth)
            {
                // The text panel and the button panel end up the same width. Whichever of the two
                // is narrower is widened to match the other.
                iMinTextAreaWidth = iButtonAreaWidth;
            }

            // Set the button area to be at least as wide as the text area.
            if (iButtonAreaWidth < iMinTextAreaWidth)
            {
                iButtonAreaWidth = iMinTextAreaWidth;
            }

            // Debug message.
            System.Diagnostics.Debug.WriteLine("Text panel size: " + iMinTextAreaWidth + " X " + 
                iMinTextAreaHeight + "\nButtons panel size: " + iButtonAreaWidth + " X " + iButtonAreaHeight + "\n");

            #endregion

            #region Create display components.
            
            try
            {
                newForm = new System.Windows.Forms.Form();
                // Layout stays suspended while all controls are added, then resumes once in a
                // single pass before the final size is read.
                newForm.SuspendLayout();

                #region Build window style.

                newForm.Text = strTempWindowTitle;
                newForm.ShowInTaskbar = false;
                newForm.ShowIcon = false;
                newForm.MinimizeBox = false;
                newForm.MaximizeBox = false;
                // These limits apply only during layout. Once layout is done, the form is fixed at
                // whatever size it reached.
                newForm.MinimumSize = new System.Drawing.Size(200, 150);
                newForm.MaximumSize = new System.Drawing.Size(750, 550);
                newForm.AutoSize = true;
                newForm.AutoScaleMode = AutoScaleMode.None;
                newForm.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
                newForm.Padding = new Padding(0);
                newForm.StartPosition = FormStartPosition.CenterParent;
                newForm.BackColor = System.Drawing.Color.White;
                
                #endregion

                // Text displayed in message area.
                Label textLabel = new System.Windows.Forms.Label();
                textLabel.Name = "label_Text";
                textLabel.BorderStyle = BorderStyle.None;
                textLabel.Size = new System.Drawing.Size(iTextWidth, iTextHeight);
                textLabel.AutoSize = false;
                textLabel.Dock = DockStyle.Fill;
                textLabel.Padding = new Padding(10);
                textLabel.Margin = new System.Windows.Forms.Padding(0);
                textLabel.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
                textLabel.BackColor = System.Drawing.Color.White;
                textLabel.Cursor = Cursors.Default;
                textLabel.TabStop = false;
                textLabel.TextAlign = ContentAlignment.MiddleLeft;
                textLabel.Text = strTempText;

                // Text area & graphics in one panel.
                TableLayoutPanel textAreaPanel = new TableLayoutPanel();
                textAreaPanel.Padding = new Padding(0);
                textAreaPanel.Margin = new Padding(0);
                textAreaPanel.Size = new System.Drawing.Size(iMinTextAreaWidth, iMinTextAreaHeight);

                if (bmpGraphics == null)
                {
                    // Text panel only.
                    textAreaPanel.ColumnCount = 1;
                    textAreaPanel.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Absolute, iTextWidth));
                    textAreaPanel.RowCount = 1;
                    textAreaPanel.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, iTextHeight));
                    textAreaPanel.Controls.Add(textLabel, 0, 0);
                }
                else
                {
                    // Graphic on the left & text in 2nd column.
                    textAreaPanel.ColumnCount = 2;
                    textAreaPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 50));
                    textAreaPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, iTextWidth));
                    textAreaPanel.RowCount = 1;
                    // The row is at least 50 pixels high so the graphic is never clipped when the
                    // text is short.
                    textAreaPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, Math.Max(50, iTextHeight)));

                    PictureBox graphicsBox = new System.Windows.Forms.PictureBox();
                    graphicsBox.Name = "pictureBox_Graphic";
                    graphicsBox.AutoSize = false;
                    graphicsBox.Size = new System.Drawing.Size(50, 50);
                    graphicsBox.Dock = System.Windows.Forms.DockStyle.Fill;
                    graphicsBox.Anchor = AnchorStyles.Left;
                    graphicsBox.Padding = new Padding(0);
                    graphicsBox.Margin = new Padding(0);
                    graphicsBox.TabIndex = 0;
                    graphicsBox.TabStop = false;
                    graphicsBox.BackgroundImageLayout = ImageLayout.Center;
                    // The bitmap is set as a centered background image, so the graphic is not
                    // scaled to the 50 x 50 box.
                    graphicsBox.BackgroundImage = (System.Drawing.Image)bmpGraphics;
                    textAreaPanel.Controls.Add(graphicsBox, 0, 0);
                    textAreaPanel.Controls.Add(textLabel, 1, 0);
                }



                // Panel displaying buttons.
                TableLayoutPanel buttonsPanel = new TableLayoutPanel();
                buttonsPanel.Size = new System.Drawing.Size(iButtonAreaWidth, iButtonAreaHeight + 1);
                buttonsPanel.Dock = DockStyle.Fill;
                buttonsPanel.Padding = new Padding(0);
                buttonsPanel.Margin = new Padding(0);
                buttonsPanel.BackColor = System.Drawing.Color.FromArgb(210, 210, 210);
                // The column count equals the number of captions, which always matches the number
                // of buttons because one button is made per caption.
                buttonsPanel.ColumnCount = strArrButtons.Length;

                foreach (Button buttonCtl in arrButtons)
                {
                    // Each column is one pixel wider than its button. Margins are not included in
                    // the column width.
                    buttonsPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, buttonCtl.Width + 1));
                }

                buttonsPanel.RowCount = 1;
                buttonsPanel.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, iButtonAreaHeight));

                Int32 iCellID = 0;
                foreach (Button buttonCtl in arrButtons)
                {
                    // Buttons go into cells left to right, in caption order.
                    buttonsPanel.Controls.Add(buttonCtl, iCellID, 0);
                    iCellID++;
                }


                // Used by the form for laying out visible components.
                TableLayoutPanel mainFormTable = new TableLayoutPanel();
                mainFormTable.Size = new System.Drawing.Size(
                Math.Max(textAreaPanel.Width, buttonsPanel.Width) + 1,
                textAreaPanel.Height + buttonsPanel.Height + 1);
                mainFormTable.Margin = new Padding(0);
                mainFormTable.Padding = new Padding(0);
                mainFormTable.AutoSize = false;
                mainFormTable.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink;
                mainFormTable.Dock = System.Windows.Forms.DockStyle.Fill;

                mainFormTable.ColumnCount = 1;
                // The single column takes the width of the text panel, which the steps above
                // already made at least as wide as the button panel.
                mainFormTable.ColumnStyles.Add(new ColumnStyle(System.Windows.Forms.SizeType.Absolute, textAreaPanel.Width));
                mainFormTable.RowCount = 2;
                mainFormTable.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, textAreaPanel.Height));
                mainFormTable.RowStyles.Add(new RowStyle(System.Windows.Forms.SizeType.Absolute, buttonsPanel.Height));

                mainFormTable.Controls.Add(textAreaPanel, 0, 0);
                mainFormTable.Controls.Add(buttonsPanel, 0, 1);

                // Debug messages.
                System.Diagnostics.Debug.WriteLine("Text panel size: " + textAreaPanel.Width + " X " + textAreaPanel.Height + 
                    "\nButtons panel size: " + buttonsPanel.Width + " X " + buttonsPanel.Height + "\nTop panel size: " + 
                    mainFormTable.Width + " X " + mainFormTable.Height);


                // Assign components to form layout & configure form.
                newForm.Controls.Add(mainFormTable);

                // Finalize form layout.
                newForm.ResumeLayout(false);
                newForm.PerformLayout();

                // Set overall form size.
                newForm.MinimumSize = new Size(newForm.Width, newForm.Height);
                newForm.MaximumSize = new Size(newForm.Width, newForm.Height);
            }
            catch (Exception eLayout)
            {
                // No elaborate recovery code.
                strErrorMsg = "Exception occurred while initializing message window: " + eLayout.ToString();
                return 2;
            }

            #endregion

            #region Display modal form

            // Show dialog.
            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        newForm.ShowDialog();
                    }
                    else
                    {
                        newForm.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show message window: " + eShow.ToString();
                    return 3;
                }
                break;
            }

            if (strClickedCaption != null)
            {
                strClickedButtonCaption = strClickedCaption;
            }

            #endregion

            return 0;
        }

        #endregion

        #region Dialog1ProgressBar methods.

        /// <summary>
        /// Shows an instance of Dialog1ProgressBar. Called from InstallScript to display a modal or non-modal 
        /// form with one progress bar.
        /// </summary>
        /// <param name="iParentWnd">Window handle (long) of the parent window; 0 if no parent window is available.</param>
        /// <param name="strConfig">Configuration string for details like label texts and initial position of progress bar.</param>
        /// <param name="lSynchronous">2 = show non-modal form, other values or 1 = show modal form.</param>
        /// <param name="strErrorMsg">Returls error message if the function fails. Not neccessarily for debugging.</param>
        /// <returns>
        /// 1 on OK (or when the non-modal form was started), 2 on cancel, INSTALLSHIELD_BACK on back, -1 on 
        /// failure. If the function fails, check the strErrorMsg parameter for the reason.
        /// </returns>
        public Int32 IUCS_ShowDialog1ProgressBar(
            Int64 iParentWnd,
            string strConfig,
            Int64 lSynchronous,
            ref string strErrorMsg)
        {
            Int32 iResult;
            Int32 iProcessDlgInitDataResult = 0;
            DialogResult eResult;

            // Local copy of parameter.
            string strTempConfig = Helper_FixInstallShieldString(strConfig);

            // Check parameter validity
            if (lSynchronous != 1 && lSynchronous != 2)
            {
                strErrorMsg = "Incorrect parameter. Assuming synchronous.";
                lSynchronous = 1;
            }

            #region Show non-modal dialog.

            // Show non-modal Dialog1ProgressBar. Loop back to this method on the other thread, but 
            // display a modal window.
            if (lSynchronous == 2)
            {
                // The config string is needed to forward all the required data to the 
                // new instance of the method.
                Thread showDlgThread = new Thread(
                    new ParameterizedThreadStart(Helper_ShowDlgThread));
                // Windows Forms needs a single-threaded apartment on the thread that owns the
                // dialog. Without this, the worker thread would default to MTA.
                showDlgThread.SetApartmentState(ApartmentState.STA);

                // Add DialogToShow ID & parent window handle. The new thread has to get back to this method. 
                // When it has all parameters of this method except strConfig it will resubmit to this method.
                string strTempParent = Convert.ToString(iParentWnd);
                // The two forwarded keys are placed in front of the caller's config so that the
                // new thread can call this method again in modal mode. If the caller's config
                // already holds either key, it is reported as a duplicate when the thread parses
                // it.
                strTempConfig = "DialogToShow=1ProgressBar|" + 
                    "ParentWindowHandle=" + strTempParent + "|" + strTempConfig;

                showDlgThread.Start(strTempConfig);

                // This returns as soon as the thread starts. The user's choice in the non-modal
                // dialog never reaches this caller, and neither does any error raised on the other
                // thread.
                return 1;
            }

            #endregion

            #region Display modal form

            Dlg1ProgressBar dialogInstance = null;

            // Create new instance & pass parameters.
            try
            {
                dialogInstance = new Dlg1ProgressBar();
                if (dialogInstance == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception eCreateDialog)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when creating dialog object: " + eCreateDialog.ToString();
                return -1;
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            if (iParentWnd > 0)
            {
                try
                {
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            try
            {
                // Process initialization values.
                Dictionary<string, string> dctDlgInitOptions = Helper_ProcessDlgInitData(strTempConfig, 
                    ref iProcessDlgInitDataResult);

                // Screen for duplicates.
                if (iProcessDlgInitDataResult > 0)
                {
                    // Duplicate keys do not stop the dialog. The count is left in strErrorMsg, and
                    // the method can still return a success code alongside it.
                    strErrorMsg = iProcessDlgInitDataResult + " duplicate config value(s).";
                }

                // Assign expected values and initialize dialog.
                Helper_InitTemplateDlgVars(dialogInstance, dctDlgInitOptions);

                // Set label texts.
                string strTemp;
                // Keys that are missing from the config leave the dialog's default text in place.
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_EXPLANATION, out strTemp))
                {
                    dialogInstance.m_strExplanation = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_STATIC_TEXT1, out strTemp))
                {
                    dialogInstance.m_strStatus = strTemp;
                }

                // Config init.
                iResult = dialogInstance.InitDialogInstance();
                if (iResult != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dialogInstance.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception eConfig)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when initializing dialog: " + eConfig.ToString();
                return -1;
            }

            // Show dialog.
            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        eResult = dialogInstance.ShowDialog();
                    }
                    else
                    {
                        eResult = dialogInstance.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + eShow.ToString();
                    return -1;
                }
                break;
            }

            // Map result to value understood by InstallShield
            iResult = INSTALLSHIELD_NEXT;
            if (eResult == DialogResult.OK)
            {
                iResult = INSTALLSHIELD_NEXT;
            }
            if (eResult == DialogResult.Cancel)
            {
                iResult = INSTALLSHIELD_CANCEL;
            }
            if (eResult == DialogResult.Ignore)
            {
                // Ignore is the DialogResult the dialog uses to signal Back.
                iResult = INSTALLSHIELD_BACK;
            }

            return iResult;

            #endregion Display modal form
        }

        #endregion

        #region DialogTextOnly methods.

        /// <summary>
        /// Shows an instance of DlgTextOnly. Called from InstallScript to display a modal form with plain text.
        /// </summary>
        /// <param name="iParentWnd">Window handle (long) of the parent window; 0 if no parent window is available.</param>
        /// <param name="strConfig">Configuration string for details like label texts.</param>
        /// <param name="strErrorMsg">Returls error message if the function fails. Not neccessarily for debugging.</param>
        /// <returns>
        /// 1 on OK, 2 on cancel, INSTALLSHIELD_BACK on back, -1 on failure. If the function fails, check the 
        /// strErrorMsg parameter for the reason.
        /// </returns>
        public Int32 IUCS_ShowDialogTextOnly(
            Int64 iParentWnd,
            string strConfig,
            ref string strErrorMsg)
        {
            Int32 iResult;
            Int32 iProcessDlgInitDataResult = 0;
            DialogResult eResult;

            // Local copy of parameter.
            string strTempConfig = Helper_FixInstallShieldString(strConfig);

            #region Show modal DlgTextOnly

            DlgTextOnly dialogInstance = null;

            // Create new instance & pass parameters.
            try
            {
                dialogInstance = new DlgTextOnly();
                if (dialogInstance == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception eCreateDialog)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when creating dialog object: " + eCreateDialog.ToString();
                return -1;
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            if (iParentWnd > 0)
            {
                try
                {
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            try
            {
                // Process initialization values.
                Dictionary<string, string> dctDlgInitOptions = Helper_ProcessDlgInitData(strTempConfig, 
                    ref iProcessDlgInitDataResult);

                // Screen for duplicates.
                if (iProcessDlgInitDataResult > 0)
                {
                    strErrorMsg = iProcessDlgInitDataResult + " duplicate config value(s).";
                }

                // Assign expected values and initialize dialog.
                Helper_InitTemplateDlgVars(dialogInstance, dctDlgInitOptions);

                // Set label texts.
                string strTemp;
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_EXPLANATION, out strTemp))
                {
                    dialogInstance.m_strExplanation = strTemp;
                }

                // Config init.
                iResult = dialogInstance.InitDialogInstance();
                if (iResult != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dialogInstance.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception eConfig)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when initializing dialog: " + eConfig.ToString();
                return -1;
            }

            // Show dialog.
            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        eResult = dialogInstance.ShowDialog();
                    }
                    else
                    {
                        eResult = dialogInstance.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + eShow.ToString();
                    return -1;
                }
                break;
            }

            // Map result to value understood by InstallShield
            iResult = INSTALLSHIELD_NEXT;
            if (eResult == DialogResult.OK)
            {
                iResult = INSTALLSHIELD_NEXT;
            }
            if (eResult == DialogResult.Cancel)
            {
                iResult = INSTALLSHIELD_CANCEL;
            }
            if (eResult == DialogResult.Ignore)
            {
                iResult = INSTALLSHIELD_BACK;
            }

            return iResult;

            #endregion Show modal DlgTextOnly
        }

        #endregion

        #region Dlg1LinkText methods.

        /// <summary>
        /// Shows an instance of Dlg1LinkText. Called from InstallScript to display a modal form with text and hyperlinks.
        /// </summary>
        /// <param name="iParentWnd">Window handle (long) of the parent window; 0 if no parent window is available.</param>
        /// <param name="strConfig">Configuration string for details like label texts.</param>
        /// <param name="strErrorMsg">Returls error message if the function fails. Not neccessarily for debugging.</param>
        /// <returns>
        /// 1 on OK, 2 on cancel, INSTALLSHIELD_BACK on back, -1 on failure. If the function fails, check the 
        /// strErrorMsg parameter for the reason.
        /// </returns>
        public Int32 IUCS_ShowDialogTextWithHyperlinks(
            Int64 iParentWnd,
            string strConfig,
            ref string strErrorMsg)
        {
            Int32 iResult;
            Int32 iProcessDlgInitDataResult = 0;
            DialogResult eResult;

            // Local copy of parameter.
            string strTempConfig = Helper_FixInstallShieldString(strConfig);

            #region Show modal Dlg1LinkText

            Dlg1LinkText dialogInstance = null;

            // Create new instance & pass parameters.
            try
            {
                dialogInstance = new Dlg1LinkText();
                if (dialogInstance == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception eCreateDialog)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when creating dialog object: " + eCreateDialog.ToString();
                return -1;
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            if (iParentWnd > 0)
            {
                try
                {
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            try
            {
                // Process initialization values.
                Dictionary<string, string> dctDlgInitOptions = Helper_ProcessDlgInitData(strTempConfig, 
                    ref iProcessDlgInitDataResult);

                // Screen for duplicates.
                if (iProcessDlgInitDataResult > 0)
                {
                    strErrorMsg = iProcessDlgInitDataResult + " duplicate config value(s).";
                }

                // Assign expected values and initialize dialog.
                Helper_InitTemplateDlgVars(dialogInstance, dctDlgInitOptions);

                // Set label texts.
                string strTemp;
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_EXPLANATION, out strTemp))
                {
                    dialogInstance.m_strExplanation = strTemp;
                }

                // Config init.
                iResult = dialogInstance.InitDialogInstance();
                if (iResult != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dialogInstance.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception eConfig)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when initializing dialog: " + eConfig.ToString();
                return -1;
            }

            // Show dialog.
            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        eResult = dialogInstance.ShowDialog();
                    }
                    else
                    {
                        eResult = dialogInstance.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + eShow.ToString();
                    return -1;
                }
                break;
            }

            // Map result to value understood by InstallShield
            iResult = INSTALLSHIELD_NEXT;
            if (eResult == DialogResult.OK)
            {
                iResult = INSTALLSHIELD_NEXT;
            }
            if (eResult == DialogResult.Cancel)
            {
                iResult = INSTALLSHIELD_CANCEL;
            }
            if (eResult == DialogResult.Ignore)
            {
                iResult = INSTALLSHIELD_BACK;
            }

            // Processing error during form loading might lead to these conditions, so check for them.
            if (!String.IsNullOrEmpty(dialogInstance.m_strErrorMsg))
            {
                strErrorMsg = dialogInstance.m_strErrorMsg;
            }

            return iResult;

            #endregion Show modal Dlg1LinkText
        }

        #endregion

        #region DialogWelcome methods.

        /// <summary>
        /// Shows an instance of DlgWelcome. Called from InstallScript to display a modal welcome form with one option.
        /// </summary>
        /// <param name="iParentWnd">Window handle (long) of the parent window; 0 if no parent window is available.</param>
        /// <param name="strConfig">Configuration string for details like label texts.</param>
        /// <param name="lOption1">1 to check the option initially; returns 1 if the option is checked, 2 otherwise.</param>
        /// <param name="strErrorMsg">Returls error message if the function fails. Not neccessarily for debugging.</param>
        /// <returns>
        /// 1 on OK, 2 on cancel, INSTALLSHIELD_BACK on back, -1 on failure. If the function fails, check the 
        /// strErrorMsg parameter for the reason.
        /// </returns>
        public Int32 IUCS_ShowDialogWelcome(
            Int64 iParentWnd,
            string strConfig,
            ref Int64 lOption1,
            ref string strErrorMsg)
        {
            Int32 iResult;
            Int32 iProcessDlgInitDataResult = 0;
            DialogResult eResult;

            // Local copy of parameter.
            string strTempConfig = Helper_FixInstallShieldString(strConfig);

            #region Show modal DlgWelcome

            DlgWelcome dialogInstance = null;

            // Create new instance & pass parameters.
            try
            {
                dialogInstance = new DlgWelcome();
                if (dialogInstance == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception eCreateDialog)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when creating dialog object: " + eCreateDialog.ToString();
                return -1;
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            if (iParentWnd > 0)
            {
                try
                {
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            try
            {
                // Process initialization values.
                Dictionary<string, string> dctDlgInitOptions = Helper_ProcessDlgInitData(strTempConfig, 
                    ref iProcessDlgInitDataResult);

                // Screen for duplicates.
                if (iProcessDlgInitDataResult > 0)
                {
                    strErrorMsg = iProcessDlgInitDataResult + " duplicate config value(s).";
                }

                // Assign expected values and initialize dialog.
                Helper_InitTemplateDlgVars(dialogInstance, dctDlgInitOptions);

                // Set label texts.
                string strTemp;
                // Each caption is optional. Only the keys that are present override the dialog's
                // defaults.
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HEADING2, out strTemp))
                {
                    dialogInstance.m_strHeading2 = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_EXPLANATION, out strTemp))
                {
                    dialogInstance.m_strExplanation = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strHyperlink1Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HYPERLINK2_CAPTION, out strTemp))
                {
                    dialogInstance.m_strHyperlink2Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOption1Caption = strTemp;
                }

                // Handle initial state of checkbox(es).

                // Option 1 IsChecked.
                if (lOption1 == 1)
                {
                    dialogInstance.m_bOption1 = true;
                }
                else
                {
                    dialogInstance.m_bOption1 = false;
                }

                // The checkbox description is optional. If it is absent, the dialog keeps its
                // default.
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_CHECKBOX1_COMMENT, out strTemp))
                {
                    dialogInstance.m_strOption1Description = strTemp;
                }

                // Config init.
                iResult = dialogInstance.InitDialogInstance();
                if (iResult != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dialogInstance.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception eConfig)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when initializing dialog: " + eConfig.ToString();
                return -1;
            }

            // Show dialog.
            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        eResult = dialogInstance.ShowDialog();
                    }
                    else
                    {
                        eResult = dialogInstance.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + eShow.ToString();
                    return -1;
                }
                break;
            }

            // Evaluate checkbox(es).
            if (dialogInstance.m_bOption1 == true)
            {
                // The value written back is always 1 or 2, never 0, whatever value was passed in.
                lOption1 = 1;
            }
            else
            {
                lOption1 = 2;
            }

            // Map result to value understood by InstallShield
            iResult = INSTALLSHIELD_NEXT;
            if (eResult == DialogResult.OK)
            {
                iResult = INSTALLSHIELD_NEXT;
            }
            if (eResult == DialogResult.Cancel)
            {
                iResult = INSTALLSHIELD_CANCEL;
            }
            if (eResult == DialogResult.Ignore)
            {
                iResult = INSTALLSHIELD_BACK;
            }

            return iResult;

            #endregion Show modal DlgWelcome
        }

        /// <summary>
        /// Shows an instance of DlgWelcome2, a modal welcome form with two radio options.
        /// lSelectedOption carries the initial choice in and the user's choice out: 1 for the first
        /// option, 2 for the second. The return value is 1 on OK, 2 on cancel, INSTALLSHIELD_BACK
        /// on back and -1 on failure, with the reason in strErrorMsg.
        /// </summary>
        public Int32 IUCS_ShowDialogWelcome2(
            Int64 iParentWnd,
            string strConfig,
            ref Int64 lSelectedOption,
            ref string strErrorMsg)
        {
            Int32 iResult;
            Int32 iProcessDlgInitDataResult = 0;
            DialogResult eResult;

            // Local copy of parameter.
            string strTempConfig = Helper_FixInstallShieldString(strConfig);

            #region Show modal DlgWelcome2

            DlgWelcome2 dialogInstance = null;

            // Create new instance & pass parameters.
            try
            {
                dialogInstance = new DlgWelcome2();
                if (dialogInstance == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception eCreateDialog)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when creating dialog object: " + eCreateDialog.ToString();
                return -1;
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            if (iParentWnd > 0)
            {
                try
                {
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            try
            {
                // Process initialization values.
                Dictionary<string, string> dctDlgInitOptions = Helper_ProcessDlgInitData(strTempConfig, 
                    ref iProcessDlgInitDataResult);

                // Screen for duplicates.
                if (iProcessDlgInitDataResult > 0)
                {
                    strErrorMsg = iProcessDlgInitDataResult + " duplicate config value(s).";
                }

                // Assign expected values and initialize dialog.
                Helper_InitTemplateDlgVars(dialogInstance, dctDlgInitOptions);

                // Set label texts.
                string strTemp;
                // Only the keys that are present override the dialog's defaults.
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HEADING2, out strTemp))
                {
                    dialogInstance.m_strHeading2 = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_EXPLANATION, out strTemp))
                {
                    dialogInstance.m_strExplanation = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOption1Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strTemp))
                {
                    dialogInstance.m_strOption1Description = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOption2Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strTemp))
                {
                    dialogInstance.m_strOption2Description = strTemp;
                }

                // Handle initial state of Radio button(s).
                DlgWelcome2.SelectedOption eOption;
                // Any input other than 1, including 0, preselects the second option.
                eOption = DlgWelcome2.SelectedOption.Option2;
                if (lSelectedOption == 1)
                {
                    eOption = DlgWelcome2.SelectedOption.Option1;
                }

                dialogInstance.m_eSelectedOption = eOption;

                // Config init.
                iResult = dialogInstance.InitDialogInstance();
                if (iResult != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dialogInstance.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception eConfig)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when initializing dialog: " + eConfig.ToString();
                return -1;
            }

            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        eResult = dialogInstance.ShowDialog();
                    }
                    else
                    {
                        eResult = dialogInstance.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + eShow.ToString();
                    return -1;
                }
                break;
            }

            // Get radio button selection.
            if (dialogInstance.m_eSelectedOption == DlgWelcome2.SelectedOption.Option1)
            {
                // The selection is written back even when the user cancels or goes back.
                lSelectedOption = 1;
            }
            else
            {
                lSelectedOption = 2;
            }

            // Map result to value understood by InstallShield
            iResult = INSTALLSHIELD_NEXT;
            if (eResult == DialogResult.OK)
            {
                iResult = INSTALLSHIELD_NEXT;
            }
            if (eResult == DialogResult.Cancel)
            {
                iResult = INSTALLSHIELD_CANCEL;
            }
            if (eResult == DialogResult.Ignore)
            {
                iResult = INSTALLSHIELD_BACK;
            }

            return iResult;

            #endregion Show modal DlgWelcome2
        }

        /// <summary>
        /// Shows an instance of DlgWelcome3, a modal welcome form with two radio options inside a
        /// group box, a checkbox and two hyperlinks. lSelectedOption returns 1 or 2 for the chosen
        /// radio option, and lOption3 returns 1 if the checkbox is checked and 2 otherwise. Return
        /// values match the other dialogs.
        /// </summary>
        public Int32 IUCS_ShowDialogWelcome3(
            Int64 iParentWnd,
            string strConfig,
            ref Int64 lSelectedOption,
            ref Int64 lOption3,
            ref string strErrorMsg)
        {
            Int32 iResult;
            Int32 iProcessDlgInitDataResult = 0;
            // The result starts as Ignore here. It is always overwritten before it is read,
            // because every path that skips ShowDialog returns early.
            DialogResult eResult = DialogResult.Ignore;

            // Local copy of parameter.
            string strTempConfig = Helper_FixInstallShieldString(strConfig);

            #region Show modal DlgWelcome3

            DlgWelcome3 dialogInstance = null;

            // Create new instance & pass parameters.
            try
            {
                dialogInstance = new DlgWelcome3();
                if (dialogInstance == null)
                {
                    strErrorMsg = "Failed to create dialog object. Unknown error.";
                    return -1;
                }
            }
            catch (Exception eCreateDialog)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when creating dialog object: " + eCreateDialog.ToString();
                return -1;
            }

            // If parent window handle is specified, create the object.
            Win32Window parentWindow = null;
            if (iParentWnd > 0)
            {
                try
                {
                    parentWindow = new Win32Window(new IntPtr(iParentWnd));
                }
                catch
                {
                    // The window handle might not exist. Set parentWindow to null to show the message 
                    // window without parent. This way we might avoid an exception.
                    parentWindow = null;
                }
            }

            try
            {
                // Process initialization values.
                Dictionary<string, string> dctDlgInitOptions = Helper_ProcessDlgInitData(strTempConfig, 
                    ref iProcessDlgInitDataResult);

                // Screen for duplicates.
                if (iProcessDlgInitDataResult > 0)
                {
                    strErrorMsg = iProcessDlgInitDataResult + " duplicate config value(s).";
                }

                // Assign expected values and initialize dialog.
                Helper_InitTemplateDlgVars(dialogInstance, dctDlgInitOptions);

                // Set label texts.
                string strTemp;
                // Only the keys that are present override the dialog's defaults.
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HEADING2, out strTemp))
                {
                    dialogInstance.m_strHeading2 = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_EXPLANATION, out strTemp))
                {
                    dialogInstance.m_strExplanation = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_GROUPBOX1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOptionsHeading = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOption1Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO1_DESCRIPTION, out strTemp))
                {
                    dialogInstance.m_strOption1Description = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO2_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOption2Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_RADIO2_DESCRIPTION, out strTemp))
                {
                    dialogInstance.m_strOption2Description = strTemp;
                }

                // Handle initial state of Radio button(s).
                DlgWelcome3.SelectedOption eOption;
                // Any input other than 1 preselects the second option.
                eOption = DlgWelcome3.SelectedOption.Option2;
                if (lSelectedOption == 1)
                {
                    eOption = DlgWelcome3.SelectedOption.Option1;
                }

                dialogInstance.m_eSelectedOption = eOption;

                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HYPERLINK1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strHyperlink1Caption = strTemp;
                }
                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_CHECKBOX1_CAPTION, out strTemp))
                {
                    dialogInstance.m_strOption3Caption = strTemp;
                }

                // Option 3 IsChecked.
                if (lOption3 == 1)
                {
                    dialogInstance.m_bOption3 = true;
                }
                else
                {
                    dialogInstance.m_bOption3 = false;
                }

                if (dctDlgInitOptions.TryGetValue(INIT_OPTION_HYPERLINK2_CAPTION, out strTemp))
                {
                    dialogInstance.m_strHyperlink2Caption = strTemp;
                }

                // Config init.
                iResult = dialogInstance.InitDialogInstance();
                if (iResult != 0)
                {
                    strErrorMsg = "Dialog initialization failed: " + dialogInstance.m_strErrorMsg;
                    return -1;
                }
            }
            catch (Exception eConfig)
            {
                // No elaborate recovery code
                strErrorMsg = "Exception occurred when initializing dialog: " + eConfig.ToString();
                return -1;
            }

            // Show dialog.
            while (true)
            {
                try
                {
                    if (parentWindow == null)
                    {
                        // If parentWindow is null for any reason, or if parentWindow is for some reason 
                        // no longer valid we'll get an exception and might want to show the window without parent.
                        eResult = dialogInstance.ShowDialog();
                    }
                    else
                    {
                        eResult = dialogInstance.ShowDialog(parentWindow);
                    }
                }
                catch (System.Exception eShow)
                {
                    // Look for the following exception message: "The value of either the X coordinate, the Y 
                    // coordinate, the width, or the height resulted in a control that is wider or taller than 
                    // its allowed maximum (32,767 pixels)."
                    if (parentWindow != null && eShow.ToString().Contains("0x80004005"))
                    {
                        parentWindow = null;
                        continue;
                    }

                    strErrorMsg = "Exception occurred when attempting to show dialog: " + eShow.ToString();
                    return -1;
                }
                break;
            }

            // Get radio button selection.
            if (dialogInstance.m_eSelectedOption == DlgWelcome3.SelectedOption.Option1)
            {
                lSelectedOption = 1;
            }
            else
            {
                lSelectedOption = 2;
            }

            // Get checkbox selection.
            if (dialogInstance.m_bOption3 == true)
            {
                // Both outputs are written back regardless of which button closed the dialog.
                lOption3 = 1;
            }
            else
            {
                lOption3 = 2;
            }

            // Map result to value understood by InstallShield
            iResult = INSTALLSHIELD_NEXT;
            if (eResult == DialogResult.OK)
            {
                iResult = INSTALLSHIELD_NEXT;
            }
            if (eResult == DialogResult.Cancel)
            {
                iResult = INSTALLSHIELD_CANCEL;
            }
            if (eResult == DialogResult.Ignore)
            {
                iResult = INSTALLSHIELD_BACK;
            }

            return iResult;

            #endregion Show modal DlgWelcome3
        }

        #endregion

    }
}
