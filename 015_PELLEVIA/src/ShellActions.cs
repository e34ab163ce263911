/*
 * Static entry points for common shell actions: opening the home page with Process.Start, showing
 * the about dialog, the personal settings dialog and the message log window, and parsing incoming
 * message XML to route it to a handler.
 */
using System.Diagnostics;
using System.Windows.Forms;

//常用界面操作及消息分发

public class ShellActions {

    //打开主页
    public static void OpenWebsite() {
        Process.Start("www.dormero.com");
    }

    public static void OpenMainWindow() {
        ContactWindow frs = new ContactWindow();
        frs.ShowAboutDialog();
    }

    //打开基本个人选项设置
    public static bool ShowPersonalSettings(ref bool bolChanged, bool isinit) {
        PersonalSettingsForm frm = new PersonalSettingsForm();
        // Returns true only for OK; the form fills in bolChanged either way.
        if (frm.ShowSettings(ref bolChanged, isinit) == DialogResult.OK) {
            return true;
        }
        return false;
    }

    public static void OpenChatWindow(int index = 0) {

        frmPub_MsgLog frm = new frmPub_MsgLog();
        frm.ShowAndReturn(index);
    }

    //在线用户发来新消息，将消息分发到消息操作层
    public static void HandleIncomingMessage(string strMes) {
        // Null or empty input is ignored.
        if (string.IsNullOrEmpty(strMes)) {
            return;
        }
        cMsgInfoNew msg = new cMsgInfoNew();
        msg.FromXml(strMes);

        // Department sources go to the main window and stop there; everything else goes to the
        // current client.
        if (msg.MsgInfo.SourceType == CESEnum_ImQSourceType.Department ||
            msg.MsgInfo.SourceType == CESEnum_ImQSourceType.DepartMsg) { //部门消息或者部门信息
            AppState.MainWindow.ReceiveLoginStatus(msg);
            return;
        }

        AppState.CurrentClient.HandleIncomingMessage(msg);
    }
}
