/*
<Describle>用户对模板的权限</Describle> 
*/

public class cUserTmpAcl
{
    /// <summary>
    /// 导出
    /// </summary>
    bool _export;
    /// <summary>
    /// 列表导出
    /// </summary>
    bool _exportList;
    /// <summary>
    /// 打印
    /// </summary>
    bool _print;
    /// <summary>
    /// 保存
    /// </summary>
    bool _saveLocal;
    /// <summary>
    /// 删除明细
    /// </summary>
    bool _deleteDetail;
    /// <summary>
    /// 靶标管理
    /// </summary>
    bool _relaDoc;
    /// <summary>
    /// 创建
    /// </summary>
    bool _create;
    /// <summary>
    /// 文件锁定
    /// </summary>
    bool _canLock;
    /// <summary>
    /// 取消锁定
    /// </summary>
    bool _canUnLock;
    /// <summary>
    /// 可读
    /// </summary>
    bool _read;
    /// <summary>
    /// 允许系统栏位
    /// </summary>
    bool _allowSysCol;
    /// <summary>
    /// Each property is a plain read/write pass-through to its backing field, with no validation or
    /// side effect, so flags can be set and read in any order; a new instance reports false for all
    /// fifteen flags, because unassigned bool fields default to false.
    /// </summary>
    public bool export
    {
        get
        {
            return this._export;
        }
        set
        {
            this._export = value;
        }
    }
    /// <summary>
    /// Stored separately from export, so setting one flag leaves the other unchanged.
    /// </summary>
    public bool exportList
    {
        get
        {
            return this._exportList;
        }
        set
        {
            this._exportList = value;
        }
    }
    public bool print
    {
        get
        {
            return this._print;
        }
        set
        {
            this._print = value;
        }
    }
    /// <summary>
    /// Like the other setters, this accepts any value at any time; nothing is checked against
    /// another flag.
    /// </summary>
    public bool saveLocal
    {
        get
        {
            return this._saveLocal;
        }
        set
        {
            this._saveLocal = value;
        }
    }
    public bool deleteDetail
    {
        get
        {
            return this._deleteDetail;
        }
        set
        {
            this._deleteDetail = value;
        }
    }
    public bool relaDoc
    {
        get
        {
            return this._relaDoc;
        }
        set
        {
            this._relaDoc = value;
        }
    }
    public bool create
    {
        get
        {
            return this._create;
        }
        set
        {
            this._create = value;
        }
    }
    /// <summary>
    /// Lock and unlock rights are independent fields, so canUnLock can be true while canLock is
    /// false, or the reverse.
    /// </summary>
    public bool canLock
    {
        get
        {
            return this._canLock;
        }
        set
        {
            this._canLock = value;
        }
    }
    public bool canUnLock
    {
        get
        {
            return this._canUnLock;
        }
        set
        {
            this._canUnLock = value;
        }
    }
    /// <summary>
    /// The read flag gates nothing in this class: an instance with read false can still return true
    /// for export, print or create.
    /// </summary>
    public bool read
    {
        get
        {
            return this._read;
        }
        set
        {
            this._read = value;
        }
    }
    public bool allowSysCol
    {
        get
        {
            return this._allowSysCol;
        }
        set
        {
            this._allowSysCol = value;
        }
    }
    /// <summary>
    /// 允许初始化数据
    /// </summary>
    bool _initData = false;
    /// <summary>
    /// 允许初始化图片
    /// </summary>
    bool _initPic = false;
    /// <summary>
    /// 允许执行工作流程
    /// </summary>
    bool _wfProc = false;
    /// <summary>
    /// 允许批量更新
    /// </summary>
    bool _batchUpd = false;
    /// <summary>
    /// These four fields carry an explicit false initializer, which matches the default the earlier
    /// eleven get implicitly, so both groups start out denied.
    /// </summary>
    public bool initData
    {
        get
        {
            return this._initData;
        }
        set
        {
            this._initData = value;
        }
    }
    public bool initPic
    {
        get
        {
            return this._initPic;
        }
        set
        {
            this._initPic = value;
        }
    }

    /// <summary>
    /// Only stores the flag; setting it does not enable initData, initPic or any other permission.
    /// </summary>
    public bool wfProc
    {
        get
        {
            return this._wfProc;
        }
        set
        {
            this._wfProc = value;
        }
    }
    /// <summary>
    /// Setting batchUpd to true leaves every other flag as it was.
    /// </summary>
    public bool batchUpd
    {
        get
        {
            return this._batchUpd;
        }
        set
        {
            this._batchUpd = value;
        }
    }
}
