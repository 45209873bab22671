/*
 * Turns plain text into a LinkLabel with at most one link.
 */
using System.Windows.Forms;

namespace Priveren.InstallUI
{
    class UIUtils
    {
        /// <summary>
        /// Empty text only hides the label, which is never made visible here. An empty linktext
        /// adds no link. A found linktext alone becomes the link: "Read the license" with "license"
        /// gives start 9 and length 7. If linktext is not found, the whole text links to url.
        /// </summary>
        public static void SetLinkLabel(LinkLabel link, string text, string linktext, string url)
        {
            if (text.Length == 0)
            {
                link.Visible = false;
                return;
            }

            int linkstart = 0;
            int linkextent = text.Length;
            link.Text = text;
            link.Links.Clear();
            if (linktext.Length > 0)
            {
                linkstart = text.IndexOf(linktext);
                if (linkstart < 0)
                {
                    linkstart = 0;
                }
                else
                {
                    linkextent = linktext.Length;
                }
                link.Links.Add(linkstart, linkextent, url);
            }
        }
    }
}
