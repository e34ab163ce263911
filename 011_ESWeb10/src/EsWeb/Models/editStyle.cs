namespace EsWeb.Models
{
    /// <summary>
    /// NewCaseByXl compares a field's s attribute with (int)tree, so these numbers must not shift.
    /// </summary>
    public enum editStyle
    {
        DisplayNone = -5,       //不显示
        VisibitiHidden = -4,    //不能见
        hiddenV = -3,           //隐藏字段，不可见
        cantEdit = -1,          //只读,不可编辑
        textbox = 0,            //一般的文本输入框
        dropdown = 1,           //下拉框
        tree = 2,               //树状下拉框
        list = 3,               //List翻页输入
        dynamic = 4,            //交互式文本域
        k2dBarcodeUseTypeEncode = 5, //二维条码编码
        k2dBarcodeUseTypeDecode = 6, //二维条码解码
        sign = 7,               //签名字段
        infoCollection = 8,     //信息采集字段
        formControl = 9         //表单控件
    }
}
