/*
 * Supplies installer checks: the machine name, the minimum password length from the local account
 * policy, a password complexity test, a test for an installed database server, and an unattended
 * SQL Express preparation step. The policy length is read by running a shell command through
 * modCmd into a temporary file and then parsing that file, and any failure there collapses to 0.
 * The SQL Express step reports its problems through ErrorControl.EchoError and returns false.
 */
using CLDBCommon;
using System;
using System.IO;
using System.Text;
using System.Windows.Forms;
using System.Data;
using ESBasic;

//---------------------------------------------    
// C                                  版本[6.9.0]
// V modInstallPub
// D 安装公共控制模块
//--------------------------------------------- 

namespace ESCreateDB
{
    public class modInstallPub
    {
        public static string ComputerName()
        {
            string m_sComputerName = System.Environment.MachineName;

			return m_sComputerName;
        }

        public static long GetWindowsPwdLength()
        {
            string outFile = "";
            try
            {
                outFile = System.Windows.Forms.Application.StartupPath + "\\PwdAccounts.txt";
                // The shell redirects the command output into PwdAccounts.txt beside the
                // executable, and that file, not runCmd's returned text, is what gets parsed.
                string cmd = "net accounts>\"" + outFile + "\"";
                string result = "";
                if (!modCmd.runCmd(cmd, ref result)) return 0;

                if (!File.Exists(outFile)) return 0;
                StreamReader o_StreamInput = File.OpenText(outFile);
                // The first three lines are skipped and only the fourth is parsed, so a different
                // line layout gives a wrong number or a parse failure that returns 0.
                o_StreamInput.ReadLine();
                o_StreamInput.ReadLine();
                o_StreamInput.ReadLine();
                string LineString = o_StreamInput.ReadLine();
                o_StreamInput.Close();

                // The trailing token after the last separator is parsed as the length.
                string l_trim = LineString.Trim();
                // A line such as "Minimum password length:    8" yields 8. With no separator at
                // all, LastIndexOfAny returns -1 and the whole trimmed line is parsed.
                string l_str = l_trim.Substring(l_trim.LastIndexOfAny(new char[] { ' ', '\t', ':' }) + 1);
                return long.Parse(l_str);

            }
            catch (Exception e)
            {

            }
            finally
            {
                // The temporary file is deleted on every path, including parse failures.
                if (File.Exists(outFile))
                    File.Delete(outFile);
            }

            return 0;

        }

        public static bool VerifyComplexPwd(string pwd, long len, ref string errMsg)
        {
            // Rules are checked in order: minimum length, then the forbidden pipe character, then
            // the character classes.
            if (pwd.Length < len)
            {
                errMsg = ResourceControl.LoadResString(41207, "密码长度不符合要求");
                return false;
            }

            if (pwd.IndexOf("|") > -1)
            {
                errMsg = ResourceControl.GetErrMsg(ResourceControl.LoadResString(41208, "密码不能包括 @"), "|");
                return false;

            }
            long hasDigit = 0;
            long hasUpper = 0;
            long hasLower = 0;
            long hasOther = 0;

            for (int i = 0; i < pwd.Length; i++)
            {
                string l_s = pwd.Substring(i, 1);
                // Characters are tested in order. First comes Pubfunc.IsNumeric, then codes 65–90
                // (A–Z), then 97–122 (a–z), then any code from 33 up. Anything else, such as a
                // space (32), rejects the password and names that character in the message.
                if (Pubfunc.IsNumeric(l_s))
                {
                    hasDigit = 1;
                }
                else if (Str2ACSII(l_s) >= 65 && Str2ACSII(l_s) <= 90)
                {
                    hasUpper = 1;
                }
                else if (Str2ACSII(l_s) >= 97 && Str2ACSII(l_s) <= 122)
                {
                    hasLower = 1;

                }
                else if (Str2ACSII(l_s) >= 33 && Str2ACSII(l_s) <= 136)
                {
                    hasOther = 1;
                }
                else
                {
                    errMsg = ResourceControl.GetErrMsg(ResourceControl.LoadResString(41208, "密码不能包括 @"), l_s);
                    return false;
                }


            }

            // Each flag is 0 or 1, so a sum of 3 or less means a class is missing. For example,
            // "Abc123" sums to 3 and fails, while "Abc12#" sums to 4 and passes.
            if (hasUpper + hasLower + hasDigit + hasOther <= 3)
            {
                errMsg = ResourceControl.LoadResString(41210, "密码需要满足所有条件");
                return false;
            }


            return true;

        }

        private static int Str2ACSII(string s)
        {
            Byte[] l_Byte = new Byte[1];
            // Encoding.ASCII turns any non-ASCII character into '?', so such characters are scored
            // by code 63.
            l_Byte = Encoding.ASCII.GetBytes(s);
            return l_Byte[0];
        }

        /// <summary>
        /// 检查是不是安装过数据库
        /// </summary>
        /// <returns></returns>
        public static bool CheckDBExists_(DBMSTypes dBMSType)
        {

            // LocalDB counts as present without any lookup.
            if (dBMSType == DBMSTypes.LocalDB)
                return true;

            string serverName = "";

            if (dBMSType == DBMSTypes.MSSQLSERVER)
            {
                string[] result = modReg.GetDBInstances_();
                if (result == null || result.Length == 0)
                    return false;

                // The first listed instance gives the service name: the default instance's service
                // is MSSQLSERVER, and a named instance's is MSSQL$ plus its name.
                serverName = result[0].ToUpper() == "MSSQLSERVER" ? result[0] : "MSSQL$" + result[0];
            }
            else if (dBMSType == DBMSTypes.DM)
            {
                serverName = "DmService";
            }
            else if (dBMSType == DBMSTypes.KingBase)
            {
                serverName = "kingbase";
            }

            //解决64位操作系统在32位下不能检查windows注册表的问题
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services", false);
            string[] subKeys = regKey.GetSubKeyNames();

            foreach(string subKey in subKeys)
            {
                // This is a prefix match. The first service key that starts with the name decides
                // the result, and for KingBase the decision rests on its version.
                if(subKey.StartsWith(serverName))
                {
                    if(dBMSType == DBMSTypes.KingBase)
                    {
                        try
                        {
                            // The text before the first underscore, minus the prefix, is read as
                            // the version. For example, "kingbase9_x" gives 9 and passes, while 8
                            // fails. An unparsable version returns false at once instead of trying
                            // later keys.
                            string ver = subKey.Split('_')[0].Replace(serverName, "");
                            double v = 0;
                            if (!double.TryParse(ver, out v))
                                return false;

                            if (v < 9)
                                return false;
                            else
                                return true;
                        }
                        catch
                        {
                            continue;
                        }
                    }
                    else
                        return true;
                    
                }
            }
            return false;


        }

        public static bool PreInstallSQLExpress(string pwd)
        {
            string preinstall = Path.Combine(modInitDBFunc.StartupPath(), "preinstall_sql.exe");
            string resultFile = Path.Combine(modInitDBFunc.StartupPath(), "preinstall_sql.txt");

            if (!System.IO.File.Exists(preinstall))
            {
                ErrorControl.EchoError(null, -1, "Install SQL Express error：preinstall_sql.exe is not exists.");

                return false;
            }
            else
            {
                string result = "";
                // The password is appended directly after -a. execApp blocks until the tool exits
                // or its poll limit runs out.
                modCmd.execApp("\"" + preinstall + "\"", "-q -a" + pwd, ref result, false);

                // The result file is looked for beside the tool first, then in the executable's
                // source subfolder.
                if (!File.Exists(resultFile))
                {
                    resultFile = System.Windows.Forms.Application.StartupPath + @"\source\preinstall_sql.txt";
                    if (!File.Exists(resultFile))
                    {
                        ErrorControl.EchoError(null, -1, "Install SQL Express error：preinstall_sql.txt is not exists.");
                        return false;
                    }
                }

                StreamReader o_StreamInput = File.OpenText(resultFile);
                // A first line of "0" marks failure and the second line carries the message; an
                // empty file is also treated as a failure.
                if (!o_StreamInput.EndOfStream)
                {
                    string l_str = o_StreamInput.ReadLine();
                    if (l_str.Trim() == "0")
                    {
                        ErrorControl.EchoError(null, -1, "Install SQL Express error：" + o_StreamInput.ReadLine());
                        return false;
                    }

                }
                else
                {
                    ErrorControl.EchoError(null, -1, "Install SQL Express error：" + o_StreamInput.ReadLine());
                    return false;
                }

                o_StreamInput.Close();


            }

            return true;
        }
    }
}
