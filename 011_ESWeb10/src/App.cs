/*
 * Exposes the application's base directory as its content root and a settable UseRedis flag.
 */
using System;
using System.Web;
using System.Web.Mvc;
using EsWeb.Models;

internal class App
{
    public static string ContentRootPath
    {
        get
        {
            return AppDomain.CurrentDomain.BaseDirectory;
        }
    }

    public static bool UseRedis { get; set; }
}
