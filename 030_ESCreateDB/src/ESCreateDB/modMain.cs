/*
 * Entry point of the database-creation tool. Main keeps the arguments, moves the working directory
 * into the source subfolder, and runs Start on a joined STA thread, so the process ends when
 * Start's dialogs close. Start reads up to four positional arguments and makes sure server.ini
 * exists. It may first show the drop-database dialog, then hands control to the selection form,
 * which showMsg later writes progress into. The other helpers check for an installed SQL Server
 * instance and run the SQL Express pre-install tool.
 */
using System;
using System.IO;
using System.ServiceProcess;
using System.Threading;
using System.Windows.Forms;
using ESBasic;

namespace ESCreateDB
{
    static class modMain
    {
        private static string[] m_oParam = null;
        private static frmSys_SelectDB m_fSelectDB = null;

        /// <summary>
        /// 应用程序的主入口点。
        /// </summary>
        [STAThread]
        private static void Main(params string[] param)
        {
            m_oParam = param;
            try
            {
                // Relative paths used later resolve against the source folder. A missing folder is
                // only written to the console, and startup continues in the original directory.
                string path = Directory.GetCurrentDirectory() + "\\source";
                Directory.SetCurrentDirectory(path);
            }
            catch (DirectoryNotFoundException e)
            {
                Console.WriteLine("The specified directory does not exist. {0}", e);
            }
            // WinForms dialogs need an STA thread, and Join keeps Main alive until Start returns.
            Thread thread = new Thread(new ParameterizedThreadStart(Start));
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            thread.Join();
        }

        private static void Start(object sender)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);


            try
            {
                // With no arguments at all, an error is shown and nothing else runs.
                if (m_oParam == null || m_oParam.Length == 0)
                {
                    ErrorControl.EchoError(null, 39266, ResourceControl.LoadResString(39266, "参数不足"));
                    return;
                }

                int paramLength = m_oParam.Length;

                //TransType
                int transType = 0;

                if (!String.IsNullOrEmpty(m_oParam[0]))//FeatureTransType : 0 := install , 1 := upgrade and so on. SeeAlso enumFeatureTransType
                {
                    // Empty or non-numeric text leaves the type at 0, the same as a fresh install.
                    if (Pubfunc.IsNumeric(m_oParam[0]))
                        transType = Int32.Parse(m_oParam[0]);
                }


                //结束进程名称
                string processName = "";

                //ProcessName : notepad.exe
                if (paramLength >= 2)
                    processName = m_oParam[1];

                //安装路径
                string curPath = Application.StartupPath;

                //source路径
                string curSourcePath = Application.StartupPath;


                // Arguments 2 and 3 replace the install and source paths only when they are
                // non-empty; otherwise both stay at the executable's folder.
                if (paramLength >= 3)
                {
                    if (!String.IsNullOrEmpty(m_oParam[2]))
                        curPath = m_oParam[2];
                }


                if (paramLength >= 4)
                {
                    if (!String.IsNullOrEmpty(m_oParam[3]))
                        curSourcePath = m_oParam[3];
                }


                //管理端手动安装 检查server.ini是否存在 如果不存在创建
                if (!File.Exists(curPath + "\\server.ini"))
                {
                    // A missing server.ini is created empty and the drop step is skipped. An
                    // existing file with transaction type 0 first shows the drop-database dialog,
                    // whatever that dialog returns.
                    File.Create(curPath + "\\server.ini").Close();
                }
                else if (transType == 0)
                {
                    // 新建前，清除已经存在的环境 (the old databases of this server.ini)
                    new frmSys_DropDB().ShowDialog();
                }

                // The form is kept in a static field so showMsg can reach it. ShowAndReturn
                // receives the install path and the process name taken from argument 1.
                m_fSelectDB = new frmSys_SelectDB();
                m_fSelectDB.ShowAndReturn(curPath, processName);
            }
            catch (Exception exp)
            {
                // Any exception ends startup with its message. EchoError rebases -1, so the dialog
                // shows 2147221503 as the number.
                ErrorControl.EchoError(null, -1, exp.Message);
            }

        }

        public static bool CheckDBExists_()
        {

            // Only the first instance is checked, by an exact lookup of its service key under HKLM
            // rather than a prefix scan.
            string[] result = modReg.GetDBInstances_();
            if (result == null || result.Length == 0)
                return false;

            string serverName = result[0].ToUpper() == "MSSQLSERVER" ? result[0] : "MSSQL$" + result[0];
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\services\\" + serverName, false);
            if (regKey == null)
                return false;

            return true;


        }

        public static bool PreInstallSQLExpress(string pwd)
        {
            // This follows the same flow as modInstallPub.PreInstallSQLExpress, but both paths are
            // built from Application.StartupPath.
            string preinstall = Application.StartupPath + "\\preinstall_sql.exe";
            string resultFile = Application.StartupPath + "\\preinstall_sql.txt";

            if (!System.IO.File.Exists(preinstall))
            {
                ErrorControl.EchoError(null, -1, "Install SQL Express error：preinstall_sql.exe is not exists.");

                return false;
            }
            else
            {

                string result = "";

                modCmd.execApp("\"" + preinstall + "\"", "-q -a" + pwd, ref result, false);

                if (!File.Exists(resultFile))
                {
                    resultFile = Application.StartupPath + @"\source\preinstall_sql.txt";
                    if (!File.Exists(resultFile))
                    {
                        ErrorControl.EchoError(null, -1, "Install SQL Express error：preinstall_sql.txt is not exists.");
                        return false;
                    }
                }

                StreamReader o_StreamInput = File.OpenText(resultFile);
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

        public static void showMsg(string msg)
        {
            // This works only after Start has created the selection form; before that the field is
            // null.
            m_fSelectDB.ShowProgressMessage(msg);

        }


    }
}
