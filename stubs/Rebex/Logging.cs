// Stand-in for the Rebex library (members used by RenroLin only): logging.
using System;
using System.IO;

namespace Rebex
{
    public enum LogLevel
    {
        Verbose = 0,
    }

    public interface ILogWriter
    {
        LogLevel Level { get; set; }
        void Write(LogLevel level, Type objectType, int objectId, string area, string message);
        void Write(LogLevel level, Type objectType, int objectId, string area, string message, byte[] buffer, int offset, int length);
    }

    /// <summary>Appends timestamped protocol lines, and the data as hex, to a file.</summary>
    public class FileLogWriter : ILogWriter
    {
        private readonly string mstrPath;

        public FileLogWriter(string path, LogLevel level)
        {
            mstrPath = path;
            Level = level;
        }

        public LogLevel Level { get; set; }

        /// <summary>
        /// Writes every message whatever its level, because Level is never checked here; Rebex's
        /// log writers drop messages below their Level.
        /// </summary>
        public void Write(LogLevel level, Type objectType, int objectId, string area, string message)
        {
            Append(string.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1}({2}) {3}: {4}", DateTime.Now, objectType.Name, objectId, area, message));
        }

        public void Write(LogLevel level, Type objectType, int objectId, string area, string message, byte[] buffer, int offset, int length)
        {
            Write(level, objectType, objectId, area, message + " " + BitConverter.ToString(buffer, offset, length));
        }

        private void Append(string strLine)
        {
            lock (this)
                File.AppendAllText(mstrPath, strLine + Environment.NewLine);
        }
    }
}
