/*
 * Holds folder permission data: a set of use-right flags for one folder, an authorization record
 * with its grantee, rights and department fields, and a collection of records that drops
 * duplicates by a key built from the grantee.
 */
using ESBasic;
using ESDevComm;

namespace ESDmAdm
{
    /// <summary>
    /// 文件夹使用权限
    /// </summary>
	public class ESDmFolderUseAuth
	{
		public bool r;
		public bool c;
		public bool u;
		public bool d;
		public bool m;
		public bool saveAs;
		public bool onlineR;

		public ESDmFolderUseAuth()
		{
		}

		/// <summary>
		/// Maps each named right onto its short field in order: read sets r, create c, update u,
		/// delete d and manage m.
		/// </summary>
		public ESDmFolderUseAuth(bool read, bool create, bool update, bool delete, bool manage, bool saveAs, bool onlineR)
		{
			this.r = read;
			this.c = create;
			this.u = update;
			this.d = delete;
			this.m = manage;
			this.saveAs = saveAs;
			this.onlineR = onlineR;
		}
	}

    /// <summary>
    /// 权限记录
    /// </summary>
	public class ESDmAuth : ESDmBase
	{
		public int AuthId;
		public int FolderId;
		public int UserOrRole;
		public int UserId;
		public int RoleId;
		public int DeptScope;
		public string DeptIds;
		public bool R;
		public bool C;
		public bool U;
		public bool D;
		public bool SaveAs;
		public bool OnlineR;
		public string RoleName;
		public string UserName;
		public string DeptNames;

		internal override void InitObjState()
		{
			this.ExistsInDB = true;
		}
	}

    /// <summary>
    /// 权限记录集合
    /// </summary>
	public class ESDmAuths : BOList<ESDmAuth>
	{
		public bool isInheritance;

		public new void Add(ESDmAuth item)
		{
			// The key depends on UserOrRole. 0 uses the role id plus DeptIds, so role 5 with "3,4"
			// gives R|5|3,4. 1 and 2 use the user id with different prefixes. Any other value keys
			// on that number alone, so such items collapse to one. When the key is already present
			// the new item is dropped and the first one stays.
			string key = "";
			switch (item.UserOrRole)
			{
				case 0:
					key = "R|" + item.RoleId.ToString() + "|" + item.DeptIds;
					break;
				case 1:
					key = "U|" + item.UserId.ToString();
					break;
				case 2:
					key = "M|" + item.UserId.ToString();
					break;
				default:
					key = item.UserOrRole.ToString();
					break;
			}

			if (this.ContainsKey(key))
			{
				return;
			}

			base.Add(key, item, item.AuthId);
		}
	}
}
