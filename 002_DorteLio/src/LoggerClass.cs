using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;

namespace DorteLio
{
    /// <summary>
    /// LoggerClass writes time-stamped lines to log files.  This class has a singleton static WriteLine for debugging.
    /// </summary>
    public class LoggerClass
    {
        /// <summary>
        /// Minimum free disk space fraction.
        /// </summary>
        public const double MinFreeDiskSpacePercent = 0.2;

        /// <summary>
        /// The name of the log file device.
        /// </summary>
        public string Name = "LogFileDeviceClass";

        /// <summary>
        /// The Extension
        /// </summary>
        public string Extension = "log";

        /// <summary>
        /// The current filename
        /// </summary>
        protected string _currentFilename = null;

        /// <summary>
        /// The dirname
        /// </summary>
        public string Dirname = "Log";

        /// <summary>
        /// The FMT filename time stamp format
        /// </summary>
        public string dttmFilenameFmt = "yyyy-MM-dd-HH-mm-ss";

        /// <summary>
        /// The logged line date time stamp prefix format
        /// </summary>
        public string dttmLogFmt = "yyyy-MM-dd HH:mm:ss";

        public string header = "";

        /// <summary>
        /// The maximum filesize
        /// </summary>
        public double maxFilesize = -1;

        public bool CheckFreeDiskSpace = false;

        /// <summary>
        /// Initializes a new instance of the <see cref="LoggerClass"/> class.
        /// </summary>
        /// <param name="ini">The ini.</param>
        public LoggerClass(string name, IniFile ini = null)
        {
            Name = name;
            if (ini != null)
                ReadIniFile(ini);

            ResetFilename();
        }

        /// <summary>
        /// The singleton
        /// </summary>
        private static LoggerClass _singleton = null;

        /// <summary>
        /// The debug
        /// </summary>
        public static bool DEBUG = true;

        /// <summary>
        /// Writes the line singleton version.
        /// </summary>
        /// <param name="line">The line.</param>
        public static void WriteLine(string line)
        {
            if (_singleton == null)
            {
                _singleton = new LoggerClass("Log");
            }
            _singleton.LogLine(line, LoggerClass.DEBUG);
        }

        /// <summary>
        /// Gets the filename.
        /// </summary>
        /// <value>
        /// The filename.
        /// </value>
        public string Filename { get { return _currentFilename; } }

        /// <summary>
        /// Resets the filename.
        /// </summary>
        public void ResetFilename()
        {
            _currentFilename = getNewFilename();
        }

        /// <summary>
        /// Gets the new filename based on the current date time , directory and extension.
        /// </summary>
        /// <returns></returns>
        protected virtual string getNewFilename()
        {
            string dttmstr = DateTime.Now.ToString(dttmFilenameFmt);
            return Path.Combine(Dirname, Name + "-" + dttmstr + "." + Extension);
        }

        /// <summary>
        /// Reads the inifile.
        /// </summary>
        /// <param name="ini">The ini.</param>
        public virtual void ReadIniFile(IniFile ini)
        {
            Dirname = ini.GetString(Name, "Dirname", Dirname);
            dttmFilenameFmt = ini.GetString(Name, "dttmFilenameFmt", dttmFilenameFmt);
            dttmLogFmt = ini.GetString(Name, "dttmLogFmt", dttmLogFmt);
            Extension = ini.GetString(Name, "Extension", Extension);
            maxFilesize = ini.GetDouble(Name, "maxFilesize", maxFilesize, Double.MinValue, Double.MaxValue);
            ResetFilename();
        }

        /// <summary>
        /// Saves the specified ini.
        /// </summary>
        /// <param name="ini">The ini.</param>
        public virtual void SaveIni(IniFile ini)
        {
            ini.Put(Name, "Dirname", Dirname);
            ini.Put(Name, "dttmFilenameFmt", dttmFilenameFmt);
            ini.Put(Name, "dttmLogFmt", dttmLogFmt);
            ini.Put(Name, "Extension", Extension);
            ini.Put(Name, "maxFilesize", maxFilesize.ToString());
        }

        public double GetFreeDiskSpacePct()
        {
            DirectoryInfo dfi = new DirectoryInfo(Dirname);
            DriveInfo di = new DriveInfo(dfi.FullName.Substring(0, 1));
            double PercentAvailable = (double)di.AvailableFreeSpace / (double)di.TotalSize;
            return PercentAvailable;
        }

        /// <summary>
        /// Logs the line to the disk.  It will call the file writing routine by queing so that
        /// a long delay of writing will not cause any blocking.
        /// </summary>
        /// <param name="line">The line.</param>
        /// <param name="echo">if set to <c>true</c> [echo] the console.</param>
        public virtual void LogLine(string line, bool echo = true)
        {
            line = DateTime.Now.ToString(dttmLogFmt) + " " + line;
            if (echo)
            {
                Console.WriteLine(line);
            }
            lock (this)   // each line's task follows the one before, so lines stay in order
                _lastWrite = _lastWrite.ContinueWith(t => WriteLineDelegate(line), TaskScheduler.Default); //# default thread pool task.
        }

        private Task _lastWrite = Task.CompletedTask;

        public void WarningLine(String msg)
        {
            LogLine("WARNING: " + msg);
        }

        public void ErrorLine(String msg)
        {
            LogLine("ERROR: " + msg);
        }

        public static Mutex myMutex = new Mutex();

        /// <summary>
        /// Writes the line delegate is the process for doing file appending.
        /// </summary>
        /// <param name="line">The line.</param>
        public virtual void WriteLineDelegate(string line)
        {
            myMutex.WaitOne();
            try
            {
                FileInfo fi = new FileInfo(_currentFilename);
                if (fi.Exists)
                {
                    if (0 < maxFilesize && maxFilesize * 1e6 < fi.Length)
                    {
                        _currentFilename = getNewFilename();
                    }
                }

                if (CheckFreeDiskSpace)
                    if (GetFreeDiskSpacePct() < MinFreeDiskSpacePercent)
                        throw new Exception("insufficient disk space to log data");

                DirectoryInfo di = new DirectoryInfo(Dirname);
                if (!di.Exists)
                    Directory.CreateDirectory(Dirname);
                if (!File.Exists(_currentFilename))
                {
                    using (StreamWriter sw = new StreamWriter(_currentFilename))
                    {
                        sw.WriteLine(header);
                    }
                }
                using (StreamWriter sw = new StreamWriter(_currentFilename, true))
                {
                    sw.WriteLine(line);
                }
            }
            catch (Exception e)
            {
                Console.WriteLine("WriteLineDelegate("+line+"):" + e.Message);
            }
            myMutex.ReleaseMutex();
        }

    }  // class LoggerClass

}
