// Stand-in for kernel32's GetPrivateProfileString and WritePrivateProfileString (the Windows INI
// file calls that LordaTia's IniFile imports): a managed implementation of the two calls as IniFile
// makes them (section, key and value given).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

/// <summary>The two Win32 profile calls on a plain INI file: "[section]" lines and "key=value" lines,
/// names matched without regard to case or surrounding blanks.</summary>
public static class PrivateProfile
{
    /// <summary>Copies the value of key in section, or def when the file, section or key is missing,
    /// into retVal, cut to size - 1 characters; returns the number of characters copied.</summary>
    public static int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath)
    {
        string value = def;
        List<string> lines = ReadLines(filePath);
        bool found;
        int at = Find(lines, section, key, out found);
        if (found)
            value = lines[at].Substring(lines[at].IndexOf('=') + 1).Trim();
        if (value.Length > size - 1)
            value = value.Substring(0, Math.Max(size - 1, 0));
        retVal.Length = 0;
        retVal.Append(value);
        return value.Length;
    }

    /// <summary>Sets key in section to val, adding the section at the end of the file and the key at the
    /// end of its section as needed, and creating the file. Returns 1, or 0 when the file cannot be
    /// written.</summary>
    public static long WritePrivateProfileString(string section, string key, string val, string filePath)
    {
        List<string> lines = ReadLines(filePath);
        bool found;
        int at = Find(lines, section, key, out found);
        string line = key + "=" + val;
        if (found)
            lines[at] = line;
        else if (at < 0)
            lines.AddRange(new[] { "[" + section + "]", line });
        else
            lines.Insert(at, line);
        try
        {
            File.WriteAllLines(Native(filePath), lines);
            return 1;
        }
        catch (IOException)
        {
            return 0;
        }
        catch (UnauthorizedAccessException)
        {
            return 0;
        }
    }

    /// <summary>The line of key in section (found); else, when the section exists, where a new key goes
    /// (after its last non-blank line); else -1.</summary>
    static int Find(List<string> lines, string section, string key, out bool found)
    {
        found = false;
        int end = -1;
        for (int i = 0; i < lines.Count; i++)
        {
            string t = lines[i].Trim();
            if (t.StartsWith("["))
            {
                if (end >= 0)
                    break;
                int close = t.IndexOf(']');
                if (SameName(t.Substring(1, (close < 0 ? t.Length : close) - 1), section))
                    end = i + 1;
            }
            else if (end >= 0 && t.Length > 0)
            {
                int eq = t.IndexOf('=');
                if (eq >= 0 && SameName(t.Substring(0, eq), key))
                {
                    found = true;
                    return i;
                }
                end = i + 1;
            }
        }
        return end;
    }

    static bool SameName(string a, string b)
    {
        return string.Equals(a.Trim(), b.Trim(), StringComparison.OrdinalIgnoreCase);
    }

    static List<string> ReadLines(string filePath)
    {
        string path = Native(filePath);
        return File.Exists(path) ? new List<string>(File.ReadAllLines(path)) : new List<string>();
    }

    /// <summary>Windows takes '\' as a folder separator too.</summary>
    static string Native(string filePath)
    {
        return filePath.Replace('\\', Path.DirectorySeparatorChar);
    }
}
