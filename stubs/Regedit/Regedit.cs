// Stand-in for the Windows Registry Editor (regedit.exe), which 029 DMZRestore runs as
// "regedit /S <file.reg>" to import the registry part of a backup. Under Mono the import goes into
// Mono's own registry store through Microsoft.Win32.Registry, where the programs read their settings.
// Reads what 038 DMZBackup writes: the "Windows Registry Editor Version 5.00" header, [key] sections
// ([-key] deletes a key), and "name"="string", "name"=dword:xxxxxxxx, "name"=hex:.. and "name"=- lines.

using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text;
using Microsoft.Win32;

namespace Regedit
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            int result = 0;
            foreach (string arg in args)
            {
                if (arg.StartsWith("/") && arg.Length == 2)
                    continue; // /S: silent, the only way it is called
                try
                {
                    Import(File.ReadAllLines(arg));
                }
                catch (Exception ex)
                {
                    Console.Error.WriteLine("regedit: cannot import " + arg + ": " + ex.Message);
                    result = 1;
                }
            }
            return result;
        }

        public static void Import(string[] lines)
        {
            if (lines.Length == 0 || !lines[0].Trim().TrimStart('\uFEFF').StartsWith("Windows Registry Editor Version 5.00"))
                throw new InvalidDataException("not a registry file");
            RegistryKey key = null;
            foreach (string raw in lines)
            {
                string line = raw.Trim();
                if (line.Length == 0 || line.StartsWith(";"))
                    continue;
                if (line.StartsWith("[") && line.EndsWith("]"))
                {
                    if (key != null)
                        key.Close();
                    key = null;
                    string path = line.Substring(1, line.Length - 2);
                    if (path.StartsWith("-"))
                    {
                        RegistryKey root = Root(path.Substring(1), out string sub);
                        root.DeleteSubKeyTree(sub, false);
                    }
                    else
                    {
                        RegistryKey root = Root(path, out string sub);
                        key = root.CreateSubKey(sub);
                    }
                    continue;
                }
                if (key == null)
                    continue;
                int pos = 0;
                string name = line.StartsWith("@") ? "" : ReadQuoted(line, ref pos);
                if (line.StartsWith("@"))
                    pos = 1;
                if (pos >= line.Length || line[pos] != '=')
                    throw new InvalidDataException("bad value line: " + line);
                string data = line.Substring(pos + 1);
                if (data == "-")
                    key.DeleteValue(name, false);
                else if (data.StartsWith("\""))
                {
                    int p = 0;
                    key.SetValue(name, ReadQuoted(data, ref p), RegistryValueKind.String);
                }
                else if (data.StartsWith("dword:", StringComparison.OrdinalIgnoreCase))
                    key.SetValue(name, unchecked((int)uint.Parse(data.Substring(6), NumberStyles.HexNumber)), RegistryValueKind.DWord);
                else if (data.StartsWith("hex:", StringComparison.OrdinalIgnoreCase))
                {
                    List<byte> bytes = new List<byte>();
                    foreach (string b in data.Substring(4).Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                        bytes.Add(byte.Parse(b.Trim(), NumberStyles.HexNumber));
                    key.SetValue(name, bytes.ToArray(), RegistryValueKind.Binary);
                }
                else
                    throw new InvalidDataException("unsupported value type: " + line);
            }
            if (key != null)
                key.Close();
        }

        static RegistryKey Root(string path, out string sub)
        {
            int slash = path.IndexOf('\\');
            string hive = slash < 0 ? path : path.Substring(0, slash);
            sub = slash < 0 ? "" : path.Substring(slash + 1);
            switch (hive.ToUpperInvariant())
            {
                case "HKEY_LOCAL_MACHINE": return Registry.LocalMachine;
                case "HKEY_CURRENT_USER": return Registry.CurrentUser;
                case "HKEY_USERS": return Registry.Users;
                case "HKEY_CLASSES_ROOT": return Registry.ClassesRoot;
                default: throw new InvalidDataException("unknown hive " + hive);
            }
        }

        // Reads a "..." string at pos with \\ and \" escapes; pos ends just after the closing quote.
        static string ReadQuoted(string s, ref int pos)
        {
            if (s[pos] != '"')
                throw new InvalidDataException("expected a quoted string: " + s);
            StringBuilder sb = new StringBuilder();
            for (pos++; pos < s.Length; pos++)
            {
                char c = s[pos];
                if (c == '\\' && pos + 1 < s.Length)
                    sb.Append(s[++pos]);
                else if (c == '"')
                {
                    pos++;
                    return sb.ToString();
                }
                else
                    sb.Append(c);
            }
            throw new InvalidDataException("unterminated string: " + s);
        }
    }
}
