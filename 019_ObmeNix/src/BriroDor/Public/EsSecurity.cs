/*
 * Wraps two native encryption routines from ESCApi.dll and builds a key string from a character
 * array. EncryptMessage and DecryptMessage pass their arguments straight to the native Encrypt3
 * and Decrypt3, and the marshaller converts each result back from an ANSI BSTR.
 */
using System.Runtime.InteropServices;
namespace BriroDor.Public
{
    class EsSecurity
    {
        /// <summary>
        /// Native entry point, bound by name at the first call; Decrypt3 below is declared the same
        /// way.
        /// </summary>
        [DllImport("ESCApi.dll")]
        [return: MarshalAs(UnmanagedType.AnsiBStr)]
        static internal extern string Encrypt3(string message, string cipher);
        [DllImport("ESCApi.dll")]
        [return: MarshalAs(UnmanagedType.AnsiBStr)]
        static internal extern string Decrypt3(string message, string cipher);

        [System.Runtime.CompilerServices.MethodImpl(
            System.Runtime.CompilerServices.MethodImplOptions.NoInlining
        )]
        static internal string KeyDbPwd()
        {
            // i is the rotation offset; it starts at 0, so both clamps to the range 0..9 leave it
            // unchanged.
            int i = 0;
            if (i < 0)
            {
                i = 0;
            }
            if (i > 9)
            {
                i = 9;
            }

            int j = -1;
            char[] c1 = new char[15];
            j++; c1[j] = 'P'; j++; c1[j] = 'L';
            j++; c1[j] = 'A'; j++; c1[j] = 'C';
            j++; c1[j] = 'E'; j++; c1[j] = 'H';
            j++; c1[j] = 'O'; j++; c1[j] = 'L';
            j++; c1[j] = 'D'; j++; c1[j] = 'E';
            j++; c1[j] = 'R'; j++; c1[j] = '_';
            j++; c1[j] = 'K'; j++; c1[j] = 'E';
            j++; c1[j] = 'Y'; string str = "";
            // The two loops emit c1[i..9] and then c1[0..i-1], which is the first ten characters
            // rotated left by i. With i = 0 the second loop runs no times and the ten come out in
            // order.
            for (int k = i; k <= 9; k++)
            {
                str = str + c1[k];
            }
            for (int k = 0; k <= i - 1; k++)
            {
                str = str + c1[k];
            }

            return str;
        }

        [System.Runtime.CompilerServices.MethodImpl(
            System.Runtime.CompilerServices.MethodImplOptions.NoInlining
        )]
        static internal string EncryptMessage(string message, string key)
        {
            return EsSecurity.Encrypt3(message, key);
        }

        [System.Runtime.CompilerServices.MethodImpl(
            System.Runtime.CompilerServices.MethodImplOptions.NoInlining
        )]
        static internal string DecryptMessage(string cipher, string key)
        {
            return EsSecurity.Decrypt3(cipher, key);
        }
    }
}
