/*
 * Groups four public strings, Content, FuncType, Syntax and Remark, in one value type.
 */
namespace ESBasic.Formula
{
    public struct tyFuncDef
    {
        public string Content;
        public string FuncType;
        public string Syntax;
        public string Remark;
    }
}
