/*
 * Reads one flag, whether to avoid the GSM modem, from the GENERAL section; a missing file leaves
 * it false without calling Init.
 */
using System.IO;
using System.Windows.Forms;


public class SMCIni : IniHelper
{

    public bool dontUseGsmModem;

    public void Read(string iniFile)
    {
        if (File.Exists(iniFile) == false)
        {
            this.dontUseGsmModem = false;
            return;
        }

        base.Init(iniFile);

        // Only exactly 1 sets the flag; 2 gives false.
        if (IniRead_int("GENERAL", "DONT_USE_GSM_MODEM", 0) == 1)
        {
            this.dontUseGsmModem = true;
        }
        else
        {
            this.dontUseGsmModem = false;
        }
    }
}
