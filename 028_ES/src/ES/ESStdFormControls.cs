namespace ES
{
    /// <summary>
    /// 标准库的表单控件的集合
    /// </summary>
    public class ESStdFormControls : BOList<ESStdFormControl>
    {
    }
}
