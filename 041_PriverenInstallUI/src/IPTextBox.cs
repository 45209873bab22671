/*
 * A TextBox carrying an IPUseCustom flag set by the designer code; drawing is done by the base
 * TextBox.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    class IPTextBox : TextBox
    {
        private Boolean m_UseIPCustom;

        public Boolean IPUseCustom
        {
            get
            {
                return m_UseIPCustom;
            }
            set
            {
                m_UseIPCustom = value;
            }
        }

        public IPTextBox() { }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
        }
    }
}
