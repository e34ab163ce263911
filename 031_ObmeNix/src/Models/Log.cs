/*
 * Text-file logger that adds one timestamped line per log call. Each call opens the file, creating
 * it or appending to it, writes the line and closes it again, so no handle stays open between
 * calls. A path is set by the constructor or SetLogPath, or chosen on the first log call; Instance
 * returns one shared lazily created logger.
 */
using System;
using System.IO;
using System.Reflection;
using System.Web;
using CoESOakLib;
using System.Runtime.CompilerServices;

namespace ObmeNix.Models
{
    public class Log
    {
        private string m_sLogFile;
        private StreamWriter m_oWriter;
        private FileStream m_oFileStream;

        /// <summary>
        /// Shared instance handed out by Instance; the public constructors still allow separate
        /// loggers with their own files.
        /// </summary>
        private static Log m_oInstance;

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Log()
        {

        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public static Log Instance()
        {
            if (m_oInstance == null)
            {
                m_oInstance = new Log();
            }
            return m_oInstance;
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public Log(string fileName)
        {
            SetLogPath(fileName);
        }

        public string Path
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return m_sLogFile; }
        }

        public string FileName
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return System.IO.Path.GetFileName(m_sLogFile); }
        }


        [MethodImpl(MethodImplOptions.NoInlining)]
        public void SetLogPath(string path)
        {
            m_sLogFile = path;
            CreateDirectory(m_sLogFile);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void log(string info)
        {
            try
            {
                if (m_sLogFile == null)
                {
                    // The name is chosen once, at the first call without a path: "Log\oakESOak"
                    // and a yyyyMMddHHmmss timestamp are appended to the application base
                    // directory. Later calls append to that same file.
                    SetLogPath(AppDomain.CurrentDomain.BaseDirectory + "Log\\oakESOak" + DateTime.Now.ToString("yyyyMMddHHmmss") + ".txt");
                }

                FileInfo fi = new FileInfo(m_sLogFile);
                // A missing file is created; an existing one is opened for appending, so earlier
                // lines are kept.
                if (!fi.Exists)
                {
                    m_oFileStream = fi.Create();
                    m_oWriter = new StreamWriter(m_oFileStream);
                }
                else
                {
                    m_oFileStream = fi.Open(FileMode.Append, FileAccess.Write);
                    m_oWriter = new StreamWriter(m_oFileStream);
                }
                m_oWriter.WriteLine(DateTime.Now + " " + info);
            }
            catch (Exception)
            {
            }
            finally
            {
                // Closing in finally releases the file handle after each call, including after a
                // failed write.
                if (m_oWriter != null)
                {
                    m_oWriter.Close();
                    m_oWriter.Dispose();
                    m_oFileStream.Close();
                    m_oFileStream.Dispose();
                }
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void CreateDirectory(string infoPath)
        {
            DirectoryInfo dir = Directory.GetParent(infoPath);
            if (!dir.Exists)
            {
                dir.Create();
            }
        }

        [MethodImpl(MethodImplOptions.NoInlining)]
        public void LogParams(ParameterInfo[] arrParam, params object[] args)
        {
            string fmt = "";
            int iArgId = 0;
            foreach (ParameterInfo p in arrParam)
            {

                fmt += p.Name + ": {" + iArgId + "}, ";
                iArgId++;
            }
            log(string.Format(fmt, args));
        }

    }
}
