/*
 * Computes MD5 digests and renders them as lowercase hexadecimal text. The string overload first
 * encodes its input as UTF-8, then reuses the byte overload.
 */
using System.Security.Cryptography;
using System.Text;
using System.Linq;

public static class HashHelper
{
    /// <summary>
    /// 生成字节数组的md5哈希值
    /// </summary>
    /// <param name="bytes"></param>
    /// <returns></returns>
    public static string ToMD5Hash(this byte[] bytes)
    {
        var hash = new StringBuilder();
        MD5 md5provider = MD5.Create();

        var hashBytes = md5provider.ComputeHash(bytes);
        // "x2" writes each byte as exactly two lowercase hex digits, so 0x0A becomes "0a". The
        // 16-byte digest therefore always yields 32 characters.
        hashBytes.ToList().ForEach(b => hash.AppendFormat("{0:x2}", b));
        return hash.ToString();
    }

    /// <summary>
    /// 生成字符串的md5哈希值
    /// </summary>
    /// <param name="inputString"></param>
    /// <returns></returns>
    public static string ToMD5Hash(this string inputString)
    {
        // UTF-8 is fixed here, so the same text always hashes to the same value whatever the
        // machine's default encoding.
        return Encoding.UTF8.GetBytes(inputString).ToMD5Hash();
    }
    
}
