using System.Windows.Forms;

namespace NfsSvrConfig
{
	static class MyMessageBox
	{
		public static DialogResult EchoMsg(string msg, MessageBoxIcon icon)
		{
			return MessageBox.Show(msg, Application.ProductName, MessageBoxButtons.OK, icon);
		}
	}
}
