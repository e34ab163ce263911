using System;

namespace EsWeb.Models
{
    /// <summary>
    /// Negative values hide or lock a field. The numbers match editStyle member for member, and -2
    /// has no member.
    /// </summary>
    public enum CESEnum_ESWebCoreEditStyle
    {        
        DisplayNone = -5,       //不显示 
        VisibitiHidden = -4,    //不能见
        hiddenV = -3,	        //隐藏字段，不可见
        cantEdit = -1,	        //只读,不可编辑
        textbox = 0, // 一般的文本输入框
        dropdown = 1,	//下拉框和UpDown的结合
        tree	= 2,   //树状下拉框
        list = 3,      //List翻页输入
        dynamic = 4,   //交互式文本域（带文本提示的编辑框，根据输入内容不同，查询不同数据库表，提示不同数据）
        k2dBarcodeUseTypeEncode = 5, //条码控件（二维条码字段）编码,格式 "K2DBarcodeUse, Type=Encode"
        k2dBarcodeUseTypeDecode = 6, //条码控件（二维条码字段）解码,格式 "K2DBarcodeUse, Type=Decode"
        sign = 7, //签名字段
        infoCollection = 8, //信息采集字段
        formControl = 9, //表单控件		


    }

    
}
