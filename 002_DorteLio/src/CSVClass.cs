/*
 * Appends comma-separated rows to a CSV file in a Data\Measurement_Log folder under the system
 * drive's root. OpenCSV must be called first: it opens one shared file stream with a writer and a
 * reader over it. Write and WriteLine then add fields and row ends, and CloseCSV releases all
 * three.
 */
using System;
using System.IO;
using System.Text;

namespace DorteLio
{
    public class CSVClass
    {
        private FileStream fileStream;
        private StreamWriter writer;
        private StreamReader reader;
        public void OpenCSV(string Name)
        {
            try
            {
                string drive = Path.GetPathRoot(Environment.SystemDirectory);

                Directory.CreateDirectory(drive + @"\Data\Measurement_Log");
                fileStream = File.Open(drive + @"Data\Measurement_Log\" + Name + ".csv", FileMode.OpenOrCreate, FileAccess.ReadWrite);
                // Seeking to the end makes writes append; the reader shares this position.
                fileStream.Seek(0, SeekOrigin.End);
                // A byte-order mark is written only when the stream starts at position 0, so only
                // a new file gets one.
                writer = new StreamWriter(fileStream, new UTF8Encoding(true));
                reader = new StreamReader(fileStream, new UTF8Encoding(true));
            }
            catch (Exception error)
            {
                Console.WriteLine(error);
                throw;
            }
        }
        public string ReadLine()
        {
            return(reader.ReadLine());
        }
        public void WriteLine(string _outputstring = ",")
        {
            try
            {
                writer.WriteLine(_outputstring);
            }
            catch (Exception error)
            {
                Console.WriteLine(error);
            }
        }
        public void Write(string _outputstring)
        {
            try
            {
                // Each field gets a trailing comma. For example, Write("5") emits "5,".
                _outputstring +=",";
                writer.Write(_outputstring);
            }
            catch (Exception error)
            {
                Console.WriteLine(error);
            }
        }
        public void CloseCSV()
        {
            try
            {
                // The writer is closed first so its buffered text is flushed before the stream
                // closes.
                writer.Close();
                reader.Close();
                fileStream.Close();
            }
            catch (Exception error)
            {
                Console.WriteLine(error);
            }
        }
    }
}
