/*
 * Helpers that split comma-separated argument text into tokens and tidy single values, plus a
 * controller extension that renders a partial view to a string. getArgToken takes one token per
 * call from a string the caller holds by reference and writes back what is left, so repeated calls
 * walk a list until that string becomes null. clearDblMarks then trims a token and removes its
 * enclosing quotes.
 */
using System;
using System.Web;
using System.IO;
using System.Web.Mvc;
using System.Runtime.CompilerServices;

public static class JsonHelper
{
    [MethodImpl(MethodImplOptions.NoInlining)]
    static string clearReg(string s)
    {
        return s;
    }
    [MethodImpl(MethodImplOptions.NoInlining)]
    static string clearDblMarks(string result)
    {
        result = result.Trim();
        if (result.Length == 0) return "";

        if (result[0] == '"' && result[result.Length - 1] == '"')
            result = result.Substring(1, result.Length - 2);

        int num;

        if (int.TryParse(result, out num) && result[0] == '.')
        {
            result = "0" + result;
        }

        return result;
    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    static string getArgToken(ref string s)
    {
        if (s.Length == 0) { s = null; return ""; }

        string result = "";
        char cr;
        int i = 0;
        int iLen = s.Length;
        bool bEnd = false;
        int iBraceLevel = 0;
        int isQuotation = 0;

        while (!bEnd && i < iLen)
        {
            cr = s[i]; i++;
            // The extra i++ steps over the character after the backslash, so an escaped quote,
            // comma or brace never changes the quote state or the depth.
            if (cr == '\\') { i++; continue; }

            if (isQuotation == 0)
            {
                switch (cr)
                {
                    case '\"':
                        isQuotation = 1;
                        break;
                    case ',':
                        if (iBraceLevel == 0)
                        {
                            bEnd = true;
                            // Moving back leaves i on the comma, so the comma is left out of the
                            // token, and the remainder below starts at i + 1.
                            i--;
                        }
                        break;
                    case '{':
                    case '[':
                        iBraceLevel++;
                        break;
                    case '}':
                    case ']':
                        iBraceLevel--;
                        break;
                    default:
                        break;
                }
            }
            else if (isQuotation == 1 && cr == '\"')
            {
                isQuotation = 0;
            }
        }

        // The remainder is null when the text ran to its end without a separator, and "" when the
        // comma was the last character. For "a," the call returns "a" with s = "", and the next
        // call turns s into null.
        result = s.Substring(0, i);
        if (i == iLen) s = null;
        else if (i + 1 == iLen) s = "";
        else s = s.Substring(i + 1);

        return result;

    }

    [MethodImpl(MethodImplOptions.NoInlining)]
    public static string RenderPartialView(this Controller controller, string viewName, object model)
    {
        if (string.IsNullOrEmpty(viewName))
            viewName = controller.ControllerContext.RouteData.GetRequiredString("action");

        // The model is set on the controller's own ViewData, which the view context also uses, so
        // it stays set after this returns.
        controller.ViewData.Model = model;

        using (var sw = new StringWriter())
        {
            var viewResult = ViewEngines.Engines.FindPartialView(controller.ControllerContext, viewName);
            var viewContext = new ViewContext(controller.ControllerContext, viewResult.View,
                                         controller.ViewData, controller.TempData, sw);
            viewResult.View.Render(viewContext, sw);

            return sw.GetStringBuilder().ToString();
        }
    }
}
