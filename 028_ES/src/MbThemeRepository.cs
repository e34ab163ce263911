/*
 * Stores themes as ES_MbTheme rows and maps them to MbTheme objects, keeping the booleans as
 * integers 1 or 0. Save chooses insert or update by ThemeId, and a theme marked Selected first
 * clears Selected on every stored theme. CopyTheme saves a new theme, then copies another theme's
 * styles to it through an MbStyleRepository that joins this repository's transaction. Init_
 * declares the table, an AddAk on Name and a ThemeId link to ES_MbStyle.
 */
using System;
using System.Collections.Generic;
using CLDBCommon;

/// <summary>
/// 注释：数据访问接口实现类
/// 版本：1.0.0.0
/// </summary>
    public class MbTheme
    {
        private int themeId;
        private string name;
        private bool selected;
        /// <summary>
        /// The trailing underscore is needed because readonly is a C# keyword.
        /// </summary>
        private bool readonly_;

        public int ThemeId
        {
            get
            {
                return themeId;
            }

            set
            {
                themeId = value;
            }
        }

        public string Name
        {
            get
            {
                return name;
            }

            set
            {
                name = value;
            }
        }

        public bool Selected
        {
            get
            {
                return selected;
            }

            set
            {
                selected = value;
            }
        }

        public bool Readonly
        {
            get
            {
                return readonly_;
            }

            set
            {
                readonly_ = value;
            }
        }
    }
    public class MbThemeRepository : BOSet
	{
		//构造函数
		protected override void Init_()
		{
			this.MainTable.SetTableName("ES_MbTheme");

            this.MainTable.AddField("ThemeId", ESDataTypes.Int, "", "", 0,true, CESEnum_SysId.SysIdMbThemeId,false);
            this.MainTable.AddField("Name", ESDataTypes.Char, this.GetDisplayName(Enum_DispName.ES_WebApi_WebApiName), "", 0);
            this.MainTable.AddAk("Name");
            this.MainTable.AddField("Selected", ESDataTypes.Int, "", "", 0);
            this.MainTable.AddField("Readonly", ESDataTypes.Int, "", "", 0);
            this.MainTable.AddField("UpdTime", ESDataTypes.DateTime, "", "", 0);

            //联接
            this.AddFk("ES_MbStyle", "ThemeId", "ThemeId",
            Enum_DelAction.cascade, Enum_DelAction.none);
        }

		public MbThemeRepository()
		{
			this.Init_();
		}

		public MbThemeRepository(CESTypeConnState cstype)
			:this()
		{
			this.Connect(cstype,"","");
		}

        /// <summary>
        /// Reads row i of the loaded main table. Only a stored value of exactly 1 becomes true; 0
        /// or any other number becomes false.
        /// </summary>
        private MbTheme fillBO_(int i = 0)
        {
            MbTheme oMbTheme = new MbTheme();
            oMbTheme.ThemeId = this.MainTable.GetFldValue<int>("ThemeId", i);
            oMbTheme.Name = this.MainTable.GetFldValue<string>("Name", i);
            oMbTheme.Selected = this.MainTable.GetFldValue<int>("Selected", i) == 1;
            oMbTheme.Readonly = this.MainTable.GetFldValue<int>("Readonly", i) == 1;

            return oMbTheme;
        }

        private void fillFromBO(MbTheme oMbTheme)
        {
            this.MainTable.SetFldValue("ThemeId", oMbTheme.ThemeId);
            this.MainTable.SetFldValue("Name", oMbTheme.Name);
            this.MainTable.SetFldValue("Selected", oMbTheme.Selected ? 1 : 0);
            this.MainTable.SetFldValue("Readonly", oMbTheme.Readonly ? 1 : 0);
        }

        /// <summary>
        /// The list is empty both when the query fails and when no theme exists, so callers cannot
        /// tell these cases apart from the result.
        /// </summary>
        public List<MbTheme> GetAll()
        {
            List<MbTheme> ret = new List<MbTheme>();

            this.ClearValuesAndFilter();

            if (!this.GetList(true, false, "", false, "", ""))
            {
                return ret;
            }
            for (var i = 0; i < this.MainTable.RecordNum; i++)
            {
                ret.Add(this.fillBO_(i));
            }

            return ret;
        }


        /// <summary>
        /// 注释：复制方案
        /// </summary>
        public Boolean CopyTheme(int fromId, MbTheme x)
        {
            // The style repository joins m_oDba, so the theme and its copied styles share one
            // transaction. A failed style save returns before CommitTrans is reached.
            bool v_isTransLet = false;//标记此方法是否独立的进行了事务处理

            try
            {
                this.BeginTrans(ref v_isTransLet);


                if (!this.Save(x))
                {
                    return false;
                }

                // Reads the id of the row just written, so x and the copied styles carry the saved
                // theme's id even when x started with 0.
                x.ThemeId = this.MainTable.GetFldValue<int>("ThemeId");

                MbStyleRepository rep = new MbStyleRepository(this.st);
                rep.JoinTrans(m_oDba);

                var olds = rep.GetAll(fromId);
                foreach (MbStyle mbs in olds)
                {
                    // Each source style object is saved again after StyleId is reset to 0 and
                    // ThemeId is pointed at the new theme, matching how this class's Save treats
                    // an id of 0.
                    mbs.StyleId = 0;
                    mbs.ThemeId = x.ThemeId;
                    if (!rep.Save(mbs))
                    {
                        // Copies the style repository's error so callers see it on this
                        // repository.
                        this.SetErr(rep.ErrInfo);
                        return false;
                    }
                }



                return this.CommitTrans(ref v_isTransLet);
            }

            catch (Exception ex)
            {
                this.SetErr("Error in MbThemeRepository.CopyTheme: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(v_isTransLet);
            }

        }

        /// <summary>
        /// Returns null when no row matches or the read fails; otherwise it maps the first loaded
        /// row.
        /// </summary>
        public MbTheme GetOne(int themeId)
        {
            this.ClearValuesAndFilter();
            this.MainTable.SetFilter("ThemeId", themeId);

            if (!this.GetOne(false, "", "", true))
            {
                return null;
            }
            MbTheme ret = this.fillBO_();

            return ret;
        }

        public Boolean Delete(int themeId)
        {
            bool v_isTransLet = false;//标记此方法是否独立的进行了事务处理

            try
            {
                this.BeginTrans(ref v_isTransLet);

                this.ClearValuesAndFilter();
                this.MainTable.SetFilter("ThemeId", themeId);

                // Init_ links ES_MbStyle rows to ThemeId with cascade as the first delete action.
                if (!this.Delete(true, true, true))
                {
                    return false;
                }

                return this.CommitTrans(ref v_isTransLet);
            }
            catch (Exception ex)
            {
                this.SetErr("Error in MbThemeRepository.Delete: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(v_isTransLet);
            }
        }

        /// <summary>
        /// 注释：保存方案
        /// </summary>
        public Boolean Save(MbTheme x)
        {
            bool v_isTransLet = false;//标记此方法是否独立的进行了事务处理

            try
            {
                this.BeginTrans(ref v_isTransLet);

                // Clearing Selected everywhere before writing x leaves x as the only selected
                // theme. For example, if theme 1 is selected and theme 2 is saved as selected,
                // theme 1 drops to 0 and theme 2 is written with 1.
                if (x.Selected)
                {
                    //所有方案selected改为0
                    string sql = "update ES_MbTheme set Selected=0,UpdTime=getdate() where Selected=1;";
                    // getdate() is SQL Server syntax, while MySQL and OceanBase need now(), so the
                    // text is rewritten for those engines.
                    if (m_oDba.DBMSType == DBMSTypes.MySql || m_oDba.DBMSType == DBMSTypes.OceanBase)
                    {
                        sql = sql.Replace("getdate()", "now()");
                    }
                    m_oDba.ExecSql(ref sql);
                }


                this.ClearValuesAndFilter();

                this.fillFromBO(x);

                // A ThemeId of 0 marks a new theme, which is inserted; any other id updates the
                // row with that id.
                if (x.ThemeId == 0)
                {
                    if (!this.Add(true, "", true))
                    {
                        return false;
                    }
                }
                else
                {
                    MainTable.SetFldValue("ThemeId", x.ThemeId, x.ThemeId, 0);
                    if (!this.Update(true,"",false, ""))
                    {
                        return false;
                    }
                }

                return this.CommitTrans(ref v_isTransLet);
            }

            catch (Exception ex)
            {
                this.SetErr("Error in MbThemeRepository.Save: " + ex.Message, CESEnum_ErrType.Customed, "");
                return false;
            }
            finally
            {
                this.EndTrans(v_isTransLet);
            }
        }
    }
