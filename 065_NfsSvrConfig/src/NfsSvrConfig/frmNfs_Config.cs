/*
 * Edits a set of stored settings in a fixed-size dialog. On load, the form reads each value from
 * SettingsFile into a control; on OK, it validates them, writes them back, saves the file and
 * optionally restarts a Windows service. A simple/advanced radio pair decides which inputs are
 * enabled and validated. In advanced mode, a '|'-separated entries text feeds a grid drop-down,
 * and the grid rows are stored as one joined string. SettingsFile is shared state: LoadSettings
 * must run before the getters are used, and SaveSettings must run after the setters.
 */
using System;
using System.Collections;
using System.ComponentModel;
using System.Drawing;
using System.ServiceProcess;
using System.Windows.Forms;

using Ocx11;
using SettingsStore;
using Lookup = StringTable.Lookup;
namespace NfsSvrConfig
{
	public class frmNfs_Config : Form
	{
		/// <summary>
		/// Entries text last pushed into the grid drop-down. It starts empty, which matches the
		/// case RefreshEntryDropDown skips anyway.
		/// </summary>
		private string lastEntries;

		private IContainer components;

		private GroupBox GroupBoxGeneral;

		internal TextBox TextBoxRetryCount;

		internal Label LabelPort;

		internal TextBox TextBoxHost;

		internal Label LabelHost;

		private GroupBox GroupBoxMode;

		internal TextBox TextBoxServerPort;

		internal Label LabelTimeout;

		internal TextBox TextBoxPath;

		internal Label LabelPath;

		private RadioButton RadioButtonAdvanced;

		private RadioButton RadioButtonSimple;

		private Button ButtonCancel;

		private Button ButtonOk;

		private CheckBox CheckBoxUseSsl;

		private TabControl TabControlAdvanced;

		private TabPage TabPageEntries;

		internal Label LabelHint;

		internal TextBox TextBoxEntries;

		private TabPage TabPageMappings;

		private Button ButtonRemoveRow;

		private Button ButtonAddRow;

		private MyGrid GridMappings;

		private CheckBox CheckBoxMappings;

		public frmNfs_Config()
		{
			this.lastEntries = "";
			this.InitializeComponent();
		}

		/// <summary>
		/// Resources are applied first, then the settings file is read. LoadControls only calls
		/// getters, so it relies on LoadSettings having run.
		/// </summary>
		private void frmNfs_Config_Load(object sender, EventArgs e)
		{
			ResourceControl.LoadFormRes(this, true);
			SettingsFile.LoadSettings();
			this.LoadControls();
		}

		/// <summary>
		/// Control names do not match what they hold: TextBoxHost shows the buffer size,
		/// TextBoxPath the host name, TextBoxEntries the user name and RadioButtonSimple the
		/// logging flag. Setting the radio buttons here fires their CheckedChanged handlers, which
		/// set which inputs are enabled.
		/// </summary>
		private void LoadControls()
		{
			this.TextBoxHost.Text = SettingsFile.GetBufferSize().ToString();
			this.TextBoxRetryCount.Text = SettingsFile.GetRetryCount().ToString();
			this.RadioButtonSimple.Checked = SettingsFile.GetEnableLogging();
			this.RadioButtonAdvanced.Checked = !this.RadioButtonSimple.Checked;
			this.TextBoxPath.Text = SettingsFile.GetHostName();
			this.TextBoxServerPort.Text = SettingsFile.GetPort().ToString();
			this.TextBoxEntries.Text = SettingsFile.GetUserName();
			this.CheckBoxUseSsl.Checked = SettingsFile.GetUseSsl();
			// Overrides the true value set in InitializeComponent, which ran in the constructor
			// before Load.
			this.GridMappings.AutoSort = false;
			this.GridMappings.AddCol(ResourceControl.LoadResString(Lookup.Get(826), Lookup.Get(842)), 100, MyGrid.CESEnum_GridColEditStyle.TexBox, MyGrid.CESEnum_GridColDataType.String, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
			this.GridMappings.AddCol(ResourceControl.LoadResString(Lookup.Get(854), Lookup.Get(870)), 50, MyGrid.CESEnum_GridColEditStyle.TexBox, MyGrid.CESEnum_GridColDataType.Integer, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
			this.GridMappings.AddCol(Lookup.Get(880), 20, MyGrid.CESEnum_GridColEditStyle.UnModify, MyGrid.CESEnum_GridColDataType.String, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
			this.GridMappings.AddCol(ResourceControl.LoadResString(Lookup.Get(886), Lookup.Get(902)), 110, MyGrid.CESEnum_GridColEditStyle.ComboBox, MyGrid.CESEnum_GridColDataType.String, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
			this.GridMappings.AddCol(ResourceControl.LoadResString(Lookup.Get(916), Lookup.Get(932)), 60, MyGrid.CESEnum_GridColEditStyle.TexBox, MyGrid.CESEnum_GridColDataType.Integer, DataGridViewContentAlignment.MiddleCenter, -1, DataGridViewColumnSortMode.Automatic, false, true, false, "", DataGridViewImageCellLayout.Normal);
			// A non-empty stored label means mappings were saved, so the box is checked and the
			// grid filled, one row per '|'-separated piece.
			if (!string.IsNullOrEmpty(SettingsFile.GetLabel()))
			{
				this.CheckBoxMappings.Checked = true;
				string[] mappings = SettingsFile.GetLabel().Split(new char[] { '|' });
				// Checking the box above can already add a default row through
				// CheckBoxMappings_CheckedChanged. RowCount is then set to the number of stored
				// mappings, and SetRow overwrites every row.
				this.GridMappings.RowCount = mappings.Length;
				for (int i = 0; i < mappings.Length; i++)
				{
					string first = "";
					string second = "";
					string third = "";
					string fourth = "";
					this.ParseMapping(mappings[i], ref first, ref second, ref third, ref fourth);
					// The middle value of each row is a fixed value, not read from the stored
					// string.
					this.GridMappings.SetRow(i, new object[] { first, second, Lookup.Get(944), third, fourth });
				}
				this.RefreshEntryDropDown();
				return;
			}
			this.CheckBoxMappings.Checked = false;
		}

		/// <summary>
		/// Expects two halves split by the Lookup.Get(952) separator, each holding a colon. For
		/// a:1&lt;sep&gt;b:2 the outputs are a, 1, b and 2. Text after a second colon in a half is
		/// dropped, and a half without a colon makes the [1] index throw.
		/// </summary>
		private void ParseMapping(string mapping, ref string first, ref string second, ref string third, ref string fourth)
		{
			string[] halves = mapping.Split(new string[] { Lookup.Get(952) }, StringSplitOptions.None);
			string[] firstHalf = halves[0].Split(new char[] { ':' });
			first = firstHalf[0];
			second = firstHalf[1];
			string[] secondHalf = halves[1].Split(new char[] { ':' });
			third = secondHalf[0];
			fourth = secondHalf[1];
		}

		private void RefreshEntryDropDown()
		{
			// Skips the rebuild when the entries text is unchanged since the last build. When the
			// text is empty it also skips, and the old drop-down list stays.
			if (this.lastEntries == this.TextBoxEntries.Text)
			{
				return;
			}
			if (string.IsNullOrEmpty(this.TextBoxEntries.Text))
			{
				return;
			}
			ArrayList arrayList = new ArrayList();
			// Each '|' piece becomes one drop-down item, including the empty pieces that doubled
			// separators produce.
			foreach (string str in this.TextBoxEntries.Text.Split(new char[] { '|' }))
			{
				arrayList.Add(new CboItem(str));
			}
			this.GridMappings.SetDropDown(4, ref arrayList);
			// Recorded only after SetDropDown returns, so if that call throws, the next refresh
			// tries again.
			this.lastEntries = this.TextBoxEntries.Text;
		}

		/// <summary>
		/// Checks run in order and stop at the first failure, which shows a message and moves
		/// focus, or the tab and row, to the failing input. Simple mode checks the host name and
		/// port boxes. Advanced mode checks the entries text and, if mappings are on, every grid
		/// row.
		/// </summary>
		private bool ValidateInput()
		{
			if (!this.CheckInteger(this.TextBoxHost, ResourceControl.LoadResString(Lookup.Get(960), Lookup.Get(976))))
			{
				return false;
			}
			if (!this.CheckInteger(this.TextBoxRetryCount, ResourceControl.LoadResString(Lookup.Get(994), Lookup.Get(1010))))
			{
				return false;
			}
			if (this.RadioButtonSimple.Checked)
			{
				if (!this.CheckNotEmpty(this.TextBoxPath, ResourceControl.LoadResString(Lookup.Get(1036), Lookup.Get(1052))))
				{
					return false;
				}
				if (!this.CheckInteger(this.TextBoxServerPort, ResourceControl.LoadResString(Lookup.Get(1084), Lookup.Get(1100))))
				{
					return false;
				}
			}
			else
			{
				if (!this.CheckNotEmpty(this.TextBoxEntries, ResourceControl.LoadResString(Lookup.Get(1138), Lookup.Get(1154))))
				{
					return false;
				}
				if (this.CheckBoxMappings.Checked)
				{
					// An enabled mapping list must hold at least one row; the mappings tab is
					// shown so the user can add one.
					if (this.GridMappings.RowCount == 0)
					{
						MyMessageBox.EchoMsg(ResourceControl.LoadResString(Lookup.Get(1194), Lookup.Get(1210)), MessageBoxIcon.Asterisk);
						if (this.TabControlAdvanced.SelectedIndex != 1)
						{
							this.TabControlAdvanced.SelectedIndex = 1;
						}
						return false;
					}
					// Per row, columns 1 and 4 must be non-empty and columns 2 and 5 must be
					// integers; the first failing row is selected.
					for (int i = 0; i < this.GridMappings.RowCount; i++)
					{
						if (string.IsNullOrEmpty(this.GridMappings.get_Text(i, 1)))
						{
							MyMessageBox.EchoMsg(ResourceControl.LoadResString(Lookup.Get(1234), Lookup.Get(1250)), MessageBoxIcon.Asterisk);
							if (this.TabControlAdvanced.SelectedIndex != 1)
							{
								this.TabControlAdvanced.SelectedIndex = 1;
							}
							this.GridMappings.SelectedRow(i);
							return false;
						}
						if (string.IsNullOrEmpty(this.GridMappings.get_Text(i, 2)) || !frmNfs_Config.IsInteger(this.GridMappings.get_Text(i, 2)))
						{
							MyMessageBox.EchoMsg(ResourceControl.LoadResString(Lookup.Get(1270), Lookup.Get(1286)), MessageBoxIcon.Asterisk);
							if (this.TabControlAdvanced.SelectedIndex != 1)
							{
								this.TabControlAdvanced.SelectedIndex = 1;
							}
							this.GridMappings.SelectedRow(i);
							return false;
						}
						if (string.IsNullOrEmpty(this.GridMappings.get_Text(i, 4)))
						{
							MyMessageBox.EchoMsg(ResourceControl.LoadResString(Lookup.Get(1304), Lookup.Get(1320)), MessageBoxIcon.Asterisk);
							if (this.TabControlAdvanced.SelectedIndex != 1)
							{
								this.TabControlAdvanced.SelectedIndex = 1;
							}
							this.GridMappings.SelectedRow(i);
							return false;
						}
						if (string.IsNullOrEmpty(this.GridMappings.get_Text(i, 5)) || !frmNfs_Config.IsInteger(this.GridMappings.get_Text(i, 5)))
						{
							MyMessageBox.EchoMsg(ResourceControl.LoadResString(Lookup.Get(1342), Lookup.Get(1358)), MessageBoxIcon.Asterisk);
							if (this.TabControlAdvanced.SelectedIndex != 1)
							{
								this.TabControlAdvanced.SelectedIndex = 1;
							}
							this.GridMappings.SelectedRow(i);
							return false;
						}
					}
				}
			}
			return true;
		}

		/// <summary>
		/// Uses int.TryParse with the default style and current culture. " 42 " and "-7" pass,
		/// while "4.2" and "3000000000", which is beyond Int32, fail.
		/// </summary>
		private static bool IsInteger(string text)
		{
			if (string.IsNullOrEmpty(text))
			{
				return false;
			}
			int num = 0;
			return int.TryParse(text, out num);
		}

		private bool CheckNotEmpty(TextBox textBox, string message)
		{
			if (string.IsNullOrEmpty(textBox.Text))
			{
				MyMessageBox.EchoMsg(message, MessageBoxIcon.Asterisk);
				textBox.Focus();
				return false;
			}
			return true;
		}

		private bool CheckInteger(TextBox textBox, string message)
		{
			if (!frmNfs_Config.IsInteger(textBox.Text))
			{
				MyMessageBox.EchoMsg(message, MessageBoxIcon.Asterisk);
				textBox.Focus();
				return false;
			}
			return true;
		}

		/// <summary>
		/// Settings are saved before the restart question, so Cancel only keeps the dialog open and
		/// the saved values stay written. Yes restarts the service and then closes; No just closes.
		/// </summary>
		private void ButtonOk_Click(object sender, EventArgs e)
		{
			if (!this.ValidateInput())
			{
				return;
			}
			this.SaveControls();
			SettingsFile.SaveSettings();
			DialogResult dialogResult = MessageBox.Show(ResourceControl.LoadResString(Lookup.Get(1378), Lookup.Get(1394)), ResourceControl.LoadResString(Lookup.Get(1474), Lookup.Get(1490)), MessageBoxButtons.YesNoCancel);
			if (dialogResult == DialogResult.Yes)
			{
				this.RestartService();
			}
			else if (dialogResult == DialogResult.Cancel)
			{
				return;
			}
			this.Close();
		}

		private void ButtonCancel_Click(object sender, EventArgs e)
		{
			this.Close();
		}

		private void SaveControls()
		{
			// int.Parse throws on text that is not a number. ValidateInput checks that these boxes
			// hold whole numbers; the port box is checked only in simple mode.
			SettingsFile.SetBufferSize(int.Parse(this.TextBoxHost.Text));
			SettingsFile.SetRetryCount(int.Parse(this.TextBoxRetryCount.Text));
			SettingsFile.SetEnableLogging(this.RadioButtonSimple.Checked);
			SettingsFile.SetHostName(this.TextBoxPath.Text);
			// The port box is validated only in simple mode. In advanced mode, text that does not
			// parse means SetPort is not called at all.
			int port;
			if (int.TryParse(this.TextBoxServerPort.Text, out port))
			{
				SettingsFile.SetPort(port);
			}
			SettingsFile.SetUserName(this.TextBoxEntries.Text);
			SettingsFile.SetUseSsl(this.CheckBoxUseSsl.Checked);
			// GetEnableLogging was just set from RadioButtonSimple, so this means advanced mode
			// with mappings on. Any other case stores an empty label, which LoadControls reads as
			// no mappings.
			if (!SettingsFile.GetEnableLogging() && this.CheckBoxMappings.Checked)
			{
				string value = "";
				string value2 = "";
				for (int i = 0; i < this.GridMappings.RowCount; i++)
				{
					value2 = string.Concat(new string[] {
						this.GridMappings.get_Text(i, 1),
						Lookup.Get(1498),
						this.GridMappings.get_Text(i, 2),
						Lookup.Get(1504),
						this.GridMappings.get_Text(i, 4),
						Lookup.Get(1512),
						this.GridMappings.get_Text(i, 5)
					});
					// The separator goes only between rows: rows A and B give A<sep>B, with none
					// before A.
					if (!string.IsNullOrEmpty(value))
					{
						value += Lookup.Get(1518);
					}
					value += value2;
				}
				SettingsFile.SetLabel(value);
				return;
			}
			SettingsFile.SetLabel("");
		}

		/// <summary>
		/// Stops the service first when it is running or start-pending, waiting up to 30 seconds
		/// for Stopped, then starts it and waits up to 30 seconds for Running. Any exception,
		/// including a timeout from WaitForStatus, is shown as its message and the dialog flow
		/// continues.
		/// </summary>
		private void RestartService()
		{
			try
			{
				ServiceController serviceController = new ServiceController(Lookup.Get(1524));
				TimeSpan timeout = TimeSpan.FromMilliseconds(30000.0);
				if (serviceController.Status.Equals(ServiceControllerStatus.Running) || serviceController.Status.Equals(ServiceControllerStatus.StartPending))
				{
					serviceController.Stop();
					serviceController.WaitForStatus(ServiceControllerStatus.Stopped, timeout);
				}
				serviceController.Start();
				serviceController.WaitForStatus(ServiceControllerStatus.Running, timeout);
				MessageBox.Show(ResourceControl.LoadResString(Lookup.Get(1556), Lookup.Get(1572)), ResourceControl.LoadResString(Lookup.Get(1588), Lookup.Get(1604)));
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message);
			}
		}

		/// <summary>
		/// Both radio handlers act only for the button that became checked, because unchecking the
		/// other button also raises CheckedChanged.
		/// </summary>
		private void RadioButtonSimple_CheckedChanged(object sender, EventArgs e)
		{
			if (this.RadioButtonSimple.Checked)
			{
				this.TextBoxPath.Enabled = true;
				this.TextBoxServerPort.Enabled = true;
				this.TabControlAdvanced.Enabled = false;
			}
		}

		private void RadioButtonAdvanced_CheckedChanged(object sender, EventArgs e)
		{
			if (this.RadioButtonAdvanced.Checked)
			{
				this.TextBoxPath.Enabled = false;
				this.TextBoxServerPort.Enabled = false;
				this.TabControlAdvanced.Enabled = true;
			}
		}

		private void ButtonAddRow_Click(object sender, EventArgs e)
		{
			this.AddRow();
		}

		private void ButtonRemoveRow_Click(object sender, EventArgs e)
		{
			// Does nothing on an empty grid, where there is no current row to remove.
			if (this.GridMappings.RowCount <= 0)
			{
				return;
			}
			this.GridMappings.Rows.RemoveAt(this.GridMappings.CurrentRowIndex);
		}

		private void CheckBoxMappings_CheckedChanged(object sender, EventArgs e)
		{
			// Checking the box on an empty grid adds one default row, so there is a row to edit.
			if (this.CheckBoxMappings.Checked && this.GridMappings.RowCount <= 0)
			{
				this.AddRow();
			}
			if (this.CheckBoxMappings.Checked)
			{
				this.ButtonAddRow.Enabled = true;
				this.ButtonRemoveRow.Enabled = true;
				return;
			}
			this.ButtonAddRow.Enabled = false;
			this.ButtonRemoveRow.Enabled = false;
		}

		/// <summary>
		/// Index 1 is the mappings tab. Refreshing when it is selected picks up edits made to the
		/// entries text.
		/// </summary>
		private void TabControlAdvanced_SelectedIndexChanged(object sender, EventArgs e)
		{
			if (this.TabControlAdvanced.SelectedIndex != 1)
			{
				return;
			}
			this.RefreshEntryDropDown();
		}

		/// <summary>
		/// Grows the grid by one row and fills default values into columns 2, 3 and 5 of the new
		/// last row, leaving columns 1 and 4 for the user.
		/// </summary>
		private void AddRow()
		{
			MyGrid mySvrGrid = this.GridMappings;
			mySvrGrid.RowCount = mySvrGrid.RowCount + 1;
			this.GridMappings.set_Text(this.GridMappings.RowCount - 1, 2, Lookup.Get(1612));
			this.GridMappings.set_Text(this.GridMappings.RowCount - 1, 3, Lookup.Get(1624));
			this.GridMappings.set_Text(this.GridMappings.RowCount - 1, 5, Lookup.Get(1632));
		}

		protected override void Dispose(bool disposing)
		{
			if (disposing && this.components != null)
			{
				this.components.Dispose();
			}
			base.Dispose(disposing);
		}

		/// <summary>
		/// Builds the layout and wires every event handler, so the handlers already fire when
		/// LoadControls sets control values. CancelButton makes Esc act like the Cancel button.
		/// </summary>
		private void InitializeComponent()
		{
			DataGridViewCellStyle dataGridViewCellStyle = new DataGridViewCellStyle();
			DataGridViewCellStyle dataGridViewCellStyle2 = new DataGridViewCellStyle();
			DataGridViewCellStyle dataGridViewCellStyle3 = new DataGridViewCellStyle();
			DataGridViewCellStyle dataGridViewCellStyle4 = new DataGridViewCellStyle();
			ComponentResourceManager componentResourceManager = new ComponentResourceManager(typeof(frmNfs_Config));
			this.GroupBoxGeneral = new GroupBox();
			this.TextBoxRetryCount = new TextBox();
			this.LabelPort = new Label();
			this.TextBoxHost = new TextBox();
			this.LabelHost = new Label();
			this.GroupBoxMode = new GroupBox();
			this.TabControlAdvanced = new TabControl();
			this.TabPageEntries = new TabPage();
			this.LabelHint = new Label();
			this.TextBoxEntries = new TextBox();
			this.TabPageMappings = new TabPage();
			this.ButtonRemoveRow = new Button();
			this.ButtonAddRow = new Button();
			this.GridMappings = new MyGrid();
			this.CheckBoxMappings = new CheckBox();
			this.TextBoxServerPort = new TextBox();
			this.LabelTimeout = new Label();
			this.TextBoxPath = new TextBox();
			this.LabelPath = new Label();
			this.RadioButtonAdvanced = new RadioButton();
			this.RadioButtonSimple = new RadioButton();
			this.ButtonCancel = new Button();
			this.ButtonOk = new Button();
			this.CheckBoxUseSsl = new CheckBox();
			this.GroupBoxGeneral.SuspendLayout();
			this.GroupBoxMode.SuspendLayout();
			this.TabControlAdvanced.SuspendLayout();
			this.TabPageEntries.SuspendLayout();
			this.TabPageMappings.SuspendLayout();
			((ISupportInitialize)this.GridMappings).BeginInit();
			base.SuspendLayout();
			this.GroupBoxGeneral.Controls.Add(this.TextBoxRetryCount);
			this.GroupBoxGeneral.Controls.Add(this.LabelPort);
			this.GroupBoxGeneral.Controls.Add(this.TextBoxHost);
			this.GroupBoxGeneral.Controls.Add(this.LabelHost);
			this.GroupBoxGeneral.Location = new Point(14, 12);
			this.GroupBoxGeneral.Name = Lookup.Get(1644);
			this.GroupBoxGeneral.Size = new Size(434, 104);
			this.GroupBoxGeneral.TabIndex = 1;
			this.GroupBoxGeneral.TabStop = false;
			this.GroupBoxGeneral.Tag = Lookup.Get(1666);
			this.GroupBoxGeneral.Text = Lookup.Get(1680);
			this.TextBoxRetryCount.Location = new Point(133, 52);
			this.TextBoxRetryCount.Name = Lookup.Get(1692);
			this.TextBoxRetryCount.Size = new Size(215, 21);
			this.TextBoxRetryCount.TabIndex = 10;
			this.LabelPort.AutoSize = true;
			this.LabelPort.Location = new Point(17, 55);
			this.LabelPort.Name = Lookup.Get(1718);
			this.LabelPort.Size = new Size(95, 12);
			this.LabelPort.TabIndex = 9;
			this.LabelPort.Tag = Lookup.Get(1734);
			this.LabelPort.Text = Lookup.Get(1748);
			this.TextBoxHost.Location = new Point(133, 25);
			this.TextBoxHost.Name = Lookup.Get(1768);
			this.TextBoxHost.Size = new Size(215, 21);
			this.TextBoxHost.TabIndex = 8;
			this.LabelHost.AutoSize = true;
			this.LabelHost.Location = new Point(17, 28);
			this.LabelHost.Name = Lookup.Get(1792);
			this.LabelHost.Size = new Size(47, 12);
			this.LabelHost.TabIndex = 7;
			this.LabelHost.Tag = Lookup.Get(1808);
			this.LabelHost.Text = Lookup.Get(1822);
			this.GroupBoxMode.Controls.Add(this.TabControlAdvanced);
			this.GroupBoxMode.Controls.Add(this.TextBoxServerPort);
			this.GroupBoxMode.Controls.Add(this.LabelTimeout);
			this.GroupBoxMode.Controls.Add(this.TextBoxPath);
			this.GroupBoxMode.Controls.Add(this.LabelPath);
			this.GroupBoxMode.Controls.Add(this.RadioButtonAdvanced);
			this.GroupBoxMode.Controls.Add(this.RadioButtonSimple);
			this.GroupBoxMode.Location = new Point(14, 122);
			this.GroupBoxMode.Name = Lookup.Get(1834);
			this.GroupBoxMode.Size = new Size(434, 331);
			this.GroupBoxMode.TabIndex = 2;
			this.GroupBoxMode.TabStop = false;
			this.GroupBoxMode.Tag = Lookup.Get(1856);
			this.GroupBoxMode.Text = Lookup.Get(1870);
			this.TabControlAdvanced.Controls.Add(this.TabPageEntries);
			this.TabControlAdvanced.Controls.Add(this.TabPageMappings);
			this.TabControlAdvanced.Location = new Point(24, 105);
			this.TabControlAdvanced.Name = Lookup.Get(1898);
			this.TabControlAdvanced.SelectedIndex = 0;
			this.TabControlAdvanced.Size = new Size(404, 208);
			this.TabControlAdvanced.TabIndex = 18;
			this.TabControlAdvanced.SelectedIndexChanged += this.TabControlAdvanced_SelectedIndexChanged;
			this.TabPageEntries.Controls.Add(this.LabelHint);
			this.TabPageEntries.Controls.Add(this.TextBoxEntries);
			this.TabPageEntries.Location = new Point(4, 22);
			this.TabPageEntries.Name = Lookup.Get(1930);
			this.TabPageEntries.Padding = new Padding(3);
			this.TabPageEntries.Size = new Size(396, 182);
			this.TabPageEntries.TabIndex = 0;
			this.TabPageEntries.Tag = Lookup.Get(1950);
			this.TabPageEntries.Text = Lookup.Get(1964);
			this.TabPageEntries.UseVisualStyleBackColor = true;
			this.LabelHint.Location = new Point(8, 10);
			this.LabelHint.Name = Lookup.Get(1980);
			this.LabelHint.Size = new Size(312, 31);
			this.LabelHint.TabIndex = 20;
			this.LabelHint.Tag = Lookup.Get(1996);
			this.LabelHint.Text = Lookup.Get(2010);
			this.TextBoxEntries.Location = new Point(8, 45);
			this.TextBoxEntries.Multiline = true;
			this.TextBoxEntries.Name = Lookup.Get(2122);
			this.TextBoxEntries.Size = new Size(382, 122);
			this.TextBoxEntries.TabIndex = 19;
			this.TabPageMappings.Controls.Add(this.ButtonRemoveRow);
			this.TabPageMappings.Controls.Add(this.ButtonAddRow);
			this.TabPageMappings.Controls.Add(this.GridMappings);
			this.TabPageMappings.Controls.Add(this.CheckBoxMappings);
			this.TabPageMappings.Location = new Point(4, 22);
			this.TabPageMappings.Name = Lookup.Get(2164);
			this.TabPageMappings.Padding = new Padding(3);
			this.TabPageMappings.Size = new Size(396, 182);
			this.TabPageMappings.TabIndex = 1;
			this.TabPageMappings.Tag = Lookup.Get(2184);
			this.TabPageMappings.Text = Lookup.Get(2198);
			this.TabPageMappings.UseVisualStyleBackColor = true;
			this.ButtonRemoveRow.Location = new Point(345, 7);
			this.ButtonRemoveRow.Name = Lookup.Get(2210);
			this.ButtonRemoveRow.Size = new Size(36, 21);
			this.ButtonRemoveRow.TabIndex = 7;
			this.ButtonRemoveRow.Text = Lookup.Get(2232);
			this.ButtonRemoveRow.UseVisualStyleBackColor = true;
			this.ButtonRemoveRow.Click += this.ButtonRemoveRow_Click;
			this.ButtonAddRow.Location = new Point(305, 7);
			this.ButtonAddRow.Name = Lookup.Get(2238);
			this.ButtonAddRow.Size = new Size(36, 21);
			this.ButtonAddRow.TabIndex = 6;
			this.ButtonAddRow.Text = Lookup.Get(2260);
			this.ButtonAddRow.UseVisualStyleBackColor = true;
			this.ButtonAddRow.Click += this.ButtonAddRow_Click;
			this.GridMappings.AllowUserToAddRows = false;
			this.GridMappings.AllowUserToDeleteRows = false;
			dataGridViewCellStyle.BackColor = Color.FromArgb(224, 224, 224);
			this.GridMappings.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle;
			this.GridMappings.AutoSort = true;
			this.GridMappings.BackgroundColor = SystemColors.Window;
			this.GridMappings.BorderStyle = BorderStyle.Fixed3D;
			this.GridMappings.ChkMultiSelect = false;
			this.GridMappings.ClipboardCopyMode = DataGridViewClipboardCopyMode.Disable;
			dataGridViewCellStyle2.Alignment = DataGridViewContentAlignment.MiddleCenter;
			dataGridViewCellStyle2.BackColor = SystemColors.Control;
			dataGridViewCellStyle2.Font = new Font(Lookup.Get(2266), 9f, FontStyle.Regular, GraphicsUnit.Point, 134);
			dataGridViewCellStyle2.ForeColor = SystemColors.WindowText;
			dataGridViewCellStyle2.SelectionBackColor = SystemColors.Highlight;
			dataGridViewCellStyle2.SelectionForeColor = SystemColors.HighlightText;
			this.GridMappings.ColumnHeadersDefaultCellStyle = dataGridViewCellStyle2;
			this.GridMappings.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
			this.GridMappings.EditMode = DataGridViewEditMode.EditOnEnter;
			this.GridMappings.ImageValue = null;
			this.GridMappings.Location = new Point(9, 32);
			this.GridMappings.MultiSelectChecked = false;
			this.GridMappings.Name = Lookup.Get(2274);
			dataGridViewCellStyle3.BackColor = SystemColors.Control;
			dataGridViewCellStyle3.Font = new Font(Lookup.Get(2298), 9f, FontStyle.Regular, GraphicsUnit.Point, 134);
			dataGridViewCellStyle3.ForeColor = SystemColors.WindowText;
			dataGridViewCellStyle3.SelectionBackColor = SystemColors.Highlight;
			dataGridViewCellStyle3.SelectionForeColor = SystemColors.HighlightText;
			this.GridMappings.RowHeadersDefaultCellStyle = dataGridViewCellStyle3;
			this.GridMappings.RowHeadersWidth = 30;
			dataGridViewCellStyle4.BackColor = SystemColors.Window;
			this.GridMappings.RowsDefaultCellStyle = dataGridViewCellStyle4;
			this.GridMappings.RowTemplate.Height = 23;
			this.GridMappings.RowTemplate.Resizable = DataGridViewTriState.False;
			this.GridMappings.SelectionMode = DataGridViewSelectionMode.FullRowSelect;
			this.GridMappings.Size = new Size(381, 144);
			this.GridMappings.TabIndex = 5;
			this.GridMappings.Value = null;
			this.GridMappings.ValueIsIcon = false;
			this.CheckBoxMappings.AutoSize = true;
			this.CheckBoxMappings.Location = new Point(8, 10);
			this.CheckBoxMappings.Name = Lookup.Get(2306);
			this.CheckBoxMappings.Size = new Size(108, 16);
			this.CheckBoxMappings.TabIndex = 4;
			this.CheckBoxMappings.Text = Lookup.Get(2336);
			this.CheckBoxMappings.UseVisualStyleBackColor = true;
			this.CheckBoxMappings.CheckedChanged += this.CheckBoxMappings_CheckedChanged;
			this.TextBoxServerPort.Location = new Point(309, 43);
			this.TextBoxServerPort.Name = Lookup.Get(2356);
			this.TextBoxServerPort.Size = new Size(41, 21);
			this.TextBoxServerPort.TabIndex = 14;
			this.LabelTimeout.AutoSize = true;
			this.LabelTimeout.Location = new Point(259, 46);
			this.LabelTimeout.Name = Lookup.Get(2400);
			this.LabelTimeout.Size = new Size(47, 12);
			this.LabelTimeout.TabIndex = 13;
			this.LabelTimeout.Tag = Lookup.Get(2416);
			this.LabelTimeout.Text = Lookup.Get(2430);
			this.TextBoxPath.Location = new Point(101, 43);
			this.TextBoxPath.Name = Lookup.Get(2442);
			this.TextBoxPath.Size = new Size(152, 21);
			this.TextBoxPath.TabIndex = 12;
			this.LabelPath.AutoSize = true;
			this.LabelPath.Location = new Point(37, 46);
			this.LabelPath.Name = Lookup.Get(2482);
			this.LabelPath.Size = new Size(47, 12);
			this.LabelPath.TabIndex = 11;
			this.LabelPath.Tag = Lookup.Get(2498);
			this.LabelPath.Text = Lookup.Get(2512);
			this.RadioButtonAdvanced.AutoSize = true;
			this.RadioButtonAdvanced.Location = new Point(19, 83);
			this.RadioButtonAdvanced.Name = Lookup.Get(2524);
			this.RadioButtonAdvanced.Size = new Size(125, 16);
			this.RadioButtonAdvanced.TabIndex = 1;
			this.RadioButtonAdvanced.Tag = Lookup.Get(2560);
			this.RadioButtonAdvanced.Text = Lookup.Get(2574);
			this.RadioButtonAdvanced.UseVisualStyleBackColor = true;
			this.RadioButtonAdvanced.CheckedChanged += this.RadioButtonAdvanced_CheckedChanged;
			this.RadioButtonSimple.AutoSize = true;
			this.RadioButtonSimple.Location = new Point(18, 21);
			this.RadioButtonSimple.Name = Lookup.Get(2602);
			this.RadioButtonSimple.Size = new Size(125, 16);
			this.RadioButtonSimple.TabIndex = 0;
			this.RadioButtonSimple.Tag = Lookup.Get(2638);
			this.RadioButtonSimple.Text = Lookup.Get(2652);
			this.RadioButtonSimple.UseVisualStyleBackColor = true;
			this.RadioButtonSimple.CheckedChanged += this.RadioButtonSimple_CheckedChanged;
			this.ButtonCancel.DialogResult = DialogResult.Cancel;
			this.ButtonCancel.Location = new Point(364, 478);
			this.ButtonCancel.Name = Lookup.Get(2680);
			this.ButtonCancel.Size = new Size(84, 23);
			this.ButtonCancel.TabIndex = 11;
			this.ButtonCancel.Tag = Lookup.Get(2702);
			this.ButtonCancel.Text = Lookup.Get(2716);
			this.ButtonCancel.UseVisualStyleBackColor = true;
			this.ButtonCancel.Click += this.ButtonCancel_Click;
			this.ButtonOk.Location = new Point(274, 478);
			this.ButtonOk.Name = Lookup.Get(2732);
			this.ButtonOk.Size = new Size(84, 23);
			this.ButtonOk.TabIndex = 10;
			this.ButtonOk.Tag = Lookup.Get(2750);
			this.ButtonOk.Text = Lookup.Get(2764);
			this.ButtonOk.UseVisualStyleBackColor = true;
			this.ButtonOk.Click += this.ButtonOk_Click;
			this.CheckBoxUseSsl.AutoSize = true;
			this.CheckBoxUseSsl.Location = new Point(14, 459);
			this.CheckBoxUseSsl.Name = Lookup.Get(2780);
			this.CheckBoxUseSsl.Size = new Size(246, 16);
			this.CheckBoxUseSsl.TabIndex = 12;
			this.CheckBoxUseSsl.Tag = Lookup.Get(2838);
			this.CheckBoxUseSsl.Text = Lookup.Get(2852);
			this.CheckBoxUseSsl.UseVisualStyleBackColor = true;
			base.AutoScaleDimensions = new SizeF(6f, 12f);
			base.AutoScaleMode = AutoScaleMode.Font;
			base.CancelButton = this.ButtonCancel;
			base.ClientSize = new Size(460, 532);
			base.Controls.Add(this.CheckBoxUseSsl);
			base.Controls.Add(this.ButtonCancel);
			base.Controls.Add(this.ButtonOk);
			base.Controls.Add(this.GroupBoxMode);
			base.Controls.Add(this.GroupBoxGeneral);
			base.FormBorderStyle = FormBorderStyle.FixedSingle;
			base.Icon = (Icon)componentResourceManager.GetObject(Lookup.Get(2902));
			base.MaximizeBox = false;
			base.Name = Lookup.Get(2926);
			base.StartPosition = FormStartPosition.CenterScreen;
			base.Tag = Lookup.Get(2956);
			this.Text = Lookup.Get(2970);
			base.Load += this.frmNfs_Config_Load;
			this.GroupBoxGeneral.ResumeLayout(false);
			this.GroupBoxGeneral.PerformLayout();
			this.GroupBoxMode.ResumeLayout(false);
			this.GroupBoxMode.PerformLayout();
			this.TabControlAdvanced.ResumeLayout(false);
			this.TabPageEntries.ResumeLayout(false);
			this.TabPageEntries.PerformLayout();
			this.TabPageMappings.ResumeLayout(false);
			this.TabPageMappings.PerformLayout();
			((ISupportInitialize)this.GridMappings).EndInit();
			base.ResumeLayout(false);
			base.PerformLayout();
		}
	}
}
