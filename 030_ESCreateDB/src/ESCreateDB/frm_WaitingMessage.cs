/*
 * Shows a borderless, topmost waiting box whose label counts the elapsed minutes and seconds. The
 * constructor publishes the newest instance through the static Instance field. ShowForm, HideForm
 * and CloseForm can be called from other threads because each one marshals onto the form's UI
 * thread with Invoke. ShowForm starts a background ticker thread that calls ShowSec once a second,
 * and ShowSec hops back to the UI thread itself before it touches the label.
 */
using System;
using System.Threading;
using System.Windows.Forms;

//---------------------------------------------
// C                                  版本[6.0.3]
// V WaitingMessage
// D 等待处理窗口
//--------------------------------------------- 

namespace ESCreateDB
{
    public partial class frm_WaitingMessage : Form
    {
        delegate void SecDelegate(int sec);

        Thread m_oThreadMsg = null;

        public static frm_WaitingMessage Instance = null;

        public frm_WaitingMessage()
        {
            InitializeComponent();

            frm_WaitingMessage.Instance = this;
        }

        private void frm_WaitingMessage_Load(object sender, EventArgs e)
        {
        }

        internal void ShowForm()
        {
            this.Invoke(new Action(() =>
            {
                this.TopMost = true;

                this.Show();

                // Aborting any previous ticker keeps a single counter running, and the count
                // starts again from 1 on each ShowForm.
                if (m_oThreadMsg != null)
                    m_oThreadMsg.Abort();

                m_oThreadMsg = new Thread(new ThreadStart(ShowWaitingMsg));
                // As a background thread the ticker never keeps the process alive once the
                // foreground threads end.
                m_oThreadMsg.IsBackground = true;
                m_oThreadMsg.Start();
            }));
        }

        internal void HideForm(bool hide)
        {
            this.Invoke(new Action(() =>
            {
                if (hide)
                    this.Hide();
                else
                    this.Show();
            }));
        }

        private void ShowWaitingMsg()
        {
            int sec = 0;

            while (true)
            {
                sec++;

                ShowSec(sec);

                Thread.Sleep(1000);
            }
        }

        private void ShowSec(int sec)
        {
            if (this.InvokeRequired)
            {
                SecDelegate d = new SecDelegate(ShowSec);
                this.Invoke(d, new object[] { sec });
                return;
            }

            // For example, 125 seconds is shown as 2 minutes and 5 seconds.
            int minute = sec/60;
            sec = sec % 60;
            lblInfo.Text = ResourceControl.GetErrMsg(ResourceControl.LoadResString("R39429", "正在处理，请稍后，已耗时： @ 分 @ 秒..."), minute.ToString(), sec.ToString());
        }

        internal void CloseForm()
        {
            try
            {
                // Failures during close, including Invoke on a form without a window handle, are
                // swallowed so callers can close the form at any time.
                this.Invoke(new Action(() =>
                {
                    try
                    {
                        if (m_oThreadMsg != null)
                            m_oThreadMsg.Abort();

                        this.Close();
                    }
                    catch
                    {
                    }
                }));
            }
            catch
            {
            }
        }
    }
}
