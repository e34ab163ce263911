/*
 * Models a table for sending. DataTable holds layout numbers, a list of fields and a list of rows;
 * DataRow holds its cells, and DataCell holds one cell. Each level's ToJson calls ToJson on the
 * entries of the level below, so a table becomes a Hashtable with "flds" and "rows" lists, and
 * each row carries a "cells" list. Tables and fields are written with a fixed set of keys, while
 * cells leave out empty or zero properties.
 */
using System.Collections;
using System.Web;

namespace ESWeb10
{
    /// <summary>
    /// Value是个二维数组，矩阵本体：首列为记录的Id，从第2行开始为数据
    /// 矩阵内元素只有值和字符串两类，字符串存储了格式及可链接等附加信息
    /// name 是表格名
    /// </summary>
    public class DataTable : IClassSendToMb
    {

        public int id;  // tableIndex;
        public string title;
        /// <summary>
        /// 样式 CESEnum_TabStyle
        /// </summary>
        public int style;
        public int sh;
        public int maxRn;
        public int countRn;
        public int countCn;
        public string rowIndexSpec;
        public ArrayList flds;
        public ArrayList rows;
        public bool extDownward;
        public bool extRightward;
		public string pp;

        /// <summary>
        /// title starts as "" and both lists start empty. Unless a caller replaces them, ToJson
        /// reads no null list and sends an empty title rather than null.
        /// </summary>
        public DataTable()
        {
            title = "";
            flds = new ArrayList();
            rows = new ArrayList();
        }

        /// <summary>
        /// The foreach casts every element of flds and rows to IClassSendToMb, so an element of
        /// another type raises InvalidCastException. List order is kept: the n-th field or row in
        /// the list is the n-th in the output.
        /// </summary>
        public Hashtable ToJson()
        {
            Hashtable hs = new Hashtable();
            // These header keys are written unconditionally, so unset numbers go out as 0, flags
            // as false and rowIndexSpec as null.
            hs.Add("id", this.id);
            hs.Add("title", this.title);
            hs.Add("style", this.style);
            hs.Add("sh", this.sh);
            hs.Add("maxRn", this.maxRn);
            hs.Add("rowIndexSpec", this.rowIndexSpec);
            hs.Add("extDownward", this.extDownward);
            hs.Add("extRightward", this.extRightward);
            ArrayList flds1 = new ArrayList();
            foreach (IClassSendToMb f in this.flds)
            {
                flds1.Add(f.ToJson());
            }
            hs.Add("flds", flds1);
            ArrayList rows1 = new ArrayList();
            // Rows are converted after fields, and each row's ToJson in turn converts its own
            // cells, so the whole table is built in one call.
            foreach (IClassSendToMb r in this.rows)
            {
                rows1.Add(r.ToJson());
            }
            hs.Add("rows", rows1);
            return hs;
        }

        //表头字段
        public class DataField : IClassSendToMb
        {
            /// <summary>
            /// fldId
            /// </summary>
            public int id;
            public string name;
            /// <summary>
            /// 指示字段展示的标题
            /// </summary>
            public string title;
            
            /// <summary>
            /// 基本数据类型 CESEnum_BaseType
            /// </summary>
            public int baseType;
            /// <summary>
            /// 若baseType 为 datetime 类型，这个属性表示时间格式 8：年月日（默认值） 9：年月 10：年 11：时间 12：随机年月日时
            /// </summary>
            public int timeFmt;
            /// <summary>
            /// 本地类型 CESEnum_LocType
            /// </summary>
            public int locType;
            public int r;
            public int c;
            public int l;
            public int s;
            //非空验证
            public bool notNull;
            //非空提示
            public string notNullPrompt;
            //数据来源
            public int mia;
            /// <summary>
            /// 特殊类型 CESEnum_SpecBaseType
            /// </summary>
            public int specialBaseType;
            /// <summary>
            /// 标识字段是否为隐藏字段
            /// </summary>
            public bool hidden;
            ///打开链接接口参数【暂时用不到】
            public string openLinkParam;
            // 字段优化标识
            public int headMark;
            // 枚举字段类型是否为多选
            public bool multiSelList;
            public int dvt;
            /// <summary>
            /// 忽略格式化字符
            /// </summary>
            public string ignoreChar;
            /// <summary>
            /// 填充头像
            /// </summary>
            public bool fpb;
            /// <summary>
            /// 字段用户录入提示
            /// </summary>
            public string fillPrompt;
            /// <summary>
            /// The strings that ToJson always sends start as "". A field with nothing set therefore
            /// sends empty strings, not null, for name, title, notNullPrompt and openLinkParam.
            /// </summary>
            public DataField()
            {
                name = "";
                title = "";
                notNullPrompt = "";
                openLinkParam = "";
            }
            /// <summary>
            /// Writes the same keys on every call and skips no zero or empty values. For example, a
            /// field with only id 7 set sends id 7, baseType 0, timeFmt 0, notNull false and empty
            /// strings.
            /// </summary>
            public Hashtable ToJson()
            {
                Hashtable hs = new Hashtable();
                hs.Add("id", this.id);
                hs.Add("name", this.name);
                hs.Add("title", this.title);
                hs.Add("baseType", this.baseType);
                hs.Add("timeFmt", this.timeFmt);
                hs.Add("locType", this.locType);
                hs.Add("r", this.r);
                hs.Add("c", this.c);
                hs.Add("l", this.l);
                hs.Add("notNull", this.notNull);
                hs.Add("notNullPrompt", this.notNullPrompt);
                hs.Add("mia", this.mia);
                hs.Add("specialBaseType", this.specialBaseType); 
                hs.Add("openLinkParam", this.openLinkParam);
                hs.Add("headMark", this.headMark);                
                hs.Add("multiSelList",this.multiSelList);
                return hs;
            }
        }
        //字段列表的编号
        public class DataRow : IClassSendToMb
        {
            public string indexText;
            public ArrayList cells;
            /// <summary>
            /// indexText starts as "" and cells starts empty, so a new row serializes as an empty
            /// index text with an empty cells list.
            /// </summary>
            public DataRow()
            {
                indexText = "";
                cells = new ArrayList();
            }

            public Hashtable ToJson()
            {
                Hashtable hs = new Hashtable();
                hs.Add("indexText", this.indexText);
                // The local list named cells shadows the field. this.cells is the list being read,
                // and the local list collects each cell's ToJson result in the same order.
                ArrayList cells = new ArrayList();
                foreach (IClassSendToMb c in this.cells)
                {
                    cells.Add(c.ToJson());
                }
                hs.Add("cells", cells);
                return hs;
            }
            //资料项目列表的签文件
            public class DataCell : IClassSendToMb
            {
                /// <summary>
                /// 记录该单元格的工作簿句柄（引用），以便延迟回盘 .md
                /// </summary>
                public int s;
                /// <summary>
                /// 记录该单元格存储的原始工作簿句柄（引用），及时不更换也可能用到 .nh
                /// </summary>
                public int sOld;
                /// <summary>
                /// 实际值
                /// </summary>
                public string v;
                /// <summary>
                /// 显示格式：
                /// </summary>
                public int format;
                /// <summary>
                /// 容器中的存储唯一字段名 .dn
                /// </summary>
                public string sn;
                /// <summary>
                /// 记录需要上传的本地文件路径及文件名 【暂时用不到】 .ph
                /// </summary>
                public string src;
                /// <summary>
                /// 包含了计算公式的字段在案卷打开或者重新计算后就置1，意指如果该字段参与了案卷保存，其将被回盘数据库并刷新本地数据库 【暂时用不到】
                /// /// CESEnum_AutoFill 
                /// </summary>
                public int auto;
                /// <summary>
                /// 是否允许缺失数据的多选少选
                /// </summary>
                public int mia;
                /// <summary>
                /// 记录需要打开的具备链接语义的路径及文件名【暂时用不到】
                /// 例如： EsWeb/front/ccase/openDoc
                /// </summary>
                public string lnk;
                /// <summary>
                /// 显示值
                /// </summary>
                public string txt;
                /// <summary>
                /// 字段类型，用于前端区分
                /// </summary>
                public string st;
                /// <summary>
                /// 格式会话：格式会话对于生活中的表格应用时十分重要的，如区分单元格本身元素值和格式会话中的修饰值以及行政代码中的冠字元素等
                /// </summary>
                public string xlcss;
                /// <summary>
                /// Only s is always written; every other key is conditional, so a receiver must
                /// treat a missing key as empty or zero.
                /// </summary>
                public Hashtable ToJson()
                {
                    Hashtable hs = new Hashtable();
                    hs.Add("s", s);
                    // Strings are added only when neither null nor empty, and integers only when
                    // greater than 0. For example, s 3, v "12", format 0 and txt "" produce just s
                    // and v.
                    if (!string.IsNullOrEmpty(v))
                        hs.Add("v", v);
                    if (!string.IsNullOrEmpty(sn))
                        hs.Add("sn", sn);
                    if (!string.IsNullOrEmpty(src))
                        hs.Add("src", src);
                    if (auto > 0)
                        hs.Add("auto", auto);
                    if (format > 0)
                        hs.Add("format", format);
                    if (mia > 0)
                        hs.Add("mia", mia);
                    if (!string.IsNullOrEmpty(txt))
                        hs.Add("txt", txt);
                    if (!string.IsNullOrEmpty(st))
                        hs.Add("st", st);
                    if (!string.IsNullOrEmpty(xlcss))
                        hs.Add("xlcss", xlcss);
                    return hs;
                }
            }
        }
    }
}
