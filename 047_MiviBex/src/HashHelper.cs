/*
 * Produces an MD5 digest as lowercase hex, two digits per byte, so always 32 characters; the
 * string overload hashes the UTF-8 bytes of its input.
 */
using System.Linq;
using System.Security.Cryptography;
using System.Text;

/// <summary>
/// MD5加密算法
/// </summary>
public static class HashHelper
{
    public static string ToMD5Hash(this byte[] bytes)
    {
        var hash = new StringBuilder();
        MD5.Create().ComputeHash(bytes).ToList().ForEach(b => hash.AppendFormat("{0:x2}", b));
        return hash.ToString();
    }
    public static string ToMD5Hash(this string inputString)
    {
        return Encoding.UTF8.GetBytes(inputString).ToMD5Hash();
    }
}
