/*
 * A RadioButton that stores on, off and border colours plus an IPUseCustom flag; painting is left
 * to the base RadioButton.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    class IPRadioButton : RadioButton
    {
        private Color m_OnColor;
        private Color m_OffColor;
        private Color m_BorderColor;
        private Boolean m_UseIPCustom;

        /// <summary>
        /// This setter and the next two map White or Transparent to Color.Empty, so reading back
        /// after assigning either gives Color.Empty; any other colour is stored as given.
        /// </summary>
        public Color IPOnColor
        {
            get
            {
                return m_OnColor;
            }
            set
            {
                if ((value == Color.White) || (value == Color.Transparent))
                {
                    this.m_OnColor = Color.Empty;
                    return;
                }
                this.m_OnColor = value;
            }
        }

        public Color IPOffColor
        {
            get
            {
                return m_OffColor;
            }
            set
            {
                if ((value == Color.White) || (value == Color.Transparent))
                {
                    this.m_OffColor = Color.Empty;
                    return;
                }
                this.m_OffColor = value;
            }
        }

        public Color IPBorderColor
        {
            get
            {
                return m_BorderColor;
            }
            set
            {
                if ((value == Color.White) || (value == Color.Transparent))
                {
                    this.m_BorderColor = Color.Empty;
                    return;
                }
                this.m_BorderColor = value;
            }
        }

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

        public IPRadioButton() { }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
        }
    }
}
