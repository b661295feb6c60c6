using System;
using System.Collections.Generic;
using System.Windows.Media.Imaging;
using System.IO;

namespace DorteLio
{
    /// <summary>
    /// LanguageClass is used to translate words from English.
    /// </summary>
    public class LanguageClass
    {
        /// <summary>
        /// The dirname for the language files
        /// </summary>
        private const string DIRNAME = "languages";

        /// <summary>
        /// The singleton
        /// </summary>
        private static LanguageClass _singleton = null;

        /// <summary>
        /// Gets the singleton.
        /// </summary>
        /// <value>
        /// The singleton.
        /// </value>
        public static LanguageClass Singleton
        {
            get
            {
                if (_singleton == null)
                    _singleton = new LanguageClass();
                return _singleton;
            }
        }

        /// <summary>
        /// Translates the specified word.
        /// </summary>
        /// <param name="word">The word.</param>
        /// <returns></returns>
        public static string Translate(string word)
        {
            return Singleton.GetWord(word);
        }

        /// <summary>
        /// Gets the language filenames.
        /// </summary>
        /// <returns></returns>
        public static List<string> GetLanguageFilenames()
        {
            List<string> list = new List<string>();
            DirectoryInfo info = new DirectoryInfo(DIRNAME);
            FileInfo[] files = info.GetFiles("*.ini");
            foreach (var i in files)
            {
                list.Add(i.Name);
                Console.WriteLine(i.Name);
            }
            return list;
        }

        /// <summary>
        /// Selects the language file.
        /// </summary>
        /// <param name="filename">English or Native filename.  Entries in return from GetLanguageFilenames.</param>
        /// <returns></returns>
        public static LanguageDictionaryClass SelectLanguageFile(string filename)
        {
            return Singleton.ReadLanguageFile(filename);
        }

        /// <summary>
        /// Finds the filename for language.
        /// </summary>
        /// <param name="english">The English.</param>
        /// <returns></returns>
        public static string FindFilenameForLanguage(string english)
        {
            var filenamelist = GetLanguageFilenames();
            foreach (string f in filenamelist)
            {
                LanguageDictionaryClass ldc = new LanguageClass().ReadLanguageFile(f);   // the current language stays
                if (ldc == null)
                    continue;
                if (english ==ldc.EnglishName)
                    return f;
                if (english == ldc.Name)
                    return f;
            }
            return null;
        }

        /// <summary>
        /// The currentlanguage
        /// </summary>
        private LanguageDictionaryClass currentLanguage = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageClass"/> class.
        /// </summary>
        public LanguageClass()
        {

        }

        /// <summary>
        /// Gets the current language.
        /// </summary>
        /// <returns></returns>
        public LanguageDictionaryClass GetCurrentLanguage()
        {
            return currentLanguage;
        }


        /// <summary>
        /// Gets the name of the language.
        /// </summary>
        /// <returns></returns>
        public string GetLanguageName()
        {
            return currentLanguage == null ? "English" : currentLanguage.Name;
        }

        /// <summary>
        /// Gets the icon.
        /// </summary>
        /// <returns></returns>
        public BitmapImage GetIcon()
        {
            return currentLanguage == null ? null : currentLanguage.img;
        }

        /// <summary>
        /// Gets the word.
        /// </summary>
        /// <param name="word">The word.</param>
        /// <returns></returns>
        public string GetWord(string word)
        {
            return currentLanguage == null ? word : currentLanguage.GetWord(word);
        }

        /// <summary>
        /// Reads the language file.
        /// </summary>
        /// <param name="filename">The filename.</param>
        /// <returns></returns>
        public LanguageDictionaryClass ReadLanguageFile(string filename)
        {
            currentLanguage = null;
            if (filename == null) return currentLanguage;
            try
            {
                string fullname = DIRNAME + "\\" + filename;
                FileInfo fi = new FileInfo(fullname);
                if (fi.Exists)
                {
                    IniFile ini = new IniFile(fullname);
                    currentLanguage = new LanguageDictionaryClass(filename, ini.GetSection(IniFile.DEFAULTSECTIONNAME));
                    var flagname = fi.FullName;
                    flagname = flagname.Substring(0, flagname.LastIndexOf(fi.Extension));
                    flagname += ".png";
                    if (File.Exists(flagname))
                    {
                        Console.WriteLine(flagname);
                        currentLanguage.img = new BitmapImage(new Uri(flagname));
                    }
                }
            }
            catch (Exception e)
            {
                LoggerClass.WriteLine("Error reading: " + filename + ": " + e.Message);
            }
            return currentLanguage;
        }
    } // class

    /// <summary>
    /// Will have a dictionary entry with native language keys for English words.
    /// </summary>
    /// <seealso cref="System.Collections.Generic.Dictionary{System.String,System.String}" />
    public class LanguageDictionaryClass : Dictionary<string, string>
    {
        /// <summary>
        /// The filename
        /// </summary>
        public string Filename = "";

        /// <summary>
        /// The name
        /// </summary>
        public string Name = "language";
        /// <summary>
        /// The English name
        /// </summary>
        public string EnglishName = "EnglishName";
        /// <summary>
        /// The image
        /// </summary>
        public BitmapImage img = null;

        /// <summary>
        /// Initializes a new instance of the <see cref="LanguageDictionaryClass"/> class.
        /// </summary>
        /// <param name="filename">The filename.</param>
        /// <param name="d">The d.</param>
        public LanguageDictionaryClass(string filename, Dictionary<string, string> d) : base(d)
        {
            Filename = filename;
            Name = GetWord("NativeLanguageName");
            EnglishName = GetWord("EnglishName");
        }
        /// <summary>
        /// Gets the word.
        /// </summary>
        /// <param name="word">The word.</param>
        /// <returns></returns>
        public string GetWord(string word)
        {
            if (ContainsKey(word))
                return this[word];
            return word;
        }
    }
}
