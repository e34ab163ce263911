/*
 * Abstract base that adds an exists-in-database flag, a settable DBMS type and creator and updater
 * audit fields. RefreshDesigner_ fills these from the connection's login, setting the creator
 * fields only while the object is not yet in the database and the updater fields on every call.
 */
using System;

// ES 核心对象
// 增加属性

namespace BribeNex
{
	public abstract class BOItem : ESBaseObj
	{
		protected bool m_bExisting = false;
		public bool ExistsInDB { set { m_bExisting = value; } get {return m_bExisting;} }
		private CLDBCommon.DBMSTypes m_oDBMSType;
		public override CLDBCommon.DBMSTypes DBMSType2
		{
			get
			{
				return m_oDBMSType;
			}
			set
			{
				m_oDBMSType = value;
			}
		}
		internal virtual void RefreshByDB_() { }

		/// <summary>
		/// 用来操作创建者信息，对于非数据表来说是必须的，对于数据表来说是可选的
		/// </summary>
		#region 更新者
		private int mm_CreUid = 0;
		public int CreUid { set { mm_CreUid = value; } get { return mm_CreUid; } }

		private string mm_CreUName;
		public string CreUName { set { mm_CreUName = value; } get { return mm_CreUName; } }

		private DateTime mm_CreTime;
		public DateTime CreTime { set { mm_CreTime = value; } get { return mm_CreTime; } }

		private int mm_UpdUid = 0;
		public int UpdUid { set { mm_UpdUid = value; } get { return mm_UpdUid; } }

		private string mm_UpdUName;
		public string UpdUName { set { mm_UpdUName = value; } get { return mm_UpdUName; } }

		private DateTime mm_UpdTime;
		public DateTime UpdTime { set { mm_UpdTime = value; } get { return mm_UpdTime; } }
		#endregion

		public void RefreshDesigner_(CESTypeConnState st)
		{
			//（用户id == 0）时不更新UpdUid、UpdUName, UpdTime
			if (st.loginInfo.userId == 0)
			{
				// A login with userId 0 leaves every audit field as it was, including the creator
				// fields of a new object.
				return;
			}
			if (!m_bExisting)
			{
				CreUid = st.loginInfo.userId;
				CreUName = st.loginInfo.userName;
				CreTime = System.DateTime.Now;
			}
			UpdUid = st.loginInfo.userId;
			UpdUName = st.loginInfo.userName;
			UpdTime = System.DateTime.Now;
		}
	}
}
