using System.Text;
using System.Resources;

namespace ObmeNix.Resource
{
    /// <summary>
    /// 资源提取
    /// </summary>
    public class ResourceControl
    {
		private ResourceControl() {
		}

		/// <summary>The default text of a server message that has no resource.</summary>
		public const string ServerMsgs = "";

        /// <summary>
        /// 提取字符串资源
        /// </summary>
		/// <param name="name">资源的名称</param>
		/// <param name="defaultText">如果资源找不到，返回的默认字符串</param>
        /// <returns>提取出来的字符串</returns>
		public static string LoadResString(string name, string defaultText = "") {
			if(name == "") {
				return defaultText;
			}

			string ns = "";
			int rtfid = 0;
			bool b = int.TryParse(name, out rtfid);
			if(b) {
				//说明是字段的
				ns = CSTProgGlo.ResKeyNumPre;
				name = ns + name;
			}
			string t = res.ResourceManager.GetString(name);
			if(t == null || t == "") {
				return defaultText;
			}
			return t;
		}

    }
}
