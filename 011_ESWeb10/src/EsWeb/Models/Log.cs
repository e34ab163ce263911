/*
 * Appends timestamped lines to a daily text file in a log folder under the app's content root.
 * Each log call works out the file name from today's date and creates the folder and file when
 * they are missing, or else opens the file for append. It writes one line, then closes the writer
 * and stream in finally, so no handle stays open between calls. Errors while writing are
 * swallowed. Instance hands out one shared Log created on first use.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;

namespace EsWeb.Models
{
    public class Log
    {
        private string m_sLogFile;
        private StreamWriter m_oWriter;
        private FileStream m_oFileStream;
        private static Log m_oInstance;

        public Log() { }
        public static Log Instance()
        {
            if (m_oInstance == null)
            {
                m_oInstance = new Log();
            }
            return m_oInstance;
        }

        public Log(string fileName)
        {
            SetLogPath(fileName);
        }

        public void SetLogPath(string path)
        {
            m_sLogFile = path;
            CreateDirectory(m_sLogFile);
        }


        /// <summary>
        /// Overwrites any path given to SetLogPath or the constructor, so each call writes to
        /// log/Log_ plus today's date as yyyyMMdd.
        /// </summary>
        public void log(string info)
        {
            try
            {
                m_sLogFile = Path.Combine(App.ContentRootPath, "log", "Log_" + DateTime.Now.ToString("yyyyMMdd") + ".txt");
                FileInfo oInfo = new FileInfo(m_sLogFile);
                if (!oInfo.Exists)
                {
                    if (!Directory.Exists(Path.GetDirectoryName(m_sLogFile)))
                    {
                        Directory.CreateDirectory(Path.GetDirectoryName(m_sLogFile));
                    }
                    m_oFileStream = oInfo.Create();//创建文件
                    m_oWriter = new StreamWriter(m_oFileStream);
                }
                else
                {
                    m_oFileStream = oInfo.Open(FileMode.Append, FileAccess.Write);
                    m_oWriter = new StreamWriter(m_oFileStream);
                }
                //每天一个文件，接收打开的文件后，把当天的日志时间置前显示。
                m_oWriter.WriteLine(DateTime.Now + ": " + info);
            }
            catch (Exception)
            {
            }
            finally
            {
                if (m_oWriter != null)
                {
                    m_oWriter.Close();
                    m_oWriter.Dispose();
                    m_oFileStream.Close();
                    m_oFileStream.Dispose();
                }
            }
        }

        /// <summary>
        /// Looks only at the parent folder of the given file path; DirectoryInfo.Create also makes
        /// any missing folders above it.
        /// </summary>
        public void CreateDirectory(String infoPath)
        {
            DirectoryInfo parent = Directory.GetParent(infoPath);
            if (!parent.Exists)
            {
                parent.Create();
            }
        }

        /// <summary>
        /// Builds one name={i} placeholder per parameter, in order, then fills them from args.
        /// Example: parameters a and b with args 1, 2 log "a=1,b=2," including the trailing comma.
        /// args must hold at least as many values as there are parameters.
        /// </summary>
        public void LogParams(ParameterInfo[] arrParam, params object[] args)
        {
            string logStr = "";
            int n = 0;
            foreach (ParameterInfo param in arrParam)
            {
                logStr = logStr + param.Name + "={" + n.ToString() + "},";
                n += 1;
            }
            log(String.Format(logStr, args));
        }
    }
}
