// Part of the CristiPotlog.Controls stand-in (see Wizard.cs): one page of a wizard. A Standard page
// paints a white header band with its Title, Description and the wizard's HeaderImage; Welcome and
// Finish pages paint a white page with the Title to the right of a left margin.

using System.Drawing;
using System.Windows.Forms;

namespace CristiPotlog.Controls
{
    public enum WizardPageStyle
    {
        Standard,
        Welcome,
        Finish,
        Custom
    }

    public class WizardPage : Panel
    {
        const int HeaderHeight = 64;
        const int WelcomeLeft = 170;

        WizardPageStyle style = WizardPageStyle.Standard;
        string title = string.Empty;
        string description = string.Empty;

        public WizardPage()
        {
            SetStyle(ControlStyles.ResizeRedraw | ControlStyles.OptimizedDoubleBuffer | ControlStyles.UserPaint | ControlStyles.AllPaintingInWmPaint, true);
        }

        public WizardPageStyle Style { get { return style; } set { style = value; Invalidate(); } }
        public string Title { get { return title; } set { title = value ?? string.Empty; Invalidate(); } }
        public string Description { get { return description; } set { description = value ?? string.Empty; Invalidate(); } }

        protected override void OnPaint(PaintEventArgs e)
        {
            base.OnPaint(e);
            Graphics g = e.Graphics;
            using (var titleFont = new Font(Font.FontFamily, Font.Size + 3, FontStyle.Bold))
            using (var boldFont = new Font(Font, FontStyle.Bold))
            {
                switch (style)
                {
                    case WizardPageStyle.Welcome:
                    case WizardPageStyle.Finish:
                        g.Clear(Color.White);
                        g.DrawString(title, titleFont, Brushes.Black, new RectangleF(WelcomeLeft, 12, Width - WelcomeLeft - 12, 48));
                        g.DrawString(description, Font, Brushes.Black, new RectangleF(WelcomeLeft, 64, Width - WelcomeLeft - 12, 40));
                        break;
                    case WizardPageStyle.Standard:
                        g.FillRectangle(Brushes.White, 0, 0, Width, HeaderHeight);
                        g.DrawLine(SystemPens.ControlDark, 0, HeaderHeight, Width, HeaderHeight);
                        Image image = (Parent as Wizard)?.HeaderImage;
                        int textRight = Width - 12;
                        if (image != null)
                        {
                            int size = HeaderHeight - 16;
                            g.DrawImage(image, new Rectangle(Width - size - 8, 8, size, size));
                            textRight -= size + 8;
                        }
                        g.DrawString(title, boldFont, Brushes.Black, new RectangleF(12, 10, textRight - 12, 18));
                        g.DrawString(description, Font, Brushes.Black, new RectangleF(24, 30, textRight - 24, 32));
                        break;
                }
            }
        }
    }
}
