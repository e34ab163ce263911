/*
 * Splits comma-separated argument text into top-level tokens, tidies single values, and renders an
 * MVC partial view to a string. getArgToken is called repeatedly on the same ref string, each call
 * peeling one token off the front until the string becomes null, and clearDblMarks can then trim
 * and unquote each token.
 */
using System.IO;
using System.Web.Mvc;

public static class JsonHelper 
{
  private static string clearReg(string s)
  {
    return s;
  }

  /// <summary>
  /// Trims the value and removes one pair of surrounding double quotes, so a padded "abc" in quotes
  /// becomes abc; an all-blank input returns an empty string.
  /// </summary>
  private static string clearDblMarks(string result)
  {
    result = result.Trim();
    if (result.Length == 0)
      return "";
    if( result[0] == '\"' && result[result.Length-1] == '\"')
    {
      result = result.Substring(1, result.Length - 2);
    }
    int iResult;
    if( int.TryParse(result, out iResult) )
    {
      if( result[0] == '.')
        result = "0" + result;
    }
    return result;
  }

  /// <summary>
  /// Returns the text before the first comma that lies outside brackets, braces and quotes, and
  /// leaves the text after that comma in s. For s = a,[1,2],b the calls yield a, then [1,2], then
  /// b, with s ending null; a trailing comma leaves s empty, and an empty s returns "" and sets s
  /// to null.
  /// </summary>
  private static string getArgToken(ref string s)
  {
    if (s.Length == 0)
    {
      s = null;
      return "";
    }
    string token = "";
    char ch;
    int size = 0;
    int length = s.Length;
    bool bFind = false;
    int square = 0;
    int quotation = 0;
    while ( !bFind && size < length)
    {
      ch = s[size];
      size++;
      // A backslash skips the next character, even inside quotes, so an escaped quote or comma
      // never changes the depth or quote state.
      if ( ch == '\\')
        size++;
      else if (quotation == 0)
      {
        switch (ch)
        {
          case '\"':
            quotation = 1;
            break;
          
          case '[': case '{':
            square++;
            break;

          case ']' : case '}':
            square--;
            break;

          case ',':
            if (square == 0)
            {
              bFind = true;
              size--;
              break;
            }
            break;

          default:  
            break;
        }
      }
      else
      {
        if (quotation == 1 && ch == '\"')
        {
          quotation = 0;
        }
      }
    }
    
    token = s.Substring(0, size);
    if( size == length)
    {
      s = null;
    }
    else if( size + 1 == length)
    {
      s = "";
    }
    else
    {
      s = s.Substring(size + 1);
    }
    return token;
  }

  /// <summary>
  /// Falls back to the current action name when no view name is given, puts the model on the
  /// controller's ViewData, renders the partial view into a StringWriter and returns the markup.
  /// </summary>
  public static string RenderPartialView(this Controller controller, string viewName, object model)
  {
    if (string.IsNullOrEmpty(viewName))
    {
      viewName = controller.ControllerContext.RouteData.GetRequiredString("action");
    }
    controller.ViewData.Model = model;
    using (var writer = new StringWriter())
    {
      ViewEngineResult viewResult = ViewEngines.Engines.FindPartialView(controller.ControllerContext, viewName);
      var viewContext = new ViewContext(controller.ControllerContext, viewResult.View, controller.ViewData, controller.TempData, writer);
      viewResult.View.Render(viewContext, writer);
      return writer.GetStringBuilder().ToString();
    }
  }
}
