namespace EsWeb.Utility.ESWebCore
{
    /// <summary>
    /// The numbering differs from editStyle, e.g. tree is 4 here but 2 there. The values -2, 1, 2,
    /// 7 and 8 have no member.
    /// </summary>
    public enum CESxlEnum_ctlType
    {
        eXlHidden = -3 ,   //隐藏字段
        eXlReadOnly = -1,  //只读
        eXlGeneral =0,     //文本框或数值文本框 一般 字符或数字输入域
        eXlDropDown = 3,   //字符型、数值型行列确定的下拉框
        eXlTree  = 4,      //树状下拉菜单选择域
        eXlListSel = 5,    //List分节分段显示域
        eXlDynamic = 6,     //交互式文本域（带文本提示的编辑框，根据输入内容不同，查询不同数据库表，提示不同数据）
        eXlInfoCollection = 9,    //信息采集
        eXlPic                  = 10,    // 图片
        eXlLink = 11,           //链接
        eXlDate = 12            ,//日期输入域
        eXlSignature = 13      ,     // 签名输入域
        eXlOCR = 14       ,   //OCR图像识别
    }
}
