// Stand-in for AMS.Profile.Ini of the third-party AMS.Profile library, which no registry serves.
// It really reads and writes the INI file ("[Section]" lines and "entry=value" lines under them),
// with only the members that IniFileManager calls. Section and entry names are compared
// without regard to case, as Windows' profile functions do.
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace AMS.Profile
{
    public class Ini
    {
        #region Fields

        private readonly string _name;
        private readonly object _lock = new object();

        #endregion

        #region Constructors

        /// <summary>
        /// An INI file; it is created by the first SetValue when it does not exist
        /// </summary>
        public Ini(string fileName)
        {
            _name = fileName;
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// The value of an entry, null when the section or the entry is missing
        /// </summary>
        public object GetValue(string section, string entry)
        {
            lock (_lock)
            {
                List<string> lines = ReadLines();
                int index = FindEntry(lines, section, entry);
                if (index < 0)
                {
                    return null;
                }
                string line = lines[index];
                return line.Substring(line.IndexOf('=') + 1).Trim();
            }
        }

        /// <summary>
        /// Write an entry, adding the section or the entry when missing
        /// </summary>
        public void SetValue(string section, string entry, object value)
        {
            lock (_lock)
            {
                List<string> lines = ReadLines();
                string newLine = entry + "=" + (value == null ? string.Empty : value.ToString());

                int index = FindEntry(lines, section, entry);
                if (index >= 0)
                {
                    lines[index] = newLine;
                }
                else
                {
                    int sectionIndex = FindSection(lines, section);
                    if (sectionIndex < 0)
                    {
                        lines.Add("[" + section + "]");
                        lines.Add(newLine);
                    }
                    else
                    {
                        int end = SectionEnd(lines, sectionIndex);
                        while (end > sectionIndex + 1 && lines[end - 1].Trim().Length == 0)
                        {
                            end--;
                        }
                        lines.Insert(end, newLine);
                    }
                }

                string folder = Path.GetDirectoryName(Path.GetFullPath(_name));
                Directory.CreateDirectory(folder);
                File.WriteAllLines(_name, lines.ToArray(), Encoding.UTF8);
            }
        }

        public bool HasEntry(string section, string entry)
        {
            lock (_lock)
            {
                return FindEntry(ReadLines(), section, entry) >= 0;
            }
        }

        #endregion

        #region Private Methods

        private List<string> ReadLines()
        {
            return File.Exists(_name) ? new List<string>(File.ReadAllLines(_name, Encoding.UTF8)) : new List<string>();
        }

        private static int FindSection(List<string> lines, string section)
        {
            for (int i = 0; i < lines.Count; i++)
            {
                string line = lines[i].Trim();
                if (line.StartsWith("[") && line.EndsWith("]")
                    && String.Equals(line.Substring(1, line.Length - 2).Trim(), section, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            return -1;
        }

        private static int SectionEnd(List<string> lines, int sectionIndex)
        {
            int i = sectionIndex + 1;
            while (i < lines.Count && !lines[i].TrimStart().StartsWith("["))
            {
                i++;
            }
            return i;
        }

        private static int FindEntry(List<string> lines, string section, string entry)
        {
            int sectionIndex = FindSection(lines, section);
            if (sectionIndex < 0)
            {
                return -1;
            }

            int end = SectionEnd(lines, sectionIndex);
            for (int i = sectionIndex + 1; i < end; i++)
            {
                string line = lines[i];
                int eq = line.IndexOf('=');
                if (eq > 0 && !line.TrimStart().StartsWith(";")
                    && String.Equals(line.Substring(0, eq).Trim(), entry, StringComparison.OrdinalIgnoreCase))
                {
                    return i;
                }
            }
            return -1;
        }

        #endregion
    }
}
