/*
 * Runs a command-line check of an existing database against a schema file and writes the problems
 * found to an output file. Main parses named arguments and shows usage if the schema or output
 * path is absent. Otherwise it makes a DbCheck, optionally points its debug log at a file, and
 * writes whatever text the check returns. Exit code 0 means the check ran, 1 means bad arguments,
 * and 2 means the output file could not be written.
 */
using System;
using System.IO;
using System.Text;

namespace InstMIDMZDBCheckApp
{
  class InstMIDMZDBCheckApp
  {
    static void Usage ()
    {
      Console.WriteLine ("Program to check an existing ValvoVex Transfer database during upgrade.");
      Console.WriteLine ("Usage:  InstMIDMZDBCheckApp -schemafile:schemaPath -outfile:outfilePath");
      Console.WriteLine ("   [-debugfile:debugPath]");
      Console.WriteLine ("where");
      Console.WriteLine ("schemaPath   is the path to DatabaseSchema.xml.");
      Console.WriteLine ("outfilePath  is the name of a file to which we will write the output,");
      Console.WriteLine ("             which is a string containing descriptions of problems we detected.");
      Console.WriteLine ("             This is empty if no errors were encountered.");
      Console.WriteLine ("debugPath    is the name of a file to which debug will be written.");
      Console.WriteLine ("             If not specified, no debug file will be written.");
      Console.WriteLine ("Exits with code 0 if we were able to perform the check (even if the");
      Console.WriteLine ("results were bad), else non-zero for failure.");
    }

    static int Main (string[] args)
    {
      int RetVal = 0;
      Console.OutputEncoding = Encoding.UTF8;
      var parsedArgs = ValvoVex.DMZ.Core.ArgumentUtility.ParseArguments (args);
      string schemaFile = parsedArgs["schemafile"];
      string outFile = parsedArgs["outfile"];
      string debugFile = parsedArgs["debugfile"];
      // Only the schema and output paths are required.
      if (schemaFile == null || outFile == null)
      {
        Usage();
        RetVal = 1;
      }
      else
      {
        var dbChecker = new InstMIDMZDBCheck.DbCheck();
        // An empty debug path is treated like an absent one, so no debug log is set.
        if (!string.IsNullOrEmpty (debugFile))
        {
          dbChecker.SetDebugLogFilepath (debugFile);
        }
        string errors = dbChecker.CheckCurrentDatabase (schemaFile);

        try
        {
          // The returned text is written even when empty, so an empty file means no problems were
          // reported.
          File.WriteAllText (outFile, errors);
        }
        catch (Exception e)
        {
          Console.WriteLine (string.Format ("Could not write to file {0}: {1}", outFile, e.Message));
          // The check's findings never change the exit code; only this write failure does.
          RetVal = 2;
        }
      }

      return RetVal;
    }
  }
}
