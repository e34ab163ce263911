/*
 * Keeps one shared StreamWriter for a log file: OpenLogFile creates it, WriteLog_ appends
 * timestamped lines, and CloseLogFile releases it so that it can be opened again.
 */
using System;
using System.Text;
using System.IO;
using System.Windows.Forms;

/// <summary>
/// 日志文件类。
/// </summary>
public class modLogFile
{
    private static StreamWriter m_oLogFile;

    /// <summary>
    /// 打开日志文件。
    /// </summary>
    /// <param name="logFile"></param>
    public static void OpenLogFile(String logFile)
    {
        // A second call while the file is open keeps the first file and ignores the new path.
        if (m_oLogFile == null)
        {
            m_oLogFile = new StreamWriter(logFile, true, Encoding.UTF8);
            m_oLogFile.AutoFlush = true;
        }
    }
    /// <summary>
    /// 关闭日志文件。
    /// </summary>
    public static void CloseLogFile()
    {
        if (m_oLogFile != null)
        {
            m_oLogFile.Close();
            m_oLogFile.Dispose();
            m_oLogFile = null;
        }
    }

    /// <summary>
    /// 写入文件日志。
    /// </summary>
    /// <param name="msg"></param>
    public static void WriteLog_(string msg)
    {
        // Calls made before opening or after closing are silently dropped.
        if (m_oLogFile != null)
        {
            m_oLogFile.WriteLine(System.DateTime.Now + "  " + msg);
        }
    }
}
