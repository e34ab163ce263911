/*
 * Holds three string lists, each created empty with the object, so callers can add to them without
 * a null check.
 */
using Newtonsoft.Json;
using System.Collections.Generic;
using System.Net.Http.Headers;
using System.Security.Cryptography;
using System.Web;

namespace EsWeb.Utility
{
    public class Triggers
    {
        public List<string> Rules = new List<string>();
        public List<string> Brcodes = new List<string>();
        public List<string> AutoIds = new List<string>();
    }
}
