using System.Text;
using Xunit;

namespace ValvoVex.DMZ.ClassLib.Tests
{
    public class SILUtilityTests
    {
        [Fact]
        public void Tags_EscapeMarkup_AndUnCleanRestoresIt()
        {
            Assert.Equal("<Name>a &lt;b&gt; &amp; &quot;c&quot; &#39;d&#39;</Name>", SILUtility.MakeTag("Name", "a <b> & \"c\" 'd'"));
            var sb = new StringBuilder();
            SILUtility.StartTag(sb, "user");
            SILUtility.MakeTag(sb, "ID", 42);
            SILUtility.EndTag(sb, "user");
            Assert.Equal("<user><ID>42</ID></user>", sb.ToString());
            Assert.Equal("xy&#10;", SILUtility.XHTMLClean("x\u0001y\n", false));
            Assert.Equal("a <b> & \"c\" 'd'", SILUtility.XHTMLUnClean(SILUtility.XHTMLClean("a <b> & \"c\" 'd'")));
        }

        [Fact]
        public void BitsAndBooleans_FollowTheStoredForms()
        {
            Assert.Equal((1L << 13) | (1L << 15), SILUtility.BitSum(new[] { 13, 15 }));
            Assert.Equal(1L << 39 | 1, SILUtility.BitsAdd(1, new[] { 39 }));
            Assert.True(SILUtility.BitIsSet(SILUtility.BitSum(new[] { 4, 38 }), 38));
            Assert.False(SILUtility.BitIsSet(SILUtility.BitSum(new[] { 4, 38 }), 5));
            Assert.Equal("1", SILUtility.BoolToStr(true));
            Assert.Equal("0", SILUtility.BoolToStr(false));
            Assert.True(SILUtility.StrToBool("1") && SILUtility.StrToBool("TRUE") && SILUtility.StrToBool("yes") && SILUtility.StrToBool("2"));
            Assert.False(SILUtility.StrToBool("0") || SILUtility.StrToBool("") || SILUtility.StrToBool(null) || SILUtility.StrToBool("no"));
        }

        [Fact]
        public void MacrosListsAndResultCodes()
        {
            Assert.Equal("Acme $1 / Acme $1", SILUtility.ProcessSingleMacro("[ORGNAME] / [orgname]", "OrgName", "Acme $1"));
            Assert.Equal("'a','b'", SILUtility.MakeQuotedDelimString(",", "'", "a", "b"));
            Assert.Equal("x;y", SILUtility.ListJoin(new[] { "x", "y" }, ";"));
            var util = new SILUtility(null);
            int fatal = 10, ok = 40;
            Assert.True(util.IsWorseThan(ref fatal, ref ok));
            Assert.False(util.IsWorseThan(ref ok, ref ok));
            Assert.Equal(20, util.WorseOf(40, 20));
        }
    }
}
