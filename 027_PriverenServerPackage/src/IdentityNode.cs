/*
 * Base for package nodes that carry a lookup ID in both numeric and string form. Setting
 * IDLookUpInt also sets the string to its decimal text, so 42 gives "42". Setting IDLookUpStr
 * leaves the integer unchanged.
 */
#region Using Directives


#endregion

namespace Priveren.ServerPackage
{
    public abstract class IdentityNode : PackageNode
    {
        private int m_IDLookUpInt = 0;
        private string m_IDLookUpStr = null;

        public int IDLookUpInt
        {
            get
            {
                return m_IDLookUpInt;
            }

            set
            {
                m_IDLookUpInt = value;
                m_IDLookUpStr = value.ToString();
            }
        }

        public string IDLookUpStr
        {
            get
            {
                return m_IDLookUpStr;
            }

            set
            {
                m_IDLookUpStr = value;
            }
        }

        public IdentityNode(ServerSummary summ) : base(summ)
        {
        }
    }
}
