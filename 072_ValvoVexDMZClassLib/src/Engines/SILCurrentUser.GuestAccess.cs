using System;
using System.Globalization;
using ValvoVex.DMZ.Application.Contracts.Users.Enum;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>The current user on the guest access page: clearing a signed-on user's session, the organization's page layout and package settings.</summary>
    public partial class SILCurrentUser
    {
        /// <summary>Ends the caller's session (its row and the user the session keeps) and acts as nobody in the same organization.</summary>
        public void ClearSession()
        {
            RemoveSession();
            m_globs.objSession?.RemoveValue("MyPermission");
            ActAsAnonymousInInst(InstID);
        }

        /// <summary>Width of the organization's pages (institutions LayoutWidth).</summary>
        public string InstLayoutWidth => Inst["LayoutWidth"];

        /// <summary>Unit of that width (institutions LayoutWidthUnit).</summary>
        public string InstLayoutWidthUnit => Inst["LayoutWidthUnit"];

        /// <summary>Alignment of the organization's pages (institutions LayoutAlignment).</summary>
        public string InstLayoutAlignment => Inst["LayoutAlignment"];

        /// <summary>The organization's package options (institutions PackageFlags: bit 0 secure body, bit 1 package type may change).</summary>
        public int InstPackageFlags => ToInt(Inst["PackageFlags"]);

        /// <summary>How guests provision themselves in the organization (institutions GuestAccessSelfProvisionType).</summary>
        public int InstGuestAccessSelfProvisionType => ToInt(Inst["GuestAccessSelfProvisionType"]);

        /// <summary>Whether the browser runs scripts: the page's script sets its JavascriptTest cookie to 1.</summary>
        public bool JavascriptEnabled => m_globs.MyRequest?.Cookies["JavascriptTest"]?.Value == "1";
    }

    public partial class SILUser
    {
        /// <summary>Nobody signed on (anonymous permission; the current user's own permission where it is one).</summary>
        public bool IsAnonymous => this is SILCurrentUser current ? current.Permission == (int)UserPermissionType.Anonymous : Permission == UserPermissionType.Anonymous;
    }
}
