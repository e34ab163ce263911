/*
 * Declares two native routines, Encrypt3 and Decrypt3, exported by ESCApi.dll. Each takes a
 * message and a key string and returns a BSTR, which is marshaled back as a .NET string.
 * EncryptMessage and DecryptMessage pass their arguments straight to these routines. KeyDbPwd
 * builds a ten-character string by rotating a fixed character table from a start index.
 */
using System.Web;
using System.Runtime.InteropServices;

namespace BriroDor.Public
{
    class EsSecurity
    {
        
        [DllImport("ESCApi.dll", EntryPoint = "Encrypt3")]
        [return: MarshalAs(UnmanagedType.BStr)]
        static internal extern string Encrypt3(string message, string cipher);

        [DllImport("ESCApi.dll", EntryPoint = "Decrypt3")]
        [return: MarshalAs(UnmanagedType.BStr)]
        static internal extern string Decrypt3(string message, string cipher);



        static internal string KeyDbPwd()
        {
            int nRand = 0;
            


            // The clamps keep the start index within 0..9, so both loops below stay inside the
            // table.
            if (nRand < 0)
            {
                nRand = 0;
            }
            if (nRand > 9)
            {
                nRand = 9;
            }

            char[] strTemp ={ 'K', 'E', 'Y', '_', 'P', 'L', 'A', 'C', 'E',
                 'H', 'O', 'L', 'D', 'E', 'R' };
            

            string strResult = "";
            // The loops read entries nRand..9 and then 0..nRand-1, so only the first ten table
            // entries are used and the result is always ten characters long. With nRand 3, for
            // example, the order would be indices 3–9 followed by 0–2.
            for (int i = nRand; i <= 9; i++) strResult += strTemp[i];
            for (int i = 0; i <= (nRand - 1); i++) strResult += strTemp[i];

            return strResult;
  
        }

        static internal string EncryptMessage(string message, string key)
        {
            return Encrypt3(message, key);
        }

        static internal string DecryptMessage(string cipher, string key)
        {
            return Decrypt3(cipher, key);
        }

       
    }
}
