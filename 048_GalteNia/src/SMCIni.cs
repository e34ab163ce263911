/*
 * Reads the SMS dontUseGsmModem flag, where only the value 1 sets it and a missing file leaves it
 * false.
 */
using System.IO;

public class SMCIni: IniHelper
{
    public bool dontUseGsmModem;

    public void Read(string iniFile)
    {
        if (File.Exists(iniFile))
        {
            Init(iniFile);
            dontUseGsmModem = (IniRead_int("sms", "dontUseGsmModem", 0) == 1);
        }
        else
        {
            dontUseGsmModem = false;
        }
    }
}
