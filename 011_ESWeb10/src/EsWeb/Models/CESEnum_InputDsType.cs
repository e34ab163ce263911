namespace EsWeb.Models
{
    /// <summary>
    /// From 5 on the numbers differ from editStyle, e.g. 7 is gps here but sign there. Map between
    /// the two explicitly.
    /// </summary>
    public enum CESEnum_InputDsType
    {
        hidden = -2,	//隐藏字段，不可见
        locked = -1,	//只读
        general = 0,	//文本框或数值文本框 一般 字符或数字输入域
        dropdown = 1,  //下拉框 可简称下拉框选项域、下拉选择域
        tree = 2,      //树状下拉菜单选择域
        list = 3,      //List分节分段显示域
        dynamic = 4,   //交互式文本域（带文本提示的编辑框，根据输入内容不同，查询不同数据库表，提示不同数据）
        qrEncode = 5,  //二维条码编码输入域
        qrcode = 6,    //二维码识读域
        gps = 7,        //定位域（有gps）
		img = 8, //图片域
		file = 9, //文件域
		location = 10, //定位文本域
		address = 11, //地址文本域
		position = 12, //定位域（无gps）
		signature = 13, //签名输入域
		files = 14, //多文件域，可为多个附件名称
		infoCollection = 15, //字段内信息采集域	(考勤打卡输入域）
        formControl = 16,  //事务操作表单控件域	
    }

    
}
