using System;
using System.Text.RegularExpressions;

namespace Priveren.Common.Util
{
    /// <summary>
    /// Standardized command line pseudo-parser.
    /// </summary>
    public static class CmdLineParser
    {
        private static IpsDictionary<String,String> g_realargs;

        /// <summary>
        /// Gives you the value of a command line argument.  You must specify
        /// the exact name, only (no leading slash, dash, or equals symbol).
        /// Returns null if the value was not specified.
        /// </summary>
        public static string GetArg(string name)
        {
            return GetArg(name,null);
        }

        /// <summary>
        /// Gives you the value of a command line argument.  You must specify
        /// the exact name, only (no leading slash, dash, or equals symbol).
        /// You can optionally specify an alias to match against.
        /// Returns null if there is no value assigned to the name or alias.
        /// </summary>
        public static string GetArg(string name, string alias)
        {
            if (g_realargs == null)
                g_realargs = ParseArguments();

            if (g_realargs.ContainsKey(name))
                return (string)g_realargs[name];

            if (alias == null)
                return null;

            return (string)g_realargs[alias];
        }

        /// <summary>
        /// Parses the arguments provided to the calling application.
        /// </summary>
        /// <returns>A dictionary of Key/Value pairs describing the command line options.</returns>
        public static IpsDictionary<String,String> ParseArguments()
        {
            return ParseArguments(DataTypes.TrimFirstElement(Environment.GetCommandLineArgs()));
        }

        /// <summary>
        /// Take in an array of strings and parse it into a key:value structure.
        /// 
        /// "-",
        /// "--",
        /// "/",
        /// ":"
        /// 
        /// are all used as key indicators. ("key" is what follows the marker.)
        /// After the key, then you can have an "=" or ":" or a space-character,
        /// as the value indicator. Space-characters are handled in the overall
        /// order of things, any other value indicator will be considered part of the
        /// full token.
        /// 
        /// Examples:
        /// 
        /// ParseArguments(new string[]{"-singlevalue"});
        ///      Single value alone, not preceded by another value. key = "singlevalue", value="true"
        /// 
        /// ParseArguments(new string[]{"-singlevalue", "-singlevalue2"});
        ///      Two values alone.  key = "singlevalue", value="true".
        ///      key = "singlevalue2", value="true"
        /// 
        /// ParseArguments(new string[]{"-singlevalue", "value**2"});
        ///      Value separated by a space. key = "singlevalue", value="value**2"
        /// 
        /// ParseArguments(new string[]{"-singlevalue", "value**2", "-singlevalue2"});
        ///      Value separated by a space with single first preceded
        ///      by another value and no values after.
        ///      key = "singlevalue", value="value**2",
        ///      key = "singlevalue2", value="true"
        ///      
        /// ParseArguments(new string[]{"-singlevalue", "value**2", "-singlevalue2", "value**3"});
        ///      Value separated by a space with single first preceded
        ///      by another value and a value after.
        ///      key = "singlevalue", value="value**2",
        ///      key = "singlevalue2", value="value**3"
        ///      
        ///  ParseArguments(new string[]{"/singlevalue1:value**1","-singlevalue2:value**2","--singlevalue3=value**3"});
        ///      Complicated equals separated, with different marker types and
        ///      value separator types.
        ///      key = "singlevalue1", value="value**1"
        ///      key = "singlevalue2", value="value**2"
        ///      key = "singlevalue3", value="value**3"
        ///      
        ///  ParseArguments(new string[]{"value**nokeycharacterinit"})
        ///      Value submitted without any key (ignored in this mode, might
        ///      be trapped as a single anonymous argument in other modes.
        ///      
        ///  ParseArguments(new string[]{"-singlevalue=value**1","value**nokey2"})
        ///      Val tied directly to the singlevalue is considered to be tied
        ///      directly, the val which is left alone has no key.
        ///      
        /// </summary>
        /// <param name="Args"></param>
        /// <returns></returns>
        public static IpsDictionary<String,String> ParseArguments(String[] Args)
        {
            IpsDictionary<String,String> Parameters = new IpsDictionary<String,String>(null);
            Regex Spliter = new Regex(@"^-{1,2}|^/|=|:", 
                RegexOptions.IgnoreCase|RegexOptions.Compiled);
            Regex Remover = new Regex(@"^['""]?(.*?)['""]?$", 
                RegexOptions.IgnoreCase|RegexOptions.Compiled);
            String Parameter = null;
            String[] Parts;

            // Valid parameters forms:
            // {-,/,--}param{ ,=,:}((",')value(",'))
            // Examples: 
            // -param1 value1 --param2 /param3:"Test-:-work" 
            //   /param4=happy -param5 '--=nice=--'

            foreach (String Txt in Args)
            {
                // Look for new parameters (-,/ or --) and a
                // possible enclosed value (=,:)
                Parts = Spliter.Split(Txt,3);
                // A token that does not begin with a marker is a value
                if (Parts[0].Length > 0)
                    Parts = new String[] { Txt };

                switch (Parts.Length)
                {
                    // Found a value (for the last parameter 
                    // found (space separator))
                    case 1:
                        if (Parameter != null)
                        {
                            if (!Parameters.ContainsKey(Parameter))
                            {
                                Parts[0] = Remover.Replace(Parts[0], "$1");
                                Parameters.Add(Parameter, Parts[0]);
                            }
                            Parameter = null;
                        }
                        break;
                        // Found just a parameter
                    case 2:
                        // The last parameter is still waiting. 
                        // With no value, set it to true.
                        if (Parameter != null)
                        {
                            if (!Parameters.ContainsKey(Parameter)) 
                                Parameters.Add(Parameter, "true");
                        }
                        Parameter = Parts[1];
                        break;
                        // Parameter with enclosed value
                    case 3:
                        // The last parameter is still waiting. 
                        // With no value, set it to true.
                        if (Parameter != null)
                        {
                            if (!Parameters.ContainsKey(Parameter)) 
                                Parameters.Add(Parameter, "true");
                        }

                        Parameter = Parts[1];

                        // Remove possible enclosing characters (",')
                        if (!Parameters.ContainsKey(Parameter))
                        {
                            Parts[2] = Remover.Replace(Parts[2], "$1");
                            Parameters.Add(Parameter, Parts[2]);
                        }

                        Parameter = null;
                        break;
                }
            }
            // In case a parameter is still waiting
            if (Parameter != null)
            {
                if (!Parameters.ContainsKey(Parameter)) 
                    Parameters.Add (Parameter, "true");
            }

            return Parameters;
        }
    }
}
