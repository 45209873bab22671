using System;
using System.Diagnostics;
using System.IO;
using System.Security;

// Shared by the C# test projects that link it (<Compile Include="../Shared/TestProgram.cs" Link="TestProgram.cs" />):
// running a program as the test's own process would start it and reading what it wrote.
internal static class TestProgram
{
    /// <summary>
    /// Runs <paramref name="exe"/> of the test's output folder under Mono in <paramref name="workDir"/>,
    /// emptied and made afresh first, and returns what it wrote.
    /// </summary>
    public static string RunInFreshFolder(string workDir, string exe, string args = "")
    {
        if (Directory.Exists(workDir)) Directory.Delete(workDir, true);
        Directory.CreateDirectory(workDir);
        return RunMono(workDir, exe, args, out _);
    }

    /// <summary>Runs <paramref name="exe"/> of the test's output folder under Mono in <paramref name="workDir"/> and returns what it wrote.</summary>
    public static string RunMono(string workDir, string exe, string args, out int exitCode)
    {
        return Run(MonoStartInfo(workDir, exe, args), out exitCode);
    }

    /// <summary>
    /// As <see cref="RunMono(string, string, string, out int)"/>, the program reading its settings from the private
    /// Mono registry store <paramref name="registryStore"/> (MONO_REGISTRY_PATH).
    /// </summary>
    public static string RunMono(string workDir, string exe, string args, string registryStore, out int exitCode)
    {
        ProcessStartInfo psi = MonoStartInfo(workDir, exe, args);
        psi.EnvironmentVariables["MONO_REGISTRY_PATH"] = registryStore;
        return Run(psi, out exitCode);
    }

    private static ProcessStartInfo MonoStartInfo(string workDir, string exe, string args)
    {
        return new ProcessStartInfo("mono", "\"" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe) + "\"" + (args == "" ? "" : " " + args))
        {
            WorkingDirectory = workDir,
        };
    }

    /// <summary>Starts <paramref name="psi"/> and returns its standard output, then its standard error, once it has ended.</summary>
    public static string Run(ProcessStartInfo psi)
    {
        return Run(psi, out _);
    }

    public static string Run(ProcessStartInfo psi, out int exitCode)
    {
        psi.UseShellExecute = false;
        psi.RedirectStandardOutput = true;
        psi.RedirectStandardError = true;
        using (var p = Process.Start(psi))
        {
            var err = p.StandardError.ReadToEndAsync();
            string output = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            exitCode = p.ExitCode;
            return output + err.Result;
        }
    }

    /// <summary>
    /// Writes a key of a private Mono registry store (the folder a program is given by MONO_REGISTRY_PATH):
    /// Mono keeps each key as a folder (lower-case names) with its values in values.xml.
    /// </summary>
    public static void WriteRegistryKey(string store, string path, params string[] nameValues)
    {
        string dir = Path.Combine(store, "LocalMachine", path.ToLowerInvariant().Replace('\\', '/'));
        Directory.CreateDirectory(dir);
        string xml = "<values>";
        for (int i = 0; i < nameValues.Length; i += 2)
            xml += "<value name=\"" + nameValues[i] + "\" type=\"string\">" + SecurityElement.Escape(nameValues[i + 1]) + "</value>";
        File.WriteAllText(Path.Combine(dir, "values.xml"), xml + "</values>");
    }
}
