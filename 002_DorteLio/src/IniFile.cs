using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;



namespace DorteLio
{
    /**
     * IniFile is a container class for parameters.
     *
     * The comment delimiter (semicolon by default) starts a comment that runs to the end of the line.
     **/
    public class IniFile
    {

        /// <summary>
        /// The default section name
        /// </summary>
        public const string DEFAULTSECTIONNAME = "section";

        /// <summary>
        /// The filename
        /// </summary>
        protected string _filename = null;

        /// <summary>
        /// The sections
        /// </summary>
        protected Dictionary<string, Dictionary<string, string>> _sections = new Dictionary<string, Dictionary<string, string>>();

        /// <summary>
        /// The header list
        /// </summary>
        public List<string> HeaderList = new List<string>();

        /// <summary>
        /// Initializes a new instance of the <see cref="IniFile"/> class.
        /// </summary>
        public IniFile()
        {
            CommentDelimiter = ";";
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="IniFile"/> class.
        /// </summary>
        /// <param name="filename">The filename.</param>
        /// <param name="commentDelimiter">The comment delimiter.</param>
        public IniFile(string filename,string commentDelimiter = ";")
        {
            CommentDelimiter = commentDelimiter;
            OpenFile(filename);
        }

        /// <summary>
        /// Gets or sets the comment delimiter.
        /// </summary>
        /// <value>
        /// The comment delimiter.
        /// </value>
        public string CommentDelimiter { get; set; }

        /// <summary>
        /// Clears this instance.
        /// </summary>
        public void Clear()
        {
            _sections.Clear();
        }

        /// <summary>
        /// Gets the filename.
        /// </summary>
        /// <returns></returns>
        public string GetFilename()
        {
            return _filename;
        }

        /// <summary>
        /// Opens the file.
        /// </summary>
        /// <param name="filename">The filename.</param>
        public void OpenFile(string filename)
        {
            _filename = filename;
            _sections.Clear();
            if (File.Exists(_filename))
            {
                ReadIniFile(_filename);
            }
        }

        /// <summary>
        /// Reads the ini file.
        /// </summary>
        /// <param name="filename">The filename.</param>
        public void ReadIniFile(string filename)
        {
            _filename = filename;
            _sections.Clear();
            if (File.Exists(_filename))
            {
                using (StreamReader sr = new StreamReader(_filename))
                {
                    string line;
                    string sectionname = DEFAULTSECTIONNAME;  //any leftover lines go here.
                    while ((line = sr.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.Length == 0) continue;
                        if (!string.IsNullOrEmpty(CommentDelimiter))
                        {
                            if (line.StartsWith(CommentDelimiter)) continue;
                            if (-1 < line.IndexOf(CommentDelimiter))
                            {
                                line = line.Substring(0, line.IndexOf(CommentDelimiter)).Trim();
                            }
                        }


                        if (line.StartsWith("[") && line.Contains("]"))
                        {
                            int iEqu = line.IndexOf(']');
                            sectionname = line.Substring(1, iEqu - 1).Trim();
                        }
                        else if (line.Contains("="))
                        {
                            int iEqu = line.IndexOf('=');
                            string name = line.Substring(0, iEqu).Trim();
                            string value = line.Substring(iEqu + 1).Trim();
                            if (value.StartsWith("\"") && value.EndsWith("\""))
                                value = value.Substring(1, value.Length - 2);
                            Put(sectionname, name, value); // this is where we put the values so they can be retrieved.
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Appends the TXT file.
        /// </summary>
        /// <param name="filename">The filename.</param>
        /// <param name="sectionname">The sectionname.</param>
        public void AppendTxtFile(string filename, string sectionname)
        {
            if (_filename == null)
                _filename = filename;
            if (File.Exists(filename))
            {
                using (StreamReader sr = new StreamReader(filename))
                {
                    string line = null;
                    while ((line = sr.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.Length == 0) continue;
                        if (line.StartsWith(";")) continue;
                        if (line.Contains(";"))
                        {
                            int iEqu = line.IndexOf(';');
                            string name = line.Substring(0, iEqu).Trim();
                            string value = line.Substring(iEqu + 1).Trim();
                            Put(sectionname, name, value);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Gets the section.
        /// </summary>
        /// <param name="sectionname">The section.</param>
        /// <returns>named or null</returns>
        public Dictionary<string, string> GetSection(string sectionname)
        {
            if (_sections.ContainsKey(sectionname))
            {
                return _sections[sectionname];
            }
            else
                return null;
        }

        /// <summary>
        /// Gets the string.
        /// </summary>
        /// <param name="sectionname">name of the section.</param>
        /// <param name="valuename">name of the value.</param>
        /// <param name="defaultValue">The default value if undefined.</param>
        /// <returns></returns>
        public string GetString(string sectionname, string valuename, string defaultValue = null)
        {
            return GetValue(sectionname, valuename, defaultValue);
        }

        /// <summary>
        /// Gets the value.
        /// </summary>
        /// <param name="sectionname">Name of the section.</param>
        /// <param name="valuename">name of the value.</param>
        /// <param name="defaultValue">The default value.</param>
        /// <returns></returns>
        public string GetValue(string sectionname, string valuename, string defaultValue = null)
        {

            string val = defaultValue;
            if (_sections.ContainsKey(sectionname))
            {
                Dictionary<string, string> section = _sections[sectionname];
                if (section.ContainsKey(valuename))
                {
                    val = section[valuename];
                }
            }
            return val;
        }

        /// <summary>
        /// Gets the integer.
        /// </summary>
        /// <param name="section">The section.</param>
        /// <param name="key">The key.</param>
        /// <param name="defaultValue">The default value.</param>
        /// <param name="minValue">The minimum value.</param>
        /// <param name="maxValue">The maximum value.</param>
        /// <returns></returns>
        public int GetInteger(string section, string key, int defaultValue = 0, int minValue = int.MinValue, int maxValue = int.MaxValue)
        {
            string sval = GetValue(section, key, defaultValue.ToString());
            int val = defaultValue;
            if (!int.TryParse(sval, out val))
            {
                double dval;
                if (double.TryParse(sval, out dval))
                    val = (int)dval;
                else
                    val = defaultValue;
            }
            if (val < minValue) val = minValue;
            if (val > maxValue) val = maxValue;
            return val;
        }

        /// <summary>
        /// Gets the double.
        /// </summary>
        /// <param name="section">The section.</param>
        /// <param name="key">The key.</param>
        /// <param name="defaultValue">The default value.</param>
        /// <param name="minValue">The minimum value.</param>
        /// <param name="maxValue">The maximum value.</param>
        /// <returns></returns>
        public double GetDouble(string section, string key, double defaultValue = 0, double minValue = double.MinValue, double maxValue = double.MaxValue)
        {
            string sval = GetValue(section, key, defaultValue.ToString());
            double val = defaultValue;
            if (!double.TryParse(sval, out val))
                val = defaultValue;
            if (val < minValue) val = minValue;
            if (val > maxValue) val = maxValue;

            return val;
        }

        /// <summary>
        /// Gets the boolean.
        /// </summary>
        /// <param name="section">The section.</param>
        /// <param name="key">The key.</param>
        /// <param name="defaultValue">if set to <c>true</c> [default value].</param>
        /// <returns></returns>
        public bool GetBoolean(string section, string key, bool defaultValue = false)
        {
            string val = GetValue(section, key, defaultValue.ToString());
            return (val != "0" && !val.StartsWith("f", true, null));
        }

        /// <summary>
        /// Gets the date time.
        /// </summary>
        /// <param name="sectionname">The sectionname.</param>
        /// <param name="key">The key.</param>
        /// <param name="defaultValue">The default value.</param>
        /// <returns></returns>
        public DateTime GetDateTime(string sectionname, string key, DateTime defaultValue)
        {
            DateTime dt = defaultValue;
            Dictionary<string, string> section = GetSection(sectionname);
            if (section == null) return defaultValue;
            if (!section.ContainsKey(key)) return defaultValue;
            string s = section[key];

            //value: 2015-11-26 08:46:09.937 AM


            try
            {
                dt = DateTime.Parse(s);
            }
            catch
            {

            }


            return dt;
        }

        /// <summary>
        /// Gets the list.
        /// </summary>
        /// <param name="section">The section.</param>
        /// <param name="key">The key.</param>
        /// <param name="deliminator">The deliminator.</param>
        /// <returns></returns>
        public List<string> GetList(string section, string key, char deliminator = ',')
        {
            List<string> rtn = new List<string>();
            string val = GetValue(section, key, null);
            if (val != null)
            {
                string[] vals = val.Split(deliminator);
                foreach (string v in vals)
                {
                    string w = v.Trim();
                    if (0 < w.Length)
                        rtn.Add(w);
                }
            }
            return rtn;
        }

        /// <summary>
        /// Puts the specified valuename.
        /// </summary>
        /// <param name="valuename">The valuename.</param>
        /// <param name="list">The list.</param>
        /// <param name="deliminator">The deliminator.</param>
        public void Put(string sectioname, string valuename, List<string> list, char deliminator = ',')
        {
            string ss = "";
            foreach (string s in list)
            {
                if (0 < ss.Length) ss += deliminator;
                ss += s;
            }
            Put(sectioname, valuename, ss);
        }

        /// <summary>
        /// Puts the specified name
        /// </summary>
        /// <param name="sectioname">The sectioname.</param>
        /// <param name="valuename">The value.</param>
        /// <param name="value">The value.</param>
        public void Put(string sectioname, string valuename, string value)
        {
            Dictionary<string, string> section = null;
            if (_sections.ContainsKey(sectioname))
            {
                section = _sections[sectioname];
            }
            else
            {
                section = new Dictionary<string, string>();
                _sections[sectioname] = section;
            }
            section[valuename] = value;
        }

        /// <summary>
        /// Puts the specified valuename.
        /// </summary>
        /// <param name="valuename">The valuename.</param>
        /// <param name="list">The list.</param>
        public void Put(string sectionname, string valuename, List<string> list)
        {
            string ss = "";
            foreach (string s in list)
            {
                if (0 < ss.Length) ss += ", ";
                ss += s;
            }
            Put(sectionname, valuename, ss);
        }

        public void WriteFile(string filename = null)
        {
            if (filename == null) filename = _filename;
            if (filename == null) throw new Exception("IniFile.WriteFile(null) no filename given.");
            using (StreamWriter sw = new StreamWriter(filename))
            {
                foreach (var H in HeaderList)
                {
                    sw.WriteLine(H);
                }
                bool firstline = false;
                foreach (var T in _sections)
                {
                    if (firstline)
                    {
                        sw.WriteLine();
                    }
                    else
                    {
                        firstline = true;
                    }
                    sw.WriteLine("[" + T.Key + "]");
                    foreach (var V in T.Value)
                    {
                        sw.WriteLine(V.Key + "=" + V.Value);
                    }
                }
            }
        }


    } // class IniFile

}
