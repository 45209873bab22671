using System;
using System.Drawing;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Priveren.InstallUI {
	/// <summary>
	/// Base form that other Dialog boxes are derived from
	/// </summary>
	public class Dlg_Template : System.Windows.Forms.Form {

		protected bool m_bConfirmDlgClosing;     //flag to indicate whether to ask user to confirm closing of dialog
                                             //set to false when Back or Next buttons are clicked
    
		//Used for moving the dialog around
		Point _MouseOffset;
		private bool isMouseDown;  // used to move the form when dragging the title panel on the dialog

		//member vars that can be passed in to InitTemplateDialogInstance()
		public string m_strErrorMsg;
		public string m_strWindowTitle;
		public string m_strDlgInstanceID;

    public const string PRODUCT_LOGO_WS_FTP = "WS_FTP";    // Logo for WS_FTP product
    public const string PRODUCT_LOGO_GATEWAY_2017 = "Gateway2017";    // Logo for Priveren(R) Gateway product
    public const string PRODUCT_LOGO_VALVOVEX = "ValvoVex";    // Logo for Priveren(R) ValvoVex product - DMZ and Cloud
    public const string PRODUCT_LOGO_VALVOVEX_TRANSFER = "ValvoVexTransfer";    // Logo for Priveren(R) ValvoVex Transfer product
    public const string PRODUCT_LOGO_VALVOVEX_AUTOMATION = "ValvoVexAutomation";    // Logo for Priveren(R) ValvoVex product
    public string m_strProductLogo;
		public string m_strInstallSteps;   //install step names, thought of as roadmap steps. A LIST of strings separated by commas
                                       //These comprise the left navigation, and they show the installer progression 
		public string m_strHighlightedStep;  
                                        //which install step to highlight = which install step we are currently on
		public string m_strHeading;        //string that goes at top right of dialog to name this dialog & what it's doing
		public string m_strNextButtonCaption;   //names that can be overridden from default names if desired for This Dlg instance
		public string m_strBackButtonCaption;
		public string m_strCancelButtonCaption;
		public bool m_bDisableNextButton;      //set to True to prevent user from going on to the next step. User can still cancel.
		public bool m_bDisableBackButton;      //set to True to prevent user from going back to last step e.g.
		public bool m_bDisableCancelButton;    //set to True to prevent user from canceling installation
    public bool m_bHideBackButton;       //set to True to hide the Back button
    public bool m_bHideCancelButton;     //set to True to hide the cancel button
		//member vars that can be set by subclass to change dialog text values
		public string m_strMsgBoxTitle_FormClosing;  //text to use on this dialog for any Form Closing message boxes; Is per dialog
		public string m_strMsg_FormClosing;
    public string m_strMsgBoxTitle_UsernameNonASCII;  //text to use on this dialog for any Username Non-ASCII message boxes; Is per dialog
		public string m_strMsg_UsernameNonASCII;
    public string m_strMsgBoxTitle_PasswordNonASCII;  //text to use on this dialog for any Password Non-ASCII message boxes; Is per dialog
		public string m_strMsg_PasswordNonASCII;
		public string m_strMsgBoxTitle_PasswordsDontMatch;  //text to use on this dialog for any Passwords Don't Match message boxes; Is per dialog
		public string m_strMsg_PasswordsDontMatch;

    #region Designer created variables

    private System.ComponentModel.IContainer components;

    private System.Windows.Forms.PictureBox pictureBox_Logo;
    private System.Windows.Forms.PictureBox pictureBox_LeftGraphic;
    private System.Windows.Forms.PictureBox pictureBox_BottomGraphic;
    private System.Windows.Forms.Panel panel_LogoPlaceholder;
    private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_Steps;
    protected System.Windows.Forms.LinkLabel linkLabel_Cancel;
    private IPLabel label_Heading;
    private System.Windows.Forms.Label label_DlgID;
    protected System.Windows.Forms.Button button_Back;
    protected System.Windows.Forms.Button button_Next;

    private System.Windows.Forms.Panel titlebar;
    private System.Windows.Forms.Label TitleText;
    private System.Windows.Forms.PictureBox TitleBackground;
    private System.Windows.Forms.Label label_Divider;
    private System.Windows.Forms.Label label_BorderLeft;
    private System.Windows.Forms.Label label_BorderRight;
    private System.Windows.Forms.Label label_BorderBottom;

    protected System.Windows.Forms.Button TitleClose;

    #endregion

    #region CreateParams

    protected override CreateParams CreateParams
    {
      get
      {
        CreateParams cp = base.CreateParams;
        // A window with FormBorderStyle.None has no frame, so this class style is the only thing
        // that gives it a shadow. The CreateParams override runs when the handle is created, not
        // on each access.
        cp.ClassStyle |= 0x00020000;  // CS_DROPSHADOW
        return cp;
      }
    }
    #endregion

    //Constructor
    public Dlg_Template () {
			InitializeComponent();

			//initialize member data
			m_bConfirmDlgClosing = true;  //flag to indicate whether to ask user to confirm closing of dialog
                                    //set to false when Back or Next buttons are clicked
			m_strErrorMsg = "";
			m_strWindowTitle = "";
			m_strProductLogo = "";
			m_strInstallSteps = "";
			m_strHighlightedStep = "";
			m_strHeading = "";
			m_strNextButtonCaption = "";
			m_strBackButtonCaption = "";
			m_strCancelButtonCaption = "";
			m_bDisableNextButton = false;
			m_bDisableBackButton = false;
			m_bDisableCancelButton = false;
      m_bHideBackButton = false;
      m_bHideCancelButton = false;
			m_strMsgBoxTitle_FormClosing = "Installation Question";
			m_strMsg_FormClosing = "Are you sure you want to cancel?";
      m_strMsgBoxTitle_UsernameNonASCII = "Installation Error";
			m_strMsg_UsernameNonASCII = "";
      m_strMsgBoxTitle_PasswordNonASCII = "Installation Error";
			m_strMsg_PasswordNonASCII = "";
			m_strMsgBoxTitle_PasswordsDontMatch = "Installation Error";
			m_strMsg_PasswordsDontMatch = "Password and confirmation do not match.";
			
			//flag to keep track of mouse state.
			//used in MouseMove event to communicate that the Mouse down event already occurred on this dialog
			this.isMouseDown = false;
		}

   /// <summary>
   /// Applies the member settings (title, heading, buttons, logo, install steps) to the dialog
   /// </summary>
   /// <returns>0 for success</returns>
   public int InitTemplateDialogInstance()
   {
     // Nothing below changes this value, so the method always returns 0.
     int intRetVal = 0;


     //set text on this dialog from the member variables
     this.TitleText.Text = this.m_strWindowTitle;
     this.Text = this.m_strWindowTitle;
     this.label_DlgID.Text = this.m_strDlgInstanceID;
     // The ID text is kept on the form but shrunk to 1x1 pixels so it is not seen on screen.
     this.label_DlgID.Size = new Size(1, 1);
     this.label_Heading.Text = this.m_strHeading;
     
     // Headings longer than 35 characters need the font size decreased, otherwise part of the text is cut-off
     if (this.label_Heading.Text.Length > 35)
     {
       // These checks are separate ifs, not else-ifs, so the last matching one wins. For example,
       // a 48-character heading passes the 35, 40 and 45 tests and ends at font18. The thresholds
       // must stay in ascending order.
       this.label_Heading.CSSClass = "font22 colorpriveren";
     }
     // Headings longer than 40 characters need the font size decreased, otherwise part of the text is cut-off
     if (this.label_Heading.Text.Length > 40)
     {
       this.label_Heading.CSSClass = "font20 colorpriveren";
     }
     // Headings longer than 45 characters need the font size decreased, otherwise part of the text is cut-off
     if (this.label_Heading.Text.Length > 45)
     {
       this.label_Heading.CSSClass = "font18 colorpriveren";
     }
     // Headings longer than 50 characters need the font size decreased, otherwise part of the text is cut-off
     if (this.label_Heading.Text.Length > 50)
     {
       this.label_Heading.CSSClass = "font16 colorpriveren";
     }

     // Buttons and links
     if (this.m_strNextButtonCaption.Length > 0)
     {
       this.button_Next.Text = this.m_strNextButtonCaption;
     }
     if (this.m_strBackButtonCaption.Length > 0)
     {
       this.button_Back.Text = this.m_strBackButtonCaption;
     }
     if (this.m_strCancelButtonCaption.Length > 0)
     {
       this.linkLabel_Cancel.Text = this.m_strCancelButtonCaption;
     }
     if (this.m_bDisableNextButton)
     {
       this.button_Next.Enabled = false;
     }
     if (this.m_bDisableBackButton)
     {
       this.button_Back.Enabled = false;
     }
     if (this.m_bDisableCancelButton)
     {
       this.linkLabel_Cancel.Enabled = false;
     }
     if (this.m_bHideBackButton)
     {
       this.button_Back.Visible = false;
     }
     if (this.m_bHideCancelButton)
     {
       this.linkLabel_Cancel.Visible = false;
     }

     //Picking the product logo
     if (String.Compare(this.m_strProductLogo, Dlg_Template.PRODUCT_LOGO_WS_FTP, true) == 0)
     {
       Bitmap bmSourceLogo = global::Priveren.InstallUI.Properties.Resources.logo_WS_FTP_142x60;
       // The placeholder only grows to fit the logo and never shrinks, so a short logo keeps the
       // designer height of 34.
       if (panel_LogoPlaceholder.Height < bmSourceLogo.Height)
       {
          panel_LogoPlaceholder.Height = bmSourceLogo.Height;
       }

       this.pictureBox_Logo.BackgroundImage = bmSourceLogo;
       this.pictureBox_Logo.Height = bmSourceLogo.Height;
       this.pictureBox_Logo.Width = bmSourceLogo.Width;
     } 
     else if (String.Compare(this.m_strProductLogo, Dlg_Template.PRODUCT_LOGO_GATEWAY_2017, true) == 0)
     {
       Bitmap bmSourceLogo = global::Priveren.InstallUI.Properties.Resources.PriverenGateway_142x60;
       if (panel_LogoPlaceholder.Height < bmSourceLogo.Height)
       {
         panel_LogoPlaceholder.Height = bmSourceLogo.Height;
       }

       this.pictureBox_Logo.BackgroundImage = bmSourceLogo;
       this.pictureBox_Logo.Height = bmSourceLogo.Height;
       this.pictureBox_Logo.Width = bmSourceLogo.Width;
     }
     else if (String.Compare(this.m_strProductLogo, Dlg_Template.PRODUCT_LOGO_VALVOVEX, true) == 0)
     {
       Bitmap bmSourceLogo = global::Priveren.InstallUI.Properties.Resources.PriverenValvoVex_142x60;
       if (panel_LogoPlaceholder.Height < bmSourceLogo.Height)
       {
         panel_LogoPlaceholder.Height = bmSourceLogo.Height;
       }

       this.pictureBox_Logo.BackgroundImage = bmSourceLogo;
       this.pictureBox_Logo.Height = bmSourceLogo.Height;
       this.pictureBox_Logo.Width = bmSourceLogo.Width;
     }
     else if (String.Compare(this.m_strProductLogo, Dlg_Template.PRODUCT_LOGO_VALVOVEX_TRANSFER, true) == 0)
     {
       Bitmap bmSourceLogo = global::Priveren.InstallUI.Properties.Resources.logo_ValvoVexTransfer_144x60;
       if (panel_LogoPlaceholder.Height < bmSourceLogo.Height)
       {
         panel_LogoPlaceholder.Height = bmSourceLogo.Height;
       }

       this.pictureBox_Logo.BackgroundImage = bmSourceLogo;
       this.pictureBox_Logo.Height = bmSourceLogo.Height;
       this.pictureBox_Logo.Width = bmSourceLogo.Width;
     }
     else if (String.Compare(this.m_strProductLogo, Dlg_Template.PRODUCT_LOGO_VALVOVEX_AUTOMATION, true) == 0)
     {
       Bitmap bmSourceLogo = global::Priveren.InstallUI.Properties.Resources.logo_ValvoVexAutomation_144x60;
       if (panel_LogoPlaceholder.Height < bmSourceLogo.Height)
       {
         panel_LogoPlaceholder.Height = bmSourceLogo.Height;
       }

       this.pictureBox_Logo.BackgroundImage = bmSourceLogo;
       this.pictureBox_Logo.Height = bmSourceLogo.Height;
       this.pictureBox_Logo.Width = bmSourceLogo.Width;
     }
     else  //WUG
     {
       Bitmap bmSourceLogo = global::Priveren.InstallUI.Properties.Resources.logo_WUG_144x60;
       if (panel_LogoPlaceholder.Height < bmSourceLogo.Height)
       {
         panel_LogoPlaceholder.Height = bmSourceLogo.Height;
       }
     
       this.pictureBox_Logo.BackgroundImage = bmSourceLogo;
       this.pictureBox_Logo.Height = bmSourceLogo.Height;
       this.pictureBox_Logo.Width = bmSourceLogo.Width;
     }

     //Add the step components on the left
     if (m_strInstallSteps.Length == 0)
     {
       this.tableLayoutPanel_Steps.Visible = false;
     }
     else  //split into steps and show them
     {
       //split into an array
       string[] strSteps = m_strInstallSteps.Split(',');
       int ndx = 0;
       // Stays false until the row whose name matches m_strHighlightedStep. Rows before it get the
       // completed marker, and rows after it get no marker. If no name matches, every row shows as
       // completed in the "before" colour.
       bool bHighlightComplete = false;  //will change to true once the highlighted step is drawn.
       foreach (string strStepName in strSteps)
       {
         //step status graphic as a narrow picture box
         PictureBox pictureBoxStep = new PictureBox();
         pictureBoxStep.Name = "Row_" + ndx + "_graphic";
         pictureBoxStep.Size = new Size(16, 30);
         pictureBoxStep.Margin = new Padding(0, 5, 0, 1);
         pictureBoxStep.Dock = DockStyle.Left;
         pictureBoxStep.BackgroundImageLayout = ImageLayout.Center;
         pictureBoxStep.Anchor = AnchorStyles.Left;

         // Matching ignores case. Two entries with the same name are both drawn as current.
         if (String.Compare(strStepName, m_strHighlightedStep, true) == 0) //if it matches, this is the current step
         {
           //show the current step marker
           pictureBoxStep.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.InstallLeftNavNext;
           bHighlightComplete = true;
         }
         else if (!bHighlightComplete) //this step is above the current step. Show the checkmark for completed step
         {
           pictureBoxStep.BackgroundImage = global::Priveren.InstallUI.Properties.Resources.InstallLeftNavComplete;
         }

         // Rows past the designer's RowCount of 2 are added by the table as needed. Each row is 36
         // pixels high, so about ten rows fit under the 372-pixel maximum height.
         this.tableLayoutPanel_Steps.Controls.Add(pictureBoxStep, 0, ndx);

         //step name as a label
         IPLabel labelStep = new IPLabel();
         labelStep.CSSDivClass = "colorroadmapbackground";
         // Control names are 1-based here, while the picture names and table rows are 0-based.
         labelStep.Name = "Step " + (ndx + 1);
         labelStep.Size = new Size(155, 36);
         labelStep.AutoSize = false;
         labelStep.Margin = new Padding(0, 0, 0, 0);
         labelStep.Dock = DockStyle.None;
         labelStep.Text = strStepName;
         labelStep.VerticalTextAlign = IPLabel.TextAlign.center;

         if (String.Compare(strStepName, m_strHighlightedStep, true) == 0) // this is the current step
         {
           labelStep.CSSClass = "font12 padding5left colorpriveren bold";
           bHighlightComplete = true;
         }
         else if (bHighlightComplete) //this step is below the current step.  
         {
           labelStep.CSSClass = "font12 padding5left colorroadmapafter bold";
         }
         else //this step is above the current step. 
         {
           labelStep.CSSClass = "font12 padding5left colorroadmapbefore bold";
         }

         this.tableLayoutPanel_Steps.Controls.Add(labelStep, 1, ndx);

         ndx++;
       }//end foreach

     }//end else
     return intRetVal;
   }//end InitTemplateDialogInstance()

    
    //Event handlers


		// overridable functions from the form class
		protected virtual void Dlg_Template_FormClosing(object sender, System.Windows.Forms.FormClosingEventArgs e) {
			// Next and Back clear the flag before the form closes, so they close without a prompt.
			// Cancel sets it again.
			if(m_bConfirmDlgClosing) {
				if (m_strMsg_FormClosing.Length == 0 || String.Compare( m_strMsg_FormClosing, "<<none>>", true ) == 0) {  // no message, don't prompt for closing
					e.Cancel = false;
					return;
				}

				//If the user answers No, keep the dialog open
				if(MessageBox.Show(this, m_strMsg_FormClosing, m_strMsgBoxTitle_FormClosing, MessageBoxButtons.YesNo) == DialogResult.No)	
				{
					// Cancelling the close keeps the modal dialog open, and the caller sees no
					// result.
					e.Cancel = true; 
					return ;
				}
        e.Cancel = false;
			} //end if confirm Closing
		}//end Dlg_Template_FormClosing()


    virtual protected void button_Next_Click(object sender, System.EventArgs e)
    {
      // Next has DialogResult.OK, so the modal form closes after this click. The flag must be
      // cleared here, before FormClosing runs, or the cancel prompt would appear.
      m_bConfirmDlgClosing = false;
    }

    virtual protected void button_Back_Click(object sender, System.EventArgs e)
    {
      // Back carries DialogResult.Ignore and likewise closes the form, so it also skips the
      // prompt.
      m_bConfirmDlgClosing = false;
    }

		virtual protected void linkLabel_Cancel_Click(object sender, System.EventArgs e)
		{
			// This turns the prompt back on even after an earlier Next or Back, so cancelling
			// always asks. Both the Click and LinkClicked handlers are wired to this same
			// sequence.
			m_bConfirmDlgClosing = true;
      DialogResult = DialogResult.Cancel;
			Close();
    }

    virtual protected void linkLabel_Cancel_LinkClicked(object sender, System.Windows.Forms.LinkLabelLinkClickedEventArgs e)
    {
      m_bConfirmDlgClosing = true;
      DialogResult = DialogResult.Cancel;
      Close();
    }
		    
    private void Dlg_Template_KeyDown (object sender, System.Windows.Forms.KeyEventArgs e) 
		{

		}// end method Dlg_Template_KeyDown
        
    private void Dlg_Template_KeyPress(object sender, System.Windows.Forms.KeyPressEventArgs e)
    {
 
		}//End Dlg_Template_KeyPress
    
    
    /// <summary>
    /// Called when the form's title bar is clicked on.
    /// Used to move the form around (since the default title bar has been made invisible)
    /// </summary>
    private void TitlePanel_MouseDown(object sender, MouseEventArgs e)
    {
        if (e.Button == MouseButtons.Left)
        {
            // e.X and e.Y are relative to the control that raised the event, either TitleText or
            // TitleBackground, not to the form.
            _MouseOffset = new Point(e.X, e.Y);
            isMouseDown = true; 

        }

   }//end TitlePanel_MouseDown


    /// <summary>
    ///  Called when the mouse moves over the title bar; drags the form while the left button is held
    /// </summary>
    private void TitlePanel_MouseMove(object sender, MouseEventArgs e)
    {
   
        // This is set only by a left-button press on the title controls, so plain hovering never
        // moves the form.
        if (isMouseDown) // make sure the mouse down event already occurred on this form 
        {
            //Get position of cursor on screen
            Point currentMousePos = Control.MousePosition; 

            //current position - mouse click offset relative to form location = new form location
            currentMousePos.X -= _MouseOffset.X;
            // For example, with the cursor at screen point (500,300) and an offset of (40,10), the
            // form moves to (460,290).
            currentMousePos.Y -= _MouseOffset.Y;

            //Move form to a new location
            Location = currentMousePos;
        }

    }


    private void TitlePanel_MouseUp(object sender, MouseEventArgs e)
    {
        if(e.Button == MouseButtons.Left)
        {
            // Only the left button ends the drag, matching the button that started it.
            this.isMouseDown = false;
        }
    }

    /// <summary>
    /// Closes the form
    /// </summary>
    void TitlePanel_CloseButton(object sender, EventArgs e)
    {
        // The close button does not touch m_bConfirmDlgClosing, so FormClosing decides from its
        // current value whether to ask.
        DialogResult = DialogResult.Cancel;
        Close();
    }

    private void TitleClose_OnMouseHover(object sender, EventArgs e)
    {
      // The hover, press and release images are swapped only through these handlers. Leaving the
      // button without releasing does not reset the image.
      this.TitleClose.Image = global::Priveren.InstallUI.Properties.Resources.I_Close_16px_hover;
    }

    private void TitleClose_OnMousePress(object sender, MouseEventArgs e)
    {
      this.TitleClose.Image = global::Priveren.InstallUI.Properties.Resources.I_Close_16px_press;
    }

    private void TitleClose_OnMouseUp(object sender, MouseEventArgs e)
    {
      this.TitleClose.Image = global::Priveren.InstallUI.Properties.Resources.I_Close_16px_normal;
    }
    
    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose( bool disposing ){
      // The base class disposes the child controls. Only the components container is handled here.
      if( disposing ){
        if (components != null){
          components.Dispose();
        }
      }
      base.Dispose( disposing );
    }

    #region Windows Form Designer generated code

    /// <summary>
    /// Required method for Designer support - do not modify 
    /// the contents of this method with the code editor.
    /// </summary>
    private void InitializeComponent()
    {
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Dlg_Template));
      this.button_Back = new System.Windows.Forms.Button();
      this.button_Next = new System.Windows.Forms.Button();
      this.pictureBox_BottomGraphic = new System.Windows.Forms.PictureBox();
      this.pictureBox_LeftGraphic = new System.Windows.Forms.PictureBox();
      this.pictureBox_Logo = new System.Windows.Forms.PictureBox();
      this.panel_LogoPlaceholder = new System.Windows.Forms.Panel();
      this.tableLayoutPanel_Steps = new System.Windows.Forms.TableLayoutPanel();
      this.linkLabel_Cancel = new System.Windows.Forms.LinkLabel();
      this.label_DlgID = new System.Windows.Forms.Label();
      this.titlebar = new System.Windows.Forms.Panel();
      this.TitleClose = new System.Windows.Forms.Button();
      this.TitleText = new System.Windows.Forms.Label();
      this.TitleBackground = new System.Windows.Forms.PictureBox();
      this.label_Divider = new System.Windows.Forms.Label();
      this.label_BorderLeft = new System.Windows.Forms.Label();
      this.label_BorderRight = new System.Windows.Forms.Label();
      this.label_BorderBottom = new System.Windows.Forms.Label();
      this.label_Heading = new Priveren.InstallUI.IPLabel();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_BottomGraphic)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_LeftGraphic)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Logo)).BeginInit();
      this.panel_LogoPlaceholder.SuspendLayout();
      this.titlebar.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.TitleBackground)).BeginInit();
      this.SuspendLayout();
      // 
      // button_Back
      // 
      this.button_Back.BackColor = System.Drawing.Color.White;
      this.button_Back.DialogResult = System.Windows.Forms.DialogResult.Ignore;
      this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
      this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
      this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
      this.button_Back.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.button_Back.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
      this.button_Back.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
      this.button_Back.Location = new System.Drawing.Point(533, 508);
      this.button_Back.Name = "button_Back";
      this.button_Back.Size = new System.Drawing.Size(100, 32);
      this.button_Back.TabIndex = 2;
      this.button_Back.Text = "Back";
      this.button_Back.UseVisualStyleBackColor = false;
      this.button_Back.Click += new System.EventHandler(this.button_Back_Click);
      // 
      // button_Next
      // 
      this.button_Next.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
      this.button_Next.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
      this.button_Next.FlatAppearance.BorderSize = 0;
      this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
      this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
      this.button_Next.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.button_Next.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
      this.button_Next.ForeColor = System.Drawing.Color.White;
      this.button_Next.Location = new System.Drawing.Point(638, 508);
      this.button_Next.Name = "button_Next";
      this.button_Next.Size = new System.Drawing.Size(100, 32);
      this.button_Next.TabIndex = 1;
      this.button_Next.Text = "Next";
      this.button_Next.UseVisualStyleBackColor = false;
      this.button_Next.Click += new System.EventHandler(this.button_Next_Click);
      // 
      // pictureBox_BottomGraphic
      // 
      this.pictureBox_BottomGraphic.BackColor = System.Drawing.Color.White;
      this.pictureBox_BottomGraphic.Location = new System.Drawing.Point(205, 498);
      this.pictureBox_BottomGraphic.Name = "pictureBox_BottomGraphic";
      this.pictureBox_BottomGraphic.Size = new System.Drawing.Size(553, 62);
      this.pictureBox_BottomGraphic.TabIndex = 4;
      this.pictureBox_BottomGraphic.TabStop = false;
      // 
      // pictureBox_LeftGraphic
      // 
      this.pictureBox_LeftGraphic.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
      this.pictureBox_LeftGraphic.Location = new System.Drawing.Point(0, 48);
      this.pictureBox_LeftGraphic.Margin = new System.Windows.Forms.Padding(0);
      this.pictureBox_LeftGraphic.Name = "pictureBox_LeftGraphic";
      this.pictureBox_LeftGraphic.Size = new System.Drawing.Size(205, 512);
      this.pictureBox_LeftGraphic.TabIndex = 1;
      this.pictureBox_LeftGraphic.TabStop = false;
      // 
      // pictureBox_Logo
      // 
      this.pictureBox_Logo.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)));
      this.pictureBox_Logo.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
      this.pictureBox_Logo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
      this.pictureBox_Logo.ImageLocation = "";
      this.pictureBox_Logo.Location = new System.Drawing.Point(7, 0);
      this.pictureBox_Logo.Margin = new System.Windows.Forms.Padding(0);
      this.pictureBox_Logo.Name = "pictureBox_Logo";
      this.pictureBox_Logo.Size = new System.Drawing.Size(144, 34);
      this.pictureBox_Logo.TabIndex = 0;
      this.pictureBox_Logo.TabStop = false;
      // 
      // panel_LogoPlaceholder
      // 
      this.panel_LogoPlaceholder.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
      this.panel_LogoPlaceholder.Controls.Add(this.pictureBox_Logo);
      this.panel_LogoPlaceholder.Location = new System.Drawing.Point(20, 68);
      this.panel_LogoPlaceholder.Name = "panel_LogoPlaceholder";
      this.panel_LogoPlaceholder.Size = new System.Drawing.Size(165, 34);
      this.panel_LogoPlaceholder.TabIndex = 20;
      // 
      // tableLayoutPanel_Steps
      // 
      this.tableLayoutPanel_Steps.AutoSize = true;
      this.tableLayoutPanel_Steps.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(247)))), ((int)(((byte)(248)))), ((int)(((byte)(249)))));
      this.tableLayoutPanel_Steps.ColumnCount = 2;
      this.tableLayoutPanel_Steps.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 16F));
      this.tableLayoutPanel_Steps.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
      this.tableLayoutPanel_Steps.Location = new System.Drawing.Point(20, 175);
      this.tableLayoutPanel_Steps.MaximumSize = new System.Drawing.Size(175, 372);
      this.tableLayoutPanel_Steps.Name = "tableLayoutPanel_Steps";
      this.tableLayoutPanel_Steps.RowCount = 2;
      this.tableLayoutPanel_Steps.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.tableLayoutPanel_Steps.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50F));
      this.tableLayoutPanel_Steps.Size = new System.Drawing.Size(175, 60);
      this.tableLayoutPanel_Steps.TabIndex = 21;
      // 
      // linkLabel_Cancel
      // 
      this.linkLabel_Cancel.ActiveLinkColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
      this.linkLabel_Cancel.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
      this.linkLabel_Cancel.LinkColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
      this.linkLabel_Cancel.Location = new System.Drawing.Point(428, 508);
      this.linkLabel_Cancel.Name = "linkLabel_Cancel";
      this.linkLabel_Cancel.Size = new System.Drawing.Size(100, 32);
      this.linkLabel_Cancel.TabIndex = 3;
      this.linkLabel_Cancel.TabStop = true;
      this.linkLabel_Cancel.Text = "Cancel";
      this.linkLabel_Cancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
      this.linkLabel_Cancel.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.linkLabel_Cancel_LinkClicked);
      this.linkLabel_Cancel.Click += new System.EventHandler(this.linkLabel_Cancel_Click);
      // 
      // label_DlgID
      // 
      this.label_DlgID.Location = new System.Drawing.Point(17, 526);
      this.label_DlgID.Name = "label_DlgID";
      this.label_DlgID.Size = new System.Drawing.Size(115, 18);
      this.label_DlgID.TabIndex = 22;
      this.label_DlgID.Text = "Dlg ID (for automation)";
      // 
      // titlebar
      // 
      this.titlebar.BackColor = System.Drawing.Color.DimGray;
      this.titlebar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
      this.titlebar.Controls.Add(this.TitleClose);
      this.titlebar.Controls.Add(this.TitleText);
      this.titlebar.Controls.Add(this.TitleBackground);
      this.titlebar.Font = new System.Drawing.Font("Arial Narrow", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
      this.titlebar.ForeColor = System.Drawing.SystemColors.ControlDarkDark;
      this.titlebar.Location = new System.Drawing.Point(0, 0);
      this.titlebar.Margin = new System.Windows.Forms.Padding(0);
      this.titlebar.Name = "titlebar";
      this.titlebar.Size = new System.Drawing.Size(758, 48);
      this.titlebar.TabIndex = 28;
      // 
      // TitleClose
      // 
      this.TitleClose.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
      this.TitleClose.DialogResult = System.Windows.Forms.DialogResult.Cancel;
      this.TitleClose.FlatAppearance.BorderSize = 0;
      this.TitleClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.TitleClose.Image = ((System.Drawing.Image)(resources.GetObject("TitleClose.Image")));
      this.TitleClose.Location = new System.Drawing.Point(720, 12);
      this.TitleClose.Margin = new System.Windows.Forms.Padding(0);
      this.TitleClose.Name = "TitleClose";
      this.TitleClose.Size = new System.Drawing.Size(23, 23);
      this.TitleClose.TabIndex = 0;
      this.TitleClose.TabStop = false;
      this.TitleClose.UseVisualStyleBackColor = false;
      this.TitleClose.Click += new System.EventHandler(this.TitlePanel_CloseButton);
      this.TitleClose.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TitleClose_OnMousePress);
      this.TitleClose.MouseHover += new System.EventHandler(this.TitleClose_OnMouseHover);
      this.TitleClose.MouseUp += new System.Windows.Forms.MouseEventHandler(this.TitleClose_OnMouseUp);
      // 
      // TitleText
      // 
      this.TitleText.AutoSize = true;
      this.TitleText.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
      this.TitleText.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.TitleText.Font = new System.Drawing.Font("Arial", 18F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
      this.TitleText.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(239)))), ((int)(((byte)(242)))), ((int)(((byte)(242)))));
      this.TitleText.Location = new System.Drawing.Point(15, 14);
      this.TitleText.Margin = new System.Windows.Forms.Padding(0);
      this.TitleText.Name = "TitleText";
      this.TitleText.Size = new System.Drawing.Size(44, 21);
      this.TitleText.TabIndex = 1;
      this.TitleText.Text = "Title";
      this.TitleText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
      this.TitleText.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseDown);
      this.TitleText.MouseMove += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseMove);
      this.TitleText.MouseUp += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseUp);
      // 
      // TitleBackground
      // 
      this.TitleBackground.BackColor = System.Drawing.Color.DodgerBlue;
      this.TitleBackground.Image = ((System.Drawing.Image)(resources.GetObject("TitleBackground.Image")));
      this.TitleBackground.InitialImage = null;
      this.TitleBackground.Location = new System.Drawing.Point(0, 0);
      this.TitleBackground.Margin = new System.Windows.Forms.Padding(0);
      this.TitleBackground.Name = "TitleBackground";
      this.TitleBackground.Size = new System.Drawing.Size(758, 48);
      this.TitleBackground.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
      this.TitleBackground.TabIndex = 2;
      this.TitleBackground.TabStop = false;
      this.TitleBackground.MouseDown += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseDown);
      this.TitleBackground.MouseMove += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseMove);
      this.TitleBackground.MouseUp += new System.Windows.Forms.MouseEventHandler(this.TitlePanel_MouseUp);
      // 
      // label_Divider
      // 
      this.label_Divider.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.label_Divider.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(202)))), ((int)(((byte)(213)))), ((int)(((byte)(216)))));
      this.label_Divider.Location = new System.Drawing.Point(205, 48);
      this.label_Divider.Name = "label_Divider";
      this.label_Divider.Size = new System.Drawing.Size(2, 512);
      this.label_Divider.TabIndex = 25;
      // 
      // label_BorderLeft
      // 
      this.label_BorderLeft.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.label_BorderLeft.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(202)))), ((int)(((byte)(213)))), ((int)(((byte)(216)))));
      this.label_BorderLeft.Location = new System.Drawing.Point(0, 48);
      this.label_BorderLeft.Name = "label_BorderLeft";
      this.label_BorderLeft.Size = new System.Drawing.Size(2, 512);
      this.label_BorderLeft.TabIndex = 29;
      // 
      // label_BorderRight
      // 
      this.label_BorderRight.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.label_BorderRight.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(202)))), ((int)(((byte)(213)))), ((int)(((byte)(216)))));
      this.label_BorderRight.Location = new System.Drawing.Point(757, 48);
      this.label_BorderRight.Name = "label_BorderRight";
      this.label_BorderRight.Size = new System.Drawing.Size(2, 512);
      this.label_BorderRight.TabIndex = 30;
      // 
      // label_BorderBottom
      // 
      this.label_BorderBottom.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
      this.label_BorderBottom.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(202)))), ((int)(((byte)(213)))), ((int)(((byte)(216)))));
      this.label_BorderBottom.Location = new System.Drawing.Point(0, 559);
      this.label_BorderBottom.Name = "label_BorderBottom";
      this.label_BorderBottom.Size = new System.Drawing.Size(758, 2);
      this.label_BorderBottom.TabIndex = 31;
      // 
      // label_Heading
      // 
      this.label_Heading.AllowWebBrowserDrop = false;
      this.label_Heading.CSSClass = "font24 colorpriveren";
      this.label_Heading.CSSDivClass = "";
      this.label_Heading.Location = new System.Drawing.Point(225, 55);
      this.label_Heading.Margin = new System.Windows.Forms.Padding(0);
      this.label_Heading.Name = "label_Heading";
      this.label_Heading.ScriptErrorsSuppressed = true;
      this.label_Heading.ScrollBarsEnabled = false;
      this.label_Heading.Size = new System.Drawing.Size(525, 50);
      this.label_Heading.TabIndex = 23;
      this.label_Heading.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.center;
      // 
      // Dlg_Template
      // 
      this.AcceptButton = this.button_Next;
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
      this.BackColor = System.Drawing.Color.White;
      this.CancelButton = this.linkLabel_Cancel;
      this.ClientSize = new System.Drawing.Size(758, 560);
      this.Controls.Add(this.label_BorderBottom);
      this.Controls.Add(this.label_BorderRight);
      this.Controls.Add(this.label_BorderLeft);
      this.Controls.Add(this.label_DlgID);
      this.Controls.Add(this.label_Heading);
      this.Controls.Add(this.label_Divider);
      this.Controls.Add(this.linkLabel_Cancel);
      this.Controls.Add(this.button_Next);
      this.Controls.Add(this.tableLayoutPanel_Steps);
      this.Controls.Add(this.panel_LogoPlaceholder);
      this.Controls.Add(this.button_Back);
      this.Controls.Add(this.pictureBox_BottomGraphic);
      this.Controls.Add(this.pictureBox_LeftGraphic);
      this.Controls.Add(this.titlebar);
      this.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
      this.MaximizeBox = false;
      this.MaximumSize = new System.Drawing.Size(758, 560);
      this.MinimizeBox = false;
      this.MinimumSize = new System.Drawing.Size(758, 560);
      this.Name = "Dlg_Template";
      this.ShowIcon = false;
      this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
      this.Text = "Priveren InstallUtilsCs dialog template";
      this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Dlg_Template_FormClosing);
      this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.Dlg_Template_KeyDown);
      this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.Dlg_Template_KeyPress);
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_BottomGraphic)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_LeftGraphic)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.pictureBox_Logo)).EndInit();
      this.panel_LogoPlaceholder.ResumeLayout(false);
      this.titlebar.ResumeLayout(false);
      this.titlebar.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.TitleBackground)).EndInit();
      this.ResumeLayout(false);
      this.PerformLayout();

    }
    #endregion

  }//end class
}
