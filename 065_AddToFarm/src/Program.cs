using System;
using System.Runtime.CompilerServices;

[assembly: InternalsVisibleTo("AddToFarm.Tests")]

namespace AddToFarm
{
    /// <summary>
    /// Joins this server to a web farm from a settings file (the INI file the wizard saves):
    /// AddToFarm.exe config.ini [/new] [/copyfiles]
    /// /new makes this server the first node of a new farm (its settings go to the farm database);
    /// /copyfiles copies the local file store to the farm share first.
    /// </summary>
    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("Usage: AddToFarm.exe config.ini [/new] [/copyfiles]");
                return 1;
            }
            try
            {
                AddToFarmConfig config = new AddToFarmConfig(args[0]);
                for (int i = 1; i < args.Length; i++)
                {
                    if (string.Equals(args[i], "/new", StringComparison.OrdinalIgnoreCase))
                        config.NewWebFarm = true;
                    else if (string.Equals(args[i], "/copyfiles", StringComparison.OrdinalIgnoreCase))
                        config.CopyFilesToShare = true;
                }
                config.ValidateSettings();

                AddToFarmUtility utility = new AddToFarmUtility(config);
                utility.StepChangeEvent += (s, e) => Console.WriteLine("Step: " + e.Step);
                utility.StatusChangeEvent += (s, e) => Console.WriteLine(e.Status);
                utility.DoConversion();
                return 0;
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error: " + ex.Message);
                return 2;
            }
        }
    }
}
