/*
 * Appends timestamped lines to a log file, by default logs/log_yyyyMMdd.log under the application
 * base directory. Instance hands out one lazily created shared object, while other instances can
 * be made with their own path. Each log call opens the file in create or append mode, writes one
 * line and closes it, and does nothing unless the WriteLog setting is exactly yes.
 */
using System;
using System.IO;
using System.Linq;
using System.Reflection;

namespace ObmeNix.Models
{
  public class Log
  {
    private string m_sLogFile;
    StreamWriter m_oWriter;
    FileStream m_oFileStream;

    private static Log m_oInstance = null;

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

    public Log(string fileName)
    {
      SetLogPath(fileName);
    }

    public string Path
    {
      get { return m_sLogFile; }
    }

    public string FileName
    {
      get { return System.IO.Path.GetFileName(m_sLogFile); }
    }

    public void SetLogPath(string path)
    {
      m_sLogFile = path;
      CreateDirectory(m_sLogFile);
    }

    public  void log(string info)
    {
      if (StateManager.ServerInfo.WriteLog != "yes")
        return;
      // Any failure while opening or writing is swallowed, so logging never throws to the caller.
      try
      {
        // The default path, with its date, is fixed on the first call, so a long-lived instance
        // keeps writing to that first day's file.
        if (m_sLogFile == null)
        {
          SetLogPath(AppDomain.CurrentDomain.BaseDirectory
                    + "/logs/log_"
                    + DateTime.Now.ToString("yyyyMMdd")
                    + ".log");
        }
        FileInfo f = new FileInfo(m_sLogFile);
        if (!f.Exists)
        {
          m_oFileStream = f.Create();
          m_oWriter = new StreamWriter(m_oFileStream);
        }
        else
        {
          m_oFileStream = f.Open(FileMode.Append, FileAccess.Write);
          m_oWriter = new StreamWriter(m_oFileStream);
        }
        m_oWriter.WriteLine(DateTime.Now + ": " + info);
      }
      catch (Exception)
      {
      }
      finally
      {
        // Closes the writer and stream after every line so the file is not held open between
        // calls.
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
    /// Creates the parent folder of the given file path when it does not exist yet.
    /// </summary>
    public void CreateDirectory(string infoPath)
    {
      DirectoryInfo d = Directory.GetParent(infoPath);
      if (!d.Exists)
      {
        d.Create();
      }
    }

    /// <summary>
    /// Builds one "name : {i};" line per parameter and fills them from args in order, so parameters
    /// id and name with args 5 and x log "id : 5;" and "name : x;". args must hold at least as many
    /// items as arrParam, or string.Format throws outside log's try block.
    /// </summary>
    public void LogParams(ParameterInfo[] arrParam, params object[] args)
    {
      string message = "";
      int iCount = 0;
      foreach (ParameterInfo p in arrParam)
      {
        message += p.Name + " : {" + iCount + "};\r\n";
        iCount++;
      }
      log( string.Format(message, args));
    }

  }

}
