/*
 * Stores AI model settings and Coze bot settings in two tables of the ESSystem database, each as
 * an item class, a list class and a repository built on BOSet. Each repository declares its table
 * and columns in Init_, which its constructor calls. GetBOItem turns a loaded row into an item,
 * and SetBoValues copies an item back into field values. Save and Delete do their work inside a
 * transaction and always end with EndTrans in finally. Save, Delete, GetOne and GetList catch
 * exceptions, record the message with SetErr, and return false or null instead of throwing.
 */
using System;

using CLDBCommon;
using ESBasic;

/// <summary>
/// One row of ES_AiModelParam, with id as its key.
/// </summary>
public class ESAiModelParam : BOItem
{
    private string _id;
    private string _id4Save;
    private string _builtin_id;
    private string _name;
    private string _model_name;
    private string _base_url;
    private string _api_key;
    private string _api_id;
    private bool _is_default;
    public string id
    {
        get { return _id; }
        set
        {
            _id = value;
        }
    }
    /// <summary>
    /// Holds id as it was when GetBOItem loaded the row. SetBoValues passes it beside the current
    /// id, so it must keep the loaded value while id is edited.
    /// </summary>
    internal string _IdBeforeEdit
    {
        get { return _id4Save; }
        set { _id4Save = value; }
    }

    public string builtin_id
    {
        get { return _builtin_id; }
        set
        {
            _builtin_id = value;
        }
    }

    public string name
    {
        get { return _name; }
        set
        {
            _name = value;
        }
    }

    public string model_name
    {
        get { return _model_name; }
        set
        {
            _model_name = value;
        }
    }

    public string base_url
    {
        get { return _base_url; }
        set
        {
            _base_url = value;
        }
    }

    public string api_key
    {
        get { return _api_key; }
        set
        {
            _api_key = value;
        }
    }

    public string api_id
    {
        get { return _api_id; }
        set
        {
            _api_id = value;
        }
    }

    public bool is_default
    {
        get { return _is_default; }
        set
        {
            _is_default = value;
        }
    }
    /// <summary>
    /// Left empty. GetBOItem sets ExistsInDB and the _IdBeforeEdit snapshot itself when it builds
    /// an item.
    /// </summary>
    internal override void RefreshByDB_()
    {
    }
}

public class ESAiModelParams : BOList<ESAiModelParam>
{
}

/// <summary>
/// Reads and writes ES_AiModelParam rows through the BOSet base, using MainTable as the buffer
/// between calls.
/// </summary>
public class ESAiModelParamRepo : BOSet
{
    public ESAiModelParamRepo()
    {
        Init_();
    }

    /// <summary>
    /// Hides the base Connect with new. otherDB and localDbKey are ignored, and the connection
    /// always goes to ESSystem, the database named in SetMainTable. Because this is new rather than
    /// override, a call made through a BOSet reference reaches the base method instead.
    /// </summary>
    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, "ESSystem");
    }

    protected override void Init_()
    {
        SetMainTable("ES_AiModelParam", "", "", "", "", "ESSystem");
        // id is the only column passed true as the last argument. It is also the only column whose
        // old value SetBoValues supplies.
        AddFldInMain("id", ESDataTypes.Text, "", "", 20, true);
        AddFldInMain("builtin_id", ESDataTypes.Text, "", "", 20, false);
        AddFldInMain("name", ESDataTypes.Text, "", "", 100, false);
        AddFldInMain("model_name", ESDataTypes.Text, "", "", 100, false);
        AddFldInMain("base_url", ESDataTypes.Text, "", "", 800, false);
        AddFldInMain("api_key", ESDataTypes.Text, "", "", 200, false);
        AddFldInMain("api_id", ESDataTypes.Text, "", "", 200, false);
        AddFldInMain("is_default", ESDataTypes.Bit, "", "", 0, false);
    }

    /// <summary>
    /// Builds an item from row rowIndex of MainTable. It marks the item as already stored and
    /// snapshots id so that a later Save can update the same row.
    /// </summary>
    private ESAiModelParam GetBOItem(int rowIndex = 0) //从数据表中把一项数据还原成ESCBOItem，后面主要用于GetList()
    {
        ESAiModelParam paramBo = new ESAiModelParam();
        paramBo.ExistsInDB = true;
        paramBo.id = MainTable.GetFldValue<string>("id", rowIndex);
        paramBo._IdBeforeEdit = paramBo.id;
        paramBo.builtin_id = MainTable.GetFldValue<string>("builtin_id", rowIndex);
        paramBo.name = MainTable.GetFldValue<string>("name", rowIndex);
        paramBo.model_name = MainTable.GetFldValue<string>("model_name", rowIndex);
        paramBo.base_url = MainTable.GetFldValue<string>("base_url", rowIndex);
        paramBo.api_key = MainTable.GetFldValue<string>("api_key", rowIndex);
        paramBo.api_id = MainTable.GetFldValue<string>("api_id", rowIndex);
        // The bit column is read as an int. 1 gives true; 0 or any other value gives false.
        paramBo.is_default = MainTable.GetFldValue<int>("is_default", rowIndex) == 1;

        return paramBo;
    }
    /// <summary>
    /// Writes every column into row 0 of MainTable. For id, both the current value and the loaded
    /// value are given.
    /// </summary>
    private void SetBoValues(ESAiModelParam ap2Save)
    {
        this.MainTable.SetFldValue("id", ap2Save.id, ap2Save._IdBeforeEdit, 0);
        this.MainTable.SetFldValue("builtin_id", ap2Save.builtin_id);
        this.MainTable.SetFldValue("name", ap2Save.name);
        this.MainTable.SetFldValue("model_name", ap2Save.model_name);
        this.MainTable.SetFldValue("base_url", ap2Save.base_url);
        this.MainTable.SetFldValue("api_key", ap2Save.api_key);
        this.MainTable.SetFldValue("api_id", ap2Save.api_id);
        // Stored as 1 or 0, the form GetBOItem reads back.
        this.MainTable.SetFldValue("is_default", ap2Save.is_default?1:0);
    }
    /// <summary>
    /// Inserts when x.id is empty and updates otherwise. Returns true only if the write and
    /// CommitTrans both succeed.
    /// </summary>
    public bool Save(ESAiModelParam x)
    {
        bool isInTrans = false;
        try
        {
            this.BeginTrans(ref isInTrans);

            bool isAdd = string.IsNullOrEmpty(x.id);

            // A new item gets its id from DBHelper.GetSysId (one id of the SysIdAiModelParam
            // kind), converted to text. The new id is written into x itself.
            if (isAdd)
            {
                x.id = DBHelper.GetSysId(this.dba, CESEnum_SysId.SysIdAiModelParam, 1).ToString();
            }

            // Clears values and filters left by any earlier call before the fields for this item
            // are set.
            this.ClearValuesAndFilter();

            SetBoValues(x);

            bool reVal = false;
            if (isAdd)
            {
                reVal = this.Add(true, "", true);
            }
            else
            {
                reVal = this.Update(true, "", false, "");
            }

            // Returns without committing. The finally block still calls EndTrans with the flag
            // that BeginTrans set.
            if (!reVal)
            {
                return false;
            }

            return CommitTrans(ref isInTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAiModelParamRepo.Save:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            // Runs on every exit path: success, early return, or exception.
            this.EndTrans(isInTrans);
        }
    }

    /// <summary>
    /// Removes the rows whose id equals the given id, inside a transaction.
    /// </summary>
    public bool Delete(string id)
    {
        bool isInTran = false;
        try
        {
            this.BeginTrans(ref isInTran);

            this.ClearValuesAndFilter();

            this.MainTable.SetFilter("id", id);

            // Calls the base Delete overload, which uses the filter set above, not this method.
            if (!this.Delete(true, true, true))
            {
                return false;
            }

            return this.CommitTrans(ref isInTran);
        }
        catch (Exception e)
        {
            this.SetErr("Error in ESAiModelParamRepo.Delete:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(isInTran);
        }
    }

    /// <summary>
    /// Loads one row by id. A failed MainTable.GetOne throws its ErrInfo, which the catch block
    /// records through SetErr before returning null. On success, row 0 is converted.
    /// </summary>
    public ESAiModelParam GetOne(string id)
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("Id", id);

            bool re = this.MainTable.GetOne("");
            if (!re)
                this.ThrowError(MainTable.ErrInfo);

            return GetBOItem();
        }
        catch (Exception e)
        {
            this.SetErr("Error in ESAiModelParamRepo.GetOne: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Chooses rows by builtin_id. buildIn true keeps rows whose builtin_id is not "", so "m1" is
    /// kept and "" is skipped. buildIn false keeps only rows with builtin_id equal to "".
    /// </summary>
    public ESAiModelParams GetList(bool buildIn = false)
    {
        try
        {
            this.ClearValuesAndFilter();
            ESAiModelParams rids = new ESAiModelParams();
            if (buildIn)
            {
                MainTable.SetFilter("builtin_id", "", "<>");
            }
            else
            {
                MainTable.SetFilter("builtin_id", "", "=");
            }

            // The base GetList fills MainTable. Each loaded row is then converted, so zero rows
            // give an empty list and null means only failure.
            if (!this.GetList(true, false))
            {
                this.SetErr(this.ErrInfo);
                return null;
            }

            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                rids.Add(this.GetBOItem(i));
            }

            return rids;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAiModelParamRepo.GetList: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
}

/// <summary>
/// One row of ES_AiCozeParam, keyed by bot_id. There is no generated id.
/// </summary>
public class ESAiCozeParam : BOItem
{
    private string _name;
    private string _bot_id;
    private string _bot_id4Save;
    private string _pat;

    public string name
    {
        get { return _name; }
        set
        {
            _name = value;
        }
    }

    public string bot_id
    {
        get { return _bot_id; }
        set
        {
            _bot_id = value;
        }
    }
    /// <summary>
    /// Holds bot_id as loaded. SetBoValues passes it beside the current bot_id so that an edited
    /// key can still reach the stored row.
    /// </summary>
    internal string _IdBeforeEdit
    {
        get { return _bot_id4Save; }
        set { _bot_id4Save = value; }
    }

    public string pat
    {
        get { return _pat; }
        set
        {
            _pat = value;
        }
    }
    internal override void RefreshByDB_()
    {
    }
}

public class ESAiCozeParams : BOList<ESAiCozeParam>
{
}

/// <summary>
/// Reads and writes ES_AiCozeParam rows in the same way as ESAiModelParamRepo, but with bot_id as
/// the key.
/// </summary>
public class ESAiCozeParamRepo : BOSet
{
    public ESAiCozeParamRepo()
    {
        Init_();
    }

    public new void Connect(CESTypeConnState st, string otherDB = "", string localDbKey = "")
    {
        base.Connect(st, "ESSystem");
    }

    protected override void Init_()
    {
        // bot_id is the only column passed true as the last argument.
        SetMainTable("ES_AiCozeParam", "", "", "", "", "ESSystem");
        AddFldInMain("name", ESDataTypes.Text, "", "", 50, false);
        AddFldInMain("bot_id", ESDataTypes.Text, "", "", 50, true);
        AddFldInMain("pat", ESDataTypes.Text, "", "", 200, false);
    }

    /// <summary>
    /// Builds an item from row rowIndex, marks it as stored, and snapshots bot_id.
    /// </summary>
    private ESAiCozeParam GetBOItem(int rowIndex = 0) //从数据表中把一项数据还原成ESCBOItem，后面主要用于GetList()
    {
        ESAiCozeParam conf = new ESAiCozeParam();
        conf.ExistsInDB = true;
        conf.name = MainTable.GetFldValue<string>("name", rowIndex);
        conf.bot_id = MainTable.GetFldValue<string>("bot_id", rowIndex);
        conf._IdBeforeEdit = conf.bot_id;
        conf.pat = MainTable.GetFldValue<string>("pat", rowIndex);

        return conf;
    }
    private void SetBoValues(ESAiCozeParam conf2Save)
    {
        this.MainTable.SetFldValue("name", conf2Save.name);
        this.MainTable.SetFldValue("bot_id", conf2Save.bot_id, conf2Save._IdBeforeEdit, 0);
        this.MainTable.SetFldValue("pat", conf2Save.pat);
    }
    /// <summary>
    /// Chooses insert or update by x.ExistsInDB, not by an empty key. Since nothing is generated
    /// here, the caller must set bot_id before adding.
    /// </summary>
    public bool Save(ESAiCozeParam x)
    {
        bool isInTrans = false;
        try
        {
            this.BeginTrans(ref isInTrans);
            this.ClearValuesAndFilter();

            SetBoValues(x);

            bool reVal = false;
            if (!x.ExistsInDB)
            {
                reVal = this.Add(true, "", true);
            }
            else
            {
                reVal = this.Update(true, "", false, "");
            }

            if (!reVal)
            {
                return false;
            }

            return CommitTrans(ref isInTrans);
        }
        catch (Exception e)
        {
            SetErr("Error in ESAiCozeParamRepo.Save:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(isInTrans);
        }
    }

    /// <summary>
    /// Removes the rows whose bot_id matches, inside a transaction. It commits only when the base
    /// Delete succeeds.
    /// </summary>
    public bool Delete(string bot_id)
    {
        bool isInTran = false;
        try
        {
            this.BeginTrans(ref isInTran);

            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("bot_id", bot_id);

            if (!this.Delete(true, true, true))
            {
                return false;
            }

            return this.CommitTrans(ref isInTran);
        }
        catch (Exception e)
        {
            this.SetErr("Error in ESAiCozeParamRepo.Delete:" + e.Message, CESEnum_ErrType.Customed);
            return false;
        }
        finally
        {
            this.EndTrans(isInTran);
        }
    }

    /// <summary>
    /// Loads one row by bot_id. On failure it records the error and returns null.
    /// </summary>
    public ESAiCozeParam GetOne(string bot_id)
    {
        try
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("bot_id", bot_id);

            bool re = this.MainTable.GetOne("");
            if (!re)
                this.ThrowError(MainTable.ErrInfo);

            return GetBOItem();
        }
        catch (Exception e)
        {
            this.SetErr("Error in ESAiCozeParamRepo.GetOne: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }

    /// <summary>
    /// Applies no filter after clearing, so every row in ES_AiCozeParam is returned. The result is
    /// an empty list when there are no rows, and null on failure.
    /// </summary>
    public ESAiCozeParams GetList()
    {
        try
        {
            this.ClearValuesAndFilter();
            ESAiCozeParams rids = new ESAiCozeParams();
            if (!this.GetList(true, false))
            {
                this.SetErr(this.ErrInfo);
                return null;
            }

            for (int i = 0; i < this.MainTable.RecordNum; i++)
            {
                rids.Add(this.GetBOItem(i));
            }

            return rids;
        }
        catch (Exception e)
        {
            SetErr("Error in ESAiCozeParamRepo.GetList: " + e.Message, CESEnum_ErrType.Customed);
            return null;
        }
    }
}
