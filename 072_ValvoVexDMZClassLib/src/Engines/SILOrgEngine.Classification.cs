using System.Text;

namespace ValvoVex.DMZ.ClassLib
{
    public partial class SILOrgEngine
    {
        /// <summary>The organization's package classifications as &lt;ClassificationTypes&gt;, the one with <paramref name="selectedId"/> marked, and whether one is required.</summary>
        public string GetClassificationTypesXml(int selectedId)
        {
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "ClassificationTypes");
            SILUtility.MakeTag(sb, "Required", SILUtility.BoolToStr(IsClassificationFieldRequired(User.InstID)));
            foreach (var c in GetClassificationTypes() ?? new System.Collections.Generic.List<Application.Contracts.Packages.PackageClassificationType>())
            {
                SILUtility.StartTag(sb, "ClassificationType");
                SILUtility.MakeTag(sb, "ID", c.Id);
                SILUtility.MakeTag(sb, "Value", c.Value);
                SILUtility.MakeTag(sb, "Selected", SILUtility.BoolToStr(c.Id == selectedId));
                SILUtility.EndTag(sb, "ClassificationType");
            }
            SILUtility.EndTag(sb, "ClassificationTypes");
            return sb.ToString();
        }
    }
}
