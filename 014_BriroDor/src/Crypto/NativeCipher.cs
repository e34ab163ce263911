/*
 * Wraps two native ESCApi.dll routines that encrypt and decrypt text with a key, marshaling each
 * result back as an ANSI BSTR string. It also builds a key from an embedded character array for
 * callers to pass in.
 */
using System.Runtime.InteropServices;

namespace Crypto
{
    internal class NativeCipher
    {
        private static readonly char[] CipherKeyChars = "CIPHER_KEY_PLACEHOLDER".ToCharArray();

        [DllImport("ESCApi.dll", EntryPoint = "Encrypt3")]
        [return: MarshalAs(UnmanagedType.AnsiBStr)]
        internal static extern string Encrypt3(string text, string key);

        [DllImport("ESCApi.dll", EntryPoint = "Decrypt3")]
        [return: MarshalAs(UnmanagedType.AnsiBStr)]
        internal static extern string Decrypt3(string text, string key);

        internal static string BuildCipherKey()
        {
            // Takes only the first ten characters of the array; if the array held fewer than ten,
            // the string constructor would throw.
            return new string(CipherKeyChars, 0, 10);
        }

        internal static string Encrypt(string text, string key)
        {
            return NativeCipher.Encrypt3(text, key);
        }

        internal static string Decrypt(string text, string key)
        {
            return NativeCipher.Decrypt3(text, key);
        }
    }
}
