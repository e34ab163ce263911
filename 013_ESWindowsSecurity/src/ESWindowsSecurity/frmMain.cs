/*
 * Watches the Windows Security, System and Application event logs. It lists failed-login entries
 * and disk entries in the form, and counts failures per source IP so that repeated offenders can
 * be blocked through ESWindowDefender. Entries arrive in two ways: from a user-started scan that
 * reads the newest entries backwards under a shared budget, or from EntryWritten handlers that are
 * marshalled onto the UI thread. Both paths run the same parse methods. These build a list row,
 * cut the IP out of the message text with getLines and pass it to procErrorIP. procErrorIP keeps
 * m_hIP in step with lvIPWait by row position, so blockIP must renumber those positions whenever
 * it removes a row.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Text;
using System.Windows.Forms;
using System.Diagnostics;
using System.Linq;

namespace ESWindowsSecurity
{
    /// <summary>
    /// Main window. Its fields hold the three log readers and the per-IP failure state, which the
    /// scans, the live handlers and the blocking code all share.
    /// </summary>
    internal class frmMain : baseForm
    {
        /// <summary>
        /// Counts rows added to lvLogLogin since the last scan reset it. It is shown by
        /// setLogNumberLogin and lblLogIpNumber, and clearing the list does not reset it.
        /// </summary>
        private int m_logNumberLogin = 0; //日志错误的数量
        /// <summary>
        /// Counts rows added to lvLogDisk since btnProcLogSystem_Click last reset it.
        /// </summary>
        private int m_logNumberDisk = 0; //日志错误的数量
        /// <summary>
        /// Each reader is opened with EnableRaisingEvents set so that EntryWritten can fire. The
        /// handlers themselves are attached only in Form1_Load.
        /// </summary>
        private EventLog eventLogSecurity = new EventLog("Security") { EnableRaisingEvents = true };
        private EventLog eventLogSystem = new EventLog("System") { EnableRaisingEvents = true };
        private EventLog eventLogApplication = new EventLog("Application") { EnableRaisingEvents = true };
        /// <summary>
        /// Keyed by the IP text after tabs and spaces are stripped. Each value's index must equal
        /// that IP's row position in lvIPWait.
        /// </summary>
        private Dictionary<string, IpInfo> m_hIP = new Dictionary<string, IpInfo>();
        /// <summary>
        /// Taken once at construction. The live handlers drop entries generated before this moment
        /// and leave older ones to the manual scans.
        /// </summary>
        private DateTime m_now = DateTime.Now;
        /// <summary>
        /// Entry indexes already handled by the live handler for each log, so a repeated Index is
        /// ignored rather than counted twice. The manual scans neither read nor add to these sets.
        /// </summary>
        private HashSet<int> m_logIndexSecurity = new HashSet<int>();
        private HashSet<int> m_logIndexSystem = new HashSet<int>();
        private HashSet<int> m_logIndexApplication = new HashSet<int>();

        public frmMain()
        {
            InitializeComponent();
        }
        #region 代码所在
        //分析历史数据
        private void btnProcLogSecurity_Click(object sender, EventArgs e)
        {
            // The counter, list and counter text are reset before the scan, and the text stays
            // hidden until setLogNumberLogin shows it again at the end.
            m_logNumberLogin = 0;
            lvLogLogin.Items.Clear();
            txtLogNumberLogin.Visible = false;

            int count = eventLogSecurity.Entries.Count;
            EventLogEntry oLog;
            int number = 0;
            int budget = 10;
            // TryParse sets budget to 0 on failure, so bad input falls through to 100, not 10.
            int.TryParse(txtNumSecurity.Text, out budget);
            if (budget < 1)
            {
                budget = 100;
            }
            // Walks from the newest entry back toward the oldest and stops at the budget or at the
            // start of the log.
            for (int i = count - 1; number < budget && i >= 0; i--)
            {
                number++;
                oLog = eventLogSecurity.Entries[i];
                // Historical rows pass bold=false, so they are appended below the existing rows in
                // the default colour.
                parseLogEntrySecurity(oLog);
            }
            //许多系统错误不在安全日志中，而是在系统日志中
            if (number < budget)
            {
                // The entry budget is shared: whatever the Security log did not use is spent on
                // the System log, and the rest on the Application log. Example: budget 100 with 30
                // Security entries reads 30 there and up to 70 from System; if System has only 20,
                // Application gets up to 50. number counts entries read, not matches.
                budget = budget - number;
                number = 0;
                count = eventLogSystem.Entries.Count;
                for (int i = count - 1; number < budget && i >= 0; i--)
                {
                    number++;
                    oLog = eventLogSystem.Entries[i];
                    parseLogEntrySecurity_fromSystem(oLog);
                }
            }
            // number here is whatever the last block that ran left behind. If Security used the
            // whole budget, the System block was skipped and number equals budget, so Application
            // is skipped too.
            if (number < budget)
            {
                budget = budget - number;
                number = 0;
                count = eventLogApplication.Entries.Count;
                for (int i = count - 1; number < budget && i >= 0; i--)
                {
                    number++;
                    oLog = eventLogApplication.Entries[i];
                    parseLogEntrySecurity_fromApplication(oLog);
                }
            }
            // Shows the login counter again even when no row matched, with the count at 0.
            setLogNumberLogin();
        }


        private void initBySetting()
        {

            // Rebuilds the checkbox caption from the current AppSetting.loginFailNumber and runs
            // at load and after settings are saved. procErrorIP reads the limit directly, so this
            // line only changes the label.
            chkForbidLoginFail.Text = string.Format(ResourceExternal.LoadResString("R5", "失败 {0} 次, IP自动加入防火墙禁止访问"), AppSetting.loginFailNumber); ;
        }
        //加载
        private void Form1_Load(object sender, EventArgs e)
        {
            this.Text = ResourceExternal.LoadResString("R1", "示例安全组件") + "-" + ResourceExternal.LoadResString("R2", "系统日志监控");
            initBySetting();

            lblVersion.Text = string.Format(ResourceExternal.LoadResString("R3105", "示例软件技术有限公司")+ "({0})", AppSetting.version);


            //初始化防火墙
            if (!ESWindowDefender.Firewall_Is_Open())
            {
                lblFWState.Visible = true;
                btnEnableFW.Visible = true;
            }

            // Columns follow the order in which the parse methods add subitems. Zero-width columns
            // stay hidden but must remain so that later cells land under the right header. The
            // message must stay last because lvLogLogin_SelectedIndexChanged reads the final
            // subitem.
            lvLogLogin.Columns.Add(ResourceExternal.LoadResString("R36", "索引")).Width = 50;
            lvLogLogin.Columns.Add("Category").Width = 0;
            lvLogLogin.Columns.Add("MachineName").Width = 0;
            lvLogLogin.Columns.Add("Source").Width = 0;
            lvLogLogin.Columns.Add("EventId").Width = 0;
            lvLogLogin.Columns.Add(ResourceExternal.LoadResString("R37", "生成时间")).Width = 120;
            lvLogLogin.Columns.Add("TimeWritten").Width = 0;
            lvLogLogin.Columns.Add("Now").Width = 0;
            lvLogLogin.Columns.Add("UserName").Width = 0;
            lvLogLogin.Columns.Add("登录类型").Width = 0;
            lvLogLogin.Columns.Add(ResourceExternal.LoadResString("R38", "帐户名")).Width =95;
            lvLogLogin.Columns.Add(ResourceExternal.LoadResString("R39", "源网络地址")).Width =100;
            lvLogLogin.Columns.Add(ResourceExternal.LoadResString("R40", "工作站名")).Width =100;
            lvLogLogin.Columns.Add(ResourceExternal.LoadResString("R41", "内容")).Width = 500;

            //加入日志监听
            eventLogSecurity.SynchronizingObject = this;
            // With SynchronizingObject set to the form, all three EntryWritten handlers run on the
            // UI thread. They need this because they update list views and text boxes directly.
            eventLogSystem.SynchronizingObject = this;
            eventLogApplication.SynchronizingObject = this;
            // Handlers are subscribed here once. checkBox1 and chkDisk later remove and re-add the
            // Security and System ones.
            eventLogSecurity.EntryWritten += EventLogSecurity_EntryWritten;
            eventLogSystem.EntryWritten += EventLogSystem_EntryWritten;
            eventLogApplication.EntryWritten += EventLogApplication_EntryWritten;
            setLogNumberSecurity();
            setLogNumberSystem();

            //设置已识别IP列
            lvIPWait.Columns.Add("IP").Width = 150;
            lvIPWait.Columns.Add(ResourceExternal.LoadResString("R42", "时间")).Width = 80;
            //设置已加入的IP列
            lvIPAll.Columns.Add("IP").Width = 130;
            lvIPAll.Columns.Add(ResourceExternal.LoadResString("R42", "时间")).Width = 80;
            // Blocked addresses come back as one comma-separated string. Inserting each at
            // position 0 shows them in reverse order, and these rows carry no time cell, unlike
            // the rows blockIP adds.
            string sAllIP = ESWindowDefender.GetBlockedIPs();
            if (!string.IsNullOrEmpty(sAllIP))
            {
                string[] sIPs = sAllIP.Split(',');
                for (int pos = 0; pos < sIPs.Length; pos++)
                {
                    lvIPAll.Items.Insert(0, sIPs[pos]);
                }
            }

            //初始化硬盘监控
            initLvLogDisk();
        }


        /// <summary>
        /// 初始化硬盘日志展示
        /// </summary>
        private void initLvLogDisk()
        {
            // Seven columns that match the cells parseLogEntrySystem adds; the message is last for
            // lvLogDisk_SelectedIndexChanged.
            lvLogDisk.Columns.Add(ResourceExternal.LoadResString("R36", "索引")).Width = 50;
            lvLogDisk.Columns.Add("Category").Width = 0;
            lvLogDisk.Columns.Add("MachineName").Width = 0;
            lvLogDisk.Columns.Add("Source").Width = 0;
            lvLogDisk.Columns.Add("EventId").Width = 0;
            lvLogDisk.Columns.Add(ResourceExternal.LoadResString("R37", "生成时间")).Width = 120;
            lvLogDisk.Columns.Add(ResourceExternal.LoadResString("R41", "内容")).Width = 770;
        }

        //加入日志监听
        private void EventLogSecurity_EntryWritten(object sender, EntryWrittenEventArgs e)
        {
            EventLogEntry oLog = e.Entry;
            if (oLog.TimeGenerated < m_now)
            {
                return;
            }
            if (m_logIndexSecurity.Contains(oLog.Index))
            {
                return;
            }
            else
            {
                m_logIndexSecurity.Add(oLog.Index);
            }
            // bold=true marks a live entry, which is inserted at the top in red instead of
            // appended.
            parseLogEntrySecurity(oLog, true);
        }

        private void EventLogSystem_EntryWritten(object sender, EntryWrittenEventArgs e)
        {
            EventLogEntry oLog = e.Entry;
            if (oLog.TimeGenerated < m_now)
            {
                return;
            }
            if (m_logIndexSystem.Contains(oLog.Index))
            {
                return;
            }
            else
            {
                m_logIndexSystem.Add(oLog.Index);
            }
            // One System entry goes through both parsers. It may land in the disk list and, if its
            // id is in the fixed list and it carries a client IP, in the login list as well.
            parseLogEntrySystem(oLog, true);
            parseLogEntrySecurity_fromSystem(oLog, true);
        }

        private void EventLogApplication_EntryWritten(object sender, EntryWrittenEventArgs e)
        {
            EventLogEntry oLog = e.Entry;
            if (oLog.TimeGenerated < m_now)
            {
                return;
            }
            if (m_logIndexApplication.Contains(oLog.Index))
            {
                return;
            }
            else
            {
                m_logIndexApplication.Add(oLog.Index);
            }
            parseLogEntrySecurity_fromApplication(oLog, true);
        }

        //系统日志
        private bool parseLogEntrySystem(EventLogEntry oLog, bool bold = false)
        {
            // An empty filter accepts every System entry; otherwise only whole ids listed in the
            // box match, compared against InstanceId or EventID.
            if (!string.IsNullOrEmpty(txtFilterEventIdDisk.Text))
            {
                // Wrapping both sides in commas makes Contains match whole ids. Example: filter
                // "51,55" becomes ",51,55,", which contains ",51," but not ",5," or ",515,".
                if (!("," + txtFilterEventIdDisk.Text + ",").Contains("," + oLog.InstanceId.ToString() + ",") && !("," + txtFilterEventIdDisk.Text + ",").Contains("," + oLog.EventID.ToString() + ","))
                {
                    return false;
                }
 
            }
 
            //Disk for log source=disk , event id=51
            //Disk for log source=disk information id=16
            ListViewItem item = new ListViewItem();
            item.Text = oLog.Index.ToString();
            item.SubItems.Add(oLog.Category);
            item.SubItems.Add(oLog.MachineName);
            item.SubItems.Add(oLog.Source);
            item.SubItems.Add(oLog.InstanceId.ToString());
            // Disk rows skip the time-written, now and login cells, so they stay aligned with the
            // seven columns from initLvLogDisk.
            item.SubItems.Add(oLog.TimeGenerated.ToShortDateString() + " " + oLog.TimeGenerated.ToLongTimeString());
 
            item.SubItems.Add(oLog.Message);
            if (bold)
            {
                item.ForeColor = Color.Red;
                lvLogDisk.Items.Insert(0, item);
            }
            else
            {
                lvLogDisk.Items.Add(item);
            }
            // Every accepted entry bumps the counter and redraws it, once per row.
            m_logNumberDisk++;
            setLogNumberDisk();
            return true;
        }

        //转入到登录日志默认为安全日志
        private bool parseLogEntrySecurity_fromSystem(EventLogEntry oLog, bool bold = false)
        {
            // Fixed id list wrapped in commas so that matching is by whole id. InstanceId is tried
            // first, then EventID.
            string eventIDs = ",56,655416,";
            //两个ID 都不是 就退出
            if (!string.IsNullOrEmpty(eventIDs))
            {
                if (!eventIDs.Contains("," + oLog.InstanceId.ToString() + ","))
                {
                    if (!eventIDs.Contains("," + oLog.EventID.ToString() + ","))
                        return false;
                }
            }

            ListViewItem item = new ListViewItem();
            item.Text = oLog.Index.ToString();
            item.SubItems.Add(oLog.Category);
            item.SubItems.Add(oLog.MachineName);
            item.SubItems.Add(oLog.Source);
            item.SubItems.Add(oLog.InstanceId.ToString());
            item.SubItems.Add(oLog.TimeGenerated.ToShortDateString() + " " + oLog.TimeGenerated.ToLongTimeString());

            item.SubItems.Add(oLog.TimeWritten.ToShortDateString() + " " + oLog.TimeWritten.ToLongTimeString());
            item.SubItems.Add(DateTime.Now.ToShortTimeString());
            item.SubItems.Add(oLog.UserName);
            // The IP is the text between the client-IP marker and the next full-width full stop.
            // Tabs and spaces are stripped so the key used in m_hIP is always in the same form.
            string sIP = this.getLines("客户端 IP: ", oLog.Message, "。");
            sIP = sIP.Replace("\t", "");
            sIP = sIP.Replace(" ", "");
            // These four cells fill the logon type, account, IP and workstation columns, matching
            // what parseError adds for Security rows.
            item.SubItems.Add("");
            item.SubItems.Add("");
            item.SubItems.Add(sIP);
            item.SubItems.Add("");
            // With no IP the entry is dropped: the built item is never added and the counter does
            // not move.
            if (string.IsNullOrEmpty(sIP))
            {
                return false;
            }

            // The failure is counted before the row is shown, so procErrorIP may block the IP
            // before this row appears.
            procErrorIP(sIP, oLog.TimeGenerated);

            item.SubItems.Add(oLog.Message);
            if (bold)
            {
                item.ForeColor = Color.Red;
                lvLogLogin.Items.Insert(0, item);
            }
            else
            {
                lvLogLogin.Items.Add(item);
            }
            m_logNumberLogin++;
            this.lblLogIpNumber.Text = string.Format("({0})", m_logNumberLogin);
            setLogNumberLogin();
            return true;
        }


        //转入到登录日志默认为安全日志
        private bool parseLogEntrySecurity_fromApplication(EventLogEntry oLog, bool bold = false)
        {
            string eventIDs = ",18456,";
            //ID 不是 就退出
            if (!string.IsNullOrEmpty(eventIDs))
            {
                if (!eventIDs.Contains("," + oLog.InstanceId.ToString() + ","))
                {
                    if (!eventIDs.Contains("," + oLog.EventID.ToString() + ","))
                        return false;
                }
            }


            ListViewItem item = new ListViewItem();
            item.Text = oLog.Index.ToString();
            item.SubItems.Add(oLog.Category);
            item.SubItems.Add(oLog.MachineName);
            item.SubItems.Add(oLog.Source);
            item.SubItems.Add(oLog.InstanceId.ToString());
            item.SubItems.Add(oLog.TimeGenerated.ToShortDateString() + " " + oLog.TimeGenerated.ToLongTimeString());

            item.SubItems.Add(oLog.TimeWritten.ToShortDateString() + " " + oLog.TimeWritten.ToLongTimeString());
            item.SubItems.Add(DateTime.Now.ToShortTimeString());
            item.SubItems.Add(oLog.UserName);
            // The marker is matched literally, including the account name and the whole reason
            // text, so only that exact message form yields an IP. The IP is whatever comes before
            // the closing bracket.
            string sIP = this.getLines("用户 \'sa\' 登录失败。 原因: 密码与所提供的登录名不匹配。 [客户端: ", oLog.Message, "]");
            sIP = sIP.Replace("\t", "");
            sIP = sIP.Replace(" ", "");
            item.SubItems.Add("");
            item.SubItems.Add("");
            item.SubItems.Add(sIP);
            item.SubItems.Add("");
            if (string.IsNullOrEmpty(sIP))
            {
                return false;
            }
            procErrorIP(sIP, oLog.TimeGenerated);

            item.SubItems.Add(oLog.Message);
            if (bold)
            {
                item.ForeColor = Color.Red;
                lvLogLogin.Items.Insert(0, item);
            }
            else
            {
                lvLogLogin.Items.Add(item);
            }
            m_logNumberLogin++;
            this.lblLogIpNumber.Text = string.Format("({0})", m_logNumberLogin);
            setLogNumberLogin();
            return true;
        }


        //是否是登录失败的信息
        private bool parseLogEntrySecurity(EventLogEntry oLog, bool bold = false)
        {
            // The filter comes from a hidden text box that keeps its designer default, and it is
            // compared the same comma-wrapped way as the disk filter.
            if (!string.IsNullOrEmpty(txtFilterEventIdSecurity.Text))
            {
                if (!("," + txtFilterEventIdSecurity.Text + ",").Contains("," + oLog.InstanceId.ToString() + ","))
                {
                    if (!("," + txtFilterEventIdSecurity.Text + ",").Contains("," + oLog.EventID.ToString() + ","))
                        return false;
                }

            }
            ListViewItem item = new ListViewItem();
            item.Text = oLog.Index.ToString();
            item.SubItems.Add(oLog.Category);
            item.SubItems.Add(oLog.MachineName);
            item.SubItems.Add(oLog.Source);
            item.SubItems.Add(oLog.InstanceId.ToString());
            item.SubItems.Add(oLog.TimeGenerated.ToShortDateString() + " " + oLog.TimeGenerated.ToLongTimeString());

            item.SubItems.Add(oLog.TimeWritten.ToShortDateString() + " " + oLog.TimeWritten.ToLongTimeString());
            item.SubItems.Add(DateTime.Now.ToShortTimeString());
            item.SubItems.Add(oLog.UserName);

            // parseError adds the four login cells. Unlike the System and Application paths, a
            // Security row is kept even when no IP is found, and only logon types 3 and 10 reach
            // procErrorIP.
            this.parseError(item.SubItems, oLog.Message, oLog.TimeGenerated);

            item.SubItems.Add(oLog.Message);
            if (bold)
            {
                item.ForeColor = Color.Red;
                lvLogLogin.Items.Insert(0, item);
            }
            else
            {
                lvLogLogin.Items.Add(item);
            }
            // Every entry that passes the id filter counts here, whether or not its IP was
            // counted.
            m_logNumberLogin++;
            this.lblLogIpNumber.Text = string.Format("({0})", m_logNumberLogin);
            setLogNumberLogin();
            return true;
        }


        //刷新日志的数量
        private void setLogNumberLogin()
        {
            if (!txtLogNumberLogin.Visible)
            {
                txtLogNumberLogin.Visible = true;
            }
            txtLogNumberLogin.Text = string.Format(ResourceExternal.LoadResString("R43", "安全日志出错 ") + "{0} , " + DateTime.Now.ToShortTimeString(), m_logNumberLogin);
            // Only the count is highlighted: the selection starts right after the prefix and spans
            // the digits of the count. Example: a count of 12 after a 7-character prefix selects
            // characters 7 and 8.
            txtLogNumberLogin.SelectionStart = ResourceExternal.LoadResString("R43", "安全日志出错 ").Length;
            txtLogNumberLogin.SelectionLength = m_logNumberLogin.ToString().Length;
            txtLogNumberLogin.SelectionColor = Color.Red;
            txtLogNumberLogin.SelectionFont = new Font(txtLogNumberLogin.Font, FontStyle.Bold);
        }

        //刷新日志的数量
        private void setLogNumberSecurity()
        {
            // Sums all three logs, because the login scan can spill into System and Application.
            int number = eventLogSecurity.Entries.Count + eventLogSystem.Entries.Count + eventLogApplication.Entries.Count;
            txtLogNumberSecurity.Text = string.Format(ResourceExternal.LoadResString("R44", "当前共有 {0} 条历史日志"), number);
            // The R45 prefix must equal the R44 template's text before {0}, or the bold highlight
            // falls on the wrong characters.
            txtLogNumberSecurity.SelectionStart = ResourceExternal.LoadResString("R45", "当前共有 ").Length;
            txtLogNumberSecurity.SelectionLength = number.ToString().Length;
            txtLogNumberSecurity.SelectionColor = Color.Blue;
            txtLogNumberSecurity.SelectionFont = new Font(txtLogNumberSecurity.Font, FontStyle.Bold);
        }
        private void setLogNumberSystem()
        {
            if (!txtLogNumberSystem.Visible)
            {
                txtLogNumberSystem.Visible = true;
            }
            // Counts only the System log, which is the log btnProcLogSystem_Click scans.
            txtLogNumberSystem.Text = string.Format(ResourceExternal.LoadResString("R44", "当前共有 {0} 条历史日志"), eventLogSystem.Entries.Count);
            txtLogNumberSystem.SelectionStart = ResourceExternal.LoadResString("R45", "当前共有 ").Length;
            txtLogNumberSystem.SelectionLength = eventLogSystem.Entries.Count.ToString().Length;
            txtLogNumberSystem.SelectionColor = Color.Blue;
            txtLogNumberSystem.SelectionFont = new Font(txtLogNumberSystem.Font, FontStyle.Bold);
        }

        //刷新日志的数量
        private void setLogNumberDisk()
        {
            if (!txtLogNumberDisk.Visible)
            {
                txtLogNumberDisk.Visible = true;
            }
            txtLogNumberDisk.Text = string.Format(ResourceExternal.LoadResString("R46", "硬盘日志出错 ") + "{0} , " + DateTime.Now.ToShortTimeString(), m_logNumberDisk); ;
            txtLogNumberDisk.SelectionStart = ResourceExternal.LoadResString("R46", "硬盘日志出错 ").Length;
            txtLogNumberDisk.SelectionLength = m_logNumberDisk.ToString().Length;
            txtLogNumberDisk.SelectionColor = Color.Red;
            txtLogNumberDisk.SelectionFont = new Font(txtLogNumberDisk.Font, FontStyle.Bold);
        }

        //是否包含在列表中
        private bool f_itemExists(string item, string items)
        {
            // Membership test on a comma-separated list by whole item. Example: item "5" against
            // "15,25" checks ",15,25," for ",5," and returns false.
            if (string.IsNullOrEmpty(item) || string.IsNullOrEmpty(items))
            {
                return false;
            }
            return ("," + items + ",").Contains("," + item + ",");
        }
        //解析入字段
        private void parseError(ListViewItem.ListViewSubItemCollection subItems, string message, DateTime TimeGenerated)
        {
            //网络信息:
            //		域名:
            //		登录 ID:							3e7
            //		登录类型:							7
            //		登录失败的帐户: 
            //		安全 ID:							NULL SID
            //		帐户域:
            //		帐户名:								guest
            //		失败的原因:							%%2308
            //		失败原因:							密码与所提供的登录名不匹配。
            //		状态:								0xc000006d
            //		子状态:							0xc000006a
            //		进程信息:
            //		调用方进程 ID:						0x258
            //		调用方进程名:							C:\Windows\System32\svchost.exe
            //		网络信息:
            //		工作站名:
            //		源网络地址:- 是连接客户的IP
            //		源端口:							60091
            //1.查找“网络信息:”并且截断
            int logonType = 0;
            // Each field is cut from the message by getLines using localized markers, so the
            // resource strings must match the language of the log text. If the cut text is not a
            // plain integer, TryParse leaves logonType at 0, which never passes the 3-or-10 test
            // below.
            string s = this.getLines(ResourceExternal.LoadResString("R47","登录类型:"), message, "\r\n\r\n");
            int.TryParse(s, out logonType);
            subItems.Add(s);
            // Account and network fields are found in two steps. First the section runs from its
            // header to the next blank line, then the field runs to the line end inside that
            // section, so a field with the same name in another section is not picked up.
            s = this.getLines(ResourceExternal.LoadResString("R48","登录失败的帐户:"), message, "\r\n\r\n");
            string sUserName = this.getLines(ResourceExternal.LoadResString("R49","帐户名:"), s, "\r\n");
            subItems.Add(sUserName);
            s = this.getLines(ResourceExternal.LoadResString("R50","网络信息:"), message, "\r\n\r\n");
            string sComputerName = this.getLines(ResourceExternal.LoadResString("R51","工作站名:"), s, "\r\n");
            string sIP = this.getLines(ResourceExternal.LoadResString("R52","源网络地址:"), s, "\r\n");
            sIP = sIP.Replace("\t", "");
            sIP = sIP.Replace(" ", "");
            // Cells are added even when empty so that the row keeps its column count.
            subItems.Add(sIP);
            subItems.Add(sComputerName);


            //如果用ip攻击工作站，那么IP将用工作站名代替,工作站名是可以篡改的
            if (string.IsNullOrEmpty(sIP))
            {
                return;
            }
            //10 交互式，需要键盘本地操作,RDP(3389) 远程桌面链接 RDC客户端也拒绝访问
            //Remote Interactive：登陆类型为10 ，远程运行此登录会话的应用程序（3389）攻击是最多的
            //Cached Remote Interactive：单词理解为“被缓存的“，本登录会话的帐号密码被应用程序缓存在内存中
            if (logonType == 3 || logonType == 10)
            {
                if (!AppSetting.m_whiteList.Contains(sIP))
                {
					procErrorIP(sIP, TimeGenerated);
                }
            }
        }

        //如果用户畅通无限，请调整
        private void procErrorIP(string sIP, DateTime TimeGenerated)
        {
			// Whitelisted IPs are neither counted nor listed.
			if (!AppSetting.m_whiteList.Contains(sIP))
            {
                if (m_hIP.ContainsKey(sIP))
                {
                    IpInfo ipInfo = m_hIP[sIP];

                    //判断时间跨度是否在3分钟 ，1分钟 2018-01-01 12:30:03-12:30:01
                    TimeSpan timeSpan = ipInfo.timeGenerated.Subtract(TimeGenerated);
                    if (Math.Abs(timeSpan.TotalMinutes) <= AppSetting.loginFailTimeSpan)
                    {
                        //升级错误的次数
                        ipInfo.count++;
                    }
                    else
                    {
                        ipInfo.count = 1;
                        ipInfo.timeGenerated = TimeGenerated;
                    }

                    //刷新详细时间和错误次数
                    lvIPWait.Items[ipInfo.index].Text = sIP + "(" + ipInfo.count + ")";
                    lvIPWait.Items[ipInfo.index].SubItems[1].Text = DateTime.Now.ToShortTimeString();
                    // Auto-block runs only while chkForbidLoginFail is checked and only in this
                    // branch. A newly seen IP is counted but is not checked against the limit
                    // until it is seen again.
                    if (chkForbidLoginFail.Checked)
                    {
                        if (ipInfo.count >= AppSetting.loginFailNumber)
                        {
                            //自动加入到禁止列表，并从可识别列表中移除
                            blockIP(ipInfo.index, sIP);
                        }
                    }
                }
                else
                {
                    IpInfo ipInfo = new IpInfo();
                    // New rows are appended, so the current item count becomes the new row's
                    // position.
                    ipInfo.index = lvIPWait.Items.Count;
                    ipInfo.count = 1;
                    ipInfo.timeGenerated = TimeGenerated;

                    ListViewItem item = lvIPWait.Items.Add(sIP + "(" + 1 + ")");
                    item.SubItems.Add(DateTime.Now.ToShortTimeString());

                    m_hIP.Add(sIP, ipInfo);
                }
            }
        }

        private void blockIP(int index, string IP)
        {
            //禁止这个IP
            bool bError = false;
            // CreateOutRule reports failure through bError. Only on success is the IP added to the
            // blocked list with the current time.
            ESWindowDefender.CreateOutRule(IP, ref bError);
            if (!bError)
            {
                //加入到已经禁止
                ListViewItem item = lvIPAll.Items.Insert(0, IP);
                item.SubItems.Add(DateTime.Now.ToShortTimeString()); 
            }
            //从扫描列表中移除
            if (index >= 0 && lvIPWait.Items.Count > 0)
            {
                lvIPWait.Items.RemoveAt(index);
                //重新赋值索引
                m_hIP.Remove(IP);
                // Rows after the removed one move up by one, so their stored indexes are
                // decremented. Example: rows A=0, B=1, C=2; blocking B leaves C at 1. IpInfo is a
                // class, so changing index inside the loop edits the stored object without
                // altering the dictionary being enumerated.
                foreach (string key in m_hIP.Keys)
                {
                    IpInfo ipInfo = m_hIP[key];
                    if (ipInfo.index > index)
                    {
                        ipInfo.index--;
                    }
                }
            }
        }

        //截取指定消息的信息字符串
        private string getLines(string finds, string message, string endstring = "\r\n\r\n")
        {
            //查找位置
            int pos = message.IndexOf(finds);
            // A missing start marker gives an empty result. Callers nest calls, and an empty outer
            // result makes every inner lookup empty as well.
            if (pos < 0)
            {
                return "";
            }
            // The end marker is searched from the start marker onward, so only the first end after
            // the field counts.
            int epos = message.IndexOf(endstring, pos);
            if (epos < 0)
            {
                return "";
            }
            // The cut starts after the marker and stops before the end marker. Example: finds
            // "Port:", message "Port:\t80\r\n", endstring "\r\n" gives pos 0, epos 8, start 5,
            // length 3, and the result "\t80".
            string str = message.Substring(pos + finds.Length, epos - pos - finds.Length);
            return str;
        }

        //将选中的IP加入禁止列表，
        private void bAddIP_Click(object sender, EventArgs e)
        {
            //#已识别的问题IP：的选中部分将保存
            for (int i = lvIPWait.CheckedItems.Count - 1; i >= 0; i--)
            {
                // Working from the last checked item back means each removal in blockIP only
                // shifts rows after the ones still to be processed, so item.Index stays valid.
                ListViewItem item = lvIPWait.CheckedItems[i];
                string address = item.Text;
                if (address.Contains("("))
                {
                    int pos = address.IndexOf("(");
                    address = address.Substring(0, pos);
                }
                this.blockIP(item.Index, address);
            }
        }

        //移除禁止包含的IP
        private void btnRemoveIP_Click(object sender, EventArgs e)
        {
            // Iterates backwards because each pass removes an item from the list being walked.
            // Blocked rows hold the bare IP, so item.Text can go straight to RemoveIP.
            for (int i = lvIPAll.CheckedItems.Count - 1; i >= 0; i--)
            {
                ListViewItem item = lvIPAll.CheckedItems[i];
                ESWindowDefender.RemoveIP(item.Text);
                lvIPAll.Items.Remove(item);
            }
        }

        private void checkBox2_CheckedChanged(object sender, EventArgs e)
        {
            for (int i = 0; i < lvIPWait.Items.Count; i++)
            {
                // Sets every waiting row to the state of the select-all box, including rows that
                // were checked one by one.
                lvIPWait.Items[i].Checked = checkBox2.Checked;
            }
        }

        private void lvLogLogin_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (lvLogLogin.SelectedItems.Count <= 0)
            {
                return;
            }
            // The message is always the last subitem of a login row, whichever parser built it.
            this.txtMessageLogin.Text = this.lvLogLogin.SelectedItems[0].SubItems[this.lvLogLogin.SelectedItems[0].SubItems.Count - 1].Text;
        }
        private void checkBox1_CheckedChanged(object sender, EventArgs e)
        {
            // Only the Security handler is toggled. System live handling stays under chkDisk, and
            // Application live handling stays on.
            if (!checkBox1.Checked)
            {
                eventLogSecurity.EntryWritten -= EventLogSecurity_EntryWritten;
            }
            else
            {
                eventLogSecurity.EntryWritten += EventLogSecurity_EntryWritten;
            }
        }
        //启用防火墙
        private void btnEnableFW_Click(object sender, EventArgs e)
        {
            ESWindowDefender.EnableFW();
            // The state is read again after enabling, and the warning is hidden only if the
            // firewall now reports open.
            if (ESWindowDefender.Firewall_Is_Open())
            {
                lblFWState.Visible = false;
                btnEnableFW.Visible = false;
            }
        }
        //网址
        private void toolStripStatusLabel2_Click(object sender, EventArgs e)
        {
            System.Diagnostics.Process.Start("http://www.dormero.com/cn/esws.html");
        }
        //显示关于
        private void btnAbout_Click(object sender, EventArgs e)
        {
            frmAbout about = new frmAbout();
            about.ShowDialog();
        }

        //显示设置
        private void btnSettins_Click(object sender, EventArgs e)
        {
            showSettingForm();
        }

        private void showSettingForm()
        {
            frmSetting setting = new frmSetting();
            // initBySetting runs only when the settings dialog returns true, which refreshes the
            // auto-block caption with the saved limit.
            bool bInit = setting.showAndReturn();
            if (bInit)
            {
                initBySetting();
            }
        }
        //清空当前登录日志
        private void btnClear_Click(object sender, EventArgs e)
        {
            // Only the rows are cleared. m_logNumberLogin keeps its value, so the next row
            // continues from the old count.
            lvLogLogin.Items.Clear();
        }

        private void frmMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            // A user close only hides the form to the tray; the process ends through the tray
            // menu's Exit or when Windows ends the session.
            if (e.CloseReason != CloseReason.UserClosing)
            {
                return;
            }
            e.Cancel = true;
            this.Hide();
            this.notifyHidden.Visible = true;
            this.notifyHidden.Text = ResourceExternal.LoadResString("R1", "示例安全组件");
            this.notifyHidden.ShowBalloonTip(2000, "", ResourceControl.LoadResString("R53", "示例安全组件最小化到托盘"), ToolTipIcon.Info);
        }

        private void notifyHidden_MouseDoubleClick(object sender, MouseEventArgs e)
        {
            this.exitNotify();
        }

        private void tmnuExit_Click(object sender, EventArgs e)
        {
            // Environment.Exit does not pass through the hide-on-close logic. Disposing the tray
            // icon first removes it from the tray right away.
            this.notifyHidden.Dispose();//释放
            Environment.Exit(0);//终止整个应用程序
        }

        private void tmnuSetting_Click(object sender, EventArgs e)
        {
            showSettingForm();
        }
        //退出托盘模式
        private void exitNotify()
        {
            // The form is shown again, but the tray icon stays visible.
            this.Show();
        }

        private void tmnuShow_Click(object sender, EventArgs e)
        {
            this.exitNotify();
        }

        //显示选中的硬盘日志内容
        private void lvLogDisk_SelectedIndexChanged(object sender, EventArgs e)
        {
            if (lvLogDisk.SelectedItems.Count <= 0)
            {
                return;
            }
            // The message is the last of the seven disk cells.
            this.txtMessageDisk.Text = this.lvLogDisk.SelectedItems[0].SubItems[this.lvLogDisk.SelectedItems[0].SubItems.Count - 1].Text;
        }

        //监控硬盘问题
        private void chkDisk_CheckedChanged(object sender, EventArgs e)
        {
            // Removing the System handler also stops login failures taken from the System log,
            // because EventLogSystem_EntryWritten feeds both lists.
            if (!chkDisk.Checked)
            {
                eventLogSystem.EntryWritten -= EventLogSystem_EntryWritten;
            }
            else
            {
                eventLogSystem.EntryWritten += EventLogSystem_EntryWritten;
            }
        }

        //分析系统历史数据
        private void btnProcLogSystem_Click(object sender, EventArgs e)
        {
            m_logNumberDisk = 0;
            lvLogDisk.Items.Clear();
            txtLogNumberDisk.Visible = false;

            int count = eventLogSystem.Entries.Count;
            EventLogEntry oLog;
            int number = 0;
            int budget = 10;
            // Same budget rule as the login scan, but nothing spills into other logs, and the
            // System-to-login parser is not run here.
            int.TryParse(txtNumSystem.Text, out budget);
            if (budget < 1)
            {
                budget = 100;
            }
            for (int i = count - 1; number < budget && i >= 0; i--)
            {
                number++;
                oLog = eventLogSystem.Entries[i];
                parseLogEntrySystem(oLog);
            }
            setLogNumberDisk();
        }

        //查找已禁止的IP
        private void btnFind_Click(object sender, EventArgs e)
        {
            doFind();
        }

        private void txtIpAllFIlter_KeyPress(object sender, KeyPressEventArgs e)
        {
            if (e.KeyChar == (char)Keys.Return)
            {
                doFind();
            }
        }

        private void doFind()
        {
            if (string.IsNullOrEmpty(txtIpAllFIlter.Text))
            {
                return;
            }
            for (int i = 0; i < lvIPAll.Items.Count; i++)
            {
                ListViewItem item = lvIPAll.Items[i];
                // Needs an exact ordinal match on the whole row text. Only the first match is
                // selected and scrolled into view.
                if (string.CompareOrdinal(txtIpAllFIlter.Text, item.Text) == 0)
                {
                    item.Selected = true;
                    lvIPAll.EnsureVisible(i);
                    return;
                }
            }
        }
        #endregion

        /// <summary>
        /// Per-IP failure state kept in m_hIP.
        /// </summary>
        private class IpInfo
        {
            /// <summary>
            /// Row position of this IP in lvIPWait, renumbered by blockIP.
            /// </summary>
            public int index;
            /// <summary>
            /// Failures counted in the current time window.
            /// </summary>
            public int count;
            /// <summary>
            /// Start of the current window, set on the first hit and on each reset but not on each
            /// count.
            /// </summary>
            public DateTime timeGenerated;
        }

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer defaults set behaviour: both id filters live in hidden text boxes with preset
        /// ids, the scan budgets default to 100, and checkBox1 and chkDisk start checked with their
        /// handlers attached after Checked is set, so the first subscription comes from Form1_Load.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.notifyHidden = new System.Windows.Forms.NotifyIcon(this.components);
            this.mnuNotify = new System.Windows.Forms.ContextMenuStrip(this.components);
            this.tmnuShow = new System.Windows.Forms.ToolStripMenuItem();
            this.tmnuSetting = new System.Windows.Forms.ToolStripMenuItem();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.tmnuExit = new System.Windows.Forms.ToolStripMenuItem();
            this.metroPanel1 = new System.Windows.Forms.Panel();
            this.txtLogNumberDisk = new System.Windows.Forms.RichTextBox();
            this.txtLogNumberLogin = new System.Windows.Forms.RichTextBox();
            this.btnEnableFW = new System.Windows.Forms.Button();
            this.btnAbout = new System.Windows.Forms.Button();
            this.btnSetting = new System.Windows.Forms.Button();
            this.lblFWState = new System.Windows.Forms.Label();
            this.chkForbidLoginFail = new System.Windows.Forms.CheckBox();
            this.chkDisk = new System.Windows.Forms.CheckBox();
            this.checkBox1 = new System.Windows.Forms.CheckBox();
            this.txtLogNumberSecurity = new System.Windows.Forms.RichTextBox();
            this.txtNumSecurity = new System.Windows.Forms.TextBox();
            this.label4 = new System.Windows.Forms.Label();
            this.btnProcLogSecurity = new System.Windows.Forms.Button();
            this.tabMain = new System.Windows.Forms.TabControl();
            this.metroTabPage1 = new System.Windows.Forms.TabPage();
            this.splitContainer1 = new System.Windows.Forms.SplitContainer();
            this.splitContainer3 = new System.Windows.Forms.SplitContainer();
            this.lvLogLogin = new System.Windows.Forms.ListView();
            this.panel3 = new System.Windows.Forms.Panel();
            this.btnClear = new System.Windows.Forms.Button();
            this.lblLogIpNumber = new System.Windows.Forms.Label();
            this.label1 = new System.Windows.Forms.Label();
            this.txtFilterEventIdSecurity = new System.Windows.Forms.TextBox();
            this.label6 = new System.Windows.Forms.Label();
            this.txtMessageLogin = new System.Windows.Forms.RichTextBox();
            this.splitContainer2 = new System.Windows.Forms.SplitContainer();
            this.lvIPWait = new System.Windows.Forms.ListView();
            this.panel1 = new System.Windows.Forms.Panel();
            this.checkBox2 = new System.Windows.Forms.CheckBox();
            this.label2 = new System.Windows.Forms.Label();
            this.btnAddIP = new System.Windows.Forms.Button();
            this.lvIPAll = new System.Windows.Forms.ListView();
            this.panel5 = new System.Windows.Forms.Panel();
            this.btnFind = new System.Windows.Forms.Button();
            this.txtIpAllFIlter = new System.Windows.Forms.TextBox();
            this.panel2 = new System.Windows.Forms.Panel();
            this.btnRemoveIP = new System.Windows.Forms.Button();
            this.label3 = new System.Windows.Forms.Label();
            this.metroTabPage2 = new System.Windows.Forms.TabPage();
            this.splitContainer4 = new System.Windows.Forms.SplitContainer();
            this.lvLogDisk = new System.Windows.Forms.ListView();
            this.panel4 = new System.Windows.Forms.Panel();
            this.txtLogNumberSystem = new System.Windows.Forms.RichTextBox();
            this.btnProcLogSystem = new System.Windows.Forms.Button();
            this.txtNumSystem = new System.Windows.Forms.TextBox();
            this.label10 = new System.Windows.Forms.Label();
            this.button1 = new System.Windows.Forms.Button();
            this.label8 = new System.Windows.Forms.Label();
            this.txtFilterEventIdDisk = new System.Windows.Forms.TextBox();
            this.label9 = new System.Windows.Forms.Label();
            this.txtMessageDisk = new System.Windows.Forms.RichTextBox();
            this.statusStrip1 = new System.Windows.Forms.StatusStrip();
            this.lblVersion = new System.Windows.Forms.ToolStripStatusLabel();
            this.lblLinkHome = new System.Windows.Forms.ToolStripStatusLabel();
            this.mnuNotify.SuspendLayout();
            this.metroPanel1.SuspendLayout();
            this.tabMain.SuspendLayout();
            this.metroTabPage1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).BeginInit();
            this.splitContainer1.Panel1.SuspendLayout();
            this.splitContainer1.Panel2.SuspendLayout();
            this.splitContainer1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer3)).BeginInit();
            this.splitContainer3.Panel1.SuspendLayout();
            this.splitContainer3.Panel2.SuspendLayout();
            this.splitContainer3.SuspendLayout();
            this.panel3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).BeginInit();
            this.splitContainer2.Panel1.SuspendLayout();
            this.splitContainer2.Panel2.SuspendLayout();
            this.splitContainer2.SuspendLayout();
            this.panel1.SuspendLayout();
            this.panel5.SuspendLayout();
            this.panel2.SuspendLayout();
            this.metroTabPage2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer4)).BeginInit();
            this.splitContainer4.Panel1.SuspendLayout();
            this.splitContainer4.Panel2.SuspendLayout();
            this.splitContainer4.SuspendLayout();
            this.panel4.SuspendLayout();
            this.statusStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // notifyHidden
            // 
            this.notifyHidden.ContextMenuStrip = this.mnuNotify;
            this.notifyHidden.Icon = ((System.Drawing.Icon)(resources.GetObject("notifyHidden.Icon")));
            this.notifyHidden.Visible = true;
            this.notifyHidden.MouseDoubleClick += new System.Windows.Forms.MouseEventHandler(this.notifyHidden_MouseDoubleClick);
            // 
            // mnuNotify
            // 
            this.mnuNotify.AutoSize = false;
            this.mnuNotify.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.tmnuShow,
            this.tmnuSetting,
            this.toolStripSeparator1,
            this.tmnuExit});
            this.mnuNotify.Name = "mnuNotify";
            this.mnuNotify.Size = new System.Drawing.Size(150, 80);
            // 
            // tmnuShow
            // 
            this.tmnuShow.AutoSize = false;
            this.tmnuShow.Name = "tmnuShow";
            this.tmnuShow.Size = new System.Drawing.Size(152, 22);
            this.tmnuShow.Text = "显示";
            this.tmnuShow.Click += new System.EventHandler(this.tmnuShow_Click);
            // 
            // tmnuSetting
            // 
            this.tmnuSetting.AutoSize = false;
            this.tmnuSetting.Name = "tmnuSetting";
            this.tmnuSetting.Size = new System.Drawing.Size(152, 22);
            this.tmnuSetting.Text = "设置";
            this.tmnuSetting.Click += new System.EventHandler(this.tmnuSetting_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(146, 6);
            // 
            // tmnuExit
            // 
            this.tmnuExit.AutoSize = false;
            this.tmnuExit.Image = global::ESWindowsSecurity.Properties.Resources.iconmonstr_door_6_120;
            this.tmnuExit.Name = "tmnuExit";
            this.tmnuExit.Size = new System.Drawing.Size(152, 22);
            this.tmnuExit.Text = "退出";
            this.tmnuExit.Click += new System.EventHandler(this.tmnuExit_Click);
            // 
            // metroPanel1
            // 
            this.metroPanel1.BackColor = System.Drawing.SystemColors.Control;
            this.metroPanel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.metroPanel1.Controls.Add(this.txtLogNumberDisk);
            this.metroPanel1.Controls.Add(this.txtLogNumberLogin);
            this.metroPanel1.Controls.Add(this.btnEnableFW);
            this.metroPanel1.Controls.Add(this.btnAbout);
            this.metroPanel1.Controls.Add(this.btnSetting);
            this.metroPanel1.Controls.Add(this.lblFWState);
            this.metroPanel1.Controls.Add(this.chkForbidLoginFail);
            this.metroPanel1.Controls.Add(this.chkDisk);
            this.metroPanel1.Controls.Add(this.checkBox1);
            this.metroPanel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.metroPanel1.Location = new System.Drawing.Point(3, 0);
            this.metroPanel1.Name = "metroPanel1";
            this.metroPanel1.Size = new System.Drawing.Size(985, 78);
            this.metroPanel1.TabIndex = 18;
            // 
            // txtLogNumberDisk
            // 
            this.txtLogNumberDisk.BackColor = System.Drawing.SystemColors.Control;
            this.txtLogNumberDisk.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtLogNumberDisk.Location = new System.Drawing.Point(9, 38);
            this.txtLogNumberDisk.Name = "txtLogNumberDisk";
            this.txtLogNumberDisk.ReadOnly = true;
            this.txtLogNumberDisk.Size = new System.Drawing.Size(331, 16);
            this.txtLogNumberDisk.TabIndex = 25;
            this.txtLogNumberDisk.Text = "硬盘日志出错 0";
            this.txtLogNumberDisk.Visible = false;
            // 
            // txtLogNumberLogin
            // 
            this.txtLogNumberLogin.BackColor = System.Drawing.SystemColors.Control;
            this.txtLogNumberLogin.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtLogNumberLogin.Location = new System.Drawing.Point(9, 12);
            this.txtLogNumberLogin.Name = "txtLogNumberLogin";
            this.txtLogNumberLogin.ReadOnly = true;
            this.txtLogNumberLogin.Size = new System.Drawing.Size(331, 16);
            this.txtLogNumberLogin.TabIndex = 24;
            this.txtLogNumberLogin.Text = "安全日志出错 0";
            this.txtLogNumberLogin.Visible = false;
            // 
            // btnEnableFW
            // 
            this.btnEnableFW.Location = new System.Drawing.Point(580, 28);
            this.btnEnableFW.Name = "btnEnableFW";
            this.btnEnableFW.Size = new System.Drawing.Size(113, 25);
            this.btnEnableFW.TabIndex = 0;
            this.btnEnableFW.Tag = "9";
            this.btnEnableFW.Text = "启用防火墙";
            this.btnEnableFW.Visible = false;
            this.btnEnableFW.Click += new System.EventHandler(this.btnEnableFW_Click);
            // 
            // btnAbout
            // 
            this.btnAbout.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAbout.BackColor = System.Drawing.Color.Transparent;
            this.btnAbout.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnAbout.FlatAppearance.BorderSize = 0;
            this.btnAbout.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnAbout.Image = global::ESWindowsSecurity.Properties.Resources.question_line__1_;
            this.btnAbout.Location = new System.Drawing.Point(954, 4);
            this.btnAbout.Name = "btnAbout";
            this.btnAbout.Size = new System.Drawing.Size(24, 24);
            this.btnAbout.TabIndex = 21;
            this.btnAbout.UseVisualStyleBackColor = false;
            this.btnAbout.Click += new System.EventHandler(this.btnAbout_Click);
            // 
            // btnSetting
            // 
            this.btnSetting.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnSetting.BackColor = System.Drawing.Color.Transparent;
            this.btnSetting.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnSetting.FlatAppearance.BorderSize = 0;
            this.btnSetting.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnSetting.Image = global::ESWindowsSecurity.Properties.Resources.settings_4_line;
            this.btnSetting.Location = new System.Drawing.Point(922, 4);
            this.btnSetting.Name = "btnSetting";
            this.btnSetting.Size = new System.Drawing.Size(24, 24);
            this.btnSetting.TabIndex = 20;
            this.btnSetting.UseVisualStyleBackColor = false;
            this.btnSetting.Click += new System.EventHandler(this.btnSettins_Click);
            // 
            // lblFWState
            // 
            this.lblFWState.BackColor = System.Drawing.Color.Transparent;
            this.lblFWState.ForeColor = System.Drawing.Color.Red;
            this.lblFWState.Location = new System.Drawing.Point(346, 24);
            this.lblFWState.Name = "lblFWState";
            this.lblFWState.Padding = new System.Windows.Forms.Padding(0, 5, 0, 0);
            this.lblFWState.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblFWState.Size = new System.Drawing.Size(230, 25);
            this.lblFWState.TabIndex = 14;
            this.lblFWState.Tag = "3";
            this.lblFWState.Text = "防火墙未开启。";
            this.lblFWState.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.lblFWState.Visible = false;
            // 
            // chkForbidLoginFail
            // 
            this.chkForbidLoginFail.BackColor = System.Drawing.Color.Transparent;
            this.chkForbidLoginFail.Checked = true;
            this.chkForbidLoginFail.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkForbidLoginFail.ForeColor = System.Drawing.SystemColors.WindowText;
            this.chkForbidLoginFail.Location = new System.Drawing.Point(701, 33);
            this.chkForbidLoginFail.Name = "chkForbidLoginFail";
            this.chkForbidLoginFail.Size = new System.Drawing.Size(277, 16);
            this.chkForbidLoginFail.TabIndex = 7;
            this.chkForbidLoginFail.Tag = "5";
            this.chkForbidLoginFail.Text = "失败 5 次, IP自动加入防火墙禁止访问";
            this.chkForbidLoginFail.UseVisualStyleBackColor = false;
            // 
            // chkDisk
            // 
            this.chkDisk.AutoSize = true;
            this.chkDisk.BackColor = System.Drawing.Color.Transparent;
            this.chkDisk.Checked = true;
            this.chkDisk.CheckState = System.Windows.Forms.CheckState.Checked;
            this.chkDisk.ForeColor = System.Drawing.SystemColors.WindowText;
            this.chkDisk.Location = new System.Drawing.Point(701, 56);
            this.chkDisk.Name = "chkDisk";
            this.chkDisk.Size = new System.Drawing.Size(96, 16);
            this.chkDisk.TabIndex = 13;
            this.chkDisk.Tag = "8";
            this.chkDisk.Text = "监控硬盘问题";
            this.chkDisk.UseVisualStyleBackColor = false;
            this.chkDisk.CheckedChanged += new System.EventHandler(this.chkDisk_CheckedChanged);
            // 
            // checkBox1
            // 
            this.checkBox1.AutoSize = true;
            this.checkBox1.BackColor = System.Drawing.Color.Transparent;
            this.checkBox1.Checked = true;
            this.checkBox1.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checkBox1.ForeColor = System.Drawing.SystemColors.WindowText;
            this.checkBox1.Location = new System.Drawing.Point(701, 9);
            this.checkBox1.Name = "checkBox1";
            this.checkBox1.Size = new System.Drawing.Size(72, 16);
            this.checkBox1.TabIndex = 2;
            this.checkBox1.Tag = "4";
            this.checkBox1.Text = "实时监控";
            this.checkBox1.UseVisualStyleBackColor = false;
            this.checkBox1.CheckedChanged += new System.EventHandler(this.checkBox1_CheckedChanged);
            // 
            // txtLogNumberSecurity
            // 
            this.txtLogNumberSecurity.BackColor = System.Drawing.SystemColors.Control;
            this.txtLogNumberSecurity.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtLogNumberSecurity.Location = new System.Drawing.Point(118, 7);
            this.txtLogNumberSecurity.Name = "txtLogNumberSecurity";
            this.txtLogNumberSecurity.ReadOnly = true;
            this.txtLogNumberSecurity.Size = new System.Drawing.Size(240, 16);
            this.txtLogNumberSecurity.TabIndex = 36;
            this.txtLogNumberSecurity.Text = "当前共有 0 条历史日志。";
            // 
            // txtNumSecurity
            // 
            this.txtNumSecurity.Location = new System.Drawing.Point(512, 5);
            this.txtNumSecurity.MaxLength = 7;
            this.txtNumSecurity.Name = "txtNumSecurity";
            this.txtNumSecurity.Size = new System.Drawing.Size(44, 21);
            this.txtNumSecurity.TabIndex = 6;
            this.txtNumSecurity.Text = "100";
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.BackColor = System.Drawing.Color.Transparent;
            this.label4.ForeColor = System.Drawing.SystemColors.WindowText;
            this.label4.Location = new System.Drawing.Point(468, 9);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(29, 12);
            this.label4.TabIndex = 7;
            this.label4.Tag = "18";
            this.label4.Text = "最近";
            // 
            // btnProcLogSecurity
            // 
            this.btnProcLogSecurity.Location = new System.Drawing.Point(364, 3);
            this.btnProcLogSecurity.Name = "btnProcLogSecurity";
            this.btnProcLogSecurity.Size = new System.Drawing.Size(98, 25);
            this.btnProcLogSecurity.TabIndex = 1;
            this.btnProcLogSecurity.Tag = "11";
            this.btnProcLogSecurity.Text = "分析历史数据";
            this.btnProcLogSecurity.Click += new System.EventHandler(this.btnProcLogSecurity_Click);
            // 
            // tabMain
            // 
            this.tabMain.Controls.Add(this.metroTabPage1);
            this.tabMain.Controls.Add(this.metroTabPage2);
            this.tabMain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.tabMain.Location = new System.Drawing.Point(3, 78);
            this.tabMain.Name = "tabMain";
            this.tabMain.Padding = new System.Drawing.Point(0, 0);
            this.tabMain.SelectedIndex = 0;
            this.tabMain.Size = new System.Drawing.Size(985, 576);
            this.tabMain.TabIndex = 19;
            // 
            // metroTabPage1
            // 
            this.metroTabPage1.AutoScroll = true;
            this.metroTabPage1.Controls.Add(this.splitContainer1);
            this.metroTabPage1.Location = new System.Drawing.Point(4, 22);
            this.metroTabPage1.Name = "metroTabPage1";
            this.metroTabPage1.Padding = new System.Windows.Forms.Padding(0, 4, 0, 0);
            this.metroTabPage1.Size = new System.Drawing.Size(977, 550);
            this.metroTabPage1.TabIndex = 0;
            this.metroTabPage1.Tag = "6";
            this.metroTabPage1.Text = "安全";
            // 
            // splitContainer1
            // 
            this.splitContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer1.FixedPanel = System.Windows.Forms.FixedPanel.Panel2;
            this.splitContainer1.Location = new System.Drawing.Point(0, 4);
            this.splitContainer1.Name = "splitContainer1";
            this.splitContainer1.Panel1.Controls.Add(this.splitContainer3);
            this.splitContainer1.Panel2.Controls.Add(this.splitContainer2);
            this.splitContainer1.Size = new System.Drawing.Size(977, 546);
            this.splitContainer1.SplitterDistance = 688;
            this.splitContainer1.TabIndex = 5;
            // 
            // splitContainer3
            // 
            this.splitContainer3.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer3.Location = new System.Drawing.Point(0, 0);
            this.splitContainer3.Name = "splitContainer3";
            this.splitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.splitContainer3.Panel1.Controls.Add(this.lvLogLogin);
            this.splitContainer3.Panel1.Controls.Add(this.panel3);
            this.splitContainer3.Panel2.Controls.Add(this.txtFilterEventIdSecurity);
            this.splitContainer3.Panel2.Controls.Add(this.label6);
            this.splitContainer3.Panel2.Controls.Add(this.txtMessageLogin);
            this.splitContainer3.Size = new System.Drawing.Size(688, 546);
            this.splitContainer3.SplitterDistance = 248;
            this.splitContainer3.TabIndex = 5;
            // 
            // lvLogLogin
            // 
            this.lvLogLogin.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvLogLogin.FullRowSelect = true;
            this.lvLogLogin.GridLines = true;
            this.lvLogLogin.Location = new System.Drawing.Point(0, 32);
            this.lvLogLogin.Name = "lvLogLogin";
            this.lvLogLogin.Size = new System.Drawing.Size(688, 216);
            this.lvLogLogin.TabIndex = 6;
            this.lvLogLogin.UseCompatibleStateImageBehavior = false;
            this.lvLogLogin.View = System.Windows.Forms.View.Details;
            this.lvLogLogin.SelectedIndexChanged += new System.EventHandler(this.lvLogLogin_SelectedIndexChanged);
            // 
            // panel3
            // 
            this.panel3.BackColor = System.Drawing.SystemColors.Control;
            this.panel3.Controls.Add(this.txtLogNumberSecurity);
            this.panel3.Controls.Add(this.btnClear);
            this.panel3.Controls.Add(this.lblLogIpNumber);
            this.panel3.Controls.Add(this.label1);
            this.panel3.Controls.Add(this.btnProcLogSecurity);
            this.panel3.Controls.Add(this.txtNumSecurity);
            this.panel3.Controls.Add(this.label4);
            this.panel3.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel3.Location = new System.Drawing.Point(0, 0);
            this.panel3.Name = "panel3";
            this.panel3.Size = new System.Drawing.Size(688, 32);
            this.panel3.TabIndex = 8;
            // 
            // btnClear
            // 
            this.btnClear.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnClear.Location = new System.Drawing.Point(590, 3);
            this.btnClear.Name = "btnClear";
            this.btnClear.Size = new System.Drawing.Size(99, 25);
            this.btnClear.TabIndex = 16;
            this.btnClear.Tag = "12";
            this.btnClear.Text = "清空";
            this.btnClear.Click += new System.EventHandler(this.btnClear_Click);
            // 
            // lblLogIpNumber
            // 
            this.lblLogIpNumber.AutoSize = true;
            this.lblLogIpNumber.BackColor = System.Drawing.Color.Transparent;
            this.lblLogIpNumber.ForeColor = System.Drawing.Color.Red;
            this.lblLogIpNumber.Location = new System.Drawing.Point(74, 9);
            this.lblLogIpNumber.Name = "lblLogIpNumber";
            this.lblLogIpNumber.Size = new System.Drawing.Size(23, 12);
            this.lblLogIpNumber.TabIndex = 15;
            this.lblLogIpNumber.Text = "(0)";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.Location = new System.Drawing.Point(3, 9);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(65, 12);
            this.label1.TabIndex = 3;
            this.label1.Tag = "10";
            this.label1.Text = "错误日志：";
            // 
            // txtFilterEventIdSecurity
            // 
            this.txtFilterEventIdSecurity.Location = new System.Drawing.Point(630, 100);
            this.txtFilterEventIdSecurity.Name = "txtFilterEventIdSecurity";
            this.txtFilterEventIdSecurity.Size = new System.Drawing.Size(41, 21);
            this.txtFilterEventIdSecurity.TabIndex = 9;
            this.txtFilterEventIdSecurity.Text = "4625";
            this.txtFilterEventIdSecurity.Visible = false;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.BackColor = System.Drawing.Color.Transparent;
            this.label6.Location = new System.Drawing.Point(541, 100);
            this.label6.Name = "label6";
            this.label6.Size = new System.Drawing.Size(83, 12);
            this.label6.TabIndex = 10;
            this.label6.Text = "过滤 EventId:";
            this.label6.Visible = false;
            // 
            // txtMessageLogin
            // 
            this.txtMessageLogin.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtMessageLogin.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtMessageLogin.Location = new System.Drawing.Point(0, 0);
            this.txtMessageLogin.Name = "txtMessageLogin";
            this.txtMessageLogin.ReadOnly = true;
            this.txtMessageLogin.Size = new System.Drawing.Size(688, 294);
            this.txtMessageLogin.TabIndex = 1;
            this.txtMessageLogin.Text = "";
            // 
            // splitContainer2
            // 
            this.splitContainer2.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer2.Location = new System.Drawing.Point(0, 0);
            this.splitContainer2.Name = "splitContainer2";
            this.splitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.splitContainer2.Panel1.Controls.Add(this.lvIPWait);
            this.splitContainer2.Panel1.Controls.Add(this.panel1);
            this.splitContainer2.Panel2.Controls.Add(this.lvIPAll);
            this.splitContainer2.Panel2.Controls.Add(this.panel5);
            this.splitContainer2.Panel2.Controls.Add(this.panel2);
            this.splitContainer2.Size = new System.Drawing.Size(285, 546);
            this.splitContainer2.SplitterDistance = 248;
            this.splitContainer2.TabIndex = 0;
            // 
            // lvIPWait
            // 
            this.lvIPWait.CheckBoxes = true;
            this.lvIPWait.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvIPWait.FullRowSelect = true;
            this.lvIPWait.Location = new System.Drawing.Point(0, 55);
            this.lvIPWait.Name = "lvIPWait";
            this.lvIPWait.Size = new System.Drawing.Size(285, 193);
            this.lvIPWait.TabIndex = 4;
            this.lvIPWait.UseCompatibleStateImageBehavior = false;
            this.lvIPWait.View = System.Windows.Forms.View.Details;
            // 
            // panel1
            // 
            this.panel1.BackColor = System.Drawing.SystemColors.Control;
            this.panel1.Controls.Add(this.checkBox2);
            this.panel1.Controls.Add(this.label2);
            this.panel1.Controls.Add(this.btnAddIP);
            this.panel1.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel1.Location = new System.Drawing.Point(0, 0);
            this.panel1.Name = "panel1";
            this.panel1.Size = new System.Drawing.Size(285, 55);
            this.panel1.TabIndex = 7;
            // 
            // checkBox2
            // 
            this.checkBox2.AutoSize = true;
            this.checkBox2.BackColor = System.Drawing.Color.Transparent;
            this.checkBox2.Location = new System.Drawing.Point(5, 32);
            this.checkBox2.Name = "checkBox2";
            this.checkBox2.Size = new System.Drawing.Size(48, 16);
            this.checkBox2.TabIndex = 8;
            this.checkBox2.Tag = "14";
            this.checkBox2.Text = "全选";
            this.checkBox2.UseVisualStyleBackColor = false;
            this.checkBox2.CheckedChanged += new System.EventHandler(this.checkBox2_CheckedChanged);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.BackColor = System.Drawing.Color.Transparent;
            this.label2.Location = new System.Drawing.Point(3, 9);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(101, 12);
            this.label2.TabIndex = 5;
            this.label2.Tag = "13";
            this.label2.Text = "识别出的问题IP：";
            // 
            // btnAddIP
            // 
            this.btnAddIP.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnAddIP.Location = new System.Drawing.Point(177, 23);
            this.btnAddIP.Name = "btnAddIP";
            this.btnAddIP.Size = new System.Drawing.Size(105, 25);
            this.btnAddIP.TabIndex = 6;
            this.btnAddIP.Tag = "15";
            this.btnAddIP.Text = "加入防火墙";
            this.btnAddIP.Click += new System.EventHandler(this.bAddIP_Click);
            // 
            // lvIPAll
            // 
            this.lvIPAll.CheckBoxes = true;
            this.lvIPAll.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvIPAll.FullRowSelect = true;
            this.lvIPAll.Location = new System.Drawing.Point(0, 58);
            this.lvIPAll.Name = "lvIPAll";
            this.lvIPAll.Size = new System.Drawing.Size(285, 236);
            this.lvIPAll.TabIndex = 5;
            this.lvIPAll.UseCompatibleStateImageBehavior = false;
            this.lvIPAll.View = System.Windows.Forms.View.Details;
            // 
            // panel5
            // 
            this.panel5.BackColor = System.Drawing.SystemColors.Window;
            this.panel5.Controls.Add(this.btnFind);
            this.panel5.Controls.Add(this.txtIpAllFIlter);
            this.panel5.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel5.Location = new System.Drawing.Point(0, 33);
            this.panel5.Name = "panel5";
            this.panel5.Padding = new System.Windows.Forms.Padding(3, 5, 3, 3);
            this.panel5.Size = new System.Drawing.Size(285, 25);
            this.panel5.TabIndex = 8;
            // 
            // btnFind
            // 
            this.btnFind.BackColor = System.Drawing.Color.White;
            this.btnFind.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnFind.Dock = System.Windows.Forms.DockStyle.Right;
            this.btnFind.FlatAppearance.BorderSize = 0;
            this.btnFind.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btnFind.Image = global::ESWindowsSecurity.Properties.Resources.search_2_line;
            this.btnFind.Location = new System.Drawing.Point(264, 5);
            this.btnFind.Name = "btnFind";
            this.btnFind.Size = new System.Drawing.Size(18, 17);
            this.btnFind.TabIndex = 21;
            this.btnFind.UseVisualStyleBackColor = false;
            this.btnFind.Click += new System.EventHandler(this.btnFind_Click);
            // 
            // txtIpAllFIlter
            // 
            this.txtIpAllFIlter.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtIpAllFIlter.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtIpAllFIlter.Location = new System.Drawing.Point(3, 5);
            this.txtIpAllFIlter.MaxLength = 50;
            this.txtIpAllFIlter.Name = "txtIpAllFIlter";
            this.txtIpAllFIlter.Size = new System.Drawing.Size(279, 14);
            this.txtIpAllFIlter.TabIndex = 7;
            this.txtIpAllFIlter.KeyPress += new System.Windows.Forms.KeyPressEventHandler(this.txtIpAllFIlter_KeyPress);
            // 
            // panel2
            // 
            this.panel2.BackColor = System.Drawing.SystemColors.Control;
            this.panel2.Controls.Add(this.btnRemoveIP);
            this.panel2.Controls.Add(this.label3);
            this.panel2.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel2.Location = new System.Drawing.Point(0, 0);
            this.panel2.Name = "panel2";
            this.panel2.Size = new System.Drawing.Size(285, 33);
            this.panel2.TabIndex = 7;
            // 
            // btnRemoveIP
            // 
            this.btnRemoveIP.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btnRemoveIP.BackColor = System.Drawing.SystemColors.Control;
            this.btnRemoveIP.Location = new System.Drawing.Point(213, 3);
            this.btnRemoveIP.Name = "btnRemoveIP";
            this.btnRemoveIP.Size = new System.Drawing.Size(69, 25);
            this.btnRemoveIP.TabIndex = 7;
            this.btnRemoveIP.Tag = "16";
            this.btnRemoveIP.Text = "移除";
            this.btnRemoveIP.UseVisualStyleBackColor = true;
            this.btnRemoveIP.Click += new System.EventHandler(this.btnRemoveIP_Click);
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.BackColor = System.Drawing.Color.Transparent;
            this.label3.Location = new System.Drawing.Point(3, 11);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(137, 12);
            this.label3.TabIndex = 6;
            this.label3.Tag = "17";
            this.label3.Text = "已加入防火墙屏蔽的IP：";
            // 
            // metroTabPage2
            // 
            this.metroTabPage2.BackColor = System.Drawing.SystemColors.Control;
            this.metroTabPage2.Controls.Add(this.splitContainer4);
            this.metroTabPage2.Location = new System.Drawing.Point(4, 22);
            this.metroTabPage2.Name = "metroTabPage2";
            this.metroTabPage2.Size = new System.Drawing.Size(977, 550);
            this.metroTabPage2.TabIndex = 1;
            this.metroTabPage2.Tag = "7";
            this.metroTabPage2.Text = "硬盘";
            this.metroTabPage2.Visible = false;
            // 
            // splitContainer4
            // 
            this.splitContainer4.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer4.Location = new System.Drawing.Point(0, 0);
            this.splitContainer4.Name = "splitContainer4";
            this.splitContainer4.Orientation = System.Windows.Forms.Orientation.Horizontal;
            this.splitContainer4.Panel1.Controls.Add(this.lvLogDisk);
            this.splitContainer4.Panel1.Controls.Add(this.panel4);
            this.splitContainer4.Panel2.Controls.Add(this.txtMessageDisk);
            this.splitContainer4.Size = new System.Drawing.Size(977, 550);
            this.splitContainer4.SplitterDistance = 251;
            this.splitContainer4.TabIndex = 6;
            // 
            // lvLogDisk
            // 
            this.lvLogDisk.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lvLogDisk.FullRowSelect = true;
            this.lvLogDisk.GridLines = true;
            this.lvLogDisk.Location = new System.Drawing.Point(0, 32);
            this.lvLogDisk.Name = "lvLogDisk";
            this.lvLogDisk.Size = new System.Drawing.Size(977, 219);
            this.lvLogDisk.TabIndex = 6;
            this.lvLogDisk.UseCompatibleStateImageBehavior = false;
            this.lvLogDisk.View = System.Windows.Forms.View.Details;
            this.lvLogDisk.SelectedIndexChanged += new System.EventHandler(this.lvLogDisk_SelectedIndexChanged);
            // 
            // panel4
            // 
            this.panel4.BackColor = System.Drawing.SystemColors.Control;
            this.panel4.Controls.Add(this.txtLogNumberSystem);
            this.panel4.Controls.Add(this.btnProcLogSystem);
            this.panel4.Controls.Add(this.txtNumSystem);
            this.panel4.Controls.Add(this.label10);
            this.panel4.Controls.Add(this.button1);
            this.panel4.Controls.Add(this.label8);
            this.panel4.Controls.Add(this.txtFilterEventIdDisk);
            this.panel4.Controls.Add(this.label9);
            this.panel4.Dock = System.Windows.Forms.DockStyle.Top;
            this.panel4.Location = new System.Drawing.Point(0, 0);
            this.panel4.Name = "panel4";
            this.panel4.Size = new System.Drawing.Size(977, 32);
            this.panel4.TabIndex = 8;
            // 
            // txtLogNumberSystem
            // 
            this.txtLogNumberSystem.BackColor = System.Drawing.SystemColors.Control;
            this.txtLogNumberSystem.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.txtLogNumberSystem.Location = new System.Drawing.Point(129, 7);
            this.txtLogNumberSystem.Name = "txtLogNumberSystem";
            this.txtLogNumberSystem.ReadOnly = true;
            this.txtLogNumberSystem.Size = new System.Drawing.Size(336, 16);
            this.txtLogNumberSystem.TabIndex = 41;
            this.txtLogNumberSystem.Text = "当前共有 0 条历史日志。";
            // 
            // btnProcLogSystem
            // 
            this.btnProcLogSystem.Location = new System.Drawing.Point(471, 3);
            this.btnProcLogSystem.Name = "btnProcLogSystem";
            this.btnProcLogSystem.Size = new System.Drawing.Size(98, 25);
            this.btnProcLogSystem.TabIndex = 37;
            this.btnProcLogSystem.Tag = "11";
            this.btnProcLogSystem.Text = "分析历史数据";
            this.btnProcLogSystem.Click += new System.EventHandler(this.btnProcLogSystem_Click);
            // 
            // txtNumSystem
            // 
            this.txtNumSystem.Location = new System.Drawing.Point(619, 5);
            this.txtNumSystem.MaxLength = 6;
            this.txtNumSystem.Name = "txtNumSystem";
            this.txtNumSystem.Size = new System.Drawing.Size(44, 21);
            this.txtNumSystem.TabIndex = 38;
            this.txtNumSystem.Text = "100";
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.BackColor = System.Drawing.Color.Transparent;
            this.label10.ForeColor = System.Drawing.SystemColors.WindowText;
            this.label10.Location = new System.Drawing.Point(575, 9);
            this.label10.Name = "label10";
            this.label10.Size = new System.Drawing.Size(29, 12);
            this.label10.TabIndex = 39;
            this.label10.Tag = "18";
            this.label10.Text = "最近";
            // 
            // button1
            // 
            this.button1.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.button1.Location = new System.Drawing.Point(879, 3);
            this.button1.Name = "button1";
            this.button1.Size = new System.Drawing.Size(99, 25);
            this.button1.TabIndex = 16;
            this.button1.Tag = "12";
            this.button1.Text = "清空";
            // 
            // label8
            // 
            this.label8.AutoSize = true;
            this.label8.BackColor = System.Drawing.Color.Transparent;
            this.label8.Location = new System.Drawing.Point(3, 9);
            this.label8.Name = "label8";
            this.label8.Size = new System.Drawing.Size(65, 12);
            this.label8.TabIndex = 3;
            this.label8.Tag = "10";
            this.label8.Text = "问题日志：";
            // 
            // txtFilterEventIdDisk
            // 
            this.txtFilterEventIdDisk.Location = new System.Drawing.Point(833, 5);
            this.txtFilterEventIdDisk.Name = "txtFilterEventIdDisk";
            this.txtFilterEventIdDisk.Size = new System.Drawing.Size(41, 21);
            this.txtFilterEventIdDisk.TabIndex = 9;
            this.txtFilterEventIdDisk.Text = "51";
            this.txtFilterEventIdDisk.Visible = false;
            // 
            // label9
            // 
            this.label9.AutoSize = true;
            this.label9.BackColor = System.Drawing.Color.Transparent;
            this.label9.Location = new System.Drawing.Point(724, 9);
            this.label9.Name = "label9";
            this.label9.Size = new System.Drawing.Size(83, 12);
            this.label9.TabIndex = 10;
            this.label9.Text = "过滤 EventId:";
            this.label9.Visible = false;
            // 
            // txtMessageDisk
            // 
            this.txtMessageDisk.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtMessageDisk.Dock = System.Windows.Forms.DockStyle.Fill;
            this.txtMessageDisk.Location = new System.Drawing.Point(0, 0);
            this.txtMessageDisk.Name = "txtMessageDisk";
            this.txtMessageDisk.ReadOnly = true;
            this.txtMessageDisk.Size = new System.Drawing.Size(977, 295);
            this.txtMessageDisk.TabIndex = 1;
            this.txtMessageDisk.Text = "";
            // 
            // statusStrip1
            // 
            this.statusStrip1.BackColor = System.Drawing.SystemColors.Control;
            this.statusStrip1.GripMargin = new System.Windows.Forms.Padding(2, 2, 0, 2);
            this.statusStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.lblVersion,
            this.lblLinkHome});
            this.statusStrip1.Location = new System.Drawing.Point(3, 654);
            this.statusStrip1.Name = "statusStrip1";
            this.statusStrip1.Size = new System.Drawing.Size(985, 36);
            this.statusStrip1.SizingGrip = false;
            this.statusStrip1.TabIndex = 16;
            this.statusStrip1.Text = "statusStrip1";
            // 
            // lblVersion
            // 
            this.lblVersion.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.lblVersion.Margin = new System.Windows.Forms.Padding(0, 3, 0, 4);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(799, 29);
            this.lblVersion.Spring = true;
            this.lblVersion.Text = "示例软件技术有限公司 (1.0)";
            this.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblLinkHome
            // 
            this.lblLinkHome.AutoSize = false;
            this.lblLinkHome.BorderSides = System.Windows.Forms.ToolStripStatusLabelBorderSides.All;
            this.lblLinkHome.IsLink = true;
            this.lblLinkHome.Margin = new System.Windows.Forms.Padding(0, 3, -10, 4);
            this.lblLinkHome.Name = "lblLinkHome";
            this.lblLinkHome.Size = new System.Drawing.Size(150, 29);
            this.lblLinkHome.Text = "www.dormero.com";
            this.lblLinkHome.Click += new System.EventHandler(this.toolStripStatusLabel2_Click);
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(991, 690);
            this.Controls.Add(this.tabMain);
            this.Controls.Add(this.metroPanel1);
            this.Controls.Add(this.statusStrip1);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = true;
            this.MinimizeBox = true;
            this.Name = "frmMain";
            this.Padding = new System.Windows.Forms.Padding(3, 0, 3, 0);
            this.Tag = "1";
            this.Text = "示例安全组件 - 系统日志监控";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmMain_FormClosing);
            this.Load += new System.EventHandler(this.Form1_Load);
            this.mnuNotify.ResumeLayout(false);
            this.metroPanel1.ResumeLayout(false);
            this.metroPanel1.PerformLayout();
            this.tabMain.ResumeLayout(false);
            this.metroTabPage1.ResumeLayout(false);
            this.splitContainer1.Panel1.ResumeLayout(false);
            this.splitContainer1.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer1)).EndInit();
            this.splitContainer1.ResumeLayout(false);
            this.splitContainer3.Panel1.ResumeLayout(false);
            this.splitContainer3.Panel2.ResumeLayout(false);
            this.splitContainer3.Panel2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer3)).EndInit();
            this.splitContainer3.ResumeLayout(false);
            this.panel3.ResumeLayout(false);
            this.panel3.PerformLayout();
            this.splitContainer2.Panel1.ResumeLayout(false);
            this.splitContainer2.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer2)).EndInit();
            this.splitContainer2.ResumeLayout(false);
            this.panel1.ResumeLayout(false);
            this.panel1.PerformLayout();
            this.panel5.ResumeLayout(false);
            this.panel5.PerformLayout();
            this.panel2.ResumeLayout(false);
            this.panel2.PerformLayout();
            this.metroTabPage2.ResumeLayout(false);
            this.splitContainer4.Panel1.ResumeLayout(false);
            this.splitContainer4.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.splitContainer4)).EndInit();
            this.splitContainer4.ResumeLayout(false);
            this.panel4.ResumeLayout(false);
            this.panel4.PerformLayout();
            this.statusStrip1.ResumeLayout(false);
            this.statusStrip1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button btnProcLogSecurity;
        private System.Windows.Forms.CheckBox checkBox1;
        /// <summary>
        /// Rows here are addressed by position through IpInfo.index, so they must only be added or
        /// removed through procErrorIP and blockIP.
        /// </summary>
        private System.Windows.Forms.ListView lvIPWait;
        private System.Windows.Forms.SplitContainer splitContainer1;
        private System.Windows.Forms.SplitContainer splitContainer2;
        private System.Windows.Forms.Button btnAddIP;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.ListView lvIPAll;
        private System.Windows.Forms.Panel panel1;
        private System.Windows.Forms.Panel panel2;
        /// <summary>
        /// Its text is the login scan budget; MaxLength 7 keeps it within int range.
        /// </summary>
        private System.Windows.Forms.TextBox txtNumSecurity;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.SplitContainer splitContainer3;
        private System.Windows.Forms.RichTextBox txtMessageLogin;
        private System.Windows.Forms.Button btnRemoveIP;
        private System.Windows.Forms.CheckBox chkForbidLoginFail;
        private System.Windows.Forms.CheckBox checkBox2;
        private System.Windows.Forms.CheckBox chkDisk;
        private System.Windows.Forms.ListView lvLogLogin;
        private System.Windows.Forms.Label lblFWState;
        private System.Windows.Forms.Button btnEnableFW;
        private System.Windows.Forms.StatusStrip statusStrip1;
        private System.Windows.Forms.ToolStripStatusLabel lblVersion;
        private System.Windows.Forms.ToolStripStatusLabel lblLinkHome;
        private System.Windows.Forms.Panel panel3;
        private System.Windows.Forms.Label lblLogIpNumber;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label label6;
        /// <summary>
        /// Hidden filter for the Security scan and live handler; its text is a comma-separated id
        /// list.
        /// </summary>
        private System.Windows.Forms.TextBox txtFilterEventIdSecurity;
        private System.Windows.Forms.TabControl tabMain;
        private System.Windows.Forms.TabPage metroTabPage1;
        private System.Windows.Forms.TabPage metroTabPage2;
        private System.Windows.Forms.Panel metroPanel1;
        private System.Windows.Forms.Button btnSetting;
        private System.Windows.Forms.Button btnAbout;
        private System.Windows.Forms.Button btnClear;
        private System.Windows.Forms.NotifyIcon notifyHidden;
        private System.Windows.Forms.ContextMenuStrip mnuNotify;
        private System.Windows.Forms.ToolStripMenuItem tmnuShow;
        private System.Windows.Forms.ToolStripMenuItem tmnuSetting;
        private System.Windows.Forms.ToolStripMenuItem tmnuExit;
        private System.Windows.Forms.SplitContainer splitContainer4;
        private System.Windows.Forms.ListView lvLogDisk;
        private System.Windows.Forms.Panel panel4;
        private System.Windows.Forms.Button button1;
        private System.Windows.Forms.Label label8;
        /// <summary>
        /// Hidden filter for the disk list; an empty text accepts every System entry.
        /// </summary>
        private System.Windows.Forms.TextBox txtFilterEventIdDisk;
        private System.Windows.Forms.Label label9;
        private System.Windows.Forms.RichTextBox txtMessageDisk;
        private System.Windows.Forms.RichTextBox txtLogNumberLogin;
        private System.Windows.Forms.RichTextBox txtLogNumberDisk;
        private System.Windows.Forms.RichTextBox txtLogNumberSecurity;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;
        private System.Windows.Forms.Panel panel5;
        private System.Windows.Forms.TextBox txtIpAllFIlter;
        private System.Windows.Forms.Button btnFind;
        private System.Windows.Forms.RichTextBox txtLogNumberSystem;
        private System.Windows.Forms.Button btnProcLogSystem;
        private System.Windows.Forms.TextBox txtNumSystem;
        private System.Windows.Forms.Label label10;

        #endregion
    }
}
