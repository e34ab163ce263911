/*
 * Runs environment checks for Excel, Wps and the runtime environment, shows each result as a grid
 * row, and repairs failed items one at a time or all at once. Results live in m_oRes keyed by
 * category, and the grid is a view of it, filtered by the selected tile. Hidden grid columns hold
 * category, sub-item and pass state as integers, and the repair handlers read them back. Detection
 * creates the checker objects whose instances later do the repairs, so a repair needs an earlier
 * detection. All work runs on the UI thread; Application.DoEvents keeps the form repainting, and
 * with "1" as the first argument the form detects, repairs and closes from its Load handler.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Forms;

// 服务器检测工具
public partial class MainForm : Form
{
    #region 属性

    /// <summary>
    /// Results per category, in detection order. FilterGridData rebuilds the grid from it and
    /// Repair writes repaired state back into its entries; ClearData replaces it before each
    /// detection.
    /// </summary>
    private Dictionary<DetectObject_Main, List<DetectResult>> m_oRes = new Dictionary<DetectObject_Main, List<DetectResult>>(); // 检测结果
    // 当前选中的检测项目
    private DetectObject_Main m_iCurrObj = DetectObject_Main.none;
    /// <summary>
    /// Drives the visibility of lkRepairAll. AddOneData sets it for any failure, even one outside
    /// the filter, while FilterGridData and ChangeControlState_RepairAll(true) recompute it from
    /// the rows on screen only.
    /// </summary>
    private bool m_bDetectFail = false; //检测结果中是否有失败的

    /// <summary>
    /// Each detection run replaces these with new instances, and the repair and re-register paths
    /// call whatever instance the latest run left here.
    /// </summary>
    private ESExcel m_oESExcel;//工作簿相关
    private ESWps m_oESWps;//wps
    private ESRunEnviron m_oESRunEnviron;//运行环境

    //是否安装Excel
    private bool m_bHasExcel = false;
    //是否安装Wps
    private bool m_bHasWps = false;

    #endregion

    #region 主窗体事件

    private bool m_bAutoRepair = false; //是否在后台修复(当检测结果页面没有打开时，设置文件路径等操作需要后台修复)
    
    public MainForm(string[] param)
    {
        // Only the exact string "1" as the first argument turns this on; a null or empty array
        // leaves it false.
        m_bAutoRepair = (param != null && param.Length > 0 && param[0] == "1");
        InitializeComponent();
    }

    //窗体加载事件。
    private void MainForm_Load(object sender, EventArgs e)
    {
        string error = "";
        // Both checks share one error string, so the second call can overwrite what the first
        // wrote; it is not read afterwards.
        m_bHasExcel = Pubfunc.CheckExcelExist_(ref error);
        m_bHasWps = Pubfunc.CheckEtExist_(ref error);

        // In background mode the form closes from its own Load handler, so resource loading,
        // system info and tile setup below never run.
        if (m_bAutoRepair)
        {
            InitGrd();  //后台修复时也需要表格列，否则无法写入检测结果
            AutoRepair();
            Close();
            return;
        }

        ResourceExternal.LoadResStrings_Form(this);

        InitGrd();  //初始化表格

        ShowSysInfo(); //显示系统信息

        //设置控件可见性
        pnlESExcel.Visible = m_bHasExcel;
        // A missing host loses its tile, while the runtime tile always stays, just as Detect
        // always runs Detect_ESRunEnviron.
        pnlESWps.Visible = m_bHasWps;

        // Runs after the host flags are set because the bar's maximum depends on them.
        InitProgress(); //初始化进度条

        
    }

    //运行时背景修复
    private void AutoRepair()
    {
        // Any exception ends the run silently. Detect_ESExcel rethrows, so an Excel error also
        // skips the Wps and runtime checks and every repair.
        try
        {
            //进行检测
            if (m_bHasExcel)
            {
                Detect_ESExcel();
            }

            if (m_bHasWps)
            {
                Detect_ESWps();
            }

            Detect_ESRunEnviron();

            //修复
            if (m_bDetectFail)
            {
                // Walks every category, since m_iCurrObj is none here, and repairs each stored
                // result whose State is false.
                foreach (var item in m_oRes.Keys)
                {
                    var ds = m_oRes[item];
                    for (int i = 0; i < ds.Count; i++)
                    {
                        var de = ds[i];
                        if (de.State)
                        {
                            continue;
                        }

                        de= _Repair(item, de.SubObj);
                    }
                }
            }
        }
        catch
        {
        }
    }

    //显示系统信息。
    private void ShowSysInfo()
    {
        string sysinfo = ""; //系统信息

        string path = Pubfunc.GetAppPath_(); //安装位置
        string v = Pubfunc.GetESVersion(); //ES版本号

        string _s1 = ResourceExternal.LoadResString(70610, "安装目录：@");
        string _s0 = ResourceExternal.ErrMsg2(_s1, path);
        // The install path and version are joined by one space into the single status label under
        // the grid.
        sysinfo = _s0 + " " + ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70611, "版本号：@"), v);
        lblESInfo.Text = sysinfo;
    }

    #endregion

    #region 进度条相鼓事件

    //初始化进度条
    private void InitProgress(int max = 0)
    {
        // Zero means a full detection run. Detect_ESExcel and Detect_ESWps each advance the bar
        // five times, so five steps come off for each host that is not installed. A nonzero max,
        // such as the repair count from lkRepairAll, is used as given.
        if (max == 0)
        {
            max = DetectObject.MaxSubObj;
            if (!m_bHasExcel)
            {
                max -= 5;
            }
            if (!m_bHasWps)
            {
                max -= 5;
            }
        }
        prg.Value = 0;
        prg.Maximum = max;
        prg.Step = 1;
    }
    
    //根据进度条的状况，刷新进度条。
    private void RefreshProgress()
    {
        // Clamps instead of overshooting: with Maximum 3 and Value 3, a fourth call keeps Value at
        // 3, whereas setting Value above Maximum would throw ArgumentOutOfRangeException.
        if ((prg.Value + prg.Step) > prg.Maximum)
        {
            //如果当前值已经大于或最大值，那么直接等于最大值就行了。
            prg.Value = prg.Maximum;
        }
        else
        {
            prg.Value += prg.Step;
        }
        // Detection runs on the UI thread, so without this message pump the bar would not repaint
        // until the whole run ended.
        Application.DoEvents(); //手动调用一次，强制刷新进度条

    }
    #endregion

    #region 表格事件(包括功能函数)

    //初始化表格
    private void InitGrd()
    {
        //清空表格数据
        ClearCols();

        //添加表格列（定义表格列名与格式定义，顺序与CESEnum_gh枚举一致）
        
        AddCol(ResourceExternal.LoadResString(70608, "检测项目"), 162,"general");
        AddCol(ResourceExternal.LoadResString(70609, "检测结果"), 508,"general");
        // The link column has an empty header. FilterGridData and AddOneData set its per-row text
        // to the repair text, the re-register text or blank.
        AddCol("", 80,"link");
        // These width-0 columns are hidden stores for the category, the sub-item and a 1/0 pass
        // state. Handlers read them with GetText and int.Parse.
        AddCol("DetectObject", 0,"general");
        AddCol("SubObj", 0,"general");
        AddCol("State", 0,"general");

    }

    //清空列。
    private void ClearCols()
    {
        // The grid is used unbound: rows are created by raising RowCount and filled through SetRow
        // or SetValue.
        grd.DataSource = null;
        if (grd.ColumnCount > 0)
        {
            grd.Columns.Clear(); 
        }
    }

    //添加列。width为0的列不显示叫，主要用于存储一些其他信息
    private void AddCol(string header, int width, string style)
    {
        DataGridViewColumn col=null;
        if (style == "general")
        {
            col = new DataGridViewTextBoxColumn();
         
        }
        else if (style == "link")
        {
            col = new DataGridViewLinkColumn();
        }
        col.ReadOnly = true;
        col.HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter;
        col.HeaderText = header;
        col.Name = header;
        // Widths under MinimumWidth are raised to it, as .NET does (Mono throws instead).
        col.Width = Math.Max(width, col.MinimumWidth);
        // A width of 0 hides the column, and the lines below also turn off sorting and resizing
        // for it.
        col.Visible = (width != 0);
        col.SortMode = col.Visible ? DataGridViewColumnSortMode.Automatic : DataGridViewColumnSortMode.NotSortable;
        if (width == 0)
        {
            col.Resizable = DataGridViewTriState.False;
        }
        // GetText calls ToString on whatever object a cell holds, so the ints put in the hidden
        // columns come back as text.
        col.ValueType = Type.GetType("System.String");
        grd.Columns.Add(col);
    }

    //设置表格一行的值。
    private void SetRow(int rowIndex, params object[] paras)
    {
        // Out-of-range rows, and more values than columns, are ignored without error. A shorter
        // list fills only the leading cells.
        if (rowIndex < 0)
        {
            return;
        }
        if (rowIndex > grd.RowCount - 1)
        {
            return;
        }
        int cn = paras.Length;
        if (cn > grd.ColumnCount)
        {
            return;
        }
        grd.Rows[rowIndex].SetValues(paras);
    }
    //将某行选中。
    private void SelectedRow(int rowIndex)
    {
        if (rowIndex < 0)
        {
            return;
        }
        if (rowIndex > grd.RowCount - 1)
        {
            return;
        }
        // Keeps the current column so only the row changes. With no current cell the access
        // throws, and the catch leaves the selection as it was.
        try
        {
            //设置选中行
            int col_index = grd.CurrentCell.ColumnIndex;
            grd.ClearSelection();
            grd.CurrentCell = grd.Rows[rowIndex].Cells[col_index];
            grd.Rows[rowIndex].Selected = true;
        }
        catch
        {
            
        }
    }
    //获取表格当前行行序号。
    private int CurrentRowIndex()
    {
        // Returns 0 when there is no current row, so a caller then acts on the first row.
        if (grd.CurrentRow == null)
        {
            return 0;
        }
        return grd.CurrentRow.Index;
    }

    //设置表格某个单元格的值。
    private void SetValue(int row,int col, object v)
    {
        // Out-of-range coordinates make this a silent no-op.
        if (row < 0 || col < 0)
        {
            return;
        }
        if (row > grd.RowCount - 1)
        {
            return;
        }
        if (col > grd.ColumnCount - 1)
        {
            return;
        }
        grd.Rows[row].Cells[col].Value = v;
    }

    //获取表格指定单元格的值。
    private string GetText(int row, int col)
    {
        // Returns an empty string when out of range or when the cell is null. Callers that pass
        // the result to int.Parse depend on the cell being filled.
        string s="";
        if (row < 0 || col < 0)
        {
            return s;
        }
        if (row > grd.RowCount - 1)
        {
            return s;
        }
        if (col > grd.ColumnCount - 1)
        {
            return s;
        }
        if (grd.Rows[row].Cells[col].Value != null)
        {
            s = grd.Rows[row].Cells[col].Value.ToString();
        }
        return s;
    }

    /// <summary>
    /// In declaration order the members are 0 to 5, the same order InitGrd adds columns, so
    /// (int)CESEnum_gh.State is the hidden state column index.
    /// </summary>
    enum CESEnum_gh
    {
        SubObjName,ResultMsg,Repair,DetectObject,SubObj,State 
    }

    //根据树结点的选择情况显示相关的检测结果，必须在检测结果存储字典m_oRes启用的情况下调用本功能。
    private void FilterGridData()
    {
        // Rebuilds from scratch: setting RowCount to 0 drops all rows, then each stored result of
        // the selected category is appended, or of all categories when none is selected.
        grd.RowCount = 0;
        // The flag is recomputed from the rows shown. With the Excel tile selected, Wps failures
        // alone do not make the repair-all link visible.
        m_bDetectFail = false;

        if (m_oRes.Count == 0)
        {
            return;
        }

        foreach (var item in m_oRes.Keys)
        {
            if(m_iCurrObj!=DetectObject_Main.none && item!=m_iCurrObj)
            {
                continue;
            }
            var ls = m_oRes[item];
            foreach (var de in ls)
            {
                grd.RowCount++;
                // A failed item shows the repair link. A passed item shows "re-register" only for
                // the JalbeLiaShim add-in (Excel or Wps), and is blank otherwise. The click handler
                // compares against this same localized text.
                string s =de.State? ((de.SubObj == DetectObject_Sub.JalbeLiaShim || de.SubObj == DetectObject_Sub.JalbeLiaShim_Wps) ? ResourceExternal.LoadResString(70646, "重新注册") : "") : ResourceExternal.LoadResString(70605, "修复");
                SetRow(grd.RowCount - 1, DetectObject.GetSubObjectName(de.SubObj), de.ResultMsgF, s, (int)item, (int)de.SubObj, de.State ? 1 : 0);
                if (!de.State)
                {
                    m_bDetectFail = true;
                }
            }
        }

        // Passing false uses the flag just computed instead of rescanning the grid.
        ChangeControlState_RepairAll(false);
    }

    //向表格增加一个检测结果数据
    private void AddOneData(DetectObject_Main detectObject, DetectResult rs)
    {
        // Every result is stored whatever the filter is, so selecting another tile later can still
        // show it.
        if (!m_oRes.ContainsKey(detectObject))
        {
            m_oRes.Add(detectObject, new List<DetectResult>());
        }
        m_oRes[detectObject].Add(rs);

        // A row appears only when there is no filter or the result belongs to the selected
        // category.
        if (m_iCurrObj == DetectObject_Main.none || detectObject == m_iCurrObj)
        {
            grd.RowCount++;
            string s =rs.State? ((rs.SubObj == DetectObject_Sub.JalbeLiaShim || rs.SubObj == DetectObject_Sub.JalbeLiaShim_Wps) ? ResourceExternal.LoadResString(70646, "重新注册") : "") : ResourceExternal.LoadResString(70605, "修复");
            SetRow(grd.RowCount - 1, DetectObject.GetSubObjectName(rs.SubObj), rs.ResultMsgF, s, (int)detectObject, (int)rs.SubObj, rs.State ? 1 : 0);
        }

        if (!rs.State)
        {
            m_bDetectFail = true;
        }
    }
    #endregion

    #region 检测项事件

    //点击检测按钮，开始检测。
    private void btnDetec_Click(object sender, EventArgs e)
    {
        // ClearData does not reset m_iCurrObj, so a tile selected earlier still filters the new
        // results.
        ClearData(); //检测前首先清空结果数据
        ChangeControlState(true);
        Detect();
        ChangeControlState(false);
    }

    //按顺序实施Excel服务器的各项检测。
    private void Detect()
    {
        try
        {
            // Order Excel, Wps, runtime is also the row order in the unfiltered grid.
            if (m_bHasExcel)
            {
                Detect_ESExcel();
            }

            if (m_bHasWps)
            {
                Detect_ESWps();
            }

            Detect_ESRunEnviron();
            // Reached only if no exception escapes. Only Detect_ESExcel rethrows; the Wps and
            // runtime checks report their own errors and let the run go on.
            MessageBox.Show(ResourceExternal.LoadResString(70614, "检测完成。"));
        }
        catch (Exception ex)
        {
            // An Excel-side exception lands here, and the Wps and runtime checks are skipped.
            MessageBox.Show(ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70615, "检测项目异常：@"), ex.Message));
        }
    }

    //清空数据
    private void ClearData()
    {
        m_oRes = new Dictionary<DetectObject_Main, List<DetectResult>>(); //初始化检测结果集(必须，否则停下的检测项目将得不到清楚的数据)
        m_bDetectFail = false;

        InitProgress();//初始化进度条
        // Clears the visible rows to match the empty result set.
        grd.RowCount = 0; //初始化表格中的数据
    }
    //检测Excel服务器。
    private void Detect_ESExcel()
    {
        try
        {
            // A fresh checker per run; later repairs of Excel rows go through this instance.
            m_oESExcel = new ESExcel();   //创建类的实例。

            // The bar advances before each check. These five steps are the five InitProgress
            // subtracts when Excel is absent.
            RefreshProgress(); //刷新进度条
            //client10shim注册检测
            var d = m_oESExcel.Detect_JalbeLiaShim();
            AddOneData(DetectObject_Main.ESExcel, d);

            RefreshProgress(); //刷新进度条
            var d1 = m_oESExcel.Detect_TrustedLocations();
            AddOneData(DetectObject_Main.ESExcel, d1);


            RefreshProgress(); //刷新进度条
            var d2 = m_oESExcel.Detect_SecurityDisableAllAddins();
            AddOneData(DetectObject_Main.ESExcel, d2);


            RefreshProgress(); //刷新进度条
            var d3 = m_oESExcel.Detect_RegKey();
            AddOneData(DetectObject_Main.ESExcel, d3);


            RefreshProgress(); //刷新进度条
            var d4 = m_oESExcel.Detect_AccessVBOM();
            AddOneData(DetectObject_Main.ESExcel, d4);

        }
        catch (Exception ex)
        {
            // Sends the error to the caller: Detect shows it in a message box, and AutoRepair
            // ends.
            throw ex;
        }
    }

    //检测Wps环境
    private void Detect_ESWps()
    {
        try
        {
            // Fresh Wps checker; later Wps repairs and re-registration use this instance.
            m_oESWps = new ESWps();

            //client10shim检测
            RefreshProgress();
            var d = m_oESWps.Detect_JalbeLiaShim();
            AddOneData(DetectObject_Main.ESWps, d);

            //受信任的位置
            RefreshProgress();
            var d1 = m_oESWps.Detect_TrustedLocations();
            AddOneData(DetectObject_Main.ESWps, d1);

            //wps 版本检测
            RefreshProgress();
            var d2 = m_oESWps.Detect_VersionCheck();
            AddOneData(DetectObject_Main.ESWps, d2);

            //wps  运行程序检测
            RefreshProgress();
            var d3 = m_oESWps.Detect_WpsRunMode();
            AddOneData(DetectObject_Main.ESWps, d3);

            //VB工程信任检测
            RefreshProgress();
            var d4 = m_oESWps.Detect_KDEVBProjectTrust();
            AddOneData(DetectObject_Main.ESWps, d4);

        }
        catch (Exception ex)
        {
            // Shows the error and swallows it. Results added before the failure stay, and the
            // remaining Wps checks are skipped.
            MessageBox.Show(ex.Message);
        }
    }
    //运行环境
    private void Detect_ESRunEnviron()
    {
        try
        {
            // Two progress steps follow; InitProgress never subtracts these.
            m_oESRunEnviron = new ESRunEnviron();
            
            //路径检测
            RefreshProgress();
            var d4 = m_oESRunEnviron.Detect_Path();
            AddOneData(DetectObject_Main.ESRunEnviron, d4);
            //区域检测
            RefreshProgress();
            var d = m_oESRunEnviron.Detect_LanguageDateFormat();
            AddOneData(DetectObject_Main.ESRunEnviron, d);

        }
        catch (Exception ex)
        {
            // Shows the error and swallows it, keeping whatever result was already added.
            MessageBox.Show(ex.Message);
        }
    }

    #endregion

    #region 检测项目控件可见性变化
    //开始检测或结束检测时,改变相关控件的可见性
    private void ChangeControlState(bool detecting)
    {
        if (detecting)
        {
            btnDetect.Enabled = false;
            prg.Visible = true;
            // Disabling the panel blocks tile clicks, grid clicks and the radio buttons while work
            // runs.
            pnlBottom.Enabled = false; //底部整体禁用
        }
        else
        {
            btnDetect.Enabled = true;
            prg.Visible = false;
            pnlBottom.Enabled = true; //底部整体启用
        }
        // Passes no argument, so the link follows the current flag without rescanning.
        ChangeControlState_RepairAll(); //一键修复按钮状态
        Application.DoEvents();
    }

    //改变一键修复按钮的状态
    private void ChangeControlState_RepairAll(bool needCompute=false)
    {
        // Rescans the State column of the rows on screen and stops at the first 0.
        if (needCompute)
        {
            m_bDetectFail = false;
            for (int i = 0; i < grd.RowCount; i++)
            {
                if (int.Parse(GetText(i, (int)CESEnum_gh.State)) == 0)
                {
                    m_bDetectFail = true;
                    break;
                }
            }
        }
        lkRepairAll.Visible = m_bDetectFail;
        Application.DoEvents();
    }

    #endregion

    #region 检测选项Picturebox控件的OnMouseHover 和 OnMouseLeave 事件

    //鼠标移入，将鼠标变为手。
    private void picDetectObject_MouseHover(object sender, EventArgs e)
    {
        // Sets the cursor for the whole form while the pointer is over a tile.
        this.Cursor = Cursors.Hand;
    }

    //鼠标移出，将鼠标变为Default。
    private void picDetectObject_MouseLeave(object sender, EventArgs e)
    {
        this.Cursor = Cursors.Default;
    }

    //鼠标点击
    private void picDetectObject_Click(object sender, EventArgs e)
    {
        // Only the three tile pictures are matched; any other sender leaves s as none.
        DetectObject_Main s = DetectObject_Main.none;

        if (sender == picESExcel)
        {
            s = DetectObject_Main.ESExcel;
        }
        else if (sender == picESWps)
        {
          s = DetectObject_Main.ESWps;
        }
        else if(sender==picESRunEnviron)
        {
            s = DetectObject_Main.ESRunEnviron;
        }

        // Clicking the selected tile again clears the filter and shows every row.
        if (m_iCurrObj == s)
        {
            ClearSelectedObj(true);
            return;
        }
        // Removes the old border without a grid refresh, because SetSelectedObj refreshes once
        // itself.
        ClearSelectedObj(false);
        SetSelectedObj(s);
    }

    //点击空白区，表示要查看所有的检测项目，所有要清楚选项
    private void pnlBottom_Click(object sender, EventArgs e)
    {
        // A click on the panel's empty area clears the filter and shows every result.
        ClearSelectedObj(true);
    }

 
  
    //清除所有选项卡选中状态
    private void ClearSelectedObj(bool refreshGrd)
    {
        // With nothing selected this returns without refreshing, even when refreshGrd is true.
        if (m_iCurrObj == DetectObject_Main.none)
        {
            return;
        }
        switch (m_iCurrObj)
        {
            case DetectObject_Main.ESExcel:
                pnlESExcel.BorderStyle = BorderStyle.None;
                break;
            case DetectObject_Main.ESWps:
                pnlESWps.BorderStyle =BorderStyle.None;
                break;
            case DetectObject_Main.ESRunEnviron:
                pnlESRunEnviron.BorderStyle= BorderStyle.None;
                break;
            default:
                break;
        }
        m_iCurrObj = DetectObject_Main.none;

        if (refreshGrd)
        {
            FilterGridData();
        }
    }

    //设置选中的检测项目
    private void SetSelectedObj(DetectObject_Main obj)
    {
        switch (obj)
        {
            case DetectObject_Main.ESExcel:
                pnlESExcel.BorderStyle = BorderStyle.Fixed3D;
                break;
            case DetectObject_Main.ESWps:
                pnlESWps.BorderStyle = BorderStyle.Fixed3D;
                break;
            case DetectObject_Main.ESRunEnviron:
                pnlESRunEnviron.BorderStyle = BorderStyle.Fixed3D;
                break;
            default:
                break;
        }
        // Stored before FilterGridData runs, because that filter reads m_iCurrObj.
        m_iCurrObj = obj;

        //定向显示选中的问题
        FilterGridData();
    }
   
    #endregion

    #region 全部修复
    //点击一键修复链接
    private void lkRepairAll_LinkClicked(object sender, LinkLabelLinkClickedEventArgs e)
    {
        if (grd.RowCount == 0)
        {
            return;
        }

        //计算需要修复的总数
        int tcn = 0;
        bool passed;

        // First pass counts the failing rows on screen to size the bar. For example, 3 failing
        // rows give a bar of 3 steps.
        for (int i = 0; i < grd.RowCount; i++)
        {
            passed = (int.Parse(GetText(i, (int)CESEnum_gh.State)) == 1);
            if (passed)
            {
                continue;
            }
            tcn++;
        }
        if (tcn == 0)
        {
            ChangeControlState_RepairAll(true); //当所有检测项目都通过检测时，单击了一键修复，则说明修复按钮状态错误，需要重新计算
            return;
        }


        //开始修复
        m_bDetectFail = false;
        // tcn is above zero here, so InitProgress uses it directly instead of the detection step
        // count.
        InitProgress(tcn); //初始化修复进度条
        ChangeControlState(true);
        int cn = 0;
        DetectObject_Main obj_main;
        DetectObject_Sub obj_sub;
        // Second pass re-reads State row by row. Repair writes 1 there on success, and each failed
        // row is handled once.
        for (int i = 0; i < grd.RowCount; i++)
        {
            passed = (int.Parse(GetText(i, (int)CESEnum_gh.State)) == 1);
            if (passed)
            {
                continue;
            }
               
            RefreshProgress(); //刷新进度条
            obj_main = (DetectObject_Main)int.Parse(GetText(i, (int)CESEnum_gh.DetectObject));
            obj_sub = (DetectObject_Sub)int.Parse(GetText(i, (int)CESEnum_gh.SubObj));
            // Checker exceptions come back as a result with State false instead of escaping.
            var rs=Repair(obj_main, obj_sub, i);
            if (rs.State)
            {
                cn++;
            }
      
        }

        //重新计算按钮的可见性
        ChangeControlState_RepairAll(true);

        // For example, tcn 3 and cn 2 produce the partial-success message with 3 and 2 filled in.
        if (tcn == cn)
        {
            MessageBox.Show(ResourceExternal.LoadResString(70616, "修复完成。"));
        }
        else
        {
            MessageBox.Show(ResourceExternal.ErrMsg(ResourceExternal.LoadResString(70617, "共尝试修复 @ 项，成功修复 @ 项"), tcn.ToString(), cn.ToString()));
        }

        // The controls are re-enabled only after the message box is closed.
        ChangeControlState(false);
       
    }
    #endregion

    #region 单个修复

    //点击修复列
    private void grd_CellContentClick(object sender, DataGridViewCellEventArgs e)
    {
        int col = e.ColumnIndex;
        //第三列存放修复链接
        if (col == 2)
        {
            ChangeControlState(true);
            // The row comes from the grid's current row, not from the event arguments.
            int i = CurrentRowIndex(); //获取当前行的行号

            // Re-registering a passed JalbeLiaShim only shows the message. It does not change the
            // stored result or the grid.
            if (GetText(i, (int)CESEnum_gh.Repair) == ResourceExternal.LoadResString(70646, "重新注册"))
            {
                DetectResult rs=null;
                // A stored DetectObject of 0 goes to the Excel checker, and any other value to the
                // Wps checker.
                if (int.Parse(GetText(i, (int)CESEnum_gh.DetectObject)) == 0)
                {
                    rs = m_oESExcel.RegistJalbeLiaShim();
                }
                else
                {
                    rs = m_oESWps.RegistJalbeLiaShim();
                }
                // Only shows the message; the stored result and the grid row are not changed.
                MessageBox.Show(rs.ResultMsg);
            }
            else
            {

                //修复
                DetectObject_Main obj_main = (DetectObject_Main)int.Parse(GetText(i, (int)CESEnum_gh.DetectObject));
                DetectObject_Sub obj_sub = (DetectObject_Sub)int.Parse(GetText(i, (int)CESEnum_gh.SubObj));
                var rs=Repair(obj_main, obj_sub, i);
                //重新计算按钮的可见性
                ChangeControlState_RepairAll(true);
                if (rs.State)
                {
                    MessageBox.Show(ResourceExternal.LoadResString(70616, "修复完成。"));
                }
                else
                {
                    MessageBox.Show(rs.ResultMsg);
                }
            }
            ChangeControlState(false);
          
        }
    }

    //纯修复代码
    private DetectResult _Repair(DetectObject_Main detectObject, DetectObject_Sub subObj)
    {
        DetectResult rs = null;
        switch (detectObject)
        {
            case DetectObject_Main.ESExcel:
                // Each branch uses the instance the latest detection created, and these fields are
                // null before any detection.
                rs = m_oESExcel.Repair(subObj);
                break;
            case DetectObject_Main.ESWps:
                rs = m_oESWps.Repair(subObj);
                break;
            case DetectObject_Main.ESRunEnviron:
                rs = m_oESRunEnviron.Repair(subObj);
                break;
            default:
                // An unknown category yields a failed result with fixed, non-localized text.
                rs = new DetectResult(subObj, false, "未知检测项目");
                break;
        }
        return rs;
    }

    //修复某一个检测结果
    private DetectResult Repair(DetectObject_Main detectObject, DetectObject_Sub subObj,int row)
    {
        DetectResult rs = null;
        try
        {
            rs = _Repair(detectObject, subObj);
        }
        catch (Exception ex)
        {
            // A caught exception becomes a failed result with a localized prefix, so callers
            // always receive a result.
            rs = new DetectResult(subObj, false, ResourceExternal.ErrMsg2(ResourceExternal.LoadResString(70618, "修复时发生异常：@"), ex.Message));

        }
        //小心List是值类型还是应用类型。数据改变没有
        var ls = m_oRes[detectObject];
        // Assigning item.State inside foreach compiles only for a reference type, so this updates
        // the object stored in m_oRes. Only the first entry with the same SubObj changes.
        foreach (var item in ls)
        {
            if (item.SubObj == subObj)
            {
                item.State = rs.State;
                item.ResultMsg = rs.ResultMsg;
                break;
            }
        }

        // Writing 1 or 0 here lets later scans and repair-all skip rows that are now repaired.
        SetValue(row, (int)CESEnum_gh.State, rs.State ? 1 : 0);
        // The grid shows ResultMsgF while the stored entry keeps ResultMsg.
        SetValue(row, (int)CESEnum_gh.ResultMsg, rs.ResultMsgF);

        SelectedRow(row);
        if (rs.State)
        {
            // A repaired row loses its link text; a row that is still failing keeps its repair
            // link.
            SetValue(row, (int)CESEnum_gh.Repair, "");
        }
        Application.DoEvents(); //手动调用一次，强制刷新修复和结果信息
        return rs;
    }

    
  


    #endregion
}
