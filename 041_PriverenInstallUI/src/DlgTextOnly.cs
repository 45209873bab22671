using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
	/// <summary>
	/// Summary description for DlgTextOnly.
	/// </summary>
	public class DlgTextOnly : Dlg_Template
	{
		/// <summary>
		/// The text field to hold a block of text to be displayed to the user.
		/// </summary>
		public string m_strExplanation;
		private System.ComponentModel.IContainer components;

		private IPLabel label_Explanation;
		public DlgTextOnly()
		{
			InitializeComponent();
			m_strExplanation = "";
		}

		
		/// <summary>
		/// Initialize the instance of the class. This method must be called after the
		/// constructor is called, but before the dialog is shown.
		/// </summary>
		public Int32 InitDialogInstance()
		{
			// Always returns 0. The explanation replaces the label text loaded from resources,
			// even when m_strExplanation is left empty, so set it before this call.
			Int32 iRetVal = 0;

			// Initialize parent forms and controls.
			InitTemplateDialogInstance();
			
			// Set initial values for data input fields.
			label_Explanation.Text = m_strExplanation;
			
			return iRetVal;
		}

		/// <summary> 
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}

		#region Windows Form Designer generated code
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DlgTextOnly));
			this.label_Explanation = new Priveren.InstallUI.IPLabel();
			this.SuspendLayout();
			// 
			// button_Back
			// 
			this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(175)))), ((int)(((byte)(184)))), ((int)(((byte)(188)))));
			this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
			// 
			// button_Next
			// 
			this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(0)))), ((int)(((byte)(123)))), ((int)(((byte)(137)))));
			this.button_Next.FlatAppearance.BorderSize = 0;
			this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(33)))), ((int)(((byte)(156)))), ((int)(((byte)(165)))));
			// 
			// label_Explanation
			// 
			resources.ApplyResources(this.label_Explanation, "label_Explanation");
			this.label_Explanation.CSSClass = "font12 colormain";
			this.label_Explanation.Name = "label_Explanation";
			// 
			// DlgTextOnly
			// 
			resources.ApplyResources(this, "$this");
			this.Controls.Add(this.label_Explanation);
			this.Name = "DlgTextOnly";
			this.Controls.SetChildIndex(this.button_Back, 0);
			this.Controls.SetChildIndex(this.button_Next, 0);
			this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
			this.Controls.SetChildIndex(this.label_Explanation, 0);
			this.ResumeLayout(false);
			this.PerformLayout();

		}
		#endregion
	}
}
