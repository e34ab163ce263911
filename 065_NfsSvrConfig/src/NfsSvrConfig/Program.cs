using System;
using System.Windows.Forms;

namespace NfsSvrConfig
{
	static class Program
	{
		[STAThread]
		static void Main()
		{
			Application.Run(new frmNfs_Config());
		}
	}
}
