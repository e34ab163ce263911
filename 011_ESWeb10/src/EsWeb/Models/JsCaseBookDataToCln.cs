using System.Collections.Generic;

namespace EsWeb.Models
{
    /// 单元格值
    public class CellValue
    {
        /// 工作簿ID
        public int sh;
        /// 行号
        public int r;
        /// 列号
        public int c;
        /// 值：格式化后的值
        public string v;
        /// 图片等文件上传后的文件名
        public string src;
        /// 文本：格式化前的原值，当为文件类型时，表示文件原名。
        public string txt;
        /// 文件类型附件的时间戳
        public string tk;
    }

    /// 列表值
    public class TableValue
    {
        /// 工作簿表格序号 
        public int tId;
        /// 表内数据首行，字段名集合
        public string rsFldNames;
        /// 数据行一行的字段总数，包含tId,Id
        public int rsFldCount;
        /// 数据，行数=数据行数/rsFldCount，列数=rsFldCount，数组索引号非【Y,X】，而是从0开始。
        public object[,] arrVals;
    }

    /// 插行数据
    public class InsertRowInfo
    {
        /// 行列标志，0=列, 1=行
        public int rcFlag;
        /// 工作簿ID
        public int sheetId;
        /// 起始行或列
        public int @base;
        /// 行数或列数
        public int num;
        /// 底边行/右边列保持不动
        public bool baseStick;
        /// 保持换算区域：改为插入区域，=0矫正，=1矫正并新增第1行，=2不矫正；=3矫正第1行；=4不矫正；
        public int baseCopyToInsRng;
        /// 是否批量插入多行 
        public bool isInBatch;
    }
    /// 签名
    public class Sign
    {
        /// 签名字段id
        public int fldId;
        /// 签名状态
        public bool valid;
    }
    /// <summary>
    /// 案卷数据
    /// </summary>
    public class JsCaseBookDataToCln
    {
        /// 锁定的字段清单
        public string lockFlds = "";
        /// 内部使用的字段清单
        public string hideFlds = "";
        /// 单元格内容
        public List<CellValue> cellValues = new List<CellValue>();
        /// 列表内容
        public List<TableValue> tableValues = new List<TableValue>();
        /// 插入行
        public List<InsertRowInfo> insertRows = new List<InsertRowInfo>();
        /// 要回传给Web端的文件
        public List<CellFile> files = new List<CellFile>();
        /// 环可见的签章
        public List<Sign> signs = new List<Sign>();
    }

    /// 附件文件 
    public class CellFile
    {
        /// <summary>
        /// 附件、图片等文件名（没有路径的文件名）
        /// </summary>
        public string src;
        /// <summary>
        /// 编号
        /// </summary>
        public string no;
        /// <summary>
        /// 显示名（主要用于附件）
        /// </summary>
        public string disp;
        /// <summary>
        /// 时间戳：文件上传成功后返回，临时文件使用（主要用于附件）
        /// </summary>
        public string tk;
        /// <summary>
        /// 类型
        /// </summary>
        public string type;
        /// <summary>
        /// 哈希值，用于防止重复传递
        /// </summary>
        public string hash;
    }
}
