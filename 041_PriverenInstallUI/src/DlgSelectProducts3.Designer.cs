namespace Priveren.InstallUI
{
    partial class DlgSelectProducts3
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private IPLabel linkExplanation;
        private IPLabel linkExplanation2;
        private System.Windows.Forms.TableLayoutPanel SelectProductsPanel;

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
            this.linkExplanation = new Priveren.InstallUI.IPLabel();
            this.linkExplanation2 = new Priveren.InstallUI.IPLabel();
            this.SelectProductsPanel = new System.Windows.Forms.TableLayoutPanel();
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
            // linkExplanation
            // 
            this.linkExplanation.CSSClass = "font12 colormain";
            this.linkExplanation.Location = new System.Drawing.Point(231, 107);
            this.linkExplanation.Name = "linkExplanation";
            this.linkExplanation.Size = new System.Drawing.Size(507, 55);
            this.linkExplanation.TabIndex = 29;
            this.linkExplanation.TabStop = true;
            this.linkExplanation.Text = "linkLabel1";
            // 
            // linkExplanation2
            // 
            this.linkExplanation2.CSSClass = "font12 colormain dlgsp3explanation2";
            this.linkExplanation2.CSSDivClass = "colorhighlightbackground";
            this.linkExplanation2.BackColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(247)))), ((int)(((byte)(210)))));
            this.linkExplanation2.Location = new System.Drawing.Point(231, 165);
            this.linkExplanation2.Name = "linkExplanation2";
            this.linkExplanation2.Size = new System.Drawing.Size(507, 65);
            this.linkExplanation2.TabIndex = 30;
            this.linkExplanation2.TabStop = true;
            this.linkExplanation2.Text = "linkLabel2";
            this.linkExplanation2.VerticalTextAlign = Priveren.InstallUI.IPLabel.TextAlign.center;
            // 
            // SelectProductsPanel
            //
            this.SelectProductsPanel.ColumnCount = 1;
            this.SelectProductsPanel.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle());
            this.SelectProductsPanel.Location = new System.Drawing.Point(231, 234);
            this.SelectProductsPanel.Margin = new System.Windows.Forms.Padding(0);
            this.SelectProductsPanel.Name = "SelectProductsPanel";
            this.SelectProductsPanel.Padding = new System.Windows.Forms.Padding(5, 0, 23, 0);
            this.SelectProductsPanel.RowCount = 1;
            this.SelectProductsPanel.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.SelectProductsPanel.Size = new System.Drawing.Size(507, 260);
            this.SelectProductsPanel.TabIndex = 31;
            // 
            // DlgSelectProducts3
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(7F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.SelectProductsPanel);
            this.Controls.Add(this.linkExplanation2);
            this.Controls.Add(this.linkExplanation);
            this.Name = "DlgSelectProducts3";
            this.Text = "DlgSelectProducts3";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgSelectProducts3_FormClosing);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.linkExplanation, 0);
            this.Controls.SetChildIndex(this.linkExplanation2, 0);
            this.Controls.SetChildIndex(this.SelectProductsPanel, 0);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion
    }
}
