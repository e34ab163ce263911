/*
 * Abstract base view page that adds no members to WebViewPage.
 */
using MiviBex.Common;
using System.Web.Mvc;

namespace MiviBex.Web
{
    public abstract class PageBase : WebViewPage
    {
    }
}
