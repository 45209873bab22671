using System.Text;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>Request values and settings of the guest access page (guestaccess.aspx).</summary>
    public partial class SILGlobals
    {
        /// <summary>Whether the request comes from a sign-on form (form or query value fromsignon).</summary>
        public string FromSignon => MyRequest?["fromsignon"] ?? string.Empty;

        /// <summary>The browser turned the upload/download wizard off: 1 from the NoWiz cookie or request value, else 0.</summary>
        public int NoWiz
        {
            get
            {
                string v = MyRequest?.QueryString["NoWiz"] ?? MyRequest?.Form["NoWiz"] ?? MyRequest?.Cookies["NoWiz"]?.Value ?? string.Empty;
                return v == "1" ? 1 : 0;
            }
        }

        /// <summary>Oldest wizard version the server accepts (registry MinWizVersion, read by ReadRegistryHuman).</summary>
        public string MinWizVersion { get; private set; } = string.Empty;

        /// <summary>Whether the browser interface uses the React file uploader (feature ReactFileUploader).</summary>
        public bool ReactFileUploader { get; private set; }

        /// <summary>Whether several files download as one zip (feature MultipleDownloadAsZip).</summary>
        public bool MultipleDownloadAsZip { get; private set; }

        /// <summary>Reads the settings of the browser interface: the wizard's minimum version and the two upload/download features.</summary>
        public void ReadRegistryHuman(bool reactFileUploader, bool multipleDownloadAsZip)
        {
            ReactFileUploader = reactFileUploader;
            MultipleDownloadAsZip = multipleDownloadAsZip;
            MinWizVersion = Core.RegUtility.GetSILRegValueDef("MinWizVersion", string.Empty);
        }

        /// <summary>The request's arguments Arg01..Arg14 as &lt;ArgNN&gt; tags (cleaned), to be sent back in a form.</summary>
        public string MakeArgumentXML()
        {
            var sb = new StringBuilder();
            for (int i = 0; i < m_args.Length; i++)
                SILUtility.MakeTag(sb, ArgumentNames[i], A(i));
            return sb.ToString();
        }

        /// <summary>Forgets the request's arguments Arg01..Arg14.</summary>
        public void ClearArguments()
        {
            for (int i = 0; i < m_args.Length; i++)
                m_args[i] = string.Empty;
        }
    }
}
