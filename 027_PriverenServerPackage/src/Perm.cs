/*
 * Holds one permission entry: an option string plus comma-separated group and user IDs, read from
 * a Perm element that may have no children. Phase one of ValidateSettings checks the option and,
 * outside WFT mode, splits the ID strings into lists. Phase two then either joins the lists back
 * into attributes (WFT mode) or confirms that every ID exists on the host. Save writes only the
 * strings.
 */
#region Using Directives

using System;
using System.Xml;
using System.Collections.Generic;

using Priveren.Common.Util;

#endregion

namespace Priveren.ServerPackage
{
    public class Perm : PackageNode
    {
        /// <summary>
        /// Typed ID lists, handed out by reference. Outside WFT mode they are filled by splitting
        /// m_Groups and m_Users; in WFT mode callers fill them before phase two joins them.
        /// </summary>
        private List<string> m_grps = new List<string>();
        private List<string> m_usrs = new List<string>();
        private string m_Option = null;
        private string m_Groups = null;
        private string m_Users = null;
        
        public List<string> Groups 
        {
            get
            {
                return m_grps;
            }
        }

        public List<string> Users 
        {
            get
            {
                return m_usrs;
            }
        }

        public string Option 
        {
            get
            {
                return m_Option;
            }

            set
            {
                m_Option = value;
            }
        }

        /// <summary>
        /// Converts the option string through PermsConverter on every read; nothing is cached.
        /// </summary>
        public int OptionAsDMZ
        {
            get
            {
                return PermsConverter.StrPermToDMZ(m_Option);
            }
        }

        public Perm(ServerSummary summ) : base(summ)
        {
        }

        /// <summary>
        /// Accepts Option, Groups and Users attributes. Any child element throws, and loading ends
        /// at &lt;/Perm&gt;.
        /// </summary>
        public override void Load(XmlTextReader reader)
        {
            bool bEmpty = reader.IsEmptyElement;

            for(bool b = reader.MoveToFirstAttribute(); b; b = reader.MoveToNextAttribute())
            {
                switch(reader.Name)
                {
                    case "Option":
                        m_Option = reader.Value;
                        break;

                    case "Groups":
                        m_Groups = reader.Value;
                        break;

                    case "Users":
                        m_Users = reader.Value;
                        break;

                    default:
                        throw new SimpleException("Invalid attribute for perm: {0}", reader.Name);
                }
            }

            if(bEmpty != true)
            {
                while(reader.Read() == true)
                {
                    switch(reader.NodeType)
                    {
                        case XmlNodeType.Element:
                            throw new SimpleException("Invalid element: {0}", reader.Name);

                        case XmlNodeType.EndElement:
                            if(reader.Name == "Perm")
                            {
                                return;
                            }

                            throw new SimpleException("Invalid element end: {0}", reader.Name);
                    }
                }
            }
        }

        public override void ValidateSettings(ValidateContext vcontext)
        {
            if(vcontext.Phase == ValidatePhase.One)
            {
                // Both option checks only log and set the flag, so validation goes on either way.
                if(m_Option == null || m_Option.Length == 0)
                {
                    vcontext.Logger.Log("REJECTED: Missing perm's option");
                    Rejected = true;
                }

                if(PermsConverter.IsValidPermStr(m_Option) == false)
                {
                    vcontext.Logger.Log("REJECTED: Invalid perm option: {0}", m_Option);
                    Rejected = true;
                }

                if(vcontext.Mode != ValidateMode.WFT)
                {
                    // Splits on commas without trimming, so "g1, g2" gives " g2" with a leading
                    // space, and an empty attribute gives one empty ID; either then fails the host
                    // lookup in phase two. Running phase one again appends the IDs a second time.
                    if(m_Groups != null)
                    {
                        m_grps.AddRange(m_Groups.Split(','));
                    }

                    if(m_Users != null)
                    {
                        m_usrs.AddRange(m_Users.Split(','));
                    }
                }
            }

            if(vcontext.Phase == ValidatePhase.Two)
            {
                // WFT mode joins the lists with commas, so {"g1","g2"} gives "g1,g2". An empty
                // list removes the attribute.
                if(vcontext.Mode == ValidateMode.WFT)
                {
                    if(m_grps.Count > 0)
                    {
                        m_Groups = string.Join(",", m_grps.ToArray());
                    }
                    else
                    {
                        m_Groups = null;
                    }

                    if(m_usrs.Count > 0)
                    {
                        m_Users = string.Join(",", m_usrs.ToArray());
                    }
                    else
                    {
                        m_Users = null;
                    }
                }
                else
                {
                    // Other modes require every ID to resolve on the host, and each failure is
                    // logged separately.
                    foreach(string gstr in m_grps)
                    {
                        if(vcontext.Host.QueryGroupByID(gstr) == null)
                        {
                            vcontext.Logger.Log("REJECTED: Invalid group id: {0} for perm: ", gstr);
                            Rejected = true;
                        }
                    }

                    foreach(string ustr in m_usrs)
                    {
                        if(vcontext.Host.QueryUserByID(ustr) == null)
                        {
                            vcontext.Logger.Log("REJECTED: Invalid user id: {0} for perm: ", ustr);
                            Rejected = true;
                        }
                    }
                }

                Validated = true;
            }
        }

        /// <summary>
        /// Always writes Option; writes Groups and Users only when they are set.
        /// </summary>
        public override void Save(XmlTextWriter writer)
        {
            writer.WriteStartElement("Perm");
            writer.WriteAttributeString("Option", m_Option);

            if(m_Groups != null)
            {
                writer.WriteAttributeString("Groups", m_Groups);
            }

            if(m_Users != null)
            {
                writer.WriteAttributeString("Users", m_Users);
            }

            writer.WriteEndElement();
        }
    }
}
