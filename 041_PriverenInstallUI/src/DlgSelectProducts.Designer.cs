namespace Priveren.InstallUI {
    partial class DlgSelectProducts {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private Priveren.InstallUI.IPLabel label_Explanation;
        private System.Windows.Forms.TableLayoutPanel tableLayoutPanel_ProductList;
        private System.Windows.Forms.Button button_Refresh;


        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent() {
            this.label_Explanation = new Priveren.InstallUI.IPLabel();
            this.tableLayoutPanel_ProductList = new System.Windows.Forms.TableLayoutPanel();
            this.button_Refresh = new System.Windows.Forms.Button();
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
            this.label_Explanation.CSSClass = "font12 colormain";
            this.label_Explanation.Location = new System.Drawing.Point(225, 113);
            this.label_Explanation.Name = "label_Explanation";
            this.label_Explanation.Size = new System.Drawing.Size(513, 45);
            this.label_Explanation.TabIndex = 28;
            this.label_Explanation.Text = "Explanation";
            // 
            // tableLayoutPanel_ProductList
            // 
            this.tableLayoutPanel_ProductList.AutoScroll = true;
            this.tableLayoutPanel_ProductList.ColumnCount = 3;
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40F));
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 200F));
            this.tableLayoutPanel_ProductList.ColumnStyles.Add(new System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 300F));
            this.tableLayoutPanel_ProductList.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel);
            this.tableLayoutPanel_ProductList.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.tableLayoutPanel_ProductList.Location = new System.Drawing.Point(225, 168);
            this.tableLayoutPanel_ProductList.Name = "tableLayoutPanel_ProductList";
            this.tableLayoutPanel_ProductList.RowCount = 6;
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50F));
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle());
            this.tableLayoutPanel_ProductList.RowStyles.Add(new System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20F));
            this.tableLayoutPanel_ProductList.Size = new System.Drawing.Size(513, 310);
            this.tableLayoutPanel_ProductList.TabIndex = 29;
            this.tableLayoutPanel_ProductList.MouseEnter += new System.EventHandler(this.tableLayoutPanel_ProductList_MouseEnter);
            // 
            // button_Refresh
            // 
            this.button_Refresh.BackColor = System.Drawing.Color.White;
            this.button_Refresh.DialogResult = System.Windows.Forms.DialogResult.Retry;
            this.button_Refresh.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Refresh.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Refresh.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(((int)(((byte)(226)))), ((int)(((byte)(231)))), ((int)(((byte)(232)))));
            this.button_Refresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_Refresh.Font = new System.Drawing.Font("Arial", 13F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.button_Refresh.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(79)))), ((int)(((byte)(80)))), ((int)(((byte)(81)))));
            this.button_Refresh.Location = new System.Drawing.Point(225, 508);
            this.button_Refresh.Name = "button_Refresh";
            this.button_Refresh.Size = new System.Drawing.Size(100, 32);
            this.button_Refresh.TabIndex = 4;
            this.button_Refresh.Text = "Refresh";
            this.button_Refresh.UseVisualStyleBackColor = false;
            this.button_Refresh.Click += new System.EventHandler(this.button_Refresh_Click);
            // 
            // DlgSelectProducts
            // 
            this.ClientSize = new System.Drawing.Size(758, 560);
            this.Controls.Add(this.button_Refresh);
            this.Controls.Add(this.tableLayoutPanel_ProductList);
            this.Controls.Add(this.label_Explanation);
            this.KeyPreview = true;
            this.Name = "DlgSelectProducts";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.DlgSelectProducts_FormClosing);
            this.Shown += new System.EventHandler(this.DlgSelectProducts_Shown);
            this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.DlgSelectProducts_KeyDown);
            this.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.DlgSelectProducts_KeyPress);
            this.Controls.SetChildIndex(this.button_Back, 0);
            this.Controls.SetChildIndex(this.button_Next, 0);
            this.Controls.SetChildIndex(this.linkLabel_Cancel, 0);
            this.Controls.SetChildIndex(this.label_Explanation, 0);
            this.Controls.SetChildIndex(this.tableLayoutPanel_ProductList, 0);
            this.Controls.SetChildIndex(this.button_Refresh, 0);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
