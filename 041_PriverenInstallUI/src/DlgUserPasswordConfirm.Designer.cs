namespace Priveren.InstallUI
{
    partial class DlgUserPasswordConfirm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private IPLabel label_Explanation;
        private IPLabel label_UserCaption;
        private IPLabel label_PasswordCaption;
        private IPLabel label_ConfirmCaption;
        private IPTextBox textBox_User;
        private IPTextBox textBox_Password;
        private IPTextBox textBox_Confirm;
        private System.Windows.Forms.Panel panel_Footnote;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.label_UserCaption = new Priveren.InstallUI.IPLabel();
            this.label_PasswordCaption = new Priveren.InstallUI.IPLabel();
            this.label_ConfirmCaption = new Priveren.InstallUI.IPLabel();;
            this.textBox_User = new Priveren.InstallUI.IPTextBox();
            this.textBox_Password = new Priveren.InstallUI.IPTextBox();
            this.textBox_Confirm = new Priveren.InstallUI.IPTextBox();
            this.panel_Footnote = new System.Windows.Forms.Panel();
            this.SuspendLayout();
            // 
            // button_Back
            // 
            this.button_Back.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(175, 184, 188);
            this.button_Back.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            this.button_Back.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(226, 231, 232);
            // 
            // button_Next
            // 
            this.button_Next.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(0, 123, 137);
            this.button_Next.FlatAppearance.BorderSize = 0;
            this.button_Next.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            this.button_Next.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(33, 156, 165);
            // 
            // label_Explanation
            // 
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 110);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 110);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // label_UserCaption
            // 
            this.label_UserCaption.CSSClass = "font12 colormain";
            this.label_UserCaption.Location = new System.Drawing.Point(225, 226);
            this.label_UserCaption.Name = "label_UserCaption";
            this.label_UserCaption.Size = new System.Drawing.Size(280, 15);
            this.label_UserCaption.TabIndex = 29;
            this.label_UserCaption.Text = "User:";
            this.label_UserCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
            // 
            // label_PasswordCaption
            // 
            this.label_PasswordCaption.CSSClass = "font12 colormain";
            this.label_PasswordCaption.Location = new System.Drawing.Point(225, 291);
            this.label_PasswordCaption.Name = "label_PasswordCaption";
            this.label_PasswordCaption.Size = new System.Drawing.Size(340, 15);
            this.label_PasswordCaption.TabIndex = 30;
            this.label_PasswordCaption.Text = "Password:";
            this.label_PasswordCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
            // 
            // label_ConfirmCaption
            // 
            this.label_ConfirmCaption.CSSClass = "font12 colormain";
            this.label_ConfirmCaption.Location = new System.Drawing.Point(225, 341);
            this.label_ConfirmCaption.Name = "label_ConfirmCaption";
            this.label_ConfirmCaption.Size = new System.Drawing.Size(340, 15);
            this.label_ConfirmCaption.TabIndex = 31;
            this.label_ConfirmCaption.Text = "Confirm Password:";
            this.label_ConfirmCaption.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.bottom;
            // 
            // textBox_User
            // 
            this.textBox_User.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_User.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_User.IPUseCustom = false;
            this.textBox_User.Location = new System.Drawing.Point(226, 243);
            this.textBox_User.MaxLength = 512;
            this.textBox_User.Name = "textBox_User";
            this.textBox_User.Size = new System.Drawing.Size(340, 21);
            this.textBox_User.TabIndex = 4;
            // 
            // textBox_Password
            // 
            this.textBox_Password.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Password.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_Password.IPUseCustom = false;
            this.textBox_Password.Location = new System.Drawing.Point(226, 308);
            this.textBox_Password.MaxLength = 512;
            this.textBox_Password.Name = "textBox_Password";
            this.textBox_Password.PasswordChar = '*';
            this.textBox_Password.Size = new System.Drawing.Size(340, 21);
            this.textBox_Password.TabIndex = 5;
            // 
            // textBox_Confirm
            // 
            this.textBox_Confirm.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.textBox_Confirm.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.textBox_Confirm.IPUseCustom = false;
            this.textBox_Confirm.Location = new System.Drawing.Point(226, 358);
            this.textBox_Confirm.MaxLength = 512;
            this.textBox_Confirm.Name = "textBox_Confirm";
            this.textBox_Confirm.PasswordChar = '*';
            this.textBox_Confirm.Size = new System.Drawing.Size(340, 21);
            this.textBox_Confirm.TabIndex = 6;
            // 
            // panel_Footnote
            // 
            this.panel_Footnote.ForeColor = System.Drawing.Color.FromArgb(79, 80, 81);
            this.panel_Footnote.Location = new System.Drawing.Point(226, 403);
            this.panel_Footnote.Margin = new System.Windows.Forms.Padding(0);
            this.panel_Footnote.Name = "panel_Footnote";
            this.panel_Footnote.Size = new System.Drawing.Size(513, 80);
            this.panel_Footnote.TabIndex = 32;
            // 
            // DlgUserPasswordConfirm
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.panel_Footnote);
            this.Controls.Add(this.textBox_Confirm);
            this.Controls.Add(this.textBox_Password);
            this.Controls.Add(this.textBox_User);
            this.Controls.Add(this.label_ConfirmCaption);
            this.Controls.Add(this.label_PasswordCaption);
            this.Controls.Add(this.label_UserCaption);
            this.Controls.Add(this.label_Explanation);
            this.Name = "DlgUserPasswordConfirm";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgUserPasswordConfirm_FormClosing);
            this.Shown += new System.EventHandler(this.DlgUserPasswordConfirm_Shown);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.label_UserCaption, 0);
            this.Controls.SetChildIndex(this.label_PasswordCaption, 0);
            this.Controls.SetChildIndex(this.label_ConfirmCaption, 0);
            this.Controls.SetChildIndex(this.textBox_User, 0);
            this.Controls.SetChildIndex(this.textBox_Password, 0);
            this.Controls.SetChildIndex(this.textBox_Confirm, 0);
            this.Controls.SetChildIndex(this.panel_Footnote, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
