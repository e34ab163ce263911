/*
 * Decides which spreadsheet host the client uses, returning 1 or 2 as noted above GetClientHost_.
 * A numeric registry setting wins. Otherwise the code probes registry keys for installed hosts,
 * checking the Excel keys before the et key, and falls back to 1 when neither is found.
 */
using System.Windows.Forms;
using Microsoft.Win32;
using CLDBCommon;

public class modCheckClient
{

    /// <summary>
    /// 返回值 1：client使用excel；2：client使用wps
    /// </summary>
    /// <returns></returns>
    public static int GetClientHost_()
    {
        int iCurrentClient = 0;
        string s_clientHost = "";

        s_clientHost = modReg.GetRegKeyValue("Software\\Cynoren\\ES2016", "clientHost");
        // A stored number is returned as parsed, without limiting it to 1 or 2. For example, "3"
        // yields 3, which ReadFile2Local treats as needing no file exclusion.
        if (string.IsNullOrEmpty(s_clientHost)||!Pubfunc.IsNumeric(s_clientHost))
        {
            if (CheckExcelExist_())
            {
                iCurrentClient = 1;
            }
            else if (CheckEtExist_())
            {
                iCurrentClient = 2;
            }
            else
                iCurrentClient = 1; //默认是excel
        }
        else iCurrentClient = int.Parse(s_clientHost);
        return iCurrentClient;
    }

    private static bool CheckExcelExist_()
    {
        // Twelve keys: versions 11.0, 12.0, 14.0, 15.0, 16.0 and an unversioned one, each listed
        // both under plain Software and under Wow6432Node.
        string[] sExcelRegV = {
            @"Software\Microsoft\Office\11.0\Excel",
            @"Software\Microsoft\Office\12.0\Excel",
            @"Software\Microsoft\Office\14.0\Excel",
            @"Software\Microsoft\Office\15.0\Excel",
            @"Software\Microsoft\Office\16.0\Excel",
            @"Software\Microsoft\Office\Excel",
            @"Software\Wow6432Node\Microsoft\Office\11.0\Excel",
            @"Software\Wow6432Node\Microsoft\Office\12.0\Excel",
            @"Software\Wow6432Node\Microsoft\Office\14.0\Excel",
            @"Software\Wow6432Node\Microsoft\Office\15.0\Excel",
            @"Software\Wow6432Node\Microsoft\Office\16.0\Excel",
            @"Software\Wow6432Node\Microsoft\Office\Excel",
            

        };

        bool isOk = false;
        for (int i = 0; i < sExcelRegV.Length; i++)
        { 

            // Stops at the first key found, so isOk ends false only when none of the keys exists.
            isOk = modReg.CheckRegKeyExist(sExcelRegV[i]);
            if (isOk)
            {
                break;
            }


        }
        return isOk;
    }

    private static bool CheckEtExist_()
    {
        // A single key, checked with the same loop shape as CheckExcelExist_.
        string[] sEtRegV = { @"Software\Kingsoft\Office\6.0\et" };
        bool isOk = false;
        for (int i = 0; i < sEtRegV.Length; i++)
        {
            isOk = modReg.CheckRegKeyExist(sEtRegV[i]);
            if (isOk)
            {
                break;
            }
        }
        return isOk;
    }
}
