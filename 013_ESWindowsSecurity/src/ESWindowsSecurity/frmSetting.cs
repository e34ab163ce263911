using System;
using System.Windows.Forms;

namespace ESWindowsSecurity
{
    /// <summary>
    /// Settings dialog: the failure limit, its time span in minutes and the white list.
    /// showAndReturn saves them and returns true when the user confirms.
    /// </summary>
    class frmSetting : baseForm
    {
        private NumericUpDown numFail = new NumericUpDown { Minimum = 1, Maximum = 1000, Left = 160, Top = 30 };
        private NumericUpDown numSpan = new NumericUpDown { Minimum = 1, Maximum = 1440, Left = 160, Top = 60 };
        private TextBox txtWhiteList = new TextBox { Left = 160, Top = 90, Width = 300 };
        private Button btnOk = new Button { Text = "确定", Tag = "21", Left = 160, Top = 130, DialogResult = DialogResult.OK };

        public frmSetting()
        {
            this.Text = "设置";
            this.ClientSize = new System.Drawing.Size(500, 180);
            this.Controls.Add(new Label { Text = "失败次数", Left = 20, Top = 32 });
            this.Controls.Add(new Label { Text = "时间跨度(分钟)", Left = 20, Top = 62 });
            this.Controls.Add(new Label { Text = "IP白名单", Left = 20, Top = 92 });
            this.Controls.AddRange(new Control[] { numFail, numSpan, txtWhiteList, btnOk });
            this.AcceptButton = btnOk;
        }

        public bool showAndReturn()
        {
            numFail.Value = AppSetting.loginFailNumber;
            numSpan.Value = AppSetting.loginFailTimeSpan;
            txtWhiteList.Text = string.Join(",", AppSetting.m_whiteList);
            if (this.ShowDialog() != DialogResult.OK)
            {
                return false;
            }
            AppSetting.loginFailNumber = (int)numFail.Value;
            AppSetting.loginFailTimeSpan = (int)numSpan.Value;
            AppSetting.m_whiteList.Clear();
            AppSetting.m_whiteList.AddRange(txtWhiteList.Text.Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries));
            AppSetting.Save();
            return true;
        }
    }
}
