// Stand-in for Windows' reg.exe on Mono's file registry (MONO_REGISTRY_PATH):
//   reg add KEY [/v Name] [/t REG_SZ|REG_DWORD|REG_MULTI_SZ] [/d Data] [/f]
//   reg query KEY [/v Name]
//   reg delete KEY [/v Name] [/f]
//   reg import FILE.reg
using System;
using System.IO;
using System.Text.RegularExpressions;
using Microsoft.Win32;

static class Reg
{
    static int Main(string[] args)
    {
        if (args.Length < 2) { Console.Error.WriteLine("usage: reg add|query|delete KEY [/v N] [/t T] [/d D] | reg import FILE"); return 1; }
        string op = args[0].ToLowerInvariant();
        if (op == "import") return Import(args[1]);
        string name = Option(args, "/v"), type = Option(args, "/t") ?? "REG_SZ", data = Option(args, "/d") ?? "";
        switch (op)
        {
            case "add":
                // Unlike reg.exe, nothing asks before an existing value is overwritten, with or
                // without /f.
                using (RegistryKey key = Open(args[1], true)) { if (name != null) Set(key, name, type, data); }
                return 0;
            case "delete":
                if (name == null) { Root(args[1], out string sub).DeleteSubKeyTree(sub, false); return 0; }
                using (RegistryKey key = Open(args[1], true)) { key.DeleteValue(name, false); }
                return 0;
            case "query":
                using (RegistryKey key = Root(args[1], out string path).OpenSubKey(path))
                {
                    if (key == null) return 1;
                    foreach (string n in name != null ? new[] { name } : key.GetValueNames())
                    {
                        object v = key.GetValue(n);
                        if (v == null) return 1;
                        // Every value that is not a DWORD is labelled REG_SZ, including
                        // multi-string values, which reg.exe reports as REG_MULTI_SZ. No header
                        // line with the key's path is printed before the values.
                        Console.WriteLine("    {0}    {1}    {2}", n, key.GetValueKind(n) == RegistryValueKind.DWord ? "REG_DWORD" : "REG_SZ",
                            v is string[] ? string.Join("\\0", (string[])v) : v);
                    }
                }
                return 0;
        }
        return 1;
    }

    static string Option(string[] args, string flag)
    {
        int i = Array.FindIndex(args, a => a.Equals(flag, StringComparison.OrdinalIgnoreCase));
        return i >= 0 && i + 1 < args.Length ? args[i + 1] : null;
    }

    static RegistryKey Root(string key, out string path)
    {
        int slash = key.IndexOf('\\');
        string hive = (slash < 0 ? key : key.Substring(0, slash)).ToUpperInvariant();
        path = slash < 0 ? "" : key.Substring(slash + 1);
        switch (hive)
        {
            case "HKLM": case "HKEY_LOCAL_MACHINE": return Registry.LocalMachine;
            case "HKCU": case "HKEY_CURRENT_USER": return Registry.CurrentUser;
            case "HKU": case "HKEY_USERS": return Registry.Users;
            case "HKCR": case "HKEY_CLASSES_ROOT": return Registry.ClassesRoot;
        }
        throw new ArgumentException("unknown hive " + hive);
    }

    static RegistryKey Open(string key, bool write)
    {
        return Root(key, out string path).CreateSubKey(path);
    }

    static void Set(RegistryKey key, string name, string type, string data)
    {
        switch (type.ToUpperInvariant())
        {
            case "REG_DWORD": key.SetValue(name, unchecked((int)Convert.ToUInt32(data, data.StartsWith("0x") ? 16 : 10)), RegistryValueKind.DWord); break;
            case "REG_MULTI_SZ": key.SetValue(name, data.Split(new[] { "\\0" }, StringSplitOptions.None), RegistryValueKind.MultiString); break;
            default: key.SetValue(name, data); break;
        }
    }

    // A .reg file: [KEY] lines, then "Name"="text", "Name"=dword:0000000a or @="text" (the default value).
    static int Import(string file)
    {
        RegistryKey key = null;
        foreach (string raw in File.ReadAllLines(file))
        {
            string line = raw.Trim();
            if (line.StartsWith("[")) { key?.Close(); key = Open(line.Trim('[', ']'), true); continue; }
            // Only quoted-string and dword lines are imported. The hex value forms that reg import
            // accepts are skipped.
            Match m = Regex.Match(line, "^(@|\"((?:[^\"\\\\]|\\\\.)*)\")=(?:\"((?:[^\"\\\\]|\\\\.)*)\"|dword:([0-9a-fA-F]{8}))$");
            if (key == null || !m.Success) continue;
            string name = m.Groups[1].Value == "@" ? "" : Regex.Unescape(m.Groups[2].Value);
            if (m.Groups[4].Success) Set(key, name, "REG_DWORD", "0x" + m.Groups[4].Value);
            else key.SetValue(name, Regex.Replace(m.Groups[3].Value, @"\\(.)", "$1"));
        }
        key?.Close();
        return 0;
    }
}
