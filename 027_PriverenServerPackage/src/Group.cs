/*
 * Reads, checks and writes a single Group element of the package XML, which holds an ID, a Name
 * and an optional Description. Load fills the three fields from attributes and accepts no child
 * elements. ValidateSettings checks in phase One that ID and Name are present, runs the context's
 * group hook in every phase, and marks the node validated in phase Two. Save writes the same
 * element back, leaving Description out when it is null so that Load reads the output again.
 */
using System.Xml;
using Priveren.Common.Util;
using Util = Priveren.Common.Util;


namespace Priveren.ServerPackage
{
	/// <summary>
	/// Summary description for Group.
	/// </summary>
	public class Group:IdentityNode
	{
        /// <summary>
        /// Host.QueryGroupByID matches groups on this value with exact, case-sensitive string
        /// equality.
        /// </summary>
        private string 	    m_ID;
        private string 	    m_Name;
        /// <summary>
        /// May be null; Save omits the attribute in that case, and server-mode validation turns an
        /// empty string into null.
        /// </summary>
        private string 	    m_Description;

        //--------------------------------------------------------------------
        public string ID
        {
            get {return m_ID;}
            set {m_ID=value;}
        }
        public string Name
        {
            get {return m_Name;}
            set {m_Name=value;}
        }
        public string Description
        {
            get {return m_Description;}
            set {m_Description=value;}
        }

        //--------------------------------------------------------------------
        public Group (ServerSummary summ):base (summ)
        {
        }
        //--------------------------------------------------------------------
        public override void Load(XmlTextReader reader)
        {
            // IsEmptyElement must be read before MoveToFirstAttribute, because once the reader
            // sits on an attribute node it reports false even for a self-closing <Group/>.
            bool emptyElt = reader.IsEmptyElement;

            // get attributes
            for (bool more=reader.MoveToFirstAttribute(); more;
                more=reader.MoveToNextAttribute())
            {
                // Attribute names are compared case-sensitively, and any name other than these
                // three aborts the whole load with an exception.
                switch (reader.Name)
                {
                case "ID":
                    m_ID	 = reader.Value;
                    break;
                case "Name":
                    m_Name = reader.Value;
                    break;
                case "Description":
                    m_Description = reader.Value;
                    break;
                default:
                    throw new Util.SimpleException("Invalid attribute for group: {0}", reader.Name);
                }
            }
            // if it is not an empty element
            if(!emptyElt)
            {
                // loop thru the reader
                while (reader.Read())
                {
                    // Nodes inside the group tag
                    switch (reader.NodeType)
                    {
                        // A Group may hold only text, whitespace or comments, so any nested
                        // element makes the package invalid.
                        case XmlNodeType.Element:
                            throw new Util.SimpleException("Invalid element: {0}", reader.Name);

                        // The loop ends only on the Group end tag, leaving the reader on it so the
                        // caller's own Read loop continues with the next sibling.
                        case XmlNodeType.EndElement:
                            if(reader.Name == "Group")
                                return;
                            throw new Util.SimpleException("Invalid element end: {0}", reader.Name);
                    }
                }
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="vcontext"></param>
        //--------------------------------------------------------------------
        public override void ValidateSettings (ValidateContext vcontext)
        {
            if (vcontext.Phase == ValidatePhase.One)
            {
                // Must be at least a Name and ID.
                if (m_ID == null || m_ID.Length == 0)
                {
                    // Rejected is set but checking goes on, so a group missing both ID and Name
                    // logs both problems in one pass.
                    vcontext.Logger.Log ("REJECTED: Missing group id");
                    Rejected = true;
                }
                if (m_Name == null || m_Name.Length == 0)
                {
                    vcontext.Logger.Log ("REJECTED: Missing group name");
                    Rejected = true;
                }

                // In server mode an empty Description becomes null, so Save writes no Description
                // attribute at all instead of Description="".
                if (vcontext.Mode == ValidateMode.Server)
                {
                    if(m_Description != null && m_Description.Length == 0)
                        m_Description = null;
                }
            }
            // do our custom logic
            if (vcontext.GroupValidator != null)
            {
                // The custom hook runs in every phase, after the phase One checks, so it sees
                // values that have already been normalized.
                vcontext.GroupValidator (vcontext, this);
            }
            if (vcontext.Phase == ValidatePhase.Two)
            {
                // Validated is set only in phase Two, after the hook has run.
                Validated = true;
            }
        }
        //--------------------------------------------------------------------
        /// <summary>
        /// 
        /// </summary>
        /// <param name="writer"></param>
        //--------------------------------------------------------------------
        public override void Save(XmlTextWriter writer)
        {
            writer.WriteStartElement ("Group");

            // ID and Name are written even when empty, since a rejected group is still saved as it
            // stands.
            writer.WriteAttributeString ("ID", m_ID);
            writer.WriteAttributeString ("Name", m_Name);

            if(m_Description != null)
                writer.WriteAttributeString ("Description", m_Description);
            writer.WriteEndElement ();
        }        
	}
}
