/*
 * A CheckBox that carries an IPUseCustom flag set by the designer code; painting is left entirely
 * to the base CheckBox.
 */
using System;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    class IPCheckBox : CheckBox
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

        public IPCheckBox() { }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
        }
    }
}
