/*
 * Wraps two exports of a native library through P/Invoke, with returned strings marshaled as ANSI
 * BSTRs. Encrypt and Decrypt pass the input and key straight to Encrypt3 and Decrypt3, and GetKey
 * returns a fixed key string.
 */
using System.Runtime.InteropServices;
#pragma warning disable

namespace NativeInterop
{
    internal class EscApiCrypto
    {
        [DllImport("ESCApi.dll", EntryPoint = "Encrypt3")]
        [return: MarshalAs(UnmanagedType.AnsiBStr)]
        internal extern static string Encrypt3(string p0, string p1);

        [DllImport("ESCApi.dll", EntryPoint = "Decrypt3")]
        [return: MarshalAs(UnmanagedType.AnsiBStr)]
        internal extern static string Decrypt3(string p0, string p1);

        internal static string GetKey()
        {
            return "ENCRYPTION_KEY_PLACEHOLDER";
        }

        internal static string Encrypt(string input, string key)
        {
            return Encrypt3(input, key);
        }

        internal static string Decrypt(string input, string key)
        {
            return Decrypt3(input, key);
        }
    }
}
