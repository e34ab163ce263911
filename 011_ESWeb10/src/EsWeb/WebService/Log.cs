/*
 * Appends timestamped lines to a text file, opening it, writing one line and closing it again on
 * every call. A caller either takes the shared instance from Instance(), which has no path until
 * its first log call picks a date-stamped default under the application's log folder, or builds
 * one for a given path, whose parent folder is created at once. LogParams turns parameter names
 * and values into one such line. Failures while writing are swallowed, so logging does not
 * interrupt the caller.
 */
using System;
using System.Linq;
using System.Web;
using System.IO;
using System.Reflection;

namespace EsWeb.WebService
{
    public class Log
    {
        private string m_sLogFile;

        private StreamWriter m_oWriter;

        private FileStream m_oFileStream;
        /// <summary>
        /// Created on the first Instance() call and reused by every later one.
        /// </summary>
        private static Log m_oInstance;

        public Log()
        {
            

        }

        public static Log Instance()
        {
            if (m_oInstance == null)
            {
                m_oInstance = new Log();
            }

            return m_oInstance;
        }

        /// <summary>
        /// Unlike log, this does not catch, so a failure to create the parent folder reaches the
        /// caller.
        /// </summary>
        public Log(string fileName)
        {
            SetLogPath(fileName);
        }

        public string  Path
        {
            get
            {
                return m_sLogFile;
            }
        }

        public string FileName
        {
            get
            {
                return System.IO.Path.GetFileName(m_sLogFile);
            }
        }

        public void SetLogPath(string path)
        {
            m_sLogFile = path;
            CreateDirectory(m_sLogFile);
        }

        public void log(string info)
        {
            try
            {
                // The date is taken once: after this m_sLogFile is set, so an instance first used
                // on one day keeps writing to that day's file on later days.
                if (m_sLogFile == null)
                {
                    //默认顺序写入到日志文件中，确保记录所有WS请求，以便查询
                    SetLogPath(AppDomain.CurrentDomain.BaseDirectory + "/log/Log_" + DateTime.Now.ToString("yyyyMMdd") +
                               ".txt");
                }
                FileInfo oFile = new FileInfo(m_sLogFile);
                if (!oFile.Exists)
                {
                    m_oFileStream = oFile.Create();
                    m_oWriter = new StreamWriter( m_oFileStream);
                }
                else
                {
                    m_oFileStream = oFile.Open(FileMode.Append, FileAccess.Write);
                    m_oWriter = new StreamWriter( m_oFileStream);
                }

                m_oWriter.WriteLine("" + DateTime.Now.ToString() + ": " + info);
            }
            catch (Exception ex)
            {
                //写日志失败不影响主流程，此处忽略异常
            }
            finally
            {
                //这个writer每次使用完后，必须close dispose掉，要不然下次再用，可能会报这个filestream被别人用着
                if (m_oWriter != null)
                {
                    m_oWriter.Close();
                    m_oWriter.Dispose();
                    m_oFileStream.Close();
                    m_oFileStream.Dispose();
                }
            }
        }

        public void CreateDirectory(string infoPath)
        {
            DirectoryInfo di = Directory.GetParent(infoPath);
            if (!di.Exists)
            {
                di.Create();
            }
        }


        /// <summary>
        /// Builds a format string with one numbered slot per parameter, e.g. parameters a and b
        /// give "a={0},b={1},", and with args 1 and "x" the logged text is "a=1,b=x,". Formatting
        /// runs outside log's try, so fewer args than parameters throws FormatException to the
        /// caller.
        /// </summary>
        public void LogParams(ParameterInfo[] arrParam, params object[] args)
        {
            string infoStr = "";
            int idx = 0;
            foreach (ParameterInfo pi in arrParam)
            {
                infoStr = infoStr + pi.Name + "={" + idx + "},";
                idx++;
            }
            log(string.Format(infoStr, args));

        }

    }
}
