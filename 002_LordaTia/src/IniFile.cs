using System.IO;
using System.Text;
using Microsoft.DirectX;
using Microsoft.DirectX.Direct3D;

namespace LordaTia
{
    /// <summary>
    /// Reads and writes values in INI files.
    /// </summary>
    public class IniFile
    {
        private string path;

        public string Path
        {
            get { return path; }
        }


        /// <summary>
        /// Calls the Win32 profile API, here its managed stand-in in stubs/PrivateProfile.cs.
        /// </summary>
        private static long WritePrivateProfileString(string section,
            string key, string val, string filePath) => PrivateProfile.WritePrivateProfileString(section, key, val, filePath);
        private static int GetPrivateProfileString(string section,
                 string key, string def, System.Text.StringBuilder retVal,
            int size, string filePath) => PrivateProfile.GetPrivateProfileString(section, key, def, retVal, size, filePath);


        /// <summary>
        /// INIFile Constructor.
        /// </summary>
        public IniFile(string IniFileName)
        {
            path = IniFileName;
        }

        /// <summary>
        /// Write Data to the INI File
        /// </summary>
        public void IniWriteValue(string Section, string Key, string Value)
        {
            WritePrivateProfileString(Section, Key, Value, this.path);
        }

        /// <summary>
        /// Read Data Value From the Ini File
        /// </summary>
        public string IniReadValue(string Section, string Key)
        {
            // The buffer holds 255 characters including the terminator, so longer values are cut.
            // A missing key or file gives an empty string.
            System.Text.StringBuilder temp = new System.Text.StringBuilder(255);
            GetPrivateProfileString(Section, Key, "", temp,
                                            255, this.path);
            return temp.ToString();

        }

        public string IniReadValue(string Section, string Key, string defaultValue)
        {
            // defaultValue is returned when the key or file is missing.
            System.Text.StringBuilder temp = new System.Text.StringBuilder(255);
            GetPrivateProfileString(Section, Key, defaultValue, temp,
                                            255, this.path);
            return temp.ToString();

        }
    }
}
