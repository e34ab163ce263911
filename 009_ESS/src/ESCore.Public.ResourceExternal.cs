/*
 * Fetches strings from one embedded resource set under the current thread culture, and turns
 * numeric IDs into keys prefixed "GM" or "E". The error formatters then fill '@' placeholders in
 * order.
 */
using System;
using System.Text;
using System.Reflection;
using System.Resources;
using System.Globalization;
using System.Threading;

public static class ResourceExternal
{
  private static readonly ResourceManager rm =
    new System.Resources.ResourceManager("ESCore3.Services.SvrInterface.ESSvrInterface",
    Assembly.GetExecutingAssembly());

  static ResourceExternal() { }

  public static string LoadResString(string msgId)
  {
    try
    {
      CultureInfo info = Thread.CurrentThread.CurrentCulture;
      string temp = "";
      temp = rm.GetString(msgId, info);
      // A missing key returns null, not an exception, so both failures give the same text.
      if (temp == null) temp = "Resource Loading Error / " + msgId;
      return temp;
    }
    catch
    {
      return "Resource Loading Error / " + msgId;
    }
  }

  public static string LoadResString(int msgId)
  {
    return LoadResString("GM" + msgId.ToString());
  }

  public static string ErrMsg(int errCode, params string[] paras) {
    var msg = LoadResString("E" + errCode.ToString());
    int i = 0;
    for (int p = 0; p < paras.Length; p++) {
      i = msg.IndexOf('@');
      // Each pass fills the first remaining '@': "Failed @" with "x" becomes "Failed  / x / ".
      // Extra parameters are ignored.
      if (i >= 0) msg = msg.Substring(0, i) + " / " + paras[p] + " / " + msg.Substring(i+1);
    }
    return msg;
  }

  public static string ErrMsg2(int errCode, params string[] paras) {
    var msg = LoadResString("E" + errCode.ToString());
    int i = 0;
    for (int p = 0; p < paras.Length; p++) {
      i = msg.IndexOf('@');
      // Same substitution, without the " / " separators.
      if (i >= 0) msg = msg.Substring(0, i) + paras[p] + msg.Substring(i+1);
    }
    return msg;
  }

  /// <summary>
  /// 데이터에 대한 Name은 검색을 통해 String으로 반환
  /// </summary>
  public static string Name(int recourceId) {
    return ErrMsg(recourceId);
  }
}
