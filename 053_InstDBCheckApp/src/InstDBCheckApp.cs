/*
 * Command-line entry point that checks an existing database against a schema file and saves the
 * check's result string to a file. Main turns the raw arguments into a name-to-value dictionary
 * with ParseArguments, then reads the schemafile, outfile, debugfile and application entries from
 * it. It builds a DbCheck, sets its debug log path before calling CheckCurrentDatabase, and writes
 * the returned text to the output file. The exit code is 1 when a required option is missing and 2
 * when the output cannot be written.
 */
using InstDBCheck;
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;

namespace InstDBCheckApp
{
    class InstDBCheckApp
    {
        private static void Usage()
        {
            Console.WriteLine("Program to check an existing ValvoVex Transfer database during upgrade.");
            Console.WriteLine("Usage:  InstDBCheckApp -schemafile:schemaPath -outfile:outfilePath");
            Console.WriteLine("   [-debugfile:debugPath] [-application:valvovexApplication]");
            Console.WriteLine("where");
            Console.WriteLine("schemaPath           is the path to DatabaseSchema.xml.");
            Console.WriteLine("outfilePath          is the name of a file to which we will write the output,");
            Console.WriteLine("                     which is a string containing descriptions of problems we detected.");
            Console.WriteLine("                     This is empty if no errors were encountered.");
            Console.WriteLine("debugPath            is the name of a file to which debug will be written.");
            Console.WriteLine("                     If not specified, no debug file will be written.");
            Console.WriteLine("valvovexApplication    is the name of of the ValvoVex application being updated");
            Console.WriteLine("                     'automation' for ValvoVex Automation, otherwise ValvoVex Transfer is assumed");

            Console.WriteLine("Exits with code 0 if we were able to perform the check (even if the");
            Console.WriteLine("results were bad), else non-zero for failure.");
        }
        static int Main(string[] args)
        {
            int exitCode = 0;

            Console.OutputEncoding = Encoding.UTF8;
            // Lookups use the dictionary's default ordinal comparer, so option names must be typed
            // in lower case, as in -schemafile.
            Dictionary<string, string> parms = ParseArguments(args);
            string schemaFile;
            parms.TryGetValue("schemafile", out schemaFile);
            string outFile;
            parms.TryGetValue("outfile", out outFile);
            string debugFile;
            parms.TryGetValue("debugfile", out debugFile);
            string valvovexApplicationString;
            parms.TryGetValue("application", out valvovexApplicationString);
            Application valvovexApplication = Application.Transfer;
            // Matching of the application name ignores case; a missing option leaves a null string
            // for the parse.
            Enum.TryParse<Application>(valvovexApplicationString, true, out valvovexApplication);

            // Only these two options are required; an empty value such as -outfile= still passes
            // this test.
            if (schemaFile == null || outFile == null)
            {
                Usage();
                exitCode = 1;
            }
            else
            {
                var dbc = new DbCheck();
                if (!string.IsNullOrEmpty(debugFile))
                {
                    dbc.SetDebugLogFilepath(debugFile);
                }
                // The check runs before the output path is touched, so an unwritable outFile is
                // discovered only after the whole check has finished.
                string results = dbc.CheckCurrentDatabase(schemaFile, valvovexApplication);
                try
                {
                    File.WriteAllText(outFile, results);
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Could not write to file " + outFile + ": " + ex.Message);
                    // A distinct code from the usage error, so callers can tell bad arguments from
                    // a failed write.
                    exitCode = 2;
                }
            }

            return exitCode;
        }

        // ----------------------------------------------------------------------
        // PUBLIC METHODS
        // ----------------------------------------------------------------------
        #region PUBLIC
        /// <summary>
        /// Parse arguments introduced by '-', '--' or '/', with values separated by '=', ':' or a space
        /// </summary>
        public static Dictionary<string, string> ParseArguments(string[] Args)
        {
            Dictionary<string, string> ret = new Dictionary<string, string>();

            // Splits at a leading one or two dashes or slash and at each '=' or ':'; a leading
            // match leaves an empty first piece. Split with a count of 3 keeps everything after
            // the second cut whole, so "-outfile:C:\out.txt" gives "", "outfile", "C:\out.txt".
            Regex splitter = new Regex("^-{1,2}|^/|=|:", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            // Drops at most one quote from each end, and the two quotes need not match, so 'abc"
            // becomes abc.
            Regex remover = new Regex(@"^['""]?(.*?)['""]?$", RegexOptions.IgnoreCase | RegexOptions.Compiled);

            string parm = null;
            string[] parts;

            // Valid parameters forms:
            // {-,/,--}param{ ,=,:}((",')value(",'))
            // Examples: 
            // -param1 value1 --param2 /param3:"Test-:-work" 
            //   /param4=happy -param5 '--=nice=--'
            foreach (string txt in Args)
            {
                // Look for new parameters (-,/ or --) and a
                // possible enclosed value (=,:)
                parts = splitter.Split(txt, 3);
                // An unprefixed token after a pending name is its value, even if it holds ':' or '='.
                if (parm != null && parts.Length > 1 && parts[0].Length > 0)
                {
                    // For example, "-outfile C:\out.txt" splits its second token into "C" and
                    // "\out.txt"; the non-empty first piece shows it has no prefix, so the whole
                    // token is kept as the value.
                    parts = new string[] { txt };
                }

                // The piece count decides the token's kind: 1 is a bare value, 2 is a name alone,
                // 3 is a name with an attached value.
                switch (parts.Length)
                {
                    // Found a value (for the last parameter 
                    // found (space separator))
                    case 1:
                        if (parm != null)
                        {
                            // The first value given for a name wins; later repeats are dropped, as
                            // is a bare value with no pending name.
                            if (!ret.ContainsKey(parm))
                            {
                                // For "-param5 '--=nice=--'", the quoted token is taken whole as
                                // the value and becomes --=nice=--.
                                parts[0] =
                                    remover.Replace(parts[0], "$1");

                                ret.Add(parm, parts[0]);
                            }
                            parm = null;
                        }
                        break;

                    // Found just a parameter
                    case 2:
                        // The last parameter is still waiting. 
                        // With no value, set it to true.
                        if (parm != null)
                        {
                            if (!ret.ContainsKey(parm)) ret.Add(parm, "true");
                        }
                        // The name stays pending until the next token shows whether it carries a
                        // value.
                        parm = parts[1];
                        break;

                    // Parameter with enclosed value
                    case 3:
                        // The last parameter is still waiting. 
                        // With no value, set it to true.
                        if (parm != null)
                        {
                            if (!ret.ContainsKey(parm)) ret.Add(parm, "true");
                        }

                        parm = parts[1];

                        // Remove possible enclosing characters (",')
                        if (!ret.ContainsKey(parm))
                        {
                            parts[2] = remover.Replace(parts[2], "$1");
                            ret.Add(parm, parts[2]);
                        }

                        parm = null;
                        break;
                }
            }
            // In case a parameter is still waiting
            if (parm != null)
            {
                // A flag that ends the argument list, such as a final "-verbose", is stored as
                // "true".
                if (!ret.ContainsKey(parm)) ret.Add(parm, "true");
            }

            return ret;
        }
        #endregion
    }
}
