using DorteLio;
using System;
using System.IO;

namespace IxnoTix
{
    public class RadomaIniFile : IniFile
    {
        public static string SectionName4CfgFile = "main";
        public int CFGnumberOfLineInHeader = 4;

        public RadomaIniFile() : base()
        {
        }

        // implements extension .cfg format for Radoma parameters file read/wirte

        public RadomaIniFile(string filename, string commentDelimiter = ";")
        {
            CommentDelimiter = commentDelimiter;
            _filename = filename;
            _sections.Clear();
            if (File.Exists(_filename))
            {
                if (IsCfgFormat()) ReadCfgFile(_filename);
                else base.ReadIniFile(_filename);
            }
        }


        public bool IsCfgFormat()
        {
            return _filename != null && (-1 < _filename.ToLower().IndexOf(".cfg") || -1 < _filename.ToLower().IndexOf(".txt"));
        }

        public void ReadCfgFile(string filename)
        {
            _filename = filename;
            _sections.Clear();

            if (File.Exists(_filename))
            {
                using (StreamReader sr = new StreamReader(_filename))
                {
                    string line;
                    string section = SectionName4CfgFile;                        // tmp section name, read both main a sceintific parameters
                    // skip the header lines of the file.
                    // then read each line as a name and a value separated by the first ","
                    for (int i = 0; i < CFGnumberOfLineInHeader; i++) sr.ReadLine();
                    while ((line = sr.ReadLine()) != null)
                    {
                        line = line.Trim();
                        if (line.Length == 0)
                        {
                            // skip an empty line
                        }
                        else
                        {
                            if (!string.IsNullOrEmpty(CommentDelimiter) && line.StartsWith(CommentDelimiter))
                            {
                                // skip a comment line starting with commentDelimiter
                            }
                            else
                            {
                                // find a comment delimited by commentDelimiter so we remove it.
                                if (-1 < line.IndexOf(CommentDelimiter))
                                {
                                    line = line.Substring(0, line.IndexOf(CommentDelimiter)).Trim();
                                }
                                // ready to parse a key and a value.

                                // split at the first comma; the rest of the line is the value.
                                if (line.Contains(","))
                                {
                                    int comma_pos = line.IndexOf(',');
                                    string name = line.Substring(0, comma_pos);
                                    name = name.Trim();
                                    string value = line.Substring(comma_pos + 1);
                                    value = value.Trim();
                                    if (value.StartsWith("\"") && value.EndsWith("\"")) value = value.Substring(1, value.Length - 2);
                                    Put(section, name, value);
                                    continue;
                                }
                                else throw new Exception("invalid file format: no ',' found in '" + line + "'");
                            }
                        }
                    }
                }
            }
        }
    }
}
