/*
 * Static handlers for shared UI commands: opening a contact page, showing the about dialog,
 * running the settings and message-log forms, and routing incoming server messages. Setting passes
 * showDeptChange by reference into the settings form, so that form can change the caller's flag.
 * RecMsg parses an XML message and sends it, by source type, to either the login form or the main
 * form held in Global.
 */
using System.Windows.Forms;
using System.Net.Sockets;
using System.Diagnostics;
using System.Security.Cryptography;

namespace PELLEVIA
{
    /// <summary>
    /// Control公共件-提供Control控制，如关于，设置，退出等
    /// </summary>
    public class CesControl
    {
        #region public void ContactUs()...3
        /// <summary>
        /// 联系我们
        /// </summary>
        public static void ContactUs()
        {
            // Process.Start with a URL hands it to the system's default handler rather than
            // starting a program.
            Process.Start( "https://support.example/contact" );
        }

        #endregion

        #region public static void About()...3
        /// <summary>
        /// 关于
        /// </summary>
        public static void About()
        {
            ContactWindow frmAbout = new ContactWindow();
            frmAbout.ShowAboutDialog();
        }

        #endregion

        #region public bool Setting(ref bool showDeptChange,bool callAfterLogin)…32
        /// <summary>
        /// 设置
        /// </summary>
        /// <returns></returns>
        public static bool Setting( ref bool showDeptChange, bool callAfterLogin )
        {
            bool confirmed = false;

            frmPub_Setting frmSetting = new frmPub_Setting();
            // Only DialogResult.OK counts as confirmation; any other result leaves confirmed
            // false.
            if( frmSetting.ShowAndReturn( ref showDeptChange, callAfterLogin ) == DialogResult.OK ) {
                confirmed = true;
            }
            return confirmed;
        }

        #endregion

        #region public static void MsgLog(int userId = 0)…51
        /// <summary>
        /// 消息记录
        /// </summary>
        public static void MsgLog( int userId = 0 )
        {
            frmPub_MsgLog frmRecLog = new frmPub_MsgLog();
            frmRecLog.ShowAndReturn( userId );
        }
        #endregion

        #region public static void RecMsg(string msg)…69
        /// <summary>
        /// 服务器消息
        /// </summary>
        public static void RecMsg( string msg )
        {
            // Null or empty messages are dropped here, so FromXml never receives empty input.
            if( string.IsNullOrEmpty( msg ) ) {
                return;
            }

            cMsgInfoNew info = new cMsgInfoNew();
            info.FromXml( msg );

            // The two team up-info source types go to the login form; every other type goes to the
            // main form. If the chosen Global form is null, the call throws.
            if( info.MsgInfo.SourceType == CESEnum_ImQSourceType.im_cli_team_upinfo_zone ||
                info.MsgInfo.SourceType == CESEnum_ImQSourceType.im_cli_team_upinfo ) {
                Global.g_frmLogin.RecServerValid( info );
            } else {
                Global.g_frmMain.DealImServerMsg( info );
            }
        }
        #endregion
    }
}
