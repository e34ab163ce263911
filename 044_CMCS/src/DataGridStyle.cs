using ESBasic.ObjectManagement;
using System.Data.SqlClient;
using CodeBehind;
using ESBasic.Db;
using ESBasic.Db.Dbl;
using MyDataGirdControl;
using FormComponent;


/// <summary>
/// One saved grid style per document or report, matched by Name. Colours and font names are kept as
/// strings; alignment and width modes are integer codes.
/// </summary>
public class DataGridStyle : BOItem {
    //
    // 摘要:
    //     唯一标识。
    public int Id { set; get; }

    /// <summary>
    /// Set only from Id when a record is loaded, never by callers outside the assembly. It stays at
    /// zero for a style created in code.
    /// </summary>
    internal int OriginalId { set; get; }

    //
    // 摘要:
    //     设置当前单据或报表的名称.数据库查询条件。
    public string Name { set; get; }

    //
    // 摘要:
    //     表头背景色
    public string TitBackColor { set; get; }

    //
    // 摘要:
    //     表头字体色
    public string TitFontColor { set; get; }

    //
    // 摘要:
    //     表头字体样式
    public string TitFontName { set; get; }

    //
    // 摘要:
    //     表头字体大小
    public int TitFontSize { set; get; }

    //
    // 摘要:
    //     表头是否加粗
    public bool TitBold { set; get; }

    //
    // 摘要:
    //     表头是否斜体
    public bool TitItalic { set; get; }

    //
    // 摘要:
    //     表头是否加线
    public bool TitOverLine { set; get; }

    //
    // 摘要:
    //     表头是否有下划线
    public bool TitUnderLine { set; get; }

    //
    // 摘要:
    //     表头是否有删除线
    public bool TitStrikeout { set; get; }

    //
    // 摘要:
    //     表头位置（0:居左,1:居中,2:居右）
    public int TitClrj { set; get; }

    //
    // 摘要:
    //     表头高度
    public int TitHeight { set; get; }

    //
    // 摘要:
    //     单元格背景色
    public string CInBackColor { set; get; }

    //
    // 摘要:
    //     单元格字体色
    public string CInFontColor { set; get; }

    //
    // 摘要:
    //     单元格字体样式
    public string CInFontName { set; get; }

    //
    // 摘要:
    //     单元格字体大小
    public int CInFontSize { set; get; }

    //
    // 摘要:
    //     单元格是否加粗
    public bool CInBold { set; get; }

    //
    // 摘要:
    //     单元格是否斜体
    public bool CInItalic { set; get; }

    //
    // 摘要:
    //     单元格是否加线
    public bool CInOverline { set; get; }

    //
    // 摘要:
    //     单元格是否有下划线
    public bool CInUnderline { set; get; }

    //
    // 摘要:
    //     单元格是否有删除线
    public bool CInStrikeout { set; get; }

    //
    // 摘要:
    //     单元格左右位置（0:居左,1:居中,2:居右）
    public int CInClrj { set; get; }

    //
    // 摘要:
    //     单元格高度
    public int CInHeight { set; get; }

    //
    // 摘要:
    //     单元格样式
    public int CInStyleFlag { set; get; }

    //
    // 摘要:
    //     单元格列宽(0:用户设置宽度,1:接收信息设置宽度,2:数据列中的最大宽度)
    public int CInWidthFlag { set; get; }

    //
    // 摘要:
    //     一页打印多少行数据
    public int CInRowNum { set; get; }

    //
    // 摘要:
    //     第一换页行规则
    public string CInTurnOne { set; get; }

    //
    // 摘要:
    //     其他换页行规则
    public string CInTurnTwo { set; get; }

    //
    // 摘要:
    //     是否选择
    public string CInSelect { set; get; }

    //
    // 摘要:
    //     对象覆盖设计
    public string CInOver { set; get; }

    /// <summary>
    /// Runs once the record has been read from storage: it copies Id into OriginalId and sets
    /// ExistsInDB, so later saves treat the record as already stored.
    /// </summary>
    internal override void RefreshByDB_() {
        // The order matters only if Id is changed after loading. OriginalId keeps the key the
        // stored row was read under, so it must be copied here, before any caller edits Id.
        this.OriginalId = this.Id;
        this.ExistsInDB = true;
    }
}
