/*
 * Abstract base for objects that do database work through one IDBAccessor, got by connecting with
 * connection state, by taking a given accessor, or by joining another operator's transaction.
 * Transactions nest through a counter: only the outermost BeginTrans opens a database transaction,
 * and only the call that brings the counter back to zero commits or rolls back. An object that
 * joined another's transaction leaves all of this to the owner, and tables registered with
 * SetBOTable have RollbackChanges called on one kind of commit error.
 */
using System;
using System.Collections.Generic;

// ES 核心对象

namespace BribeNex
{
	public abstract class BaseDBOperator : ESBaseObj
	{
		// DataBase Access
		protected CLDBCommon.IDBAccessor m_oDba;
		public CLDBCommon.IDBAccessor dba { get { return m_oDba; } }

		// 初始化连接的参数
		protected CESTypeConnState m_oConnState = new CESTypeConnState();
		public CESTypeConnState st {get { return m_oConnState; }}
		
		// 本地数据库连接参数
		// 其建立方式一定不同，因此别的数据库的连接在建立时总会检查这个KEY作出一个判断
		protected string m_sLocalDbKey = "";
		
		// 事务是否由该对象首先启动
		// 如果该对象被其它对象设置连接对象，则该连接对象一定是被其它对象启用的，这种情况下，只有设置事务的对象才能Begin或者Commit
		protected bool m_bInTransTriggerByOther = false;
		
		// 记录启动的事务数，在长退层级结构中统一提交
		protected int m_iTransNum = 0;
		protected bool m_bExisting = false;
        private List<BOTable> m_tableDefs = new List<BOTable>();
		private CLDBCommon.DBMSTypes _DBMSType2;

		// 解析增量更新包的工作目录
		protected string m_sSourceFilePath =  AppDomain.CurrentDomain.BaseDirectory; 

		public override CLDBCommon.DBMSTypes DBMSType2
        {
        	get
        	{
        		return _DBMSType2;
        	}
            set
            {
            	_DBMSType2 = value;
            }
        }
        
		#region 创建连接
		public void Connect(CESTypeConnState st, string otherDB="", string localDbKey="", string serverIniInfo="")
		{
			CESTypeConnState stX = st;
			if(otherDB != "")
			{
				stX.db = otherDB;
			}
			m_oDba = DBHelper.CreateDba(stX, serverIniInfo);
			// The accessor is left null and the error recorded; the connection state, local key
			// and DBMS type are not updated.
			if(m_oDba == null)
			{
				Console.WriteLine("m_oDba == null!!!");
				SetErr("m_oDba == null!!!");
				return;
			}
			// A fresh connection belongs to this object, so it may begin and commit its own
			// transactions.
			m_bInTransTriggerByOther = false;
			
			m_oConnState = stX;
			
			if(!string.IsNullOrEmpty(localDbKey))
			{
				// 以指定的为准
				m_sLocalDbKey = localDbKey;
			}
			else
			{
				// Without an explicit key, st's web local key is used, then st's database name.
				m_sLocalDbKey = !string.IsNullOrEmpty(st.webLocalDBKey) ? st.webLocalDBKey : st.db;
			}

			m_sSourceFilePath = DBHelper.GetKKWkDir(m_oConnState, "");
			
			// m_oDba is not null here; a null result from CreateDba returned earlier.
			this.DBMSType2 = m_oDba.DBMSType;
		}
		
		public void Connect(CLDBCommon.IDBAccessor dba)
		{
			m_oDba = dba;
			
			this.DBMSType2 = m_oDba.DBMSType;			
		}
		
		public void ConnectLocal(string key, string fileName = "")
		{
			m_oDba = DBHelper.CreateDba2Local(key, fileName);
			
			m_sLocalDbKey = key;
			
			this.DBMSType2 = m_oDba.DBMSType;	
		}
		protected CLDBCommon.IDBAccessor GetLocalDba(string key="", string fileName="")
		{
			if(string.IsNullOrEmpty(key))
			{
				key = m_sLocalDbKey;
			}
			if(string.IsNullOrEmpty(key))
			{
				// Falls back from the given key to the stored local key, then to the accessor's
				// database name.
				key = m_oDba.db;
			}
			
			return DBHelper.CreateDba2Local(key, fileName);
		}
		#endregion		

		#region 事务接口
		
		/// <summary>
		/// 如果 Dba 已经处于事务中，则调用者应该把自身的属性设置为事务
		/// 调用该方法
		/// </summary>
		/// <param name="dba"></param>
		public void JoinTrans(CLDBCommon.IDBAccessor dba)
		{
			m_oDba = dba;
			// The transaction now belongs to another object, so BeginTrans, CommitTrans and both
			// RollbackTrans overloads return early; EndTrans does too.
			this.m_bInTransTriggerByOther = true;
			
			this.DBMSType2 = m_oDba.DBMSType;			
		}
		
		/// <summary>
		/// 如果x已经处于事务中，则调用调用者应该把整体的属性设置为事务
		/// 调用该方法
		/// </summary>
		/// <param name="x"></param>
		public void JoinTrans(BaseDBOperator x)
		{
			this.m_oConnState = x.m_oConnState;
			JoinTrans(x.m_oDba);
			this.m_sLocalDbKey = string.IsNullOrEmpty(x.m_sLocalDbKey) ? this.m_oConnState.db : x.m_sLocalDbKey; // 正常都应该指定
			this.m_sSourceFilePath = DBHelper.GetKKWkDir(this.m_oConnState, "");
			this.DBMSType2 = m_oDba.DBMSType;
		}

		public void BeginTrans(ref bool markInTrans)
		{
			if(m_bInTransTriggerByOther)
			{
				return;
			}
			// Example: a first call on an idle accessor opens a transaction and sets the count to
			// 1, and a nested call only raises it to 2; if the accessor is already in a
			// transaction, none is opened but the count still rises.
			if(m_iTransNum == 0 && !(m_oDba.inTrans))
			{
				m_oDba.BeginTrans();
			}
			m_iTransNum ++;
			markInTrans = true;
		}
		
		public bool CommitTrans(ref bool markInTrans)
		{
			if(m_bInTransTriggerByOther)
			{
				return true;
			}
			bool doCommit = false;
			try
			{
				m_iTransNum --;
                // The counter is clamped at zero so an extra commit cannot push later nesting
                // negative.
                if (m_iTransNum < 0)
                {
                    m_iTransNum = 0;
                }
                
                markInTrans = false;
				// Only the call that returns the count to zero commits; an error reported by the
				// accessor after CommitTrans is raised as an exception so the catch below records
				// it.
				if(m_iTransNum == 0 && m_oDba.inTrans)
				{
					doCommit = true;
					m_oDba.CommitTrans();
					if(m_oDba.errNumber != 0)
					{
						throw new Exception(m_oDba.errDescription);
					}
				}
				return true;
			}
			catch
			{
				SetErr(m_oDba.errDescription, m_oDba.errNumber);
				// For error number 8152 each table registered through SetBOTable has
				// RollbackChanges called, and a failure there is recorded instead of thrown.
				if (m_oDba.errNumber == 8152) // Active动作错误，需要回滚客户端表的更改
				{
					try
					{
						foreach(BOTable table in m_tableDefs)
						{
							table.RollbackChanges();
						}
					}
					catch (Exception ex) //防止回滚时出现不可预料的错误
					{
						SetErr(ex.Message);
					}
				}
				return false;
			}
			finally
			{
				if(doCommit)
				{
					// The registered tables are dropped once a commit was attempted, whether or
					// not it succeeded; a call that did not reach zero keeps them.
					m_tableDefs.Clear();
				}
			}
		}
		
		protected void RollbackTrans()
		{
			if(m_bInTransTriggerByOther)
			{
				return;
			}
			if(m_oDba.inTrans)
			{
				m_oDba.RollbackTrans();
				// Rolls back whatever the nesting depth and resets the counter.
				m_iTransNum = 0;
			}			
		}
		
		protected void RollbackTrans(ref bool markInTrans)
		{
			if(m_bInTransTriggerByOther)
			{
				return;
			}
			
			// Does nothing unless the caller's flag says it began a transaction, and clears that
			// flag, so a second call with the same flag changes nothing.
			if(!markInTrans)
			{
				return;
			}
			markInTrans = false;
			if(m_iTransNum > 0)
			{
				m_iTransNum --;
			}
			if(m_iTransNum == 0 && m_oDba.inTrans)
			{
				m_oDba.RollbackTrans();
			}
		}
		
		protected void EndTrans(bool inTrans)
		{
			if(m_bInTransTriggerByOther)
			{
				return;
			}
			if(!inTrans)
			{
				return;
			}
			// Lowers the nesting count without committing or rolling back anything.
			if(m_iTransNum > 0)
			{
				m_iTransNum --;
			}
		}
		#endregion		
		
		#region 其它基础方法
		protected string dbFuncSpec(CESEnum_dbFunc funcName)
		{
			return SqlHelper.dbFuncSpec(funcName, m_oDba.DBMSType);
		}
		protected BOTable CreateLocalDt(string dtName)
		{
			// Builds a BOTable on the local database key with a string column kk and int columns
			// rn and cn.
			BOTable dt = new BOTable();
			dt.ConnectLocal(this.m_sLocalDbKey);
			
			dt.SetTableName(dtName);
			
			dt.AddField("kk", CLDBCommon.ESDataTypes.dtpString);
			dt.AddField("rn", CLDBCommon.ESDataTypes.dtpInt);
			dt.AddField("cn", CLDBCommon.ESDataTypes.dtpInt);
			
			return dt;
		}
        protected void SetBOTable(BOTable t)
        {
            m_tableDefs.Add(t);
        }
		#endregion
		
	}
}
