/*
 * Draws a ProgressBar as a flat, anti-aliased rounded bar in place of the system style. OnPaint
 * first covers the whole control with the parent's back color. It then paints a border shape, an
 * inner background shape one pixel smaller, and a fill whose width is the value's share of the
 * range. Each shape comes from CreateRoundedRectangle, which builds a closed path with a chosen
 * set of rounded corners.
 */
using System.Drawing.Drawing2D;
using System.Drawing;
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    public class IPProgressBar : ProgressBar
    {
         // Properties.
        public Color BorderColor { get; set; }
        public float Radius { get; set; }

        // Constructor.
        public IPProgressBar() {
            // UserPaint hands all drawing to OnPaint. Double buffering avoids flicker when the
            // value changes quickly.
            SetStyle(ControlStyles.UserPaint, true);
            DoubleBuffered = true;
            BorderColor = Color.FromArgb(255, 200, 200, 200);
            Radius = 0.0f;
        }
        public enum RoundedCorners {
            None = 0,
            TopLeft = 0x2,
            TopRight = 0x4,
            BottomLeft = 0x8,
            BottomRight = 0x16,
            All = 0x1F
        }
        /// <summary>
        /// Traces the path clockwise from the top-left. It adds an arc for each corner whose flag
        /// is set, or a zero-length line at the exact corner point otherwise, and then closes the
        /// figure. Width and height shrink by one so the right and bottom edges fall on the last
        /// pixel inside the rectangle. Radius is clamped to the shrunk size, and at zero or below a
        /// plain rectangle is used. Any exception is swallowed and the path built so far is
        /// returned.
        /// </summary>
        public static GraphicsPath CreateRoundedRectangle(Rectangle rec, float radius, RoundedCorners corners) {

            rec.Width -= 1;
            rec.Height -= 1;

            if (radius > rec.Width) {
                radius = rec.Width;
            }
            if (radius > rec.Height) {
                radius = rec.Height;
            }

            GraphicsPath gp = new GraphicsPath();
            try {

                if (radius <= 0) {
                    gp.AddRectangle(rec);
                }
                else {
                    // Top-left
                    if ((corners & RoundedCorners.TopLeft) == RoundedCorners.TopLeft) {
                        // The arc's bounding square is radius pixels wide, so the visible curve
                        // has half that radius.
                        gp.AddArc(rec.Left, rec.Top, radius, radius, 180, 90);
                    }
                    else {
                        gp.AddLine(rec.Left, rec.Top, rec.Left, rec.Top);
                    }

                    // Top-Right.
                    if ((corners & RoundedCorners.TopRight) == RoundedCorners.TopRight) {
                        gp.AddArc(rec.Right - radius, rec.Top, radius, radius, 270, 90);
                    }
                    else {
                        gp.AddLine(rec.Right, rec.Top, rec.Right, rec.Top);
                    }

                    // Bottom-Right.
                    if ((corners & RoundedCorners.BottomRight) == RoundedCorners.BottomRight) {
                        gp.AddArc(rec.Right - radius, rec.Bottom - radius, radius, radius, 0, 90);
                    }
                    else {
                        gp.AddLine(rec.Right, rec.Bottom, rec.Right, rec.Bottom);
                    }

                    // Bottom-Left.
                    if ((corners & RoundedCorners.BottomLeft) == RoundedCorners.BottomLeft) {
                        gp.AddArc(rec.Left, rec.Bottom - radius, radius, radius, 90, 90);
                    }
                    else {
                        gp.AddLine(rec.Left, rec.Bottom, rec.Left, rec.Bottom);
                    }
                }
                gp.CloseFigure();
            }
            catch { }

            return gp;
        }
        /// <summary>
        /// Left empty so no system background is drawn before OnPaint, which covers the whole area
        /// itself.
        /// </summary>
        protected override void OnPaintBackground(PaintEventArgs pevent) {
            // None... Leave in blank.
        }
        protected override void OnPaint(PaintEventArgs e) {

            Rectangle rec = new Rectangle(0, 0, this.Width, this.Height);

            SolidBrush borderBrush = new SolidBrush(BorderColor);
            SolidBrush backBrush = new SolidBrush(this.BackColor);
            SolidBrush progressBrush = new SolidBrush(this.ForeColor);
            Graphics grp = e.Graphics;
            GraphicsPath gp = null;

            try {
                // If Parent is null this throws and the catch skips all drawing. The three brushes
                // below are still disposed.
                SolidBrush parentBrush = new SolidBrush(this.Parent.BackColor);

                // A square path one pixel larger than the control is filled with the parent's
                // color before anti-aliasing is turned on. This lets the rounded corners blend
                // into the parent instead of showing old pixels.
                gp = CreateRoundedRectangle(new Rectangle(0, 0, this.Width + 1, this.Height + 1), Radius, RoundedCorners.None);
                grp.FillPath(parentBrush, gp);


                grp.SmoothingMode = SmoothingMode.AntiAlias;
                gp = CreateRoundedRectangle(rec, Radius, RoundedCorners.All);
                grp.FillPath(borderBrush, gp);

                rec.Inflate(new Size(-1, -1));
                gp = CreateRoundedRectangle(rec, Radius, RoundedCorners.All);
                grp.FillPath(backBrush, gp);

                if (this.Value > 0) {

                    // The fill width is the inner width scaled by the value's place in
                    // Minimum..Maximum. For example, a 200-pixel control has an inner width of
                    // 198, and Value 50 of 0..100 gives a fill 99 pixels wide.
                    rec.Width = (int)((double)rec.Width * (((double)Value - (double)Minimum) / ((double)Maximum - (double)Minimum)));

                    // When we're finished "completing" the bit, round the corners.
                    if (this.Value > 99) {
                        gp = CreateRoundedRectangle(rec, Radius, RoundedCorners.All);
                    }
                    else {
                        // Until the value passes 99, only the left end is rounded, so the leading
                        // edge of the fill stays square.
                        gp = CreateRoundedRectangle(rec, Radius, RoundedCorners.TopLeft | RoundedCorners.BottomLeft);
                    }

                    grp.FillPath(progressBrush, gp);
                }
            }
            catch { }

            borderBrush.Dispose();
            backBrush.Dispose();
            progressBrush.Dispose();

            if (gp != null) {
                gp.Dispose();
            }
        }
    }
}
